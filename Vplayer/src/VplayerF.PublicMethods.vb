' Form methods that other parts of the program call to control the player window, external
' applications, the browser views, serial ports and shutdown. Calls that touch controls are first
' marshalled onto the UI thread through Invoke with a delegate that re-enters the same method.
' Several methods share the same steps: they find the process named cosWatcher and restore or
' minimise its main window, and they run SetCosScreens(False) before a browser reload. Shared
' flags link the calls: forceShutdown, set by the "killme" state, lets AllowShutdown return True
' without a password prompt, and IsFSMode decides whether SetAliveLabel updates anything. Every
' method catches its own exceptions and logs them instead of throwing.
Imports System.ComponentModel
Imports pellaVik
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Ports
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core
Imports System.Drawing
Imports System.Runtime.CompilerServices

Partial Public Class VplayerF
  Inherits System.Windows.Forms.Form

#Region "Public Methods"

  ''' <summary>
  ''' Closes or keeps an external application, then brings the watcher window back and restores the
  ''' player screens. The parameter is "path;mode;show;reload", and only the path is required. For
  ''' example, "C:\apps\foo.exe;keep;true;false" looks up processes named "foo", kills none, skips
  ''' the reload and shows each one minimised. An empty parameter does nothing.
  ''' </summary>
  Public Sub StopWinApp(ByVal parameter As String)
    Try
      If Not String.IsNullOrEmpty(parameter) Then
        If Me.InvokeRequired Then
          ' Re-enters this method on the UI thread, because it changes window state and reloads
          ' the browser.
          Dim d As New StopWinAppDelegate(AddressOf StopWinApp)
          Me.Invoke(d, New Object() {parameter})
        Else
          ' These defaults apply only when the matching field is missing. A field that is present
          ' but does not parse (for example "") makes Boolean.TryParse set the flag to False.
          Dim mode As String = "close"
          Dim bshow As Boolean = True
          Dim breload As Boolean = True
          Dim params As String()
          params = parameter.Split(";")
          ' Split always returns at least one element, so this check really guards against an
          ' empty path such as ";keep".
          If params.Count > 0 AndAlso Not String.IsNullOrEmpty(params(0)) Then
            If params.Count > 1 AndAlso Not String.IsNullOrEmpty(params(1)) Then
              mode = params(1)
            End If
            If params.Count > 2 Then
              Boolean.TryParse(params(2), bshow)
            End If
            If params.Count > 3 Then
              Boolean.TryParse(params(3), breload)
            End If
            ' The process name is the file name without its folder or extension. Mode is compared
            ' case-insensitively, and a mode other than "close" or "keep" neither kills nor shows
            ' anything.
            Dim prcs() As Process = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileName(params(0))))
            If prcs.Count > 0 Then
              For Each p In prcs
                If mode.ToLower = "close" Then
                  Killit(p)
                End If
              Next
            End If
            Dim prcsw() As Process = Process.GetProcessesByName("cosWatcher")
            ' Only the first process with that name is restored, and only when its main window
            ' handle is non-zero.
            If prcsw IsNot Nothing AndAlso prcsw.Count > 0 AndAlso Not prcsw.FirstOrDefault.HasExited Then
              Dim mwh As IntPtr = prcsw.FirstOrDefault.MainWindowHandle
              If Not mwh.Equals(IntPtr.Zero) Then
                ShowWindowAsync(mwh, SW_SHOWNORMAL)
              End If
            End If
            ' Blocks until the screen setup task finishes, so the optional reload below runs after
            ' the layout is restored.
            SetCosScreens(False).GetAwaiter().GetResult()
            If breload Then
              chromeBrowser.Reload()
            End If
            ' In "keep" mode with show enabled, the kept windows are minimised after the player
            ' screens have been reset.
            If prcs.Count > 0 AndAlso mode.ToLower = "keep" Then
              If bshow Then
                For Each p In prcs
                  ShowWindowAsync(p.MainWindowHandle, SW_SHOWMINIMIZED)
                Next
              End If
            End If
          End If
        End If
      End If
    Catch ex As Exception
      ' The shared logging pattern: the message is written with the caller's name, plus the
      ' innermost message from up to two levels of InnerException. Exceptions with an empty
      ' message are not logged, and nothing is rethrown.
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Applies a player window state named in the parameter, case-insensitively: "min", "max",
  ''' "maxf5" or "killme". KillAllChrome4URL runs for any non-empty parameter, even one that matches
  ''' no case.
  ''' </summary>
  Public Sub SetCosPlayerState(ByVal parameter As String)
    Try
      If Me.InvokeRequired Then
        ' Uses StartWinAppDelegate, whose signature also fits this method, to re-enter it on the
        ' UI thread.
        Dim d As New StartWinAppDelegate(AddressOf SetCosPlayerState)
        Me.Invoke(d, New Object() {parameter})
      Else
        If Not String.IsNullOrEmpty(parameter) Then
          KillAllChrome4URL()
          Dim state As String = parameter.ToLower

          Select Case state
            Case "min"
              ' Layout is suspended on the form and BrowserP while the watcher is minimised and
              ' the form is minimised. IsFSMode is cleared so SetAliveLabel resumes updating, then
              ' layout resumes with a forced relayout.
              Me.SuspendLayout()
              BrowserP.SuspendLayout()
              Dim prcs() As Process = Process.GetProcessesByName("cosWatcher")
              If prcs IsNot Nothing AndAlso prcs.Count > 0 AndAlso Not prcs.FirstOrDefault.HasExited Then
                Dim mwh As IntPtr = prcs.FirstOrDefault.MainWindowHandle
                If Not mwh.Equals(IntPtr.Zero) Then
                  ShowWindowAsync(mwh, SW_SHOWMINIMIZED)
                End If
              End If
              Me.WindowState = FormWindowState.Minimized
              IsFSMode = False
              Me.ResumeLayout(True)
              BrowserP.ResumeLayout(True)
            ' Restores the player screens without a reload, then shows the watcher window
            ' normally.
            Case "max"
              SetCosScreens(False).GetAwaiter().GetResult()
              Dim prcs() As Process = Process.GetProcessesByName("cosWatcher")
              If prcs IsNot Nothing AndAlso prcs.Count > 0 AndAlso Not prcs.FirstOrDefault.HasExited Then
                Dim mwh As IntPtr = prcs.FirstOrDefault.MainWindowHandle
                If Not mwh.Equals(IntPtr.Zero) Then
                  ShowWindowAsync(mwh, SW_SHOWNORMAL)
                End If
              End If
            ' Same as "max", but reloads the browser after the screens are restored and before the
            ' watcher window is shown.
            Case "maxf5"
              SetCosScreens(False).GetAwaiter().GetResult()
              chromeBrowser.Reload()
              Dim prcs() As Process = Process.GetProcessesByName("cosWatcher")
              If prcs IsNot Nothing AndAlso prcs.Count > 0 AndAlso Not prcs.FirstOrDefault.HasExited Then
                Dim mwh As IntPtr = prcs.FirstOrDefault.MainWindowHandle
                If Not mwh.Equals(IntPtr.Zero) Then
                  ShowWindowAsync(mwh, SW_SHOWNORMAL)
                End If
              End If
            Case "killme"
              ' Watcher processes are killed only when IsVWatcherAlive returns a non-empty string
              ' other than "false".
              Dim wStr As String = IsVWatcherAlive()
              If Not String.IsNullOrEmpty(wStr) AndAlso wStr <> "false" Then
                Dim prcs() As Process = Process.GetProcessesByName("cosWatcher")
                If prcs IsNot Nothing AndAlso prcs.Count > 0 Then
                  For Each pr In prcs
                    Killit(pr)
                  Next
                End If
              End If
              ' With forceShutdown set, AllowShutdown grants the exit that ExitB_Click requests
              ' without asking for the password.
              forceShutdown = True
              ExitB_Click(Nothing, Nothing)
          End Select

        End If
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Sends one command to the serial ports named in "ports;command;code", where ports are separated
  ''' by commas. For example, "COM1,COM9;ON" with only COM1 in SerCommList writes "ON" with an empty
  ''' code to COM1 only. Unknown port names are skipped silently. Nothing happens when the parameter
  ''' has fewer than two fields or when SerCommList is empty.
  ''' </summary>
  Public Sub WriteSerialCommand(ByVal parameter As String)
    Try
      If Not String.IsNullOrEmpty(parameter) AndAlso SerCommList.Count > 0 Then
        Dim args() As String = parameter.Split(";")
        If args.Length >= 2 Then
          Dim wcList As New List(Of SerComm)
          Dim apList() As String = args(0).Split(",")
          If apList.Length > 0 AndAlso Not String.IsNullOrEmpty(apList(0)) Then
            For Each ap In apList
              ' A port name must equal SerComm.Port exactly to be matched, and a name repeated in
              ' the list is written to twice.
              Dim wc As SerComm = SerCommList.Find(Function(x) x.Port = ap)
              If wc IsNot Nothing Then wcList.Add(wc)
            Next
          End If
          Dim wcode As String = ""
          ' The code field is optional and defaults to an empty string.
          If args.Length > 2 AndAlso Not String.IsNullOrEmpty(args(2)) Then wcode = args(2)
          For Each scomm In wcList
            scomm.WriteLocalCommand(args(1), wcode)
          Next
        End If
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Raises this form to the top of the z-order and then calls SetForegroundWindow on the main
  ''' window of every process named cosPlayer.
  ''' </summary>
  Public Sub MakeCosPlayerTopMost()
    Try
      If Me.InvokeRequired Then
        Dim d As New MakeCosPlayerTopMostDelegate(AddressOf MakeCosPlayerTopMost)
        Me.Invoke(d, New Object() {})
      Else
        Me.TopMost = True
        Me.BringToFront()
        Dim prcs() As Process = Process.GetProcessesByName("cosPlayer")
        If prcs.Count > 0 Then
          For Each p In prcs
            SetForegroundWindow(p.MainWindowHandle)
          Next
        End If
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Raises the given browser view above its sibling controls, switching to the UI thread first
  ''' when needed.
  ''' </summary>
  Public Sub CefBToFront(ByVal cefbrowser As WebView2)
    Try
      If Me.InvokeRequired Then
        Dim d As New CefBToFrontDelegate(AddressOf CefBToFront)
        Me.Invoke(d, New Object() {cefbrowser})
      Else
        cefbrowser.BringToFront()
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Lowers the given browser view below its sibling controls, switching to the UI thread first
  ''' when needed.
  ''' </summary>
  Public Sub CefBToBack(ByVal cefbrowser As WebView2)
    Try
      If Me.InvokeRequired Then
        Dim d As New CefBToBackDelegate(AddressOf CefBToBack)
        Me.Invoke(d, New Object() {cefbrowser})
      Else
        cefbrowser.SendToBack()
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Creates a close button over a popup browser view and adds it to BrowserP. A null browser view
  ''' adds nothing.
  ''' </summary>
  Public Sub ClosePopupAdd(ByVal cefbrowser As WebView2)
    Try
      If Me.InvokeRequired Then
        Dim d As New ClosePopupAddDelegate(AddressOf ClosePopupAdd)
        Me.Invoke(d, New Object() {cefbrowser})
      Else
        If cefbrowser IsNot Nothing Then
          Dim CloseButton As New Button With {
            .BackColor = System.Drawing.Color.White
          }
          Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VplayerF))
          CloseButton.BackgroundImage = CType(resources.GetObject("ClosePopupB.BackgroundImage"), Image)
          CloseButton.BackgroundImageLayout = ImageLayout.Zoom
          CloseButton.Margin = New Padding(10)
          ' The button name is the browser's absolute URL without a trailing slash.
          ' ClosePopupRemove finds buttons by this name, so its url argument must have the same
          ' form.
          CloseButton.Name = cefbrowser.Source.AbsoluteUri.TrimEnd("/"c)
          CloseButton.Size = New Size(150, 150)
          CloseButton.TabIndex = 0
          CloseButton.UseVisualStyleBackColor = False
          ' The button stays hidden until it has been placed and added to BrowserP, then it is
          ' shown and raised above the browser view.
          CloseButton.Visible = False
          CloseButton.Tag = cefbrowser.Tag
          CloseButton.FlatAppearance.BorderSize = 0
          CloseButton.FlatStyle = FlatStyle.Flat
          AddHandler CloseButton.Click, AddressOf CPB_Click
          ' Default placement is 150 pixels left of the browser width, at the browser top. It
          ' applies when there is no configuration or when the position value matches no case.
          Dim buttonPoint As New Point With {
            .X = cefbrowser.Width - 150,
            .Y = cefbrowser.Top
          }

          ' Configured size and corner override the defaults. Worked example: a browser at Left
          ' 100, Top 50, Width 800, Height 600 with a 150x150 button gives (750,50) for "topright"
          ' and (750,500) for "bottomright". "free" takes absolute coordinates from the
          ' configuration.
          If HasClosePopup Then
            ' A configuration error is logged here and does not stop the method, so the button is
            ' still added using whatever values were set before the error.
            Try
              CloseButton.Width = ClosePopupConfig.width
              CloseButton.Height = ClosePopupConfig.height
              Select Case ClosePopupConfig.position.ToLower
                Case "topleft"
                  buttonPoint.X = cefbrowser.Left
                  buttonPoint.Y = cefbrowser.Top
                Case "topright"
                  buttonPoint.X = cefbrowser.Width + cefbrowser.Left - CloseButton.Width
                  buttonPoint.Y = cefbrowser.Top
                Case "bottomleft"
                  buttonPoint.X = cefbrowser.Left
                  buttonPoint.Y = cefbrowser.Height + cefbrowser.Top - CloseButton.Height
                Case "bottomright"
                  buttonPoint.X = cefbrowser.Width + cefbrowser.Left - CloseButton.Width
                  buttonPoint.Y = cefbrowser.Height + cefbrowser.Top - CloseButton.Height
                Case "free"
                  buttonPoint.X = ClosePopupConfig.left
                  buttonPoint.Y = ClosePopupConfig.top
              End Select
              If Not String.IsNullOrEmpty(ClosePopupConfig.backgroundcolor) Then
                ' The background colour takes an HTML colour string, for example "#FF0000".
                CloseButton.BackColor = ColorTranslator.FromHtml(ClosePopupConfig.backgroundcolor)
              End If
            Catch ex As Exception
              If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                  WriteError(String.Format("{2}: ClosePopupConfig Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                  WriteError(String.Format("{1}: ClosePopupConfig Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
              End If
            End Try
          End If
          CloseButton.Location = buttonPoint
          ' Called directly, because this branch already runs on the UI thread, so
          ' MakeCosPlayerTopMost does no Invoke.
          MakeCosPlayerTopMost()
          BrowserP.Controls.Add(CloseButton)
          DebugWrite(GetCaller, String.Format("ClosePopupButton added id: {0}, Anzahl BrowserP Controls: {1}", CloseButton.Name, BrowserP.Controls.Count.ToString))
          CloseButton.Visible = True
          CloseButton.BringToFront()
        End If
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Removes every close button whose name matches the URL, searching BrowserP and its child
  ''' controls. The click handler is detached before disposal, and each button's background image is
  ''' disposed as well.
  ''' </summary>
  Public Sub ClosePopupRemove(ByVal url As String)
    Try
      If Me.InvokeRequired Then
        Dim d As New ClosePopupRemoveDelegate(AddressOf ClosePopupRemove)
        Me.Invoke(d, New Object() {url})
      Else
        Dim ctr() As Control = BrowserP.Controls.Find(url, True)
        If ctr IsNot Nothing AndAlso ctr.Count > 0 Then
          For Each ct In ctr
            If ct IsNot Nothing Then
              RemoveHandler ct.Click, AddressOf CPB_Click
              BrowserP.Controls.Remove(ct)
              DebugWrite(GetCaller, String.Format("ClosePopupButton removed id: {0}, Anzahl BrowserP Controls: {1}", ct.Tag, BrowserP.Controls.Count.ToString))
              ct.BackgroundImage?.Dispose()
              ct.Dispose()
              ct = Nothing
            End If
          Next
        End If
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Decides whether the application may exit. Once isShutdown is set, later calls return True
  ''' without prompting. If an exception is thrown before a grant, the result stays False.
  ''' </summary>
  Public Function AllowShutdown() As Boolean
    AllowShutdown = False
    Try
      If Not isShutdown Then
        If forceShutdown Then
          AllowShutdown = True
          isShutdown = True
        Else
          ' The password is the whole content of password.txt in ExeDir. A missing or empty file
          ' allows shutdown without a prompt.
          Dim pw As String = ""
          Dim pwFile As String = Path.Combine(ExeDir, "password.txt")
          If File.Exists(pwFile) Then
            pw = File.ReadAllText(pwFile)
          End If
          ' The cursor is switched for the dialog and restored afterwards. Cancelling the dialog,
          ' entering an empty password or entering a wrong one denies the exit, and only an exact,
          ' case-sensitive match grants it.
          If Not String.IsNullOrEmpty(pw) Then
            ChangeCursor(False)
            Dim confirm As New PasswordForm("Bitte Passwort eingeben:")
            If confirm.ShowDialog() = DialogResult.OK Then
              Dim userpw As String = confirm.Password
              If Not String.IsNullOrEmpty(userpw) Then
                If userpw <> pw Then
                  AllowShutdown = False
                  isShutdown = False
                  confirm.CloseForm()
                Else
                  AllowShutdown = True
                  isShutdown = True
                  confirm.CloseForm()
                End If
              Else
                AllowShutdown = False
                isShutdown = False
                confirm.CloseForm()
              End If
            Else
              AllowShutdown = False
              isShutdown = False
              confirm.CloseForm()
            End If
            ChangeCursor(True)
          Else
            AllowShutdown = True
          End If
        End If
      Else
        AllowShutdown = True
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Function

  ''' <summary>
  ''' Sets the per-user policy value DisableTaskMgr to DWORD 1. CreateSubKey opens the key, or
  ''' creates it if it does not exist yet.
  ''' </summary>
  Public Sub DisableTaskManager()
    Try
      Dim pKey As Microsoft.Win32.RegistryKey
      pKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\System")
      pKey.SetValue("DisableTaskMgr", 1, RegistryValueKind.DWord)
      pKey.Close()
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub


  ''' <summary>
  ''' Deletes the DisableTaskMgr value. The False argument means a missing value is ignored instead
  ''' of raising an exception.
  ''' </summary>
  Public Sub EnableTaskManager()
    Try
      Dim pkey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\System")
      pkey.DeleteValue("DisableTaskMgr", False)
      pkey.Close()
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Updates the status label with a process count and uses its colour as a heartbeat. The label is
  ''' not touched at all while IsFSMode is set.
  ''' </summary>
  Public Sub SetAliveLabel(ByVal ppc As Int32)
    Try
      If Not IsFSMode Then
        If AliveL.InvokeRequired Then
          Dim d As New SetAliveLabelDelegate(AddressOf SetAliveLabel)
          AliveL.Invoke(d, New Object() {ppc})
        Else
          ' In alive mode, a positive count turns the label yellow. A count of zero or less
          ' toggles it between green and light green on each call, so steady calls make it blink.
          ' Outside alive mode the label turns red and its text is left unchanged.
          If IsAliveMode Then
            If ppc > 0 Then
              AliveL.BackColor = Color.Yellow
            Else
              If AliveL.BackColor = Color.Green Then
                AliveL.BackColor = Color.LightGreen
              Else
                AliveL.BackColor = Color.Green
              End If
            End If
            AliveL.Text = ppc.ToString
          Else
            AliveL.BackColor = Color.Red
          End If
        End If
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If Not ex.InnerException Is Nothing Then
          WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
        Else
          WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
        End If
      End If
    End Try
  End Sub


#End Region

End Class
