' Manages the WebView2 browser controls held in B4UrlList entries. Each entry pairs a browser with
' its url, ids, popup stack and an optional fschedule. All teardown paths (closing everything,
' closing popups by id, or a close button that drops one popup or the main browser itself) follow
' the same steps: stop navigation, take the control out of BrowserP, detach the shared event
' handlers, and dispose it. Helpers turn prefix-coded selectors into JavaScript DOM expressions,
' reduce ExecuteScript results to plain strings with "cosfalse" as the failure marker, and map a
' URL to the closest matching entry. Errors are logged through WriteError and never rethrown.
Imports System.Collections.Generic
Imports System.Net.NetworkInformation
Imports System.Net.WebRequestMethods
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class VplayerF
    Inherits Form

#Region "Browser und zugehörige Funktionen"

    ''' <summary>
    ''' Delegate with the same signature as KillAllChrome4URL, so a call from a worker thread can be
    ''' re-posted to the form's UI thread.
    ''' </summary>
    Public Delegate Sub KillAllChrome4URLDelegate()
    ''' <summary>
    ''' Tears down every browser entry and then empties B4UrlList, leaving BrowserP without any of
    ''' these browsers.
    ''' </summary>
    Public Sub KillAllChrome4URL()
        Try
            ' Control members may only be touched on the UI thread; Invoke runs the same method
            ' there synchronously, so the caller returns only after teardown is finished.
            If Me.InvokeRequired Then
                Dim d As New KillAllChrome4URLDelegate(AddressOf KillAllChrome4URL)
                Me.Invoke(d)
            Else
                ' Each entry has its own Try, so a failure on one browser is logged and the loop
                ' moves on to the next one instead of abandoning the rest.
                For Each l1 As data4url In B4UrlList
                    If l1 IsNot Nothing Then
                        Try
                            ClosePopupRemove(l1.url)
                            If l1.b4url IsNot Nothing Then
                                ' Stopping navigation first keeps in-flight loads from raising
                                ' events while the control is being taken apart.
                                l1.b4url.Stop()
                            End If
                            BrowserP.Controls.Remove(l1.b4url)
                            If l1.b4url IsNot Nothing Then
                                RemoveHandler l1.b4url.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                                ' CoreWebView2 stays Nothing until the control has finished
                                ' initialising, so its event handlers are detached only when it
                                ' exists; the control-level events can be detached regardless.
                                If l1.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler l1.b4url.CoreWebView2.FrameCreated, AddressOf chromeBrowser_FrameCreated
                                RemoveHandler l1.b4url.NavigationCompleted, AddressOf b4u_NavigationCompleted
                                If l1.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler l1.b4url.CoreWebView2.NewWindowRequested, AddressOf b4u_NewWindowsRequested
                                RemoveHandler l1.b4url.KeyDown, AddressOf chromeBrowser_KeyDown
                                RemoveHandler l1.b4url.WebMessageReceived, AddressOf allCB_WebMessageReceived
                                If l1.fschedule IsNot Nothing Then
                                    ' The schedule is killed and released together with the
                                    ' browser, so it cannot keep acting on an entry whose control
                                    ' is gone.
                                    l1.fschedule.kill()
                                    l1.fschedule = Nothing
                                End If
                            End If
                            If l1.b4url IsNot Nothing Then
                                ' Disposal comes after every handler is detached, so no callback
                                ' reaches a disposed control.
                                l1.b4url.Dispose()
                            End If
                            DebugWrite(GetCaller("KillAllChrome4URL"), String.Format("Browser removed url: {0}", l1.url))
                            l1.b4url = Nothing
                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If ex.InnerException IsNot Nothing Then
                                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("KillAllChrome4URL")))
                                Else
                                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("KillAllChrome4URL")))
                                End If
                            End If
                        End Try
                    End If
                Next
                ' The list is cleared only after the loop, because removing entries inside a For
                ' Each over the same list would throw.
                B4UrlList.Clear()
                DebugWrite(GetCaller("KillAllChrome4URL"), String.Format("Anzahl BrowserP Controls nach Remove: {0}", BrowserP.Controls.Count.ToString))
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("KillAllChrome4URL")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("KillAllChrome4URL")))
                End If
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Delegate used to marshal StopPopup4ID onto the UI thread with its id argument.
    ''' </summary>
    Public Delegate Sub StopPopup4IDDelegate(id As String)
    ''' <summary>
    ''' Closes every popup browser whose popid equals id. It then clears the popup stack of the main
    ''' entry whose MainBID equals id, so that entry no longer refers to the closed popups.
    ''' </summary>
    Public Sub StopPopup4ID(id As String)
        Try
            If Me.InvokeRequired Then
                Dim d As New StopPopup4IDDelegate(AddressOf StopPopup4ID)
                Me.Invoke(d, New Object() {id})
            Else
                ' FindAll returns a separate list, which is why B4UrlList.Remove can run inside
                ' the loop below without breaking the enumeration; an empty result just skips the
                ' loop.
                Dim l As List(Of data4url) = B4UrlList.FindAll(Function(a) a.popid = id)
                If l?.Count > 0 Then
                    For Each l1 As data4url In l
                        Try
                            ClosePopupRemove(l1.url)
                            If l1.b4url IsNot Nothing Then
                                l1.b4url.Stop()
                            End If
                            BrowserP.Controls.Remove(l1.b4url)
                            If l1.b4url IsNot Nothing Then
                                RemoveHandler l1.b4url.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                                If l1.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler l1.b4url.CoreWebView2.FrameCreated, AddressOf chromeBrowser_FrameCreated
                                RemoveHandler l1.b4url.NavigationCompleted, AddressOf b4u_NavigationCompleted
                                If l1.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler l1.b4url.CoreWebView2.NewWindowRequested, AddressOf b4u_NewWindowsRequested
                                RemoveHandler l1.b4url.KeyDown, AddressOf chromeBrowser_KeyDown
                                RemoveHandler l1.b4url.WebMessageReceived, AddressOf allCB_WebMessageReceived
                            End If
                            If l1.b4url IsNot Nothing Then
                                l1.b4url.Dispose()
                            End If
                            ' The entry leaves B4UrlList only after its control is disposed, so
                            ' later lookups by url or id no longer see it.
                            B4UrlList.Remove(l1)
                            DebugWrite(GetCaller("StopPopup4ID"), String.Format("Popup removed url: {0}", l1.url))
                            l1 = Nothing
                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If ex.InnerException IsNot Nothing Then
                                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("StopPopup4ID")))
                                Else
                                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("StopPopup4ID")))
                                End If
                            End If
                        End Try
                    Next
                End If
                ' This runs even when no popups matched, so a main entry's stack is always left
                ' empty after this call.
                Dim d1 As data4url = B4UrlList.Find(Function(a) a.MainBID = id)
                If d1 IsNot Nothing Then
                    d1.PopUpstack.Clear()
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("StopPopup4ID")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("StopPopup4ID")))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles a close button whose Tag holds the MainBID of a main browser entry. If that entry
    ''' has popups, only the popup at position 0 of its stack and this button are removed. With an
    ''' empty stack, the main browser itself is closed and removed from the list. If no entry
    ''' matches or the Tag is empty, only the orphaned button is removed.
    ''' </summary>
    Private Sub CPB_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' DirectCast throws if the sender is not a Button; the outer Catch then logs it.
            Dim cpb As Button = DirectCast(sender, Button)
            If cpb IsNot Nothing Then
                Dim tag As String = CStr(cpb.Tag)
                If Not String.IsNullOrEmpty(tag) Then
                    Dim d1 As data4url = B4UrlList.Find(Function(a) a.MainBID = tag)
                    If d1 IsNot Nothing Then
                        If d1.PopUpstack.Count > 0 Then
                            ' Popups are registered under their own MainBID, so the id taken from
                            ' the stack is looked up with the same field as the main entry.
                            Dim idpop As String = d1.PopUpstack.Item(0)
                            Dim d2 As data4url = B4UrlList.Find(Function(b) b.MainBID = idpop)
                            If d2 IsNot Nothing Then
                                Dim tname As String = cpb.Name
                                ' The Click handler is detached before the button leaves BrowserP,
                                ' so the removed button can no longer call back into this method.
                                RemoveHandler cpb.Click, AddressOf CPB_Click
                                BrowserP.Controls.Remove(cpb)
                                cpb = Nothing
                                If d2.b4url IsNot Nothing Then
                                    d2.b4url.Stop()
                                End If
                                BrowserP.Controls.Remove(d2.b4url)
                                If d2.b4url IsNot Nothing Then
                                    RemoveHandler d2.b4url.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                                    If d2.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler d2.b4url.CoreWebView2.FrameCreated, AddressOf chromeBrowser_FrameCreated
                                    RemoveHandler d2.b4url.NavigationCompleted, AddressOf b4u_NavigationCompleted
                                    If d2.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler d2.b4url.CoreWebView2.NewWindowRequested, AddressOf b4u_NewWindowsRequested
                                    RemoveHandler d2.b4url.KeyDown, AddressOf chromeBrowser_KeyDown
                                    RemoveHandler d2.b4url.WebMessageReceived, AddressOf allCB_WebMessageReceived
                                    If d2.fschedule IsNot Nothing Then
                                        d2.fschedule.kill()
                                        d2.fschedule = Nothing
                                    End If
                                End If
                                If d2.b4url IsNot Nothing Then
                                    d2.b4url.Dispose()
                                End If
                                B4UrlList.Remove(d2)
                                DebugWrite(GetCaller("CPB_Click"), String.Format("Popup removed url: {0}", d2.url))
                                DebugWrite(GetCaller("CPB_Click"), String.Format("ClosePopupButton removed id: {0}, Anzahl BrowserP Controls: {1}", tname, BrowserP.Controls.Count.ToString))
                                d2 = Nothing
                                ' The id leaves the stack only after its browser is gone. If no
                                ' entry matched it, the stack, the button and the popup all stay
                                ' as they were.
                                d1.PopUpstack.Remove(idpop)
                            End If
                        Else
                            Try
                                ' Layout is suspended while several controls are removed and
                                ' resumed once at the end, instead of relaying out BrowserP after
                                ' each change.
                                BrowserP.SuspendLayout()
                                Dim tname As String = cpb.Name
                                ClosePopupRemove(d1.url)
                                DebugWrite(GetCaller("CPB_Click"), String.Format("ClosePopupButton removed id: {0}, Anzahl BrowserP Controls: {1}", tname, BrowserP.Controls.Count.ToString))
                                If d1.b4url IsNot Nothing Then
                                    ' Failures while stopping or blanking the page are swallowed
                                    ' on purpose, so the handler detachment and disposal below
                                    ' still run.
                                    Try
                                        If d1.b4url.CoreWebView2 IsNot Nothing Then
                                            d1.b4url.CoreWebView2.Stop()
                                            d1.b4url.Stop()
                                            ' Navigating to about:blank replaces the loaded page
                                            ' with an empty one before the control is disposed.
                                            d1.b4url.CoreWebView2.Navigate("about:blank")
                                        End If
                                    Catch
                                    End Try
                                    RemoveHandler d1.b4url.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                                    If d1.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler d1.b4url.CoreWebView2.FrameCreated, AddressOf chromeBrowser_FrameCreated
                                    RemoveHandler d1.b4url.NavigationCompleted, AddressOf b4u_NavigationCompleted
                                    If d1.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler d1.b4url.CoreWebView2.NewWindowRequested, AddressOf b4u_NewWindowsRequested
                                    RemoveHandler d1.b4url.KeyDown, AddressOf chromeBrowser_KeyDown
                                    RemoveHandler d1.b4url.WebMessageReceived, AddressOf allCB_WebMessageReceived
                                    d1.b4url.Dispose()
                                End If
                                If d1.fschedule IsNot Nothing Then
                                    d1.fschedule.kill()
                                    d1.fschedule = Nothing
                                End If
                                B4UrlList.Remove(d1)
                                BrowserP.Controls.Remove(d1.b4url)
                                DebugWrite(GetCaller("CPB_Click"), String.Format("Main Browser removed url: {0}, Anzahl BrowserP Controls: {1}", d1.url, BrowserP.Controls.Count.ToString))
                                ' Only entries flagged with usecloseiconwithback report the close
                                ' back to the main UI browser by running js_onmebackb there.
                                If d1.usecloseiconwithback Then
                                    ExecuteJSinMainUI(chromeBrowser, "js_onmebackb()")
                                End If
                                d1.b4url = Nothing
                                d1 = Nothing
                                BrowserP.ResumeLayout(True)
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        ' A Tag that matches no entry leaves nothing else to close, so only the
                        ' button itself is detached and removed.
                        Try
                            RemoveHandler cpb.Click, AddressOf CPB_Click
                            BrowserP.Controls.Remove(cpb)
                            cpb = Nothing
                        Catch ex As Exception

                        End Try
                    End If
                Else
                    Try
                        RemoveHandler cpb.Click, AddressOf CPB_Click
                        BrowserP.Controls.Remove(cpb)
                        cpb = Nothing
                    Catch ex As Exception

                    End Try
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("CPB_Click")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("CPB_Click")))
                End If
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Turns a prefix-coded field into a JavaScript expression rooted at document. "#x" becomes
    ''' getElementById('x'). ".x" uses getElementsByClassName, "$x" uses getElementsByName and "%x"
    ''' uses getElementsByTagName, each indexed by an optional "(n)" suffix that defaults to 0.
    ''' "%x[attr]" becomes querySelector("x[attr]"). "!sel" becomes querySelector("sel"). "?expr" is
    ''' returned unchanged. Any other text yields just "document".
    ''' </summary>
    Private Function GetQuerySelector(field As String) As String
        Dim retval As String = "document"
        Try
            ' Lazy capture of the first parenthesised group, used as the element index: ".item(2)"
            ' matches "(2)", giving index 2 and name "item", and so
            ' document.getElementsByClassName('item')[2].
            Dim pattern1 = "\((.*?)\)"
            Dim uselector As String = field
            Dim index As String = "0"
            If uselector.StartsWith("#") Then
                uselector = uselector.TrimStart("#"c)
                retval = String.Format("{0}.getElementById('{1}')", retval, uselector)
            ElseIf uselector.StartsWith(".") Then
                uselector = uselector.TrimStart("."c)
                Dim regex As New Regex(pattern1)
                index = "0"
                Dim match As Match = regex.Match(uselector)
                If match IsNot Nothing AndAlso Not String.IsNullOrEmpty(match.Value) Then
                    index = match.Value.TrimStart("("c).TrimEnd(")"c)
                    ' A match guarantees a "(" exists, so the name is cut just before the first
                    ' one.
                    uselector = uselector.Substring(0, uselector.IndexOf("("))
                End If
                retval = String.Format("{0}.getElementsByClassName('{1}')[{2}]", retval, uselector, index)
            ElseIf uselector.StartsWith("$") Then
                uselector = uselector.TrimStart("$"c)
                Dim regex As New Regex(pattern1)
                index = "0"
                Dim match As Match = regex.Match(uselector)
                If match IsNot Nothing AndAlso Not String.IsNullOrEmpty(match.Value) Then
                    index = match.Value.TrimStart("("c).TrimEnd(")"c)
                    uselector = uselector.Substring(0, uselector.IndexOf("("))
                End If
                retval = String.Format("{0}.getElementsByName('{1}')[{2}]", retval, uselector, index)
            ElseIf uselector.StartsWith("%") Then
                uselector = uselector.TrimStart("%"c)
                ' Square brackets select the attribute form: "%input[type=text]" gives cattr
                ' "[type=text]" and name "input", so the result is
                ' document.querySelector("input[type=text]").
                Dim pattern = "\[(.*?)\]"
                Dim regex As New Regex(pattern)
                Dim match As Match = regex.Match(uselector)
                If match IsNot Nothing AndAlso Not String.IsNullOrEmpty(match.Value) Then
                    Dim cattr As String = match.Value
                    Dim regex2 As New Regex(pattern1)
                    Dim match2 As Match = regex2.Match(uselector)
                    If match2 IsNot Nothing AndAlso Not String.IsNullOrEmpty(match2.Value) Then
                        index = match2.Value.TrimStart("("c).TrimEnd(")"c)
                        ' A "(n)" suffix is cut off first and then the "[...]" part, so
                        ' "div[x](1)" becomes "div[x]" and then "div".
                        uselector = uselector.Substring(0, uselector.IndexOf("("))
                    End If
                    uselector = uselector.Substring(0, uselector.IndexOf("["))
                    retval = String.Format("{0}.querySelector(""{1}{2}"")", retval, uselector, cattr)
                Else
                    Dim regex1 As New Regex(pattern1)
                    index = "0"
                    Dim match1 As Match = regex1.Match(uselector)
                    If match1 IsNot Nothing AndAlso Not String.IsNullOrEmpty(match1.Value) Then
                        index = match1.Value.TrimStart("("c).TrimEnd(")"c)
                        uselector = uselector.Substring(0, uselector.IndexOf("("))
                    End If
                    retval = String.Format("{0}.getElementsByTagName('{1}')[{2}]", retval, uselector, index)
                End If
            ElseIf uselector.StartsWith("!") Then
                uselector = uselector.TrimStart("!"c)
                ' Selector text is placed verbatim inside double quotes here and inside single
                ' quotes in the other branches, so it must not contain that quote character.
                retval = String.Format("{0}.querySelector(""{1}"")", retval, uselector)
            ElseIf uselector.StartsWith("?") Then
                uselector = uselector.TrimStart("?"c)
                ' The "?" form bypasses document entirely and returns the rest of the text as a
                ' raw expression.
                retval = uselector
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("GetQuerySelector")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("GetQuerySelector")))
                End If
            End If
        End Try
        ' retval is assigned only as the last step of each branch, so if parsing throws, the
        ' logged and returned value is still "document".
        DebugWrite(GetCaller("GetQuerySelector"), String.Format("querySelector: {0}", retval))
        Return retval
    End Function
    ''' <summary>
    ''' Reduces an ExecuteScript result to a string. It returns "true" for a JSON null, since a
    ''' script that returns nothing serialises to null. A JSON true or false is returned as it came.
    ''' A JSON string is returned without its quotes. A number, an object, a failed call or Nothing
    ''' gives "cosfalse".
    ''' </summary>
    Private Function checkScriptInjection(resp As CoreWebView2ExecuteScriptResult) As String
        Dim retval As String = "cosfalse"
        Try
            If resp IsNot Nothing AndAlso resp.Succeeded Then
                ' Example: a script ending in a statement with no value reports "null", which
                ' counts as success and becomes "true".
                If Not String.IsNullOrEmpty(resp.ResultAsJson) AndAlso resp.ResultAsJson.ToLower = "null" Then
                    Return "true"
                End If
                If Not String.IsNullOrEmpty(resp.ResultAsJson) Then
                    ' The comparison is case-insensitive, but the original JSON text is what is
                    ' returned.
                    If resp.ResultAsJson.ToLower = "true" OrElse resp.ResultAsJson.ToLower = "false" Then
                        Return resp.ResultAsJson
                    End If
                End If
                Dim l As Integer = 0
                Dim js As String = ""
                ' The second out value is 1 only when the result was a JSON string: a script
                ' returning "abc" has ResultAsJson "\"abc\"" and yields abc, while one returning
                ' 42 leaves retval as "cosfalse".
                resp.TryGetResultAsString(js, l)
                If l = 1 Then
                    retval = js
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("checkScriptInjection")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("checkScriptInjection")))
                End If
            End If
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Strips surrounding whitespace and then every leading and trailing double quote from a raw
    ''' script response. For example, ' "ok" ' becomes ok, and quotes inside the text are kept.
    ''' Nothing or an empty string gives "cosfalse".
    ''' </summary>
    Private Function convertExecuteScriptResponse(resp As String) As String
        Dim retval As String = "cosfalse"
        Try
            If Not String.IsNullOrEmpty(resp) Then
                retval = resp.Trim.Trim(Chr(34))
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("convertExecuteScriptResponse")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("convertExecuteScriptResponse")))
                End If
            End If
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Finds the B4UrlList entry that best fits a URL, trying three stages in turn. The first is an
    ''' exact match on scheme, host and path, ignoring query, case and slashes at either end. The
    ''' second tries each parent path from deepest to the root. The third takes the first entry with
    ''' the same scheme and host, so list order decides among several. It returns Nothing if no
    ''' stage matches.
    ''' </summary>
    Private Function GetWV2BU(callingurl As String) As data4url
        Dim retvalwv As data4url = Nothing
        Try
            Dim uri1 As Uri = Nothing
            If Uri.TryCreate(callingurl, UriKind.RelativeOrAbsolute, uri1) Then
                ' Only AbsolutePath is kept, so query string and fragment never affect the match,
                ' and this first stage does not include a port.
                Dim urlstart As String = uri1.Scheme & "://" & uri1.Host & uri1.AbsolutePath
                urlstart = urlstart.Trim("/"c).ToLower
                retvalwv = B4UrlList.Find(Function(a) a.url.Trim("/"c).ToLower = urlstart)
                If retvalwv Is Nothing Then
                    Dim uri2 As Uri = Nothing
                    If Uri.TryCreate(urlstart, UriKind.RelativeOrAbsolute, uri2) Then
                        Dim segments() As String = uri2.AbsolutePath.Trim("/"c).Split("/"c)
                        ' Parent paths are tried from deepest up: for path /a/b/c the segments are
                        ' a, b, c and w runs 2, 1, 0, giving /a/b, then /a, then /. The full path
                        ' was already tried in the first stage.
                        For w As Integer = segments.Length - 1 To 0 Step -1
                            Dim ustr As String = ""
                            If w < 1 Then
                                ustr = "/"
                            Else
                                ustr = "/" & String.Join("/", segments, 0, w)
                            End If
                            Dim ustart As String = uri1.Scheme & "://" & uri1.Host
                            ' In this stage a non-default port becomes part of the compared
                            ' prefix, so the same host on another port does not match.
                            If Not uri1.IsDefaultPort Then
                                ustart = ustart & ":" & uri1.Port
                            End If
                            ustart = (ustart & ustr).ToLower
                            ' Unlike the first stage, the stored url is only lowercased here and
                            ' not trimmed of slashes.
                            retvalwv = B4UrlList.Find(Function(a) a.url.ToLower = ustart)
                            If retvalwv IsNot Nothing Then
                                Exit For
                            End If
                        Next
                    End If
                    If retvalwv Is Nothing Then
                        Dim sstart As String = uri1.Scheme & "://" & uri1.Host
                        For Each wvbu As data4url In B4UrlList
                            Dim uri3 As Uri = Nothing
                            ' Stored urls that do not parse are skipped rather than failing the
                            ' search.
                            If Uri.TryCreate(wvbu.url, UriKind.RelativeOrAbsolute, uri3) Then
                                If (uri3.Scheme & "://" & uri3.Host).ToLower = sstart.ToLower Then
                                    retvalwv = wvbu
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("GetWV2BU")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("GetWV2BU")))
                End If
            End If
        End Try
        Return retvalwv
    End Function

    ''' <summary>
    ''' Reports a failed WebView2 initialisation to the error log, including the inner exception
    ''' message when one exists. A successful initialisation is ignored, as is a failure that has no
    ''' exception message.
    ''' </summary>
    Private Sub chromeBrowser_CoreWebView2InitializationCompleted(ByVal sender As Object, ByVal args As CoreWebView2InitializationCompletedEventArgs)
        Try
            If args IsNot Nothing AndAlso args.IsSuccess = False Then
                If Not String.IsNullOrEmpty(args.InitializationException?.Message) Then
                    Dim msg As String = args.InitializationException?.Message
                    Dim imsg As String = ""
                    If Not String.IsNullOrEmpty(args.InitializationException?.InnerException?.Message) Then
                        imsg = args.InitializationException?.InnerException?.Message
                    End If
                    WriteError(String.Format("WebView2 InitializationError IM:{0}, IIM:{1}", msg, imsg))
                End If
            End If
        Catch ex2 As Exception
            If Not String.IsNullOrEmpty(ex2.Message) Then
                If ex2.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex2.Message, If(ex2.InnerException.InnerException IsNot Nothing, ex2.InnerException.InnerException.Message, ex2.InnerException.Message), GetCaller("chromeBrowser_CoreWebView2InitializationCompleted")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex2.Message, GetCaller("chromeBrowser_CoreWebView2InitializationCompleted")))
                End If
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Runs at the start of every navigation in each browser this handler is attached to. It sets
    ''' two wildcard host patterns as extra allowed frame ancestors, so the loaded page may be
    ''' embedded in frames from those hosts even if its own headers would refuse framing. It must be
    ''' set on each navigation, because the setting applies only to the navigation being started.
    ''' </summary>
    Private Sub chromeBrowser_NavigationStarting(ByVal sender As Object, ByVal args As CoreWebView2NavigationStartingEventArgs)
        Try
            args.AdditionalAllowedFrameAncestors = "*.quavilor.cloud *.quavilor.me"

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("chromeBrowser_NavigationStarting")))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("chromeBrowser_NavigationStarting")))
                End If
            End If
        End Try
    End Sub

#End Region
End Class
