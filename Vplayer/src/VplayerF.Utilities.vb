Imports System.Net.Http
Imports System.Threading
Imports System.Net
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Net.NetworkInformation

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes a registry value only when Registry.GetValue returns Nothing for it, meaning the
    ''' value or its key is absent, so this method never overwrites an existing value. valuetype
    ''' chooses how the text is converted, and valuekind, a numeric code given as text, chooses the
    ''' RegistryValueKind.
    ''' </summary>
    Public Sub SetRegKey(keyname As String, valuename As String, value As String, valuetype As String, valuekind As String)
        Try
            If Microsoft.Win32.Registry.GetValue(keyname, valuename, Nothing) Is Nothing Then
                'Key exists does not but value
                Dim value1 As Object = Nothing
                ' Only "boolean" and "integer" convert the text; every other type name,
                ' "listofstring" included, passes it through unchanged. CBool("true") gives True
                ' and CInt("7") gives 7, while text that does not convert throws, so the catch
                ' below logs it and nothing is written.
                Select Case valuetype
                    Case "listofstring"
                        value1 = value
                    Case "string"
                        value1 = value
                    Case "boolean"
                        value1 = CBool(value)
                    Case "integer"
                        value1 = CInt(value)
                    Case Else
                        value1 = value
                End Select
                ' Codes "-1", "0" and any unlisted code leave Unknown, with which
                ' Registry.SetValue picks the kind from the runtime type of value1: DWord for an
                ' Integer, String for a String, and a Boolean stored as the text True or False.
                Dim valuekind1 As RegistryValueKind = RegistryValueKind.Unknown
                Select Case valuekind
                    Case "3"
                        valuekind1 = RegistryValueKind.Binary
                    Case "4"
                        valuekind1 = RegistryValueKind.DWord
                    Case "2"
                        valuekind1 = RegistryValueKind.ExpandString
                    Case "7"
                        valuekind1 = RegistryValueKind.MultiString
                    Case "-1"
                    Case "11"
                        valuekind1 = RegistryValueKind.QWord
                    Case "1"
                        valuekind1 = RegistryValueKind.String
                    Case "0"
                        valuekind1 = RegistryValueKind.Unknown
                    Case Else
                End Select
                Registry.SetValue(keyname, valuename, value1, valuekind1)
            End If
        Catch ex As Exception
            ' An exception with an empty message is not logged. The inner text logged is the
            ' message two levels down when there is one, otherwise the one a single level down.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("SetRegKey")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("SetRegKey")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    Public Sub ClearUpdateErrorFile()
        Try
            ' The two named error files are removed under the outer Try, so a failure here skips
            ' the bulk cleanup below and goes to the outer catch.
            Dim file As String = String.Format("{0}\vw_updateerror.txt", UpdateDir)
            If System.IO.File.Exists(file) Then
                System.IO.File.Delete(file)
            End If
            file = String.Format("{0}\vp_updateerror.txt", UpdateDir)
            If System.IO.File.Exists(file) Then
                System.IO.File.Delete(file)
            End If
            ' The bulk cleanup has its own Try, so its failures are logged with their own message.
            ' One example is UpdateDir not existing, which makes Directory.GetFiles throw.
            Try
                ' GetFiles lists only files lying directly in UpdateDir, so other subfolders stay;
                ' only the bitness subfolder is removed below.
                Dim files As String() = System.IO.Directory.GetFiles(UpdateDir)
                For Each file1 As String In files
                    System.IO.File.Delete(file1)
                Next
                If System.IO.Directory.Exists(System.IO.Path.Combine(UpdateDir, bitness)) Then
                    DeleteDirectoryRecursive(System.IO.Path.Combine(UpdateDir, bitness))
                End If
            Catch ex As Exception
                WriteError($"ClearUpdateErrorFile: Fehler beim Löschen der Update Files. Fehlermeldung: {ex.Message} ")
            End Try
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("ClearUpdateErrorFile")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("ClearUpdateErrorFile")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Appends one record per incoming entry to the day's _T.json file without merging, so the same
    ''' device and item can appear many times. parameter is a JSON array of IRJSON; an empty array
    ''' or JSON null writes nothing, and invalid JSON throws and is logged.
    ''' </summary>
    Public Sub addItemReportT(ByVal parameter As String)
        Try
            Dim ir As List(Of IRJSON) = JsonConvert.DeserializeObject(Of List(Of IRJSON))(parameter)
            If ir IsNot Nothing AndAlso ir.Count > 0 Then
                ' The name uses today's local date, so entries arriving after local midnight start
                ' a new file.
                Dim fileName As String = System.IO.Path.Combine(ItemReportPath, $"{Date.Now.Date.ToString(ItemReportDateFormat)}_T.json")
                Dim liste As New List(Of ItemReportT)
                ' Include writes null fields as explicit nulls, and None puts the whole list on
                ' one line.
                Dim settings As New JsonSerializerSettings
                settings.NullValueHandling = NullValueHandling.Include
                settings.Formatting = Formatting.None
                ' The whole file is read and rewritten on each call, so it grows with every batch
                ' of the day.
                If System.IO.File.Exists(fileName) Then
                    liste = JsonConvert.DeserializeObject(Of List(Of ItemReportT))(System.IO.File.ReadAllText(fileName))
                End If
                For Each ir1 In ir
                    ' A failing entry is skipped silently and the rest of the batch is still
                    ' added.
                    Try
                        Dim ir2 As New ItemReportT
                        ir2.clicktime = ir1.startdate
                        ir2.deviceid = ir1.deviceid
                        ir2.clicks = ir1.tts
                        ir2.itemid = ir1.itemid
                        ir2.itemtitle = ir1.itemtitle
                        liste.Add(ir2)
                    Catch ex As Exception
                    End Try
                Next
                Dim itmRep As String = Newtonsoft.Json.JsonConvert.SerializeObject(liste, settings)
                System.IO.File.WriteAllText(fileName, itmRep)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("addItemReportT")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("addItemReportT")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one running total per device and item in the day's _D.json file. An entry whose
    ''' deviceid and itemid match a stored record adds its tts to that record's dtime; otherwise a
    ''' new record starts with dtime equal to tts.
    ''' </summary>
    Public Sub addItemReportD(ByVal parameter As String)
        Try
            Dim ir As List(Of IRJSON) = JsonConvert.DeserializeObject(Of List(Of IRJSON))(parameter)
            If ir IsNot Nothing AndAlso ir.Count > 0 Then
                Dim fileName As String = System.IO.Path.Combine(ItemReportPath, $"{Date.Now.Date.ToString(ItemReportDateFormat)}_D.json")
                Dim liste As New List(Of ItemReportD)
                Dim settings As New JsonSerializerSettings
                settings.NullValueHandling = NullValueHandling.Include
                settings.Formatting = Formatting.None
                If System.IO.File.Exists(fileName) Then
                    liste = JsonConvert.DeserializeObject(Of List(Of ItemReportD))(System.IO.File.ReadAllText(fileName))
                End If
                For Each ir1 In ir
                    Try
                        ' Find also sees records added earlier in this loop, so entries for the
                        ' same device and item within one batch merge. For example, a stored dtime
                        ' of 30 plus entries with tts 12 and 5 gives 47. The title of the first
                        ' record is kept.
                        Dim vor As ItemReportD = liste.Find(Function(x) x.deviceid = ir1.deviceid AndAlso x.itemid = ir1.itemid)
                        If vor IsNot Nothing Then
                            vor.dtime += ir1.tts
                        Else
                            Dim ir2 As New ItemReportD
                            ir2.day = Date.Now.Date
                            ir2.deviceid = ir1.deviceid
                            ir2.dtime = ir1.tts
                            ir2.itemid = ir1.itemid
                            ir2.itemtitle = ir1.itemtitle
                            liste.Add(ir2)
                        End If
                    Catch ex As Exception
                    End Try
                Next
                Dim itmRep As String = Newtonsoft.Json.JsonConvert.SerializeObject(liste, settings)
                System.IO.File.WriteAllText(fileName, itmRep)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("addItemReportD")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("addItemReportD")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds a new HttpClient on every call and keeps no reference to it, so disposing it is up to
    ''' the caller. Without Player.Proxy the client connects directly. With it, the client goes
    ''' through that proxy, or connects directly when no WebProxy can be built from the proxy text.
    ''' Returns Nothing when anything else throws, for example when Player is Nothing.
    ''' </summary>
    Public Function GetHTTPClient() As HttpClient
        Dim client As HttpClient = Nothing
        Try
            If String.IsNullOrEmpty(Player.Proxy) Then
                'Kein Proxy in den Einstellungen
                client = New HttpClient()
            Else
                'Proxy in den Einstellungen
                Dim proxystring = Player.Proxy
                If Not (proxystring.ToLower.StartsWith("http")) Then
                    proxystring = "http://" & Player.Proxy
                End If
                Dim wp As WebProxy = Nothing
                Try
                    ' WebProxy throws on a string that is not a valid URI. The error is logged and
                    ' wp stays Nothing, which selects the direct client below.
                    wp = New WebProxy(proxystring)
                Catch ex As Exception
                    WriteError($"GetHTTPClient(): Fehler beim Erzeugen des WebProxy {Player.Proxy}. Fehlermeldung: {ex.Message}")
                End Try
                If wp IsNot Nothing Then
                    'WebProxy konnte erzeugt werden
                    Dim proxyHandler = New HttpClientHandler With {
                        .Proxy = wp,
                        .UseProxy = True
                    }
                    client = New HttpClient(proxyHandler)
                Else
                    client = New HttpClient()
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("GetHTTPClient")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("GetHTTPClient")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return client
    End Function

    ''' <summary>
    ''' Builds a cmd START line that runs cosWatcher.exe in the background with eight
    ''' space-separated arguments. Returns an empty string if anything throws.
    ''' </summary>
    Private Function BuildCMDString(ByVal dir As String, players As List(Of player)) As String
        Dim cmd As String = ""
        Try
            Dim param As String()
            ReDim param(7)
            param(0) = "cosPlayer.exe"
            Dim pls As New List(Of String)
            ' Player names are trimmed and joined with commas into one argument.
            For Each pl In players
                pls.Add(pl.name.Trim)
            Next
            param(1) = String.Join(",", pls.ToArray)
            param(2) = "30"
            param(3) = "true"
            param(4) = "preTasks.cmd"
            param(5) = If(CDUrl.ToLower.StartsWith("http"), CDUrl.Replace("https://", ""), CDUrl)
            param(6) = "config.json"
            Dim cdpoUri As Uri = Nothing
            ' Only the host part of cdpoURL is passed; when cdpoURL cannot be parsed, the last
            ' argument is empty.
            If Uri.TryCreate(cdpoURL, UriKind.RelativeOrAbsolute, cdpoUri) Then
                param(7) = cdpoUri.Host
            Else
                param(7) = ""
            End If
            ' The joined arguments appear twice. The quoted copy is the first argument of START,
            ' which START takes as the window title; the unquoted copy follows the program name as
            ' its command line. With players A and B this gives START /b "cosPlayer.exe A,B 30
            ' true preTasks.cmd <cd> config.json <host>" "cosWatcher.exe" cosPlayer.exe A,B 30
            ' true ...
            cmd = String.Format("START /b ""{0}"" ""{1}"" {0}", String.Join(" ", param), "cosWatcher.exe")
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("BuildCMDString")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("BuildCMDString")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return cmd
    End Function

    ''' <summary>
    ''' Collects the IPv4 addresses of Ethernet and Wi-Fi adapters, whatever their operational
    ''' status, and passes them to the page function gotipaddress as one comma-separated string.
    ''' Other adapter types and all IPv6 addresses are skipped. Two addresses give
    ''' gotipaddress('a,b'); none gives gotipaddress('').
    ''' </summary>
    Public Sub GetIpAddress()
        Try
            Dim ipAddress As New List(Of String)
            ' Alle Netzwerkadapter des Systems abrufen
            Dim adapters As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
            ' Durchlaufen aller Netzwerkadapter
            For Each adapter As NetworkInterface In adapters
                ' IP-Adressen über alle Ethernet- und WiFi-Adapter abrufen
                If adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                    For Each ip As UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses
                        If ip.Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                            ipAddress.Add(ip.Address.ToString())
                        End If
                    Next
                End If
            Next
            Dim fstr As String = $"gotipaddress('{String.Join(",", ipAddress.ToArray)}');"
            ExecuteJSinMainUI(chromeBrowser, fstr)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("GetIpAddress")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("GetIpAddress")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the trimmed text has a length divisible by 4 and consists of letters,
    ''' digits, + and /, followed by at most three =. No decoding is attempted. "abcd" passes, "abc"
    ''' fails on length, and an empty string passes. Nothing makes Trim throw, which is logged and
    ''' returns False.
    ''' </summary>
    Private Function IsBase64String(ByVal base64String As String) As Boolean
        Dim result As Boolean = False
        Try
            base64String = base64String.Trim()
            result = (base64String.Length Mod 4 = 0) AndAlso Regex.IsMatch(base64String, "^[a-zA-Z0-9\+/]*={0,3}$", RegexOptions.None)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("IsBase64String")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("IsBase64String")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Starts the control program with cpl as its command line and returns without waiting for it.
    ''' The call is also recorded through WriteError. An empty or Nothing cpl does nothing.
    ''' </summary>
    Public Sub ShowWinCPL(ByVal cpl As String)
        Try
            If Not String.IsNullOrEmpty(cpl) Then
                WriteError($"ShowWinCPL: Das CPL {cpl} wird aufgerufen")
                Dim psi As ProcessStartInfo = New ProcessStartInfo("control", cpl)
                Dim cplProcess As Process = New Process()
                cplProcess.StartInfo = psi
                cplProcess.Start()
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("ShowWinCPL")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("ShowWinCPL")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Starts a program from a parameter of the form path;arguments;ShFS;ShS;mode. When called off
    ''' the UI thread, it runs itself again on the UI thread through Invoke and waits for that call.
    ''' Example: app.exe;-k;true;false;keep starts app.exe -k in a normal window only if no app
    ''' process is running, then minimizes this form.
    ''' </summary>
    Public Sub StartWinApp(ByVal parameter As String)
        Try
            If Me.InvokeRequired Then
                Dim d As New StartWinAppDelegate(AddressOf StartWinApp)
                Me.Invoke(d, New Object() {parameter})
            ElseIf Not String.IsNullOrEmpty(parameter) Then
                '"C:\Pfad\zur\Anwendung.exe"[;"start parameter"[;true/false oder nicht angegeben][;true/false oder nicht angegeben]
                'true/false: wenn false, dann wird das Fenster zum Formular nicht auf percebtArea gezogen
                Dim ShS As Boolean = True
                Dim ShFS As Boolean = True
                Dim mode As String = "restart"
                Dim startparam As String = ""
                ' Split keeps empty fields, so app.exe;;false leaves startparam empty and still
                ' reads ShFS from the third field.
                Dim param As String() = parameter.Split(";")
                If param.Count > 0 AndAlso Not String.IsNullOrEmpty(param(0)) Then
                    Me.SuspendLayout()
                    BrowserP.SuspendLayout()

                    If param.Count > 1 AndAlso Not String.IsNullOrEmpty(param(1)) Then startparam = param(1)
                    ' An empty or unreadable flag keeps its default of True.
                    If param.Count > 2 AndAlso Not Boolean.TryParse(param(2), ShFS) Then ShFS = True
                    If param.Count > 3 AndAlso Not Boolean.TryParse(param(3), ShS) Then ShS = True
                    If param.Count > 4 AndAlso Not String.IsNullOrEmpty(param(4)) Then mode = param(4)
                    ' Running processes are matched by file name without folder or extension, so
                    ' any running process of that name counts, even one started from another
                    ' folder.
                    Dim proc_name As String = System.IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileName(param(0)))
                    Dim procs() As Process = Process.GetProcessesByName(proc_name)
                    If procs.Count > 0 Then
                        For Each proc In procs
                            If mode.ToLower = "restart" Then
                                Killit(proc)
                            End If
                        Next
                    End If
                    ' The mode is compared without regard to case. keep starts the program only
                    ' when none was running, restart always starts it, and any other mode neither
                    ' kills nor starts anything.
                    Dim doit As Boolean = False
                    If mode.ToLower = "keep" AndAlso procs.Count > 0 Then
                        doit = False
                    ElseIf mode.ToLower = "keep" AndAlso procs.Count = 0 Then
                        doit = True
                    ElseIf mode.ToLower = "restart" Then
                        doit = True
                    End If
                    If doit Then
                        Dim p As New Process()
                        ' The runtime quotes the file name itself where it needs quotes.
                        p.StartInfo.FileName = param(0)
                        If Not String.IsNullOrEmpty(startparam) Then
                            p.StartInfo.Arguments = startparam
                        End If
                        ' With UseShellExecute False, the path must name an executable; documents
                        ' or URLs are not opened through their associated program.
                        p.StartInfo.UseShellExecute = False
                        p.StartInfo.RedirectStandardOutput = False
                        p.StartInfo.CreateNoWindow = False
                        If ShS Then
                            p.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
                        Else
                            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                        End If
                        p.Start()
                        If ShS Then
                            ' Waits one second so the new process can create its main window. If
                            ' MainWindowHandle is still zero after that, the extra maximize is
                            ' skipped.
                            Thread.Sleep(1000)
                            Dim hnd = p.MainWindowHandle
                            If Not hnd.Equals(IntPtr.Zero) Then
                                ShowWindowAsync(hnd, SW_SHOWMAXIMIZED)
                            End If
                        End If
                    End If
                    ' ShFS hands the screen to the other program: this form is minimized and
                    ' leaves full-screen mode, and the first cosWatcher process that has not
                    ' exited gets its window minimized.
                    If ShFS Then
                        Me.WindowState = FormWindowState.Minimized
                        IsFSMode = False
                        Dim myProcs As Process() = Process.GetProcessesByName("cosWatcher")
                        If myProcs IsNot Nothing AndAlso myProcs.Count > 0 AndAlso Not myProcs.FirstOrDefault().HasExited Then
                            Dim hnd = myProcs.FirstOrDefault().MainWindowHandle
                            If Not hnd.Equals(IntPtr.Zero) Then
                                ShowWindowAsync(hnd, SW_SHOWMINIMIZED)
                            End If
                        End If
                        ' Programs kept running in keep mode were not started again, so their
                        ' existing windows are brought up here, maximized or normal according to
                        ' ShS. This happens only when ShFS is True.
                        If procs.Count > 0 AndAlso mode.ToLower = "keep" Then
                            If ShS Then
                                For Each proc In procs
                                    ShowWindowAsync(proc.MainWindowHandle, SW_SHOWMAXIMIZED)
                                Next
                            Else
                                For Each proc In procs
                                    ShowWindowAsync(proc.MainWindowHandle, SW_SHOWNORMAL)
                                Next
                            End If
                        End If
                    End If
                    Me.ResumeLayout(True)
                    BrowserP.ResumeLayout(True)
                End If
            End If
        Catch ex As Exception
            ' Layout suspended above is resumed after a failure too.
            Me.ResumeLayout(True)
            BrowserP.ResumeLayout(True)
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("StartWinApp")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("StartWinApp")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

End Class
