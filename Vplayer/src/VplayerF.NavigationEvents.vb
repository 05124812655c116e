' Handles WebView2 navigation and frame events for the VplayerF form. The first completion seen by
' chromeBrowser_NavigationCompleted builds a start-status string, sends it through SendStatus2CD
' and enables two timers. For other web views, the completed URL is matched to a B4UrlList entry.
' That entry's flags decide whether its page macro runs, whether a popup's parent is reloaded,
' closed or brought to front, and which keyboard script is injected. Iframes are tracked in
' CBIFrames: DOMContentLoaded registers each new frame with its handlers, runs keyboard injection
' and a matching macro once per frame, and unregisters a destroyed frame. Each handler catches
' every exception and logs it through WriteError.
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlTypes
Imports System.Diagnostics.Eventing
Imports System.Diagnostics.Eventing.Reader
Imports System.Diagnostics.Tracing
Imports System.IO.Compression
Imports System.IO.Ports
Imports System.Management
Imports System.Net.Http
Imports System.Resources
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading.Thread
Imports System.Windows
Imports System.Xml
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Drawing.Drawing2D

Partial Public Class VplayerF
    Inherits Form

    Private Async Sub chromeBrowser_NavigationCompleted(sender As Object, args As CoreWebView2NavigationCompletedEventArgs)
        Try
            ' CEFSharpInitialized is a one-shot latch. It is set before the status work, so later
            ' navigations skip this block even if SendStatus2CD throws.
            If Not CEFSharpInitialized Then
                CEFSharpInitialized = True
                ' An empty Vwversion is left out of the status. For example, with Vpversion "1.2"
                ' and WV2Version "120" the text is "<now>;1.2,WV 120"; otherwise it is "<now>;1.2,
                ' <Vwversion>,WV 120".
                If String.IsNullOrEmpty(Vwversion) Then
                    DCR.cr_started = String.Format("{0};{1},WV {2}", DateTime.Now.ToString, Vpversion, WV2Version)
                Else
                    DCR.cr_started = String.Format("{0};{1}, {2},WV {3}", DateTime.Now.ToString, Vpversion, Vwversion, WV2Version)
                End If
                SendStatus2CD(DCR)
                ' The timers are enabled only after the status has been sent, so they start once
                ' per run.
                CheckScreenTimer.Enabled = True
                Check4BrowserSize.Enabled = True

            End If
        Catch ex As Exception
            ' Exceptions with an empty message are not logged. When there is an inner exception,
            ' the message is taken from the inner exception's own inner exception if one exists.
            ' Deeper levels are not reached.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing

                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("chromeBrowser_NavigationCompleted")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("chromeBrowser_NavigationCompleted")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shared completion handler for the per-URL web views. Each page's behaviour is driven by the
    ''' flags of its B4UrlList entry, and the same event can fire many times for one view.
    ''' </summary>
    Private Async Sub b4u_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        Try
            Dim webView = DirectCast(sender, WebView2)
            If webView IsNot Nothing Then
                Dim webViewUrl = If(webView.Source IsNot Nothing, webView.Source.AbsoluteUri.ToLower().ToString().TrimEnd("/"c), "")
                Dim webViewdata = B4UrlList.Find(Function(ul) ul.url.TrimEnd("/"c) = webViewUrl)
                ' Falls back to the view's Tag, compared as a string with each entry's trimmed
                ' url. This covers a view whose current Source differs from the configured URL.
                If webViewdata Is Nothing AndAlso webView.Tag IsNot Nothing Then
                    webViewdata = B4UrlList.Find(Function(ul) ul.url.TrimEnd("/"c) = CStr(webView.Tag))
                End If
                If webViewdata IsNot Nothing Then
                    ' FrameLoaded stops the macro and follow-up actions from repeating on later
                    ' navigations of the same view, unless allowmultipleframeload permits it.
                    If webViewdata.FrameLoaded Then
                        If Not webViewdata.allowmultipleframeload Then
                            Exit Sub
                        End If
                    End If
                    ' The flags are set before the macro is awaited, so a completion event raised
                    ' during the await already sees the entry as loaded.
                    webViewdata.FrameLoaded = True
                    If webViewdata.isPopup Then
                        webViewdata.popuploaded = True
                    End If
                    DebugWrite(GetCaller("b4u_NavigationCompleted"), $"vor Macro url: {webViewdata.url}")
                    ' The macro is awaited before any popup, parent or keyboard action, so those
                    ' actions act on the page after the macro has finished.
                    Await ExecutePageMacro(webView, webViewdata)
                    DebugWrite(GetCaller("b4u_NavigationCompleted"), $"nach Macro url: {webViewdata.url}")
                    If webViewdata.isPopup Then
                        Dim webViewParentData As data4url = Nothing
                        ' The parent is looked up only when one of these flags is set. It is the
                        ' entry whose MainBID is the popup's popid.
                        If webViewdata.restartonce OrElse webViewdata.hideshowwindow OrElse webViewdata.closeurl Then
                            ' The parent is the first entry whose MainBID equals the popup's
                            ' popid. If none matches, all parent actions below are skipped.
                            webViewParentData = B4UrlList.Find(Function(ul) ul.MainBID = webViewdata.popid)
                        End If
                        If webViewdata.closepopup Then
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Popup close url: {webViewdata.url}")
                            ' Closing the popup does not end this handler; keyboard injection and
                            ' parent handling still follow.
                            StopChrome4URL(webViewdata.id)
                        End If
                        ' inject keyboard into popup page
                        Dim jsKeyboardresult As String
                        ' usekeyboardinterval takes precedence over usekeyboard. With neither flag
                        ' set, no keyboard script is injected.
                        If webViewdata.usekeyboardinterval Then
                            jsKeyboardresult = Await ManageJSKeyboard("injectinterval", webViewdata.b4url, Nothing)
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Keyboard interval injection result: {jsKeyboardresult}")
                        ElseIf webViewdata.usekeyboard Then
                            jsKeyboardresult = Await ManageJSKeyboard("inject", webViewdata.b4url, Nothing)
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Keyboard injection result: {jsKeyboardresult}")
                        End If
                        If webViewParentData IsNot Nothing Then
                            ' isRestartet limits the parent reload to once per entry. FrameLoaded
                            ' is cleared so the parent's next completion runs its macro again.
                            If webViewParentData.restartonce AndAlso Not webViewParentData.isRestartet Then
                                webViewParentData.isRestartet = True
                                webViewParentData.FrameLoaded = False
                                DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Popup Parent reload url: {webViewParentData.url}")
                                RefreshChrome4URL(webViewParentData.id)
                            End If
                            If webViewParentData.closeurl AndAlso webViewParentData.closeurl Then
                                DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Popup Parent Close url: {webViewParentData.url}")
                                StopChrome4URL(webViewParentData.id)
                            End If
                            If webViewParentData.hideshowwindow AndAlso webViewParentData.hideshowwindow Then
                                DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Popup Parent BringToFront url: {webViewParentData.url}")
                                CefBToFront(webViewParentData.b4url)
                            End If
                        End If
                    Else
                        ' A non-popup entry with restartonce is not refreshed in place. It is
                        ' stopped and started again as a popup carrying the same id, url,
                        ' position, size and macro. isRestartet keeps this from happening a second
                        ' time for this entry.
                        If webViewdata.restartonce AndAlso Not (webViewdata.isRestartet) Then
                            webViewdata.isRestartet = True
                            webViewdata.FrameLoaded = False
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Parent reload url: {webViewdata.url}")
                            Dim newPopupdata As New data4url With {
                                .id = webViewdata.id,
                                .url = webViewdata.url,
                                .x = webViewdata.x,
                                .y = webViewdata.y,
                                .width = webViewdata.width,
                                .height = webViewdata.height,
                                .macrotext = webViewdata.macrotext,
                                .isPopup = True
                                }
                                ' Compact JSON with nulls omitted, so only the fields set above
                                ' are sent to StartChrome4URL.
                                Dim settings = New JsonSerializerSettings With {
                                    .Formatting = Newtonsoft.Json.Formatting.None,
                                    .NullValueHandling = NullValueHandling.Ignore
                                }
                            Dim jsonStringPopup As String = JsonConvert.SerializeObject(newPopupdata, settings)
                            ' The old instance is stopped before the new one is started under the
                            ' same id.
                            StopChrome4URL(webViewdata.id)
                            StartChrome4URL(jsonStringPopup)
                        End If
                        If webViewdata.hideshowwindow Then
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"BringToFront url: {webViewdata.url}")
                            CefBToFront(webViewdata.b4url)
                        End If
                        ' closeurl is checked after a possible restart and bring-to-front, so both
                        ' can run before the view is stopped.
                        If webViewdata.closeurl Then
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Close url: {webViewdata.url}")
                            StopChrome4URL(webViewdata.id)
                        End If
                        ' inject keyboard into page
                        Dim jsKeyboardresult As String
                        If webViewdata.usekeyboardinterval Then
                            jsKeyboardresult = Await ManageJSKeyboard("injectinterval", webViewdata.b4url, Nothing)
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Keyboard interval injection result: {jsKeyboardresult}")
                        ElseIf webViewdata.usekeyboard Then
                            jsKeyboardresult = Await ManageJSKeyboard("inject", webViewdata.b4url, Nothing)
                            DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Keyboard injection result: {jsKeyboardresult}")
                        End If
                    End If
                Else
                    ' A URL with no matching entry still gets the interval keyboard script,
                    ' injected through the web view itself rather than through an entry's b4url.
                    DebugWrite(GetCaller("b4u_NavigationCompleted"), $"!!!!! new navigation url: {webView.Source}")
                    Dim jsKeyboardresult As String
                    jsKeyboardresult = Await ManageJSKeyboard("injectinterval", webView, Nothing)
                    DebugWrite(GetCaller("b4u_NavigationCompleted"), $"Keyboard interval injection result: {jsKeyboardresult}")
                End If
            Else
                DebugWrite(GetCaller("b4u_NavigationCompleted"), $"!!!!! new navigation request, but Sender could not be casted to WebView2")
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing

                    WriteError(String.Format("{2}: Fehlermeldung : {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("b4u_NavigationCompleted")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("b4u_NavigationCompleted")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The same handler is attached to each frame it registers, so it runs both for the first
    ''' sighting of a frame and for that frame's later loads.
    ''' </summary>
    Private Async Sub theCBFrame_DOMContentLoaded(sender As Object, args As CoreWebView2DOMContentLoadedEventArgs)
        Try
            Dim theFrame = DirectCast(sender, Microsoft.Web.WebView2.Core.CoreWebView2Frame)
            If theFrame IsNot Nothing Then
                ' Frames are matched by reference to the CoreWebView2Frame object, not by id or
                ' name.
                Dim iFrame = CBIFrames.Find(Function(ul) ul.wv2IFrame Is theFrame)
                If theFrame.IsDestroyed = 0 Then
                    If iFrame Is Nothing Then
                        ' Handlers are attached only when a frame is first registered. Later
                        ' events find the entry and take the other branch, so handlers are never
                        ' attached twice.
                        AddHandler theFrame.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                        AddHandler theFrame.DOMContentLoaded, AddressOf theCBFrame_DOMContentLoaded
                        AddHandler theFrame.Destroyed, AddressOf theCBFrame_Destroyed
                        AddHandler theFrame.WebMessageReceived, AddressOf allCB_WebMessageReceived
                        Dim newCBiFrame As New cosIFrame
                        newCBiFrame.wv2IFrame = theFrame
                        ' The entry's URL comes from the frame's Name. That value is used below
                        ' for the http check and the B4UrlList match.
                        newCBiFrame.URL = theFrame.Name
                        CBIFrames.Add(newCBiFrame)
                        DebugWrite(GetCaller("theCBFrame_DOMContentLoaded"), String.Format("theCBFrame_DOMContentLoaded: iFrame added: FrameId: {0}, Name: {1}", theFrame.FrameId.ToString, theFrame.Name))
                        If Not String.IsNullOrEmpty(newCBiFrame.parameter) Then
                            newCBiFrame.MacroExecuted = Await ExecuteMacro4iframe(theFrame, newCBiFrame.parameter)
                        End If
                    Else
                        ' DocumentLoaded makes the keyboard and macro step run once per tracked
                        ' frame. Because the first event only registers the frame, this step runs
                        ' on a later DOMContentLoaded.
                        If Not (iFrame.DocumentLoaded) Then
                            iFrame.DocumentLoaded = True
                            ' The keyboard is injected unless the parameter contains
                            ' "notusekeyboard", compared case-insensitively.
                            If Not (Not String.IsNullOrEmpty(iFrame.parameter) AndAlso iFrame.parameter.ToLower.Contains("notusekeyboard")) Then
                                Dim jsKeyboardresult As String
                                jsKeyboardresult = Await ManageJSKeyboard("injectinterval", Nothing, iFrame.wv2IFrame)
                                DebugWrite(GetCaller("theCBFrame_DOMContentLoaded"), $"Keyboard iframe interval injection result: {jsKeyboardresult}")
                            End If
                            If Not (iFrame.MacroExecuted) AndAlso Not String.IsNullOrEmpty(iFrame.URL) AndAlso iFrame.URL.ToLower.StartsWith("http") Then
                                Dim data = B4UrlList.Find(Function(uri) uri.url.Contains(iFrame.URL))
                                If data IsNot Nothing Then
                                    ' MacroExecuted is set before the await, so a macro failure
                                    ' does not lead to a retry on a later load.
                                    iFrame.MacroExecuted = True
                                    ' A minimal data4url with a fixed id, the frame's URL and the
                                    ' matched entry's macro is serialized for ExecuteMacro4iframe.
                                    Dim data4iframe As New data4url
                                    data4iframe.id = "dummy1"
                                    data4iframe.url = iFrame.URL
                                    data4iframe.macrotext = data.macrotext
                                    Dim settings = New JsonSerializerSettings With {
                                        .Formatting = Newtonsoft.Json.Formatting.None,
                                        .NullValueHandling = NullValueHandling.Ignore
                                    }
                                    Dim jsonString As String = JsonConvert.SerializeObject(data4iframe, settings)
                                    Await ExecuteMacro4iframe(iFrame.wv2IFrame, jsonString)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' For a destroyed frame, its handlers are removed, any fschedule is killed and
                    ' cleared, and the entry is dropped from CBIFrames. The log line afterwards
                    ' still reads from the local reference.
                    If iFrame IsNot Nothing Then
                        RemoveHandler iFrame.wv2IFrame.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                        RemoveHandler iFrame.wv2IFrame.DOMContentLoaded, AddressOf theCBFrame_DOMContentLoaded
                        RemoveHandler iFrame.wv2IFrame.Destroyed, AddressOf theCBFrame_Destroyed
                        RemoveHandler iFrame.wv2IFrame.WebMessageReceived, AddressOf allCB_WebMessageReceived
                        If iFrame.fschedule IsNot Nothing Then
                            iFrame.fschedule.kill()
                            iFrame.fschedule = Nothing
                        End If
                        CBIFrames.Remove(iFrame)
                        DebugWrite(GetCaller("theCBFrame_DOMContentLoaded"), String.Format("theCBFrame_DOMContentLoaded: iFrame removed: FrameId: {0}, Name: {1}", iFrame.wv2IFrame.FrameId.ToString, iFrame.wv2IFrame.Name))
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("theCBFrame_DOMContentLoaded")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("theCBFrame_DOMContentLoaded")))
                End If
            End If
        End Try
    End Sub

End Class
