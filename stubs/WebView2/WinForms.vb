' Stand-in for the WebView2 renderer's WinForms control (namespace Microsoft.Web.WebView2.WinForms): an ordinary
' control that docks, sizes, takes focus and raises KeyDown; it draws no page.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        Private _source As Uri

        Public Sub New()
            SetStyle(ControlStyles.Selectable, True)
            TabStop = True
        End Sub

        Public ReadOnly Property CoreWebView2 As CoreWebView2
        Public Property DefaultBackgroundColor As Color = Color.White

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of CoreWebView2InitializationCompletedEventArgs)
        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        ''' <summary>Setting it navigates there (once CoreWebView2 exists); it reads back the address last set or navigated to.</summary>
        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                If _CoreWebView2 IsNot Nothing AndAlso value IsNot Nothing Then _CoreWebView2.Navigate(value.AbsoluteUri)
            End Set
        End Property

        ''' <summary>
        ''' The environment argument is ignored, and the initialization event is raised before this
        ''' call returns.
        ''' </summary>
        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            If _CoreWebView2 Is Nothing Then
                _CoreWebView2 = New CoreWebView2(Me)
                RaiseEvent CoreWebView2InitializationCompleted(Me, New CoreWebView2InitializationCompletedEventArgs())
                If _source IsNot Nothing Then _CoreWebView2.Navigate(_source.AbsoluteUri)
            End If
            Return Task.CompletedTask
        End Function

        Public Sub Reload()
            If _source IsNot Nothing Then _CoreWebView2?.Navigate(_source.AbsoluteUri)
        End Sub

        Public Sub [Stop]()
            _CoreWebView2?.Stop()
        End Sub

        ''' <summary>The scripts the player asked this control to run, in order (none is run).</summary>
        Private ReadOnly Scripts As New List(Of String)

        ''' <summary>
        ''' The script is recorded even before CoreWebView2 exists and answered with null, unlike
        ''' WebView2, which runs it and fails until initialization is done.
        ''' </summary>
        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            SyncLock Scripts
                Scripts.Add(script)
            End SyncLock
            Return Task.FromResult("null")
        End Function

        Friend Sub SetSource(uri As String)
            _source = New Uri(uri)
        End Sub

        Friend Sub RaiseNavigationStarting(e As CoreWebView2NavigationStartingEventArgs)
            RaiseEvent NavigationStarting(Me, e)
        End Sub

        Friend Sub RaiseNavigationCompleted(e As CoreWebView2NavigationCompletedEventArgs)
            RaiseEvent NavigationCompleted(Me, e)
        End Sub
    End Class
End Namespace
