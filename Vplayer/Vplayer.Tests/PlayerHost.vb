<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the real VplayerF in the test process: created and shown on an STA thread with its own
''' message loop, installed in the test's output folder (the exe folder, its parent holding
''' player0\ and update\), against a cdserver stand-in started for the run.
''' </summary>
Public NotInheritable Class PlayerHost
    Implements IDisposable

    Public Shared ReadOnly ExeDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly ConfigFile As String = Path.Combine(ExeDir, "config.json")
    Public Shared ReadOnly ItemReportPath As String = Path.Combine(Directory.GetParent(ExeDir.TrimEnd(Path.DirectorySeparatorChar)).FullName, "player0", "ItemReport")
    Public ReadOnly Server As New CdServer()
    Public Form As Vplayer.VplayerF
    ''' <summary>One UI thread with its message loop serves every test, as Mono's WinForms keeps to one.</summary>
    Private Shared ReadOnly Marshaller As Control = StartUiThread()

    Private Shared Function StartUiThread() As Control
        Dim created As New ManualResetEventSlim()
        Dim c As Control = Nothing
        Dim ui As New Thread(Sub()
                                 c = New Control()
                                 c.CreateControl()
                                 created.Set()
                                 Application.Run()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        created.Wait()
        Return c
    End Function

    ''' <summary>A config.json for player0 whose loadurl carries deviceid dev1 and whose requests go to the stand-in.</summary>
    Public Function Config(Optional playerSettings As String = "") As String
        Return "{""version"":1,""players"":[{""name"":""player0"",""loadurl"":""http://demo.signage.test/mis.html?deviceid=dev1"",""display"":""group0""," &
               $"""Proxy"":""127.0.0.1:{Server.Port}"",""ActionServer"":""127.0.0.1:{Server.Port}""{playerSettings}}}],""displays"":[{{""name"":""group0""}}]}}"
    End Function

    ''' <summary>Starts the player; config Nothing starts it without config.json, playerSettings are added to the player's entry.</summary>
    Public Sub New(Optional playerSettings As String = "", Optional withConfig As Boolean = True, Optional prepare As Action(Of PlayerHost) = Nothing)
        For Each leftover In Directory.GetFiles(ExeDir, "*.json*").Concat(Directory.GetFiles(ExeDir, "*.txt")).Concat(Directory.GetFiles(ExeDir, "*.cmd"))
            File.Delete(leftover)
        Next
        Dim parent As String = Directory.GetParent(ExeDir.TrimEnd(Path.DirectorySeparatorChar)).FullName
        For Each folder In {"player0", "update"}
            If Directory.Exists(Path.Combine(parent, folder)) Then Directory.Delete(Path.Combine(parent, folder), True)
        Next
        Directory.CreateDirectory(ItemReportPath)
        Directory.SetCurrentDirectory(ExeDir)
        If withConfig Then File.WriteAllText(ConfigFile, Config(playerSettings))
        prepare?.Invoke(Me)
        Marshaller.Invoke(Sub()
                              Form = New Vplayer.VplayerF()
                              Form.PlayerName = "player0"
                              Form.ConfigFile = ConfigFile
                              Form.cdpoURL = $"http://127.0.0.1:{Server.Port}/initdevice.html"
                              Form.ItemReportPath = ItemReportPath
                              Form.Show()
                          End Sub)
        WaitFor(Function() Form.CEFSharpInitialized, "the first navigation")
    End Sub

    Public Shared Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 30)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Assert.Fail("timed out waiting for " & what)
            Thread.Sleep(100)
        Loop
    End Sub

    Public Function UI(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub UI(a As Action)
        Form.Invoke(a)
    End Sub

    Private Function KeyDown(key As Keys) As Action
        Return Sub() GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form.chromeBrowser, {New KeyEventArgs(key)})
    End Function

    ''' <summary>A key pressed in the browser, where the player listens for its keys.</summary>
    Public Sub Press(key As Keys)
        UI(KeyDown(key))
    End Sub

    ''' <summary>Presses key without waiting for it and hands back the modal dialog it opens.</summary>
    Public Function PressForDialog(key As Keys) As Form
        Marshaller.BeginInvoke(KeyDown(key))
        Dim dialog As Form = Nothing
        WaitFor(Function()
                    dialog = CType(Marshaller.Invoke(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot Form AndAlso f.Visible)), Form)
                    Return dialog IsNot Nothing
                End Function, "a dialog")
        Return dialog
    End Function

    ''' <summary>The message of a MessageBox (Mono draws it from a field).</summary>
    Public Shared Function MessageText(dialog As Form) As String
        Return CStr(dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog))
    End Function

    Public Shared Sub CloseDialog(dialog As Form, Optional result As DialogResult = DialogResult.OK)
        Marshaller.Invoke(Sub() dialog.DialogResult = result)
    End Sub

    ''' <summary>The object the player registered for page scripts under name.</summary>
    Public Function HostObject(name As String) As Object
        Dim objects = GetType(Microsoft.Web.WebView2.Core.CoreWebView2).GetField("HostObjects", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form.chromeBrowser.CoreWebView2)
        Return CType(objects, Dictionary(Of String, Object))(name)
    End Function

    ''' <summary>The scripts the player has sent so far to its main page, or to the given CoreWebView2 (or frame).</summary>
    Public Function PageScripts(Optional page As Object = Nothing) As String()
        page = If(page, Form.chromeBrowser)
        Dim scripts = CType(page.GetType().GetField("Scripts", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(page), List(Of String))
        SyncLock scripts
            Return scripts.ToArray()
        End SyncLock
    End Function

    Public Function ErrorLog() As String
        Dim logFile As String = Path.Combine(Form.Player.MISErrorPath, Date.Today.ToString("yyyy-MM-dd") & ".txt")
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            UI(Sub()
                   Form.forceShutdown = True
                   Form.Close()
               End Sub)
            WaitFor(Function() Form.IsDisposed, "the player to close")
        Catch
        End Try
        Server.Dispose()
    End Sub
End Class

''' <summary>The cdserver stand-in on a free port of 127.0.0.1 with a fresh data folder.</summary>
Public NotInheritable Class CdServer
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "cd_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Process As Process

    Public Sub New()
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Directory.CreateDirectory(DataDir)
        Process = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(PlayerHost.ExeDir, "cdserver.exe")}"" {Port} ""{DataDir}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        PlayerHost.WaitFor(Function() Process.StandardOutput.ReadLine().StartsWith("cdserver: port"), "cdserver")
    End Sub

    Public Function Data(ParamArray parts As String()) As String
        Dim file As String = Path.Combine(DataDir, Path.Combine(parts))
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    Public Sub Put(content As String, ParamArray parts As String())
        Dim file As String = Path.Combine(DataDir, Path.Combine(parts))
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, content)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Process.Kill()
        Catch
        End Try
        Try
            Directory.Delete(DataDir, True)
        Catch
        End Try
    End Sub
End Class
