' Creates WebView2 browser controls, configured from the player's parameter list Player.clas, and
' places them as positioned overlays inside BrowserP when JSON requests arrive. StartChrome4URL
' moves each request onto the UI thread and deserializes it into a data4url. A request with a new
' id gets a browser from MakeWV2Browser. A request with a known id only changes which existing
' browsers are visible. MakeWV2Browser reads Player.clas twice: the first pass sets environment
' options and extra browser arguments before the environment exists, and the second sets
' per-control settings once CoreWebView2 is ready. B4UrlList is the shared registry, searched by
' id, url and MainBID, and it also holds each opener's PopUpstack.
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits Form

    ''' <summary>
    ''' Returns the control even when setup throws, because the Catch only logs. If the failure
    ''' happens before EnsureCoreWebView2Async completes, callers get a control whose CoreWebView2
    ''' is Nothing.
    ''' </summary>
    Public Async Function MakeWV2Browser() As Task(Of Microsoft.Web.WebView2.WinForms.WebView2)
        Dim w As New Microsoft.Web.WebView2.WinForms.WebView2
        Try
            ' Starts from default environment options. The first loop below overrides single
            ' sign-on, exclusive user data folder access and extensions, and fills
            ' AdditionalBrowserArguments.
            Dim options = New CoreWebView2EnvironmentOptions(Nothing, Nothing, Nothing, False, Nothing) With {
                .IsCustomCrashReportingEnabled = True}

            ' Collects every parameter that is neither a "--cos-" option nor one of the two
            ' excluded switches, each as a "--name=value" string.
            Dim lsp As New List(Of String)
            For Each clapara In Player.clas
                ' Normalizes names so both loops can match them case-insensitively with a "--"
                ' prefix. For example, "Lang" becomes "--Lang" and is then compared as "--lang".
                If Not clapara.parameter.ToLower.StartsWith("--") Then
                    clapara.parameter = $"--{clapara.parameter}"
                End If

                ' Names starting with "--cos-" are never passed to the browser process. Any that
                ' this Select does not list are ignored in this pass, and they may still be
                ' handled by the second loop.
                If clapara.parameter.ToLower.StartsWith("--cos-") Then
                    Select Case clapara.parameter.ToLower
                        Case "--cos-allowsinglesignonusingosprimaryaccount"
                            ' Options that default to off are enabled only by the exact value "1".
                            ' An empty value, "true" or "yes" all leave them False.
                            Dim bv As Boolean = False
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "1" Then bv = True
                            End If
                            options.AllowSingleSignOnUsingOSPrimaryAccount = bv
                        Case "--cos-exclusiveuserdatafolderaccess"
                            Dim bv As Boolean = False
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "1" Then bv = True
                            End If
                            options.ExclusiveUserDataFolderAccess = bv
                        Case "--cos-arebrowserextensionsenabled"
                            ' Options that default to on are disabled only by the exact value "0".
                            ' Every other value, including empty, keeps them True.
                            Dim bv As Boolean = True
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "0" Then bv = False
                            End If
                            options.AreBrowserExtensionsEnabled = bv
                    End Select
                ElseIf clapara.parameter.ToLower = "--disable-pinch" Then
                    Continue For
                ElseIf clapara.parameter.ToLower = "--disable-web-security" Then
                    Continue For
                Else
                    ' Example: parameter "--lang" with value "de" gives "--lang=de". An empty
                    ' value still produces "--lang=" with a trailing equals sign.
                    Dim dx As String = $"{clapara.parameter}={clapara.value}"
                    lsp.Add(dx)
                End If
            Next

            ' The list is joined with single spaces, e.g. "--a=1 --b=2". When the list is empty,
            ' AdditionalBrowserArguments keeps its default.
            If lsp.Count > 0 Then
                Dim dx As String = String.Join(" ", lsp.ToArray)
                options.AdditionalBrowserArguments = dx
            End If
            ' The options must be complete before this call, since they are fixed when the
            ' environment is created. Passing Nothing for the browser folder and the user data
            ' folder lets WebView2 use its defaults.
            Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, Nothing, options)


            ' NavigationStarting belongs to the WinForms control itself, so it can be attached
            ' before CoreWebView2 exists.
            AddHandler w.NavigationStarting, AddressOf chromeBrowser_NavigationStarting

            ' CoreWebView2 stays Nothing until this Await completes, so FrameCreated and Settings
            ' can only be reached after it.
            Await w.EnsureCoreWebView2Async(env)

            AddHandler w.CoreWebView2.FrameCreated, AddressOf chromeBrowser_FrameCreated
            Dim settings = w.CoreWebView2.Settings
            Dim bval As Boolean

            ' Sets the baseline before the loop, so a "--cos-aredefaultscriptdialogsenabled" value
            ' of "0" can still turn dialogs off afterwards.
            settings.IsScriptEnabled = True
            settings.IsWebMessageEnabled = True
            settings.AreDefaultScriptDialogsEnabled = True
            Dim bv2 As Boolean = True
            settings.AreHostObjectsAllowed = bv2
            ' Second pass over the same parameters, now applying settings that exist only on an
            ' initialized CoreWebView2.
            For Each clapara In Player.clas
                If Not clapara.parameter.ToLower.StartsWith("--") Then
                    clapara.parameter = $"--{clapara.parameter}"
                End If

                If clapara.parameter.ToLower.StartsWith("--cos-") Then
                    Select Case clapara.parameter.ToLower
                        Case "--cos-arebrowseracceleratorkeysenabled"
                            bval = True
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "0" Then bval = False
                            End If
                            w.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = bval

                        ' Two presets are accepted. "all" hides every listed toolbar item. "save"
                        ' hides save, print, save-as, page selector, search and full screen, which
                        ' leaves zoom, rotate, fit, layout, bookmarks and more-settings visible.
                        ' Any other value leaves the toolbar unchanged.
                        Case "--cos-hiddenpdftoolbaritems"
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "all" Then
                                    w.CoreWebView2.Settings.HiddenPdfToolbarItems =
                                        CoreWebView2PdfToolbarItems.Save Or CoreWebView2PdfToolbarItems.Print Or CoreWebView2PdfToolbarItems.SaveAs Or CoreWebView2PdfToolbarItems.ZoomIn Or CoreWebView2PdfToolbarItems.ZoomOut Or CoreWebView2PdfToolbarItems.Rotate Or CoreWebView2PdfToolbarItems.FitPage Or CoreWebView2PdfToolbarItems.PageLayout Or CoreWebView2PdfToolbarItems.Bookmarks Or CoreWebView2PdfToolbarItems.PageSelector Or CoreWebView2PdfToolbarItems.Search Or CoreWebView2PdfToolbarItems.FullScreen Or CoreWebView2PdfToolbarItems.MoreSettings
                                ElseIf clapara.value = "save" Then
                                    w.CoreWebView2.Settings.HiddenPdfToolbarItems = CoreWebView2PdfToolbarItems.Save Or CoreWebView2PdfToolbarItems.Print Or CoreWebView2PdfToolbarItems.SaveAs Or CoreWebView2PdfToolbarItems.PageSelector Or CoreWebView2PdfToolbarItems.Search Or CoreWebView2PdfToolbarItems.FullScreen
                                End If
                            End If
                        Case "--cos-ispasswordautosaveenabled"
                            Dim bv As Boolean = False
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "1" Then bv = True
                            End If
                            w.CoreWebView2.Settings.IsPasswordAutosaveEnabled = bv
                        Case "--cos-isgeneralautofillenabled"
                            bval = True
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "0" Then bval = False
                            End If
                            w.CoreWebView2.Settings.IsGeneralAutofillEnabled = bval
                        Case "--cos-isstatusbarenabled"
                            Dim bv As Boolean = True
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "0" Then bv = False
                            End If
                            w.CoreWebView2.Settings.IsStatusBarEnabled = bv
                        Case "--cos-isswipenavigationenabled"
                            Dim bv As Boolean = True
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "0" Then bv = False
                            End If
                            w.CoreWebView2.Settings.IsSwipeNavigationEnabled = bv
                        Case "--cos-aredefaultscriptdialogsenabled"
                            Dim bv As Boolean = True
                            If Not String.IsNullOrEmpty(clapara.value) Then
                                If clapara.value = "0" Then bv = False
                            End If
                            w.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = bv
                    End Select
                ElseIf clapara.parameter.ToLower = "--disable-pinch" Then
                    ' Only the value "1" has an effect here, and it turns off both the zoom
                    ' control and pinch zoom together.
                    If Not String.IsNullOrEmpty(clapara.value) Then
                        If clapara.value = "1" Then
                            Dim wset = w.CoreWebView2.Settings
                            wset.IsZoomControlEnabled = False
                            wset.IsPinchZoomEnabled = False
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Logs the outer message together with the deepest of at most two inner exception
            ' levels. An exception with an empty message is not logged at all.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return w
    End Function
    ''' <summary>
    ''' Takes a JSON-serialized data4url. When called from a worker thread, it re-enters itself on
    ''' the UI thread through Invoke. Because this is an Async Sub, Invoke returns at the first
    ''' Await of the re-entered call, not when the browser is ready.
    ''' </summary>
    Public Async Sub StartChrome4URL(ByVal parameter As String)
        Try
            If Not String.IsNullOrEmpty(parameter) Then
                If Me.InvokeRequired Then
                    Dim x As New StartChrome4URLDelegate(AddressOf StartChrome4URL)
                    Me.Invoke(x, New Object() {parameter})
                Else
                    Dim b4u As data4url = Nothing
                    Try
                        ' On a deserialize failure the error is logged and b4u stays Nothing, so
                        ' the check below skips the request without any further message.
                        b4u = JsonConvert.DeserializeObject(Of data4url)(parameter)
                    Catch ex As Exception
                        WriteError($"parameter deserialize: {GetCaller()}: Fehlermeldung: {ex.Message}")
                    End Try
                    ' A request needs both an id and a url. Without either one, nothing is created
                    ' and nothing is logged.
                    If b4u IsNot Nothing AndAlso Not String.IsNullOrEmpty(b4u.id) AndAlso Not String.IsNullOrEmpty(b4u.url) Then
                        ' Entries are keyed by id. When the id is already registered, the Else
                        ' branch runs and no new browser is created.
                        Dim sd As data4url = B4UrlList.Find(Function(x) x.id = b4u.id)

                        If sd Is Nothing Then
                            Dim rep1, rep2, rep3, repwidth As Integer
                            ' x, y, width and height are percentages of the display size. Example:
                            ' DisplaysHeight 1080 and y 15 give Top 162; DisplaysWidth 1920 and
                            ' width 50 give Width 960. The Double quotient is rounded into the
                            ' Integer.
                            rep1 = DisplaysHeight * b4u.y / 100
                            rep2 = DisplaysWidth * b4u.x / 100
                            repwidth = DisplaysWidth * b4u.width / 100
                            rep3 = DisplaysHeight * b4u.height / 100
                            ' A fresh record is built, and its MainBID is the request id, which
                            ' later popups reference through their popid.
                            Dim r As New data4url
                            r.id = b4u.id
                            r.url = b4u.url
                            r.x = b4u.x
                            r.y = b4u.y
                            r.width = b4u.width
                            r.height = b4u.height
                            r.macrotext = b4u.macrotext
                            r.MainBID = b4u.id
                            r.popid = b4u.popid
                            ' isPopup is copied only when True; otherwise r keeps its default.
                            If b4u.isPopup Then
                                r.isPopup = b4u.isPopup
                            End If

                            If Not String.IsNullOrEmpty(b4u.sourceurl) Then
                                r.sourceurl = b4u.sourceurl
                            End If
                            If Not String.IsNullOrEmpty(b4u.callingurl) Then
                                r.callingurl = b4u.callingurl
                            End If

                            Try
                                ' Flags are found by case-insensitive substring matching, so check
                                ' order matters. "notusepopup" also contains "usepopup", and so it
                                ' first sets True and then False. "usekeyboardinterval" also
                                ' contains "usekeyboard", which sets usekeyboard True as well.
                                If Not String.IsNullOrEmpty(b4u.macrotext) Then

                                    If b4u.macrotext.ToLower.Contains("closepopup") Then
                                        r.closepopup = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("restartonce") Then
                                        r.restartonce = True
                                        r.isRestartet = False
                                    End If
                                    If b4u.macrotext.ToLower.Contains("closeurl") Then
                                        r.closeurl = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("hideshowwindow") Then
                                        r.hideshowwindow = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("leaveallpopup") Then
                                        r.leaveallpopup = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("usepopup") Then
                                        r.usepopup = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("notusepopup") Then
                                        r.usepopup = False
                                    End If
                                    If b4u.macrotext.ToLower.Contains("usekeyboard") Then
                                        r.usekeyboard = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("notusekeyboard") Then
                                        r.usekeyboard = False
                                    End If
                                    If b4u.macrotext.ToLower.Contains("usekeyboardinterval") Then
                                        r.usekeyboardinterval = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("usecloseiconwithback") Then
                                        r.usecloseiconwithback = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("usecloseiconwithoutback") Then
                                        r.usecloseiconwithoutback = True
                                    End If
                                    If b4u.macrotext.ToLower.Contains("allowmultipleframeload") Then r.allowmultipleframeload = True
                                End If
                            Catch ex As Exception
                                If Not String.IsNullOrEmpty(ex.Message) Then
                                    If ex.InnerException IsNot Nothing Then
                                        WriteError($"MenuHandler: {GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                                    Else
                                        WriteError($"MenuHandler: {GetCaller()}: Fehlermeldung: {ex.Message}")
                                    End If
                                End If
                            End Try

                            ' New Uri throws on a string that is not an absolute URI, and the outer
                            ' Catch logs it before anything is created or registered.
                            Dim ab As New Uri(b4u.url)
                            ' If the browser's initialization failed, the CoreWebView2 access in
                            ' the handler setup below throws. The outer Catch then logs it before
                            ' the entry is added to B4UrlList or the panel.
                            Dim wvb = Await MakeWV2Browser()
                            ' Another request with this id may have registered its browser while
                            ' this one was being created; the id keeps that one.
                            If B4UrlList.Exists(Function(x) x.id = b4u.id) Then
                                wvb.Dispose()
                                Exit Sub
                            End If
                            ' With Dock None, the pixel values computed above place the control
                            ' relative to BrowserP, the panel it is added to below.
                            With wvb
                                .Dock = DockStyle.None
                                ' A popup's Tag is its opener's MainBID, which its close button reads.
                                .Tag = If(r.isPopup, r.popid, b4u.id)
                                .Top = rep1
                                .Left = rep2
                                .Width = repwidth
                                .Height = rep3
                                ' The browser's default background uses the panel's back color.
                                .DefaultBackgroundColor = BrowserP.BackColor

                                AddHandler .CoreWebView2.NewWindowRequested, AddressOf b4u_NewWindowsRequested
                                AddHandler .NavigationCompleted, AddressOf b4u_NavigationCompleted
                                AddHandler .KeyDown, AddressOf chromeBrowser_KeyDown
                                AddHandler .WebMessageReceived, AddressOf allCB_WebMessageReceived

                                ' ispop stays False unless the request is a popup and also carries
                                ' a sourceurl; a popup without a sourceurl is not added to any
                                ' opener's stack.
                                Dim ispop As Boolean = False
                                ' For a popup, popid is the MainBID of the opener entry. The
                                ' popup's url (its MainBID) is pushed to the front of the opener's
                                ' PopUpstack, so the newest comes first.
                                If Not String.IsNullOrEmpty(r.sourceurl) AndAlso r.isPopup Then
                                    ispop = True
                                    Dim bold As data4url = B4UrlList.Find(Function(x) x.MainBID = r.popid)
                                    If bold IsNot Nothing Then
                                        bold.PopUpstack.Insert(0, r.url)
                                    End If
                                End If

                                DebugWrite(GetCaller, $"new Instance url: {r.url}, usepopup: {r.usepopup.ToString}, closepopup: {r.closepopup.ToString}, restartonce: {r.restartonce.ToString}, closeurl: {r.closeurl.ToString}, hideshowwindow: {r.hideshowwindow.ToString}, isPopup: {r.isPopup.ToString}, Popup2Front: {ispop.ToString}, leaveallpopup: {r.leaveallpopup.ToString}, usecloseiconwithback: {r.usecloseiconwithback.ToString}, usecloseiconwithoutback: {r.usecloseiconwithoutback.ToString}")

                                ' The entry is registered before the control joins the panel, so
                                ' later id lookups, including the duplicate check above, find it.
                                r.b4url = wvb
                                B4UrlList.Add(r)
                                ' Layout is suspended while the control is added, ordered and
                                ' given its source. ResumeLayout(True) then performs the pending
                                ' layout in one go.
                                BrowserP.SuspendLayout()
                                BrowserP.Controls.Add(r.b4url)
                                ' Entries flagged hideshowwindow are passed to CefBToBack; all
                                ' others go to CefBToFront.
                                If r.hideshowwindow Then
                                    DebugWrite(GetCaller, $"BringToBack url: {r.url}")
                                    CefBToBack(wvb)
                                Else
                                    DebugWrite(GetCaller, $"BringToFront url: {r.url}")
                                    CefBToFront(wvb)
                                End If
                                ' Setting Source starts the navigation, using the Uri already
                                ' validated before the browser was created.
                                wvb.Source = ab
                                ' A close icon is attached for real popups or when either
                                ' close-icon flag is set. Otherwise ClosePopupRemove receives the
                                ' request url.
                                If ispop OrElse r.usecloseiconwithback OrElse r.usecloseiconwithoutback Then
                                    ClosePopupAdd(wvb)
                                Else
                                    ClosePopupRemove(b4u.url)
                                End If
                                BrowserP.ResumeLayout(True)
                            End With
                        Else
                            ' Known id: every browser whose url equals the request url is hidden,
                            ' and then the entry found by id is shown. Position, size and url of
                            ' that entry are not updated, and browsers with other urls keep their
                            ' visibility.
                            Dim bold As List(Of data4url) = B4UrlList.FindAll(Function(x) x.url = b4u.url)
                            If bold?.Count > 0 Then
                                For Each a In bold
                                    a.b4url.Visible = False
                                Next
                            End If
                            ' Because sd was matched by id, it may be among the browsers just
                            ' hidden; this line makes it visible again either way.
                            sd.b4url.Visible = True
                            DebugWrite(GetCaller, $"Browser set visible url: {sd.url}")
                        End If
                    End If
                End If
            Else
                ' An empty parameter is logged and nothing else happens.
                WriteError($"{GetCaller}: parameter is null or empty")
            End If
        Catch ex As Exception
            ' An Async Sub has no Task to carry exceptions, so this Catch is where failures from
            ' every step end up, including those raised after the Await.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

End Class
