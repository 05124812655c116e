' Stand-in for the WebView2 renderer (namespace Microsoft.Web.WebView2.Core of the package Microsoft.Web.WebView2),
' which needs the Edge WebView2 runtime on Windows. It renders no page and runs no script: it only keeps what it is
' given and raises the navigation events, so that the player's own code runs under Mono.
Imports System.Threading

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2EnvironmentOptions
        ''' <summary>
        ''' Only the browser arguments and the single sign-on flag are kept; the language, target
        ''' version and scheme registrations are dropped, unlike WebView2, whose options expose
        ''' them.
        ''' </summary>
        Public Sub New(Optional additionalBrowserArguments As String = Nothing, Optional language As String = Nothing, Optional targetCompatibleBrowserVersion As String = Nothing, Optional allowSingleSignOnUsingOSPrimaryAccount As Boolean = False, Optional customSchemeRegistrations As List(Of Object) = Nothing)
            Me.AdditionalBrowserArguments = additionalBrowserArguments
            Me.AllowSingleSignOnUsingOSPrimaryAccount = allowSingleSignOnUsingOSPrimaryAccount
        End Sub
        Public Property AdditionalBrowserArguments As String
        Public Property AllowSingleSignOnUsingOSPrimaryAccount As Boolean
        Public Property ExclusiveUserDataFolderAccess As Boolean
        Public Property AreBrowserExtensionsEnabled As Boolean
        Public Property IsCustomCrashReportingEnabled As Boolean
    End Class

    Public Class CoreWebView2Environment
        Private Sub New(browserExecutableFolder As String, userDataFolder As String, options As CoreWebView2EnvironmentOptions)
            Me.BrowserExecutableFolder = browserExecutableFolder
            Me.UserDataFolder = userDataFolder
            Me.Options = options
        End Sub
        Public ReadOnly Property BrowserExecutableFolder As String
        Public ReadOnly Property UserDataFolder As String
        Public ReadOnly Property Options As CoreWebView2EnvironmentOptions

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing, Optional options As CoreWebView2EnvironmentOptions = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment(browserExecutableFolder, userDataFolder, options))
        End Function

        Public Shared Function GetAvailableBrowserVersionString(Optional browserExecutableFolder As String = Nothing, Optional options As CoreWebView2EnvironmentOptions = Nothing) As String
            ' A fixed string comes back whether or not any runtime is installed, unlike WebView2,
            ' which reports the installed runtime's version.
            Return "0.0.0.0 stand-in"
        End Function
    End Class

    <Flags>
    Public Enum CoreWebView2PdfToolbarItems
        None = 0
        Save = 1
        Print = 2
        SaveAs = 4
        ZoomIn = 8
        ZoomOut = 16
        Rotate = 32
        FitPage = 64
        PageLayout = 128
        Bookmarks = 256
        PageSelector = 512
        Search = 1024
        FullScreen = 2048
        MoreSettings = 4096
    End Enum

    Public Class CoreWebView2Settings
        Public Property IsScriptEnabled As Boolean = True
        Public Property IsWebMessageEnabled As Boolean = True
        Public Property AreDefaultScriptDialogsEnabled As Boolean = True
        Public Property AreHostObjectsAllowed As Boolean = True
        Public Property AreBrowserAcceleratorKeysEnabled As Boolean = True
        Public Property IsGeneralAutofillEnabled As Boolean = True
        Public Property IsPasswordAutosaveEnabled As Boolean
        Public Property IsStatusBarEnabled As Boolean = True
        Public Property IsSwipeNavigationEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property IsPinchZoomEnabled As Boolean = True
        Public Property HiddenPdfToolbarItems As CoreWebView2PdfToolbarItems
    End Class

    Public Class CoreWebView2
        Private ReadOnly _owner As WinForms.WebView2
        Private ReadOnly _context As SynchronizationContext
        ''' <summary>What AddHostObjectToScript was given, by name, as a page would reach it.</summary>
        Private ReadOnly HostObjects As New Dictionary(Of String, Object)
        ''' <summary>The scripts the player asked this page to run, in order (none is run).</summary>
        Private ReadOnly Scripts As New List(Of String)

        Friend Sub New(owner As WinForms.WebView2)
            _owner = owner
            _context = SynchronizationContext.Current
        End Sub

        Public ReadOnly Property Settings As New CoreWebView2Settings
        Public ReadOnly Property Source As String = "about:blank"

        ''' <summary>
        ''' None of these three events is ever raised in this stub, unlike WebView2, which raises
        ''' them as frames appear, browser processes fail or pages open windows.
        ''' </summary>
        Public Event FrameCreated As EventHandler(Of CoreWebView2FrameCreatedEventArgs)
        Public Event ProcessFailed As EventHandler(Of CoreWebView2ProcessFailedEventArgs)
        Public Event NewWindowRequested As EventHandler(Of CoreWebView2NewWindowRequestedEventArgs)

        Public Sub AddHostObjectToScript(name As String, rawObject As Object)
            HostObjects(name) = rawObject
        End Sub

        ''' <summary>
        ''' The script is only recorded, and the task always yields the JSON text null, unlike
        ''' WebView2, which runs it in the page and returns its JSON-encoded result.
        ''' </summary>
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            SyncLock Scripts
                Scripts.Add(javaScript)
            End SyncLock
            Return Task.FromResult("null")
        End Function

        Public Function ExecuteScriptWithResultAsync(javaScript As String) As Task(Of CoreWebView2ExecuteScriptResult)
            ExecuteScriptAsync(javaScript)
            Return Task.FromResult(New CoreWebView2ExecuteScriptResult())
        End Function

        ''' <summary>
        ''' Opens nothing in this stub, unlike WebView2, which shows the developer tools window.
        ''' </summary>
        Public Sub OpenDevToolsWindow()
        End Sub

        Public Sub [Stop]()
        End Sub

        ''' <summary>The control's Source holds uri at once; NavigationStarting and then NavigationCompleted are raised on the UI thread, where Source then holds uri.</summary>
        Public Sub Navigate(uri As String)
            ' Nothing is fetched, and both navigation events follow for any address that parses as
            ' an absolute URI.
            _owner.SetSource(uri)
            Dim run As SendOrPostCallback =
                Sub(state)
                    _owner.RaiseNavigationStarting(New CoreWebView2NavigationStartingEventArgs(uri))
                    _Source = uri
                    _owner.RaiseNavigationCompleted(New CoreWebView2NavigationCompletedEventArgs())
                End Sub
            If _owner.IsHandleCreated Then
                _owner.BeginInvoke(Sub() run(Nothing))
            ElseIf _context IsNot Nothing Then
                _context.Post(run, Nothing)
            Else
                run(Nothing)
            End If
        End Sub
    End Class

    Public Class CoreWebView2Frame
        Friend Sub New()
        End Sub
        Public ReadOnly Property FrameId As UInteger
        Public ReadOnly Property Name As String = ""
        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        Public Event DOMContentLoaded As EventHandler(Of CoreWebView2DOMContentLoadedEventArgs)
        Public Event Destroyed As EventHandler(Of Object)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        Public Function IsDestroyed() As Integer
            Return 0
        End Function

        ''' <summary>The scripts the player asked this frame to run, in order (none is run).</summary>
        Private ReadOnly Scripts As New List(Of String)

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            SyncLock Scripts
                Scripts.Add(javaScript)
            End SyncLock
            Return Task.FromResult("null")
        End Function
    End Class

    Public Class CoreWebView2FrameInfo
        Friend Sub New()
        End Sub
        Public ReadOnly Property Source As String = ""
    End Class

    Public Class CoreWebView2ExecuteScriptResult
        Friend Sub New()
        End Sub
        ''' <summary>A script with no result: "null", succeeded.</summary>
        Public ReadOnly Property Succeeded As Boolean = True
        Public ReadOnly Property ResultAsJson As String = "null"

        Public Sub TryGetResultAsString(ByRef stringResult As String, ByRef value As Integer)
            stringResult = Nothing
            value = 0
        End Sub
    End Class

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
        Public ReadOnly Property IsSuccess As Boolean = True
        Public ReadOnly Property InitializationException As Exception
    End Class

    Public Class CoreWebView2NavigationStartingEventArgs
        Inherits EventArgs
        Friend Sub New(uri As String)
            Me.Uri = uri
        End Sub
        Public ReadOnly Property Uri As String
        Public Property AdditionalAllowedFrameAncestors As String
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
    End Class

    Public Class CoreWebView2FrameCreatedEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
        Public ReadOnly Property Frame As CoreWebView2Frame
    End Class

    Public Class CoreWebView2NewWindowRequestedEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
        Public ReadOnly Property Uri As String
        Public ReadOnly Property OriginalSourceFrameInfo As New CoreWebView2FrameInfo
        Public Property Handled As Boolean
    End Class

    Public Class CoreWebView2DOMContentLoadedEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
        Public ReadOnly Property WebMessageAsJson As String
    End Class

    Public Class CoreWebView2ProcessFailedEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
    End Class
End Namespace
