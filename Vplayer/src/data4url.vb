''' <summary>
''' Holds the mutable state for one WebView2 browser entry (data4url) and one embedded frame
''' (cosIFrame), plus a four-string message record and FrameTimer, a repeating System.Timers.Timer
''' wrapper. data4url and cosIFrame can each keep a FrameTimer in fschedule, while the timer keeps a
''' read-only back-reference to the owner it was built for, so the two refer to each other. A
''' FrameTimer runs from construction when autostart is set, or otherwise after Start. Once kill has
''' run, it cannot run again, and a new FrameTimer is needed. Every FrameTimer member swallows its
''' own exceptions.
''' </summary>
Public Class data4url

    Public id, sourceurl, callingurl, url As String
    ''' <summary>MainBID is the entry's own browser id; a popup's popid is its opener's MainBID.</summary>
    Public popid, MainBID As String
    Public x, y, width, height As Double
    ''' <summary>
    ''' Stays Nothing until a WebView2 control is assigned; FrameTimer reads it on keyboard ticks.
    ''' </summary>
    Public b4url As Microsoft.Web.WebView2.WinForms.WebView2 = Nothing
    Public FrameLoaded As Boolean = False
    Public macrotext As String
    Public isPopup As Boolean = False
    Public usepopup As Boolean = True
    Public usekeyboard As Boolean = True
    Public usekeyboardinterval As Boolean = False
    Public closepopup As Boolean = False
    Public leaveallpopup As Boolean = False
    Public hideshowwindow As Boolean = False
    Public closeurl As Boolean = False
    Public popuploaded As Boolean = False
    Public restartonce As Boolean = False
    Public isRestartet As Boolean = True
    '############################################################################
    Public PopUpstack As New List(Of String)
    Public fschedule As FrameTimer = Nothing
    Public usecloseiconwithback As Boolean = False
    Public usecloseiconwithoutback As Boolean = False
    Public allowmultipleframeload As Boolean = False

End Class
Public Class cosIFrame
    Public wv2IFrame As Microsoft.Web.WebView2.Core.CoreWebView2Frame
    Public parameter As String = ""
    Public URL As String = ""
    Public DocumentLoaded As Boolean = False
    Public MacroExecuted As Boolean = False
    Public fschedule As FrameTimer = Nothing
End Class
Public Class FramePostMessage
    Public type, v1, v2, v3 As String
    ''' <summary>
    ''' Sets every field to an empty string so none is Nothing after construction.
    ''' </summary>
    Public Sub New()
        type = ""
        v1 = ""
        v2 = ""
        v3 = ""
    End Sub
End Class

''' <summary>
''' Repeating timer bound to either a data4url or a cosIFrame. Elapsed runs on a thread-pool
''' thread, so handler code that touches a WebView2 control has to marshal to the UI thread.
''' </summary>
Public Class FrameTimer
    Private _timer As System.Timers.Timer
    Public ReadOnly Property _data4url As data4url
    Public ReadOnly Property _syvelioIframe As cosIFrame
    Public ReadOnly Property _autostart As Boolean
    Public ReadOnly Property _type As String
    ''' <summary>
    ''' A non-positive interval makes the Timer constructor throw; the catch swallows it, leaving
    ''' _timer Nothing, so later Start and kill calls also fail silently.
    ''' </summary>
    Public Sub New(interval As Double, Atype As String, Adata4url As data4url, AcosIframe As cosIFrame, Aautostart As Boolean)
        Try
            _type = Atype
            _data4url = Adata4url
            _syvelioIframe = AcosIframe
            _autostart = Aautostart
            _timer = New System.Timers.Timer(interval)
            AddHandler _timer.Elapsed, AddressOf OnElapsed
            _timer.AutoReset = True
            If (Aautostart) Then
                _timer.Start()
            End If
            If (Adata4url IsNot Nothing) Then Console.WriteLine("new FrameTimer for data4url: " & Adata4url.url)
            If (AcosIframe IsNot Nothing) Then Console.WriteLine("new FrameTimer for syvelioIframe: " & AcosIframe.URL)
        Catch ex As Exception
        End Try

    End Sub
    Public Sub Start()
        Try

            _timer.Start()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub kill()
        Try
            _timer.Stop()
            _timer.Enabled = False
            _timer.AutoReset = False
            RemoveHandler _timer.Elapsed, AddressOf OnElapsed
            _timer.Dispose()
            ' Clearing the field makes a second kill throw inside the Try and do nothing further.
            _timer = Nothing

        Catch ex As Exception
        End Try
    End Sub


    Private Sub OnElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        Try
            If ((_type = "keyboard") AndAlso (_data4url IsNot Nothing)) Then
                Dim x As Microsoft.Web.WebView2.WinForms.WebView2 = _data4url.b4url
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
