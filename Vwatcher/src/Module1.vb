Imports System.IO
Imports System.Net.Http

Partial Module Module1
    'Program Versionen:
    'Regex Strip Comment: ^[\r\n]+|(?:\s*'.*)*[\r\n]+[^\S\r\n]*(?='.*|\z)
    'Regex search whitespace at end of line rows: ^\s*$\n|\r
    'Regex search multiple empty lines: ^(?:^\s*)\n(?=^\s*$)
    'Regex search [System.Runtime.InteropServices.DllImportAttribute("kernel32.dll")]: \[System.Runtime.InteropServices.DllImportAttribute\("
    ' V2.1.0.0:
    '- Änderung SetSystemTime: Anpassung versch. Programmdateien auf das neue Image x64
    ' V2.2.0.0:
    '- Änderung Check4MultiVplayerProcesses: wenn mehr als ein cosPlayer pro cdp gestartet ist, werden alle gefundenen cosPlayer beendet und ein Cache löschen ausgelöst.
    ' V2.3.0.0:
    '- Änderung Check4MultiVplayerProcesses: das Cache Verzeichnis wird gelöscht, wenn mehr als 1 cosPlayer Prozess laufen und gleichzeitig kein Update läuft
    ' V2.4.0.0:
    '- Entsperren der Prozesse beim Updaten
    '- 2 neue Parameter: Programm welches vor start von cosPlayer ausgeführt wird, OnScreen_URL zum cd Server
    ' V2.5.0.0:
    '- Neuer Parameter der cosPlayer mit starten kann: cdpo URL
    ' V2.6.0.0:
    '- Anpassung, dass wenn beim Neustart ein cosPlayer Process mit Exit Status und kein COS Status mehr zurueckgegeben wird, dann der bestehende Player nur beendet wird --> da der cosPlayer keine Chance mehr hat selber zu beenden. Meistens erfolgt eine kollision mit dem OSK.
    ' V2.7.0.0:
    '- Neues Thema: bessere Fehlführung im Error log, falls mehr als 2 Players gestartet sind, aber nicht in der config.json definiert sind.
    ' V2.8.0.0:
    '- Bei Docker Startup Verzögerung um Delaytime
    ' V2.9.0.0:
    '- Beim Start sicherstellen, dass alles TopMost ist.
    '- Funktion MakeTopMost ausfuehren, wenn ein Player gestartet oder restartet wurde.
    '- Wenn ein Player beendet aussieht, aber noch als Process ohne MWT gefunden wird --> beenden und gleich neu starten
    ' V2.10.0.0:
    '- Wenn ein exitet cosPlayer gefunden wird der bereits neu gestartet ist, dann ist nichts zu tun.
    ' V2.11.0.0:
    '- Sobald irgendeine Windows Meldung mit MWT gefunden wird, dann cosPlayer Suche beenden
    '- bestehenden cosPlayer ignorieren, falls "exited"
    '- Docker Option auflistung entfernen
    ' V2.12.0.0:
    '- weil die alten stehen geblibenen Prozesse als Cache Lock gesehen werden (auch nach Kill der Prozesse) wird auf dem cd100 die Option Cache löschen ausgelöst. Funkion der Optin: einmalig alle Prozesse (cosPlayer, Edge, MSOSP, msedgewebview2) killen und dann erste Performance Result.log, stability.log und cachesize.log löschen, dann aus command.in löschen. Entsprechend daher bei "Cache löschen" vorher alle alten cosPlayer Prozesse beenden (dh cosPlayer, Edge) --> Wait MWT und alle Prozesse, welche danach immer noch offen sind killen.
    ' V2.13.0.0:
    '- Wenn der msedgewebview2 beim Start beendet werden sollte, SetSystemTimeAsync einbauen um Timmer richtig zu einzustellen bevor es beendet wird.
    ' V2.14.0.0:
    '- Sobald ein cosPlayer gestartet ist, dann wartet das Programm 2000ms bis das Fenster fertig gebaut ist. Neu max 1000ms, da der Button "Ja" oft nicht rechtzeitig erscheint.
    ' V2.15.0.0:
    '- Anpassung der Wartezeiten: TTSW = 2000, TTSWS = 1000, TTSWI = 2000, TTSRIntervall = 3
    '- Suchen nach MWT max. 3s
    ' V3.0.0.0:
    '- Anpassungen für Windows: das Tool kann 2 Instanzen von vom cosPlayer ausführen. 2x Ja Knopf. Anpassungen im Einstellen der Aufrufparameter notwendig, sowie Fehlerquellen mit SHELLEXECUTEINFO
    ' V3.0.1.0:
    '- Anpassungen Timing auf Linux
    ' V3.0.2.0:
    '- kein Timechange wegen untersch. UTC Zeiten in der Schweiz.
    ' V3.0.3.0:
    '- auf Win immer nur einen Button Ja druecken.
    '- in der *.txt kein Prozentzeichen mehr verwenden
    ' V3.0.4.0:
    '- Anpassung der Zeiten
    '- cosPlayer neu starten bei unguelitgem Status
    ' V3.0.5.0:
    '- cosPlayer Process beenden bei einem neuen Start, ansonsten startet der cosPlayer nicht mehr
    ' V4.0.0.0:
    '- Fix: Random "Haender doch weg" auf Windows
    '- Umstellen von Process.Start auf Process.Create. Yes-Knopf wurde bei NUC nicht richtig erkannt.
    '- cosPlayer Prozess beim Start killen
    ' V4.0.1.0:
    '- Fix: Doppelt gestartete cosPlayer auf 1 runter starten
    ' V4.0.2.0:
    '- Update Abgleich und pruefen auf Status des Updates. Update wird wiederholt, falls cosPlayer gelockt oder process nicht beendet.
    ' V4.0.3.0:
    '- cosPlayer beim Update moeglicherweise nicht neu gestartet, jetzt fix
    '- entfernen Textblock wg. Lädt 60%
    '- Update verify: einfaches File Abgleich
    '- Update retry bei fehlerhaften Files
    ' V4.0.4.0:
    '- Zeitspanne beenden und starten Player: 5000 (bei langsamerem Start), vorher zu schnell bsp.: Nur 1 Player nach dem Update.
    '- Fix: Bei Beenden des cosPlayer kurz warten, sonst startet der cosPlayer nicht mehr neu. Bsp. der Taste E cosPlayer neu starten (Punkt 71)
    ' V4.1.0.0:
    '- Aufrufparameter 4: true/false
    '- Aufrufparameter 3: cosPlayer check Intervall anpassbar (wird beim ersten Aufruf nur einmalig gesetzt)
    ' V4.1.1.0:
    '- define app with appended current directory
    ' V4.2.0.0:
    '- Update vom update-Link: Das update file wird nach dem Download als updatevp.txt umbenannt, damit ein Abbruch auf dem Tool gezogen werden kann
    '- Verhindern cosPlayer Start, falls kein Update File vorhander ist
    '- Cleanup Update: 20 * 1000
    '- verbesserte Fehlerausgabe
    ' V4.3.0.0:
    '- Update Check fix: own Update file loeschen, falls startup update ohne Files nicht loeschen kann. Bsp.: zwei cosWatcher Update files vorhanden.
    '- Verbessertes error logging mit allen Inner Exceptions
    '- OSK TopMost neu erkennen
    ' V5.0.0.0:
    '- Abbruch add. Await SetSystemTime
    '- Check HVK Installed und dann Main Player for Foreground
    ' V5.0.1.0:
    '- Anpassung Timer Intervall: 1000
    '- TTSWI --> 15000 = Fix für Abbruch cosPlayer
    ' V5.0.2.0:
    '- remove .runConfiguration
    ' V5.1.0.0:
    '- LoadPlayersConfig in Async umwandeln
    '- Update Check .net
    '- Reboot Check
    ' V5.1.1.0:
    '- Anpassung Timer Intervall: 5000
    '- async/await LoadPlayersConfig
    '- Restart Tagesplaner ausgebaut (wird vom Timeout ersetzt)
    '- SILENTRUN ausbauen
    ' V5.1.1.1
    '- Fix cosWatcher sendet timeout nach 10min
    ' V5.1.2.0
    '- send cosWatcher Version
    ' V5.1.3.0
    '- Async Functions
    ' V5.2.0.0
    '- Change code to .NET
    ' V5.2.0.1
    '- FIX Reboot Support
    '- FIX: Exception Error
    '- Fix Get Foreground-Fenster
    ' V5.2.1.0
    '- GET cosPlayer Parameters von cosOnScreen
    ' V5.2.2.0
    '- Beim Start von cosWatcher alle bestehenden cosPlayer beenden
    ' V5.2.3.0
    '- Watcher Error folder Limit
    ' V5.3.0.0
    '- GET cosPlayer Parameters wiederholen falls nicht connected
    '- Player restarten nach Update auf 30s
    '- Get Player Process Data
    '- mehrere Windows mit gleichem Process Name gleichzeitig Restarten
    '- Kill vor Gui answer
    ' V5.4.0.0
    '- Umschreiben components auf CommonLib
    ' V5.4.0.1
    '- Fix Parameter vor Neustart cosPlayer
    ' V5.4.0.2
    '- Process Exited Exitcode 99 Weiter neu starten
    ' V5.4.1.0
    'Update auf .net8.0
    '' V6.0.0.0 - die neue Helfer
    '- Alle Componenten entfernt
    '- neue Monitor Datei lesen und updaten, update File als zip
    '- die componente getDSPParamter wurde von service/CDSPMonitoring/WorkerService übernommen



    'um public zu gehen und mehrmals aufgerufen zu werden
    'cosWatcher "c:\Program Files\cosPlayer\cosPlayer.exe" "newnew" 5 true "hvk.bat"
    'Neustart WIndows 10:
    'cosWatcher C:\cosWatcher\cosPlayer\cosPlayer.exe,"newnew1" "newnew2" 5 True
    'Neustart alias Docker:
    'cosWatcher /opt/cosPlayer/cosPlayer newnew, 60, True ""


    Dim App As String
    Dim AppArg As String
    Dim TTC As Integer 'Time To Check
    Dim AutoStart As Boolean
    Dim StartCall As String
    Const ProcessName As String = "cosPlayer"
    Const WebView2ProcessName As String = "msedgewebview2"
    Dim UpdateDir As String
    Dim ErrorDir As String
    Dim ExeDir As String
    Public theTimer As System.Timers.Timer
    Dim bitness As String
    ''' <summary>
    ''' Sequential layout keeps the eight 16-bit fields in declaration order, matching the Win32
    ''' SYSTEMTIME that the kernel32 call reads.
    ''' </summary>
    <Runtime.InteropServices.StructLayoutAttribute(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure SYSTEMTIME
        Public wYear As UShort
        Public wMonth As UShort
        Public wDayOfWeek As UShort
        Public wDay As UShort
        Public wHour As UShort
        Public wMinute As UShort
        Public wSecond As UShort
        Public wMilliseconds As UShort
    End Structure
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="GetForegroundWindow", SetLastError:=True)>
    Private Function GetForegroundWindow() As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="SetForegroundWindow", SetLastError:=True)>
    Private Function SetForegroundWindow(hWnd As IntPtr) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="GetTopWindow", SetLastError:=True)>
    Private Function GetTopWindow(hWnd As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Private Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean
    End Function
    Private Const SWP_NOSIZE As Integer = 1
    Private Const SWP_NOMOVE As Integer = 2
    ''' <summary>
    ''' Returns 0 when the clock could not be set. SetSystemTimeAsync checks for this.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Public Function SetSystemTime(ByRef lpSystemTime As SYSTEMTIME) As UInteger
    End Function
    'TimeToSleep Wiederholungszeitverzoegerung nach einer Prozesspruefung. Anfangswert = 5000
    Dim TTSW As Integer = 2000
    'TimeToSleepWrite Zeitverzoegerung nach dem Schreiben eines Fehlers in einen File. Anfangswert = 1000
    Dim TTSWS As Integer = 1000
    'TimeToSleepLaenger Laengere Zeitverzoegerung nach Stoppen eines Prozesses z.Bsp. cosPlayer etc. Anfangswert = 10000
    Dim TTSWL As Integer = 10000
    'TimeToSleepWaitForInputIdle Zeitverzoegerung innerhlab der CheckWaitMWT Funktion fuer den WaitFOrInputIdle Befehl. Anfangswert = 30000
    Dim TTSWI As Integer = 2000
    'TimeToSleepRetryIntervall
    Dim TTSRIntervall As Integer = 3
    'Maximaler Error Ordner avf 50 files setzen
    Dim MaxErrorFiles As Integer = 50

    Dim cddomain As String = "cd.displayhub.example"
    Dim cdpoURL As String = ""
    ''' <summary>
    ''' One entry per configured player name. Startup rebuilds it, and every handler looks players
    ''' up here.
    ''' </summary>
    Dim VplayerPs As List(Of VplayerP) = New List(Of VplayerP)
    Dim ConfigFFPath As String = ""
    Dim VPUpdaterunning As Boolean = False
    Dim OSKTopMost As Boolean = False
    Dim HVKInstalled As Boolean = False
    ''' <summary>
    ''' Special insert-after handles for SetWindowPos. -1 places a window above all non-topmost
    ''' windows.
    ''' </summary>
    Private ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private ReadOnly HWND_NOTOPMOST As New IntPtr(-2)
    Sub Main()
        Dim Version = ""
        Dim CommandLineArgs() As String = Environment.GetCommandLineArgs

        ' Element 0 is the program itself, so UBound 6 means arguments 1 to 6 are all present.
        ' Arguments 7 and 8 are optional.
        If UBound(CommandLineArgs) < 6 Then
            Console.WriteLine("6 Eingabeparameter werden benötigt." + vbCrLf + "1.: Vollständiger Pfad zum cosPlayer." + vbCrLf + "2.: Übergabeparameter an den cosPlayer(Playername). Wenn mehrere Player gleichzeitig betrieben werden, dann eine kommagetrennte Liste angeben." + vbCrLf + "3.: Zeit im Sekunden, nach der der Status (Vordergrund, gestartet, Crash, etc..) überprüft wird" + vbCrLf + "4.: Soll automatisch neu/gestartet werden" + vbCrLf + "5.: Aufruf, der vor dem Start von cosPlayer ausgeführt wird" + vbCrLf + "6.: HostURL zum cd Server (default: cd.displayhub.example)" + vbCrLf + "7.: (optional) vollständiger Pfad zur config.json der cosPlayer" + vbCrLf + "8.: (optional) vollständige cdpo URL (https://cdpo.displayhub.example/initdevice.html)")
            Console.WriteLine("Taste drücken für Ende...")
            Console.ReadKey(True)
            Environment.Exit(0)
        Else
            Try
                ExeDir = System.AppDomain.CurrentDomain.BaseDirectory
                ' Arguments may come with trailing commas, as in the usage notes above, e.g. "60,"
                ' becomes "60".
                App = Trim(CommandLineArgs(1))
                App = App.Trim(","c)

                AppArg = Trim(CommandLineArgs(2))
                AppArg = AppArg.Trim(","c)

                'TimeToSleepCheck
                Dim strTTC As String = Trim(CommandLineArgs(3))
                ' An empty value falls back to 30. The value is in seconds, so "5" gives TTC 5000
                ' ms. Any value other than 30 also becomes TTSW, the wait after starting players.
                If (String.IsNullOrEmpty(strTTC)) Then
                    strTTC = 30
                Else
                    strTTC = strTTC.Trim(","c)
                End If
                TTC = CInt(strTTC) * 1000
                If TTC <> 30000 Then
                    TTSW = TTC
                End If

                'AutoStart: bei fehlen dieses Paramter oder false dann wird der cosPlayer nur aufs Foreground geholt. True der cosPlayer wird neu gestartet.
                AutoStart = Trim(CommandLineArgs(4)).Trim(","c)
                'StartCall
                StartCall = Trim(CommandLineArgs(5))
                StartCall = StartCall.Trim(","c)
                If StartCall = "none" Then StartCall = ""

                ' Empty or "none" keeps the default host.
                If (UBound(CommandLineArgs) > 5 AndAlso (Not String.IsNullOrEmpty(CommandLineArgs(6))) AndAlso (CommandLineArgs(6).ToLower <> "none")) Then
                    cddomain = Trim(CommandLineArgs(6))
                    'here is the image bug, 2 commas sended at the end
                    cddomain = cddomain.Trim(","c)
                End If

                If (UBound(CommandLineArgs) > 6 AndAlso (Not String.IsNullOrEmpty(CommandLineArgs(7))) AndAlso (CommandLineArgs(7).ToLower <> "none")) Then
                    ConfigFFPath = Trim(CommandLineArgs(7))
                    'here is the image bug, 2 commas sended at the end
                    ConfigFFPath = ConfigFFPath.Trim(","c)
                Else
                    ' Without argument 7, the config.json next to the exe is used.
                    ConfigFFPath = IO.Path.Combine(ExeDir, "config.json")
                End If

                If (UBound(CommandLineArgs) > 7 AndAlso (Not String.IsNullOrEmpty(CommandLineArgs(8))) AndAlso (CommandLineArgs(8).ToLower <> "none")) Then
                    cdpoURL = Trim(CommandLineArgs(8))
                    Console.Title = $"{CommandLineArgs(1)} {CommandLineArgs(2)} {CommandLineArgs(3)} {CommandLineArgs(4)} {CommandLineArgs(5)} {CommandLineArgs(6)} {ConfigFFPath} {cdpoURL}"
                Else
                    Console.Title = $"{CommandLineArgs(1)} {CommandLineArgs(2)} {CommandLineArgs(3)} {CommandLineArgs(4)} {CommandLineArgs(5)} {CommandLineArgs(6)} {ConfigFFPath}"
                End If

                Dim currentDirectoryInfo = New DirectoryInfo(ExeDir)
                UpdateDir = IO.Path.Combine(currentDirectoryInfo.Parent.FullName, "update")
                If Not IO.Directory.Exists(UpdateDir) Then IO.Directory.CreateDirectory(UpdateDir)
                ErrorDir = IO.Path.Combine(currentDirectoryInfo.Parent.FullName, "cosWatcher", "Error")
                If Not IO.Directory.Exists(ErrorDir) Then IO.Directory.CreateDirectory(ErrorDir)

                Dim myFileVersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
                Version = "V" + myFileVersionInfo.FileVersion
                If (Not String.IsNullOrEmpty(myFileVersionInfo.FileDescription)) AndAlso myFileVersionInfo.FileDescription.ToLower.Contains("beta") Then
                    Version += "beta"
                End If
                bitness = If(Environment.Is64BitProcess, "x64", "x86")

                If System.IO.File.Exists("C:\Program Files\HotVirtualKeyboard\hvk.exe") OrElse System.IO.File.Exists("C:\Program Files (x86)\HotVirtualKeyboard\hvk.exe") Then
                    HVKInstalled = True
                End If
                ' OSKTopMost is True when osktopmost.txt is missing. CheckProcess refocuses a
                ' single player only when OSKTopMost is False, that is, only when the file exists.
                If Not IO.File.Exists(IO.Path.Combine(ExeDir, "osktopmost.txt")) Then
                    OSKTopMost = True
                End If
            Catch ex As Exception
                'commandlineargs: an argument that cannot be read (seconds not a number, autostart
                'not true/false) ends the watcher before anything is started.
                Console.WriteLine($"Main: Fehler in den Eingabeparametern: {ex.Message}")
                Environment.Exit(1)
            End Try
            Try
                ' The clock is set before any player starts.
                SetSystemTimeAsync.GetAwaiter.GetResult()
                WriteError($"{Date.Now.ToString} Main: cosWatcher {Version} gestartet.", True)
                Startup(True).GetAwaiter.GetResult()
                ' A TTC of 0 means no watchdog timer. Main then returns after the single Startup.
                If TTC > 0 Then
                    theTimer = New System.Timers.Timer
                    theTimer.Interval = TTC
                    ' One-shot timer. CheckProcess re-arms it in its Finally.
                    theTimer.AutoReset = False
                    AddHandler theTimer.Elapsed, AddressOf OnTimedEvent
                    theTimer.Enabled = True

                    GC.KeepAlive(theTimer)

                    ' Keeps the process alive; any key press ends the watchdog.
                    Console.ReadKey()
                    Environment.Exit(0)
                End If
            Catch ex As Exception
                If (Not String.IsNullOrEmpty(ex.Message)) Then
                    If (ex.InnerException IsNot Nothing) Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                    End If
                End If
            End Try
        End If

    End Sub
    ''' <summary>
    ''' A process id match wins. Otherwise a case-insensitive name match is used, and Nothing is
    ''' returned if neither fits.
    ''' </summary>
    Private Function FindPlayerInLocalDB(processid As Integer, playername As String) As VplayerP
        Dim result As VplayerP = Nothing
        Try
            Dim searchResult As VplayerP = VplayerPs.Find(Function(x) x.VPProcessID = processid)
            If searchResult IsNot Nothing Then
                result = searchResult
            Else
                searchResult = VplayerPs.Find(Function(x) x.Playername.ToLower = playername.ToLower)
                If searchResult IsNot Nothing Then
                    result = searchResult
                End If
            End If
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' True when the window is the foreground window or the top of the z-order.
    ''' </summary>
    Public Function IsTopMost(MWH As IntPtr) As Boolean
        Return MWH <> IntPtr.Zero AndAlso (GetForegroundWindow() = MWH OrElse GetTopWindow(IntPtr.Zero) = MWH)
    End Function
    Public Sub MakeTopMost(MWH As IntPtr)
        Try
            SetForegroundWindow(MWH)
            ' SWP_NOSIZE Or SWP_NOMOVE: position and size stay; only the z-order changes to topmost.
            SetWindowPos(MWH, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE)
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Asks the process to close its main window, then kills it if it is still running after the
    ''' grace period: 1000 ms without a title, 3000 ms with one. Close releases the handle at the
    ''' end, so the Process object can't be queried after this.
    ''' </summary>
    Public Sub Killit(process As Process)
        Try
            process.CloseMainWindow()
            'suche immer Windows mit Titel, da nicht cosPlayer welche hängenbleiben
            If String.IsNullOrEmpty(process.MainWindowTitle) Then
                If Not process.WaitForExit(1000) AndAlso Not process.HasExited Then
                    process.Kill()
                End If
            Else
                If Not process.WaitForExit(3000) AndAlso Not process.HasExited Then
                    process.Kill()
                End If
            End If

            process.Close()
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
    ' -------------------------------------------------------------------------
    ' Hilfsfunktion: Setzt die Datum/Zeit am Player.
    ' -------------------------------------------------------------------------
    Public Sub SetSystemTimeOLD()
        Try
            WriteError($"{Date.Now.ToString} SetSystemTime: Hole Datum/Zeit von {cddomain}", True)
            'In Webserverzeit holen
            Dim webRequest As System.Net.WebRequest = System.Net.WebRequest.Create($"http://{cddomain}/CDManagement.svc/GetDateTime")
            webRequest.Method = "GET"
            webRequest.ContentType = "application/json; charset=utf-8"
            webRequest.Timeout = 5000

            Dim webResponse As System.Net.WebResponse = webRequest.GetResponse()

            Dim webStream As System.IO.Stream = webResponse.GetResponseStream()

            Dim responseReader As System.IO.StreamReader = New System.IO.StreamReader(webStream)
            Dim streamOut As String = responseReader.ReadToEnd()
            ' Drops five leading characters and the last one. The rest is split as "day.month.year
            ' hour:minute". Seconds and milliseconds stay 0.
            Dim strResult As String = streamOut.Substring(5, streamOut.Length - 6)
            strResult = strResult.Trim(ControlChars.Quote)
            Dim StrResultArray As String() = Split(strResult, " ")
            Dim StrResultDateArray As String() = Split(StrResultArray(0), ".")
            Dim StrResultTimeArray As String() = Split(StrResultArray(1), ":")
            Dim systime = New SYSTEMTIME()
            systime.wDay = Convert.ToUInt16(StrResultDateArray(0))
            systime.wMonth = Convert.ToUInt16(StrResultDateArray(1))
            systime.wYear = Convert.ToUInt16(StrResultDateArray(2))
            systime.wMinute = Convert.ToUInt16(StrResultTimeArray(1))
            Dim ttZoneinfo As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(Convert.ToDateTime(strResult))
            '25 % 24 = 1, -5 % 24 = -5 --> falsch! cSharp kennt nur Remainder aber keine echten Modulo Operatoren
            systime.wHour = Convert.ToUInt16((CInt(StrResultTimeArray(0)) - ttZoneinfo.Hours) Mod 24)
            'SETEN METHODE
            WriteError($"{Date.Now.ToString} SetSystemTime: Setze Datum/Zeit am PC", True)
            SetSystemTime(systime)
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
    Private Function GetRelativePath(ByVal root As String, ByVal fullPath As String) As String
        Dim result As String = ""
        Try
            If String.IsNullOrEmpty(root) Then
                Return IO.Path.GetFileName(fullPath)
            End If

            root = IO.Path.GetFullPath(root.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)) & IO.Path.DirectorySeparatorChar
            fullPath = IO.Path.GetFullPath(fullPath)

            If fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                result = fullPath.Substring(root.Length).TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Else
                result = IO.Path.GetFileName(fullPath)
            End If
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

        Return result
    End Function
    ''' <summary>
    ''' A file update\cosplayer\sub\a.dll under localsourceDir update\cosplayer maps to
    ''' ExeDir\sub\a.dll. Returns "" if the path can't be computed.
    ''' </summary>
    Private Function MapSourceFileToExeDir(ByVal localsourceDir As String, ByVal sourceFileFullPath As String) As String
        Dim result As String = ""
        Try
            Dim SourceFileRelativePath As String = GetRelativePath(localsourceDir, sourceFileFullPath)
            result = IO.Path.Combine(ExeDir, SourceFileRelativePath)
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Appends to one log file per day, named yyyy-MM-dd.txt, in ErrorDir. With WriteConsole the
    ''' message is one line, also printed to the console. Otherwise the entry is a timestamp, the
    ''' message and a separator line. Never throws; its own failures only reach the console.
    ''' </summary>
    Public Sub WriteError(ByVal errorMessage As String, Optional WriteConsole As Boolean = False)
        Try
            Dim errLogFilename As String = IO.Path.Combine(ErrorDir, $"{Date.Today.ToString("yyyy-MM-dd")}.txt")
            If Not System.IO.File.Exists(errLogFilename) Then
                System.IO.File.Create(errLogFilename).Close()
            End If
            Using objErrorFile As System.IO.StreamWriter = System.IO.File.AppendText(errLogFilename)
                If WriteConsole Then
                    Console.WriteLine(errorMessage)
                    objErrorFile.WriteLine($"{errorMessage}")
                Else
                    objErrorFile.WriteLine($"{Date.Now.ToString}")
                    objErrorFile.WriteLine("Error Message: " + errorMessage)
                    objErrorFile.WriteLine("____________________")
                End If
                objErrorFile.Flush()
                objErrorFile.Close()
            End Using
            'neue Funkion Error Files loeschen, wenn ueberhalb der maximalen Files
            Dim currentdate As String = DateTime.Now.ToString("yyyy_MMM_dd_HH_mm_ss")
            ' Starts one day ahead so that any existing file counts as older.
            Dim OldestError As Date = DateTime.Now.AddDays(1)
            Dim OldestFileInfo As FileInfo = Nothing
            Dim AllErrorFiles As String() = System.IO.Directory.GetFiles(ErrorDir, "*.txt")
            ' Once 50 or more .txt files exist, each call deletes only the one with the oldest
            ' last-write time, so the count falls by at most one per write.
            If (AllErrorFiles.Length >= MaxErrorFiles) Then
                For Each errorFile As String In AllErrorFiles
                    Dim CurrentFileInfo As FileInfo = New FileInfo(errorFile)
                    Dim fileDate As Date = CurrentFileInfo.LastWriteTime
                    If fileDate < OldestError Then
                        OldestError = fileDate
                        OldestFileInfo = CurrentFileInfo
                    End If
                Next
                'delete oldest error
                If Not OldestFileInfo Is Nothing Then OldestFileInfo.Delete()
            End If
        Catch ex As Exception
            Console.WriteLine("WriteError Function: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first delete. A file that can't be deleted keeps its folder, and every folder above
    ''' it, in place. Nothing is reported.
    ''' </summary>
    Public Sub DeleteDirectoryRecursive(path As String)
        Try
            If IO.Directory.Exists(path) Then
                For Each file As String In IO.Directory.GetFiles(path)
                    IO.File.Delete(file)
                Next
                For Each directory As String In IO.Directory.GetDirectories(path)
                    DeleteDirectoryRecursive(directory)
                Next
                IO.Directory.Delete(path)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The compiler fills in the calling member's name, so each caller gets its own method name,
    ''' e.g. "Startup", without passing it.
    ''' </summary>
    Public Function GetCaller(<System.Runtime.CompilerServices.CallerMemberName> Optional memberName As String = "") As String
        Return memberName
    End Function

    ''' <summary>
    ''' Full (re)start of all players. Steps in order: the optional start call on the first run,
    ''' then killing every cosPlayer and orphaned WebView2 helper, installing a pending update,
    ''' rebuilding VplayerPs from AppArg, and starting each player with its window brought to the
    ''' front. Check4Update also calls this after an update outside startup.
    ''' </summary>
    Private Async Function Startup(Optional firstrun As Boolean = False) As Task(Of Boolean)
        Dim result As Boolean = True
        Try
            'Wenn eine Check Startup Call gesetzt ist, und der cosWatcher zum ersten Mal gestartet wird
            If (Not String.IsNullOrEmpty(StartCall) AndAlso IO.File.Exists(StartCall) AndAlso firstrun) Then
                Dim CheckStartupProcess As Process = New Process
                CheckStartupProcess.StartInfo.FileName = StartCall
                CheckStartupProcess.StartInfo.UseShellExecute = True
                CheckStartupProcess.StartInfo.RedirectStandardOutput = False
                CheckStartupProcess.StartInfo.CreateNoWindow = False
                CheckStartupProcess.Start()
                WriteError($"{Date.Now.ToString} Startup: Programm {StartCall} vor Start aufgerufen.", True)
                Await Task.Delay(TTSW)
            End If
            'kill all running cosPlayer processes before check the update
            Dim allPlayer As Process() = Process.GetProcessesByName(ProcessName)
            If Not (allPlayer Is Nothing) AndAlso allPlayer.Count > 0 Then
                For Each p As Process In allPlayer
                    Killit(p)
                Next
                WriteError($"{Date.Now.ToString} Startup: Es wurde versucht {allPlayer.Count.ToString} bestehende(r) cosPlayer Prozess(e) zu beenden.", True)
            Else
                WriteError($"{Date.Now.ToString} Startup: keine cosPlayer Prozesse aktiv.", True)
            End If
            Await KillWebView2Orphans()
            'neuen cosPlayer Update Abholen und installieren
            Await Check4Update(True)
            'Start cosPlayers
            VplayerPs.Clear()
            If Not String.IsNullOrEmpty(AppArg) Then
                ' Comma-separated list of player names. Empty entries, such as the gap in "a,,b",
                ' are skipped.
                Dim cosClientNames As String() = AppArg.Split(",")
                If Not (cosClientNames Is Nothing) AndAlso cosClientNames.Count > 0 Then
                    For Each clientName In cosClientNames
                        If Not String.IsNullOrEmpty(clientName) Then
                            'add to Local DB
                            Dim tempPlayer As New VplayerP
                            tempPlayer.FileName = App
                            tempPlayer.Playername = clientName
                            With tempPlayer
                                ' The player name, the config path and, if set, the cdpo URL,
                                ' separated by single spaces, e.g. "newnew1
                                ' C:\cosWatcher\config.json".
                                .Arguments = If(String.IsNullOrEmpty(cdpoURL), $"{clientName} {ConfigFFPath}", $"{clientName} {ConfigFFPath} {cdpoURL}")
                                .VPProcess = New Process()
                                .VPProcess.StartInfo.FileName = .FileName
                                .VPProcess.StartInfo.Arguments = .Arguments
                                .VPProcess.StartInfo.UseShellExecute = False
                                .VPProcess.StartInfo.RedirectStandardOutput = False
                                .VPProcess.StartInfo.CreateNoWindow = False
                                .VPProcess.EnableRaisingEvents = True
                                AddHandler .VPProcess.Exited, AddressOf VPProcess_Exited
                                .VPProcess.Start()
                                ' Stays False until a window with this player's name is found
                                ' below.
                                .IsChecked = False
                            End With
                            VplayerPs.Add(tempPlayer)
                            WriteError($"{Date.Now.ToString} Startup: cosPlayer {clientName} gestartet.", True)
                        End If
                    Next
                End If
            End If
            Await Task.Delay(TTSW)
            Dim allVPlayer As Process() = Process.GetProcessesByName(ProcessName)
            If Not (allVPlayer Is Nothing) AndAlso allVPlayer.Count > 0 Then
                For Each p As Process In allVPlayer
                    Try
                        Dim thisProcess As Process = Await CheckWaitMWT(p)
                        Dim GoodMWT As String = thisProcess.MainWindowTitle.ToLower
                        WriteError($"{Date.Now.ToString} Startup: cosPlayer MainWindowTitle: {GoodMWT}", True)
                        ' The text before the first colon of the lower-cased title is the player
                        ' name, e.g. title "newnew1: ..." gives "newnew1". Processes whose name
                        ' matches no entry are left running here; Check4MultiVplayerProcesses
                        ' kills them on the next tick.
                        If (Not String.IsNullOrEmpty(GoodMWT) AndAlso GoodMWT.Contains(":")) Then
                            Dim titlePlayername = GoodMWT.Substring(0, GoodMWT.IndexOf(":"))
                            If Not String.IsNullOrEmpty(titlePlayername) Then
                                Dim Player As VplayerP = VplayerPs.Find(Function(x) x.Playername.ToLower = titlePlayername.ToLower)
                                If (Player IsNot Nothing) Then
                                    Player.VPProcessHandle = thisProcess.MainWindowHandle
                                    Player.VPProcessID = thisProcess.Id
                                    Player.IsChecked = True
                                    WriteError($"{Date.Now.ToString} Startup: cosPlayer {titlePlayername} in den Vordergrund gestellt.", True)
                                    MakeTopMost(Player.VPProcessHandle)
                                End If
                            Else
                                WriteError($"{Date.Now.ToString} Startup: cosPlayer hat keinen gültigen Namen: {titlePlayername} --> NICHT in den Vordergrund gestellt.", True)
                            End If
                        Else
                            WriteError($"{Date.Now.ToString} Startup: cosPlayer hat keinen gültigen MainWindowTitle: {GoodMWT} --> NICHT in den Vordergrund gestellt.", True)
                        End If
                    Catch ex As Exception
                        If (Not String.IsNullOrEmpty(ex.Message)) Then
                            If (ex.InnerException IsNot Nothing) Then
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                            Else
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                            End If
                        End If
                    End Try
                Next
            End If
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
        Return result
    End Function

    ' Detects the player console window, uses inherited application, arguments and directory.
    Private Async Function StartPlayer(thePlayer As VplayerP) As Task(Of VplayerP)
        Dim vpchecked As VplayerP = thePlayer
        Try
            ' If an update was installed, Check4Update has already restarted every player through
            ' Startup, so nothing more is done here.
            Dim UpdateInstalled As Boolean = Await Check4Update(False)
            If Not UpdateInstalled Then
                Await Task.Delay(TTSW)
                Dim playerFound As Boolean = False

                Dim allVPlayer As Process() = Process.GetProcessesByName(ProcessName)
                If Not (allVPlayer Is Nothing) AndAlso allVPlayer.Count > 0 Then
                    For Each p As Process In allVPlayer
                        Try
                            Dim thisProcess As Process = Await CheckWaitMWT(p)
                            Dim GoodMWT As String = thisProcess.MainWindowTitle.ToLower
                            If (GoodMWT IsNot Nothing AndAlso GoodMWT.Contains(":")) Then
                                Dim titlePlayername = GoodMWT.Substring(0, GoodMWT.IndexOf(":"))
                                If (titlePlayername IsNot Nothing) AndAlso (titlePlayername.ToLower = thePlayer.Playername.ToLower) Then ' cosplayer_0     : Win 11 
                                    ' A same-name process that has exited is closed and its
                                    ' helpers removed. The loop goes on, and a new player may
                                    ' still be started below.
                                    If thisProcess.HasExited Then
                                        WriteError($"{Date.Now.ToString} StartPlayer: cosPlayer {titlePlayername} ist als Prosess noch da, aber hat den Status Exited --> Process beenden.", True)
                                        Killit(thisProcess)
                                        Await KillWebView2Orphans()
                                    Else
                                        ' cosplayer_0 : Win 11
                                        Dim processToUpdate As VplayerP = VplayerPs.Find(Function(x) x.Playername.ToLower = titlePlayername.ToLower)
                                        If Not (processToUpdate Is Nothing) Then
                                            ' The Exited handler moves from the old Process object
                                            ' to the adopted one, so only the live process reports
                                            ' its exit.
                                            RemoveHandler processToUpdate.VPProcess.Exited, AddressOf VPProcess_Exited
                                            processToUpdate.VPProcess = thisProcess
                                            processToUpdate.VPProcessHandle = thisProcess.MainWindowHandle
                                            processToUpdate.VPProcessID = thisProcess.Id
                                            processToUpdate.IsChecked = True
                                            processToUpdate.VPProcess.EnableRaisingEvents = True
                                            AddHandler processToUpdate.VPProcess.Exited, AddressOf VPProcess_Exited
                                            vpchecked = processToUpdate
                                            playerFound = True
                                            WriteError($"{Date.Now.ToString} StartPlayer: cosPlayer {titlePlayername} war bereits wieder neu gestartet (evt.durch Restart in cosPlayer). --> kein Neustart angestossen", True)
                                            Exit For
                                        End If
                                    End If
                                End If
                            Else
                                ' Processes without a "name:" title are killed here, whichever
                                ' player they belong to.
                                WriteError($"{Date.Now.ToString} StartPlayer: cosPlayer hat keinen gültigen MainWindowTitle: {GoodMWT} --> beenden.", True)
                                Killit(thisProcess)
                                Await KillWebView2Orphans()
                            End If
                        Catch ex As Exception
                            If (Not String.IsNullOrEmpty(ex.Message)) Then
                                If (ex.InnerException IsNot Nothing) Then
                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                                Else
                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                                End If
                            End If
                        End Try
                    Next
                    'Sofern alle cosPlayer geprüft wurden ob Dashboard vorhanden oder nicht sind, kann cosPlayer neu gestartet werden
                End If
                'neu starten
                If playerFound = False Then

                    Await KillWebView2Orphans()
                    With thePlayer
                        ' The old object is detached before it is replaced, so only the new
                        ' process reports its exit.
                        RemoveHandler .VPProcess.Exited, AddressOf VPProcess_Exited
                        .VPProcess.Dispose()
                        .VPProcess = New Process()
                        .VPProcess.StartInfo.FileName = thePlayer.FileName
                        .VPProcess.StartInfo.Arguments = thePlayer.Arguments
                        .VPProcess.StartInfo.UseShellExecute = False
                        .VPProcess.StartInfo.RedirectStandardOutput = False
                        .VPProcess.StartInfo.CreateNoWindow = False
                        .VPProcess.EnableRaisingEvents = True
                        AddHandler .VPProcess.Exited, AddressOf VPProcess_Exited
                        .VPProcess.Start()
                        .IsChecked = False
                    End With
                    WriteError($"{Date.Now.ToString} StartPlayer: cosPlayer {thePlayer.Playername} gestartet.", True)
                    ' Wait For the new player process to start and to set the exit event. Otherwise it could be that the exit event is too early set and VpProcess_Exit kills the player again. Custommode.
                    Await Task.Delay(TTSW)
                    Dim allVPlayer1 As Process() = Process.GetProcessesByName(ProcessName)
                    For Each p As Process In allVPlayer1
                        Try
                            Dim thisProcess As Process = Await CheckWaitMWT(p)
                            Dim GoodMWT As String = thisProcess.MainWindowTitle.ToLower
                            If (Not String.IsNullOrEmpty(GoodMWT) AndAlso GoodMWT.Contains(":")) Then
                                Dim titlePlayername = GoodMWT.Substring(0, GoodMWT.IndexOf(":"))
                                ' Compared against the lower-cased name because the title was
                                ' lower-cased above.
                                If (Not String.IsNullOrEmpty(titlePlayername)) AndAlso (titlePlayername = thePlayer.Playername.ToLower) Then ' cosplayer_0     : Win 11 
                                    Dim Player As VplayerP = VplayerPs.Find(Function(x) x.Playername.ToLower = titlePlayername.ToLower)
                                    If (Player IsNot Nothing) Then
                                        Player.VPProcessHandle = thisProcess.MainWindowHandle
                                        Player.VPProcessID = thisProcess.Id
                                        Player.IsChecked = True
                                        vpchecked = Player
                                        WriteError($"{Date.Now.ToString} StartPlayer: cosPlayer {titlePlayername} in den Vordergrund gestellt.", True)
                                        MakeTopMost(Player.VPProcessHandle)
                                    End If
                                End If
                            Else
                                WriteError($"{Date.Now.ToString} StartPlayer: cosPlayer hat keinen gültigen MainWindowTitle: {GoodMWT} --> NICHT in den Vordergrund gestellt.", True)
                            End If
                        Catch ex As Exception
                            If (Not String.IsNullOrEmpty(ex.Message)) Then
                                If (ex.InnerException IsNot Nothing) Then
                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                                Else
                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                                End If
                            End If
                        End Try
                    Next
                End If
            End If
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return vpchecked
    End Function
    ''' <summary>
    ''' One timer tick. If an update is pending it is installed. Otherwise duplicate and unknown
    ''' players are removed, then each configured player is verified and restarted or brought to the
    ''' front.
    ''' </summary>
    Private Async Function CheckProcess() As Task
        Try
            'im Moment wird ein Timer pro cosPlayer gestartet und evt. 2x gleichzeitig aufgerufen. Daher den Timer jedesmal anhalten. Wenn es dann immer noch Probleme gibt, dann timrt anpassen.
            theTimer.Stop()
            theTimer.Enabled = False
            ' True means an update marker was found and handled. Check4Update then restarts all
            ' players itself, so the rest of the check is skipped.
            Dim UpdateInstalled As Boolean = Await Check4Update(False)
            If Not UpdateInstalled Then
                Await Check4MultiVplayerProcesses()

                'Change Code Start A
                'cosPlayer am Leben?
                ' A copy: a player exit handled meanwhile may rebuild VplayerPs through Startup.
                For Each vp In VplayerPs.ToList()
                    Try
                        vp.IsChecked = False
                        Try
                            Dim theProcess As Process = Nothing
                            Try
                                ' GetProcessById throws when no process has this id any more. The
                                ' catch below treats that as not running.
                                theProcess = Process.GetProcessById(vp.VPProcessID)
                                If theProcess Is Nothing Then
                                    vp.VPrun = False
                                ElseIf Not theProcess.HasExited Then
                                    vp.VPrun = True
                                Else
                                    WriteError($"{Date.Now.ToString} CheckProcess: cosPlayer {vp.Playername} ist als Prosess noch da, aber hat den Status Exited --> Process beenden.", True)
                                    Killit(theProcess)
                                    Await KillWebView2Orphans()
                                    vp.VPrun = False
                                End If
                            Catch ex As Exception
                                vp.VPrun = False
                            End Try
                        Finally
                            ' Every player walked through here ends up marked as checked. Only a
                            ' StartPlayer call below can leave it False again.
                            vp.IsChecked = True
                        End Try
                        'Windows Neustarten?
                        If Not vp.VPrun Then
                            Await KillWebView2Orphans()
                            ' Startup has rebuilt VplayerPs meanwhile and started this player anew.
                            If Not VplayerPs.Contains(vp) Then Continue For
                            If AutoStart Then
                                WriteError($"{Date.Now.ToString} CheckProcess: cosPlayer {vp.Playername} ist nicht mehr gestartet oder crashed. Neu starten, da Autostart gesetzt ist.", True)
                                Dim VplayerP As VplayerP = Await StartPlayer(vp)
                                vp = VplayerP
                            Else
                                WriteError($"{Date.Now.ToString} CheckProcess: cosPlayer {vp.Playername} ist nicht mehr gestartet oder crashed. Kein Neustart, da Autostart NICHT gesetzt ist.", True)
                            End If
                        Else
                            ' The window is refocused only in a single-player setup, only when
                            ' osktopmost.txt exists (OSKTopMost False), and only when HVKInstalled
                            ' is False.
                            If VplayerPs.Count = 1 AndAlso Not IsTopMost(vp.VPProcessHandle) AndAlso Not OSKTopMost AndAlso Not HVKInstalled Then
                                ' Funktion Einzelplayer: Strg+Alt+T stellt alle cosPlayer in den Vordergrund und Taskbar muss angeklickt werden.
                                ' cosplayer war vor OSK im Vordergrund
                                WriteError($"{Date.Now.ToString} CheckProcess: cosPlayer {vp.Playername} in den Vordergrund gestellt.", True)
                                MakeTopMost(vp.VPProcessHandle)
                            End If
                        End If
                    Catch ex As Exception
                        If (Not String.IsNullOrEmpty(ex.Message)) Then
                            If (ex.InnerException IsNot Nothing) Then
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                            Else
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                            End If
                        End If
                    End Try
                Next

                ' Second attempt for players whose StartPlayer call above found no matching window
                ' and so left IsChecked False.
                Dim restartVPs As List(Of VplayerP) = VplayerPs.FindAll(Function(x) x.IsChecked = False)
                If Not restartVPs Is Nothing AndAlso restartVPs.Count > 0 Then
                    For Each vptorestart As VplayerP In restartVPs
                        Dim newVplayerP As VplayerP = Await StartPlayer(vptorestart)
                        vptorestart.VPProcess = newVplayerP.VPProcess
                        vptorestart.VPProcessHandle = newVplayerP.VPProcessHandle
                        vptorestart.VPProcessID = newVplayerP.VPProcessID
                        vptorestart.IsChecked = newVplayerP.IsChecked
                        vptorestart.VPrun = newVplayerP.VPrun
                    Next
                End If
                'Change code end A
            End If
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        Finally
            If (theTimer IsNot Nothing) Then
                theTimer.Enabled = True
                theTimer.Start()
            End If
        End Try
    End Function
    '______________________________________________________________
    'Widows und Linux Ausnahmebehandlung:
    '______________________________________________________________

    Public Async Function Check4MultiVplayerProcesses() As Task
        Try

            Dim LocalPlayer As New List(Of MultiVplayerP)
            For Each vp As VplayerP In VplayerPs
                Dim newPlayer = New MultiVplayerP
                With newPlayer
                    .Playername = vp.Playername
                    .Vplayer = vp
                End With
                LocalPlayer.Add(newPlayer)
            Next
            'Load processlist
            Dim allVPlayer1 As Process() = Process.GetProcessesByName(ProcessName)
            If Not (allVPlayer1 Is Nothing) AndAlso allVPlayer1.Count > 0 Then
                For Each p As Process In allVPlayer1
                    ' Can wait up to 6 s per process for a title (see CheckWaitMWT).
                    Dim thisProcess As Process = Await CheckWaitMWT(p)
                    Dim GoodMWT As String = thisProcess.MainWindowTitle.ToLower
                    If (GoodMWT IsNot Nothing AndAlso GoodMWT.Contains(":")) Then
                        Dim titlePlayername = GoodMWT.Substring(0, GoodMWT.IndexOf(":"))
                        'Massnahme vorhandene Processe merken
                        Dim MWP As MultiVplayerP = LocalPlayer.Find(Function(x) x.Playername.ToLower = titlePlayername.ToLower)
                        If Not (MWP Is Nothing) Then
                            ' The first process for a name only marks the name as seen. Any
                            ' further one sets IsMulti, and all of them, the first included, end
                            ' up in VPProcessList.
                            If Not MWP.IsChecked Then
                                MWP.IsChecked = True
                                MWP.VPProcessList.Add(thisProcess)
                            Else
                                MWP.IsMulti = True
                                MWP.VPProcessList.Add(thisProcess)
                            End If
                        Else
                            WriteError($"{Date.Now.ToString} Check4MultiVplayerProcesses: der cosPlayer {titlePlayername} ist gestartet, aber NICHT in der config.json definiert --> beenden", True)
                            Killit(thisProcess)
                            Await KillWebView2Orphans()
                        End If
                    Else
                        WriteError($"{Date.Now.ToString} Check4MultiVplayerProcesses: der cosPlayer {thisProcess.MainWindowTitle} ist gestartet, aber hat keinen gültigen MainWindowTitle --> beenden", True)
                        Killit(thisProcess)
                        Await KillWebView2Orphans()
                    End If
                Next
            End If
            Dim MultiPlayerList As List(Of MultiVplayerP) = LocalPlayer.FindAll(Function(x) x.IsMulti)
            If Not MultiPlayerList Is Nothing AndAlso MultiPlayerList.Count > 0 Then
                For Each MPlayer In MultiPlayerList
                    WriteError($"{Date.Now.ToString} Check4MultiVplayerProcesses: Für den cosPlayer {MPlayer.Playername} sind {MPlayer.VPProcessList.Count.ToString} Prozesse gestartet --> alle beenden und clear cache", True)
                    'Exited EventHandler deaktivieren
                    MPlayer.Vplayer.VPProcess.EnableRaisingEvents = False
                    RemoveHandler MPlayer.Vplayer.VPProcess.Exited, AddressOf VPProcess_Exited
                    'alle gefundenen cosPlayer Prozesse beenden und killen
                    For Each mprocess As Process In MPlayer.VPProcessList
                        Killit(mprocess)
                        'killing the other web views when I kill the child, otherweise the new opened cosPlayer will crash ande prompting "Haender doch weg?"
                        Await KillWebView2Orphans()
                    Next
                    'Cache löschen der Players
                    Dim di As New IO.DirectoryInfo(ExeDir)
                    ' The cache folder sits under the parent of the exe folder, e.g. ExeDir
                    ' C:\cosWatcher\bin\ and player "newnew1" give C:\cosWatcher\newnew1\Cache.
                    Dim playerCacheDir As String = IO.Path.Combine(di.Parent.FullName, MPlayer.Playername, "Cache")
                    If System.IO.Directory.Exists(playerCacheDir) Then
                        Try
                            ' Recursive delete. A file still in use makes it fail, and that is
                            ' only logged.
                            System.IO.Directory.Delete(playerCacheDir, True)
                            WriteError($"{Date.Now.ToString} Check4MultiVplayerProcesses: Für den cosPlayer {MPlayer.Playername} wurde das Cache Verzeichnis {playerCacheDir} erfolgreich gelöscht", True)
                        Catch ex As Exception
                            WriteError($"{Date.Now.ToString} Check4MultiVplayerProcesses: Fehler beim Löschen des Cache Verzeichnis {playerCacheDir} für den cosPlayer {MPlayer.Playername}. Fehlermeldung: {ex.Message}", True)
                        End Try
                    Else
                        WriteError($"{Date.Now.ToString} Check4MultiVplayerProcesses: Für den cosPlayer {MPlayer.Playername} existiert im Moment kein Cache Verzeichnis in {playerCacheDir} --> nichts gelöscht", True)
                    End If
                Next
            End If
            Await KillWebView2Orphans()
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Used after a player restarted itself. Waits TTSWL (10000 ms), then adopts the first
    ''' cosPlayer process whose title carries this player's name and brings it to the front. If none
    ''' matches, the player comes back unchanged and still tied to the exited process.
    ''' </summary>
    Public Async Function GetPlayerProcessData(thePlayer As VplayerP) As Task(Of VplayerP)
        Dim vpchecked As VplayerP = thePlayer
        Try
            'Wait till Player is fully started
            Await Task.Delay(TTSWL)
            Dim allVPlayer As Process() = Process.GetProcessesByName(ProcessName)
            If Not (allVPlayer Is Nothing) AndAlso allVPlayer.Count > 0 Then
                For Each p As Process In allVPlayer
                    Try
                        Dim thisProcess As Process = Await CheckWaitMWT(p)
                        Dim GoodMWT As String = thisProcess.MainWindowTitle.ToLower
                        If (Not String.IsNullOrEmpty(GoodMWT) AndAlso GoodMWT.Contains(":")) Then
                            Dim titlePlayername = GoodMWT.Substring(0, GoodMWT.IndexOf(":"))
                            If (Not String.IsNullOrEmpty(titlePlayername)) AndAlso (titlePlayername.ToLower = thePlayer.Playername.ToLower) Then ' cosplayer_0     : Win 11 
                                Dim Player As VplayerP = VplayerPs.Find(Function(x) x.Playername.ToLower = titlePlayername.ToLower)
                                If (Player IsNot Nothing) Then
                                    RemoveHandler Player.VPProcess.Exited, AddressOf VPProcess_Exited
                                    Player.VPProcess = thisProcess
                                    Player.VPProcessHandle = thisProcess.MainWindowHandle
                                    Player.VPProcessID = thisProcess.Id
                                    Player.IsChecked = True
                                    Player.VPProcess.EnableRaisingEvents = True
                                    AddHandler Player.VPProcess.Exited, AddressOf VPProcess_Exited
                                    vpchecked = Player
                                    WriteError($"{Date.Now.ToString} GetPlayerProcessData: cosPlayer {titlePlayername} in den Vordergrund gestellt.", True)
                                    MakeTopMost(Player.VPProcessHandle)
                                    Exit For
                                End If
                            End If
                        Else
                            WriteError($"{Date.Now.ToString} GetPlayerProcessData: cosPlayer hat keinen gültigen MainWindowTitle: {GoodMWT} --> NICHT in den Vordergrund gestellt.", True)
                        End If
                    Catch ex As Exception
                        If (Not String.IsNullOrEmpty(ex.Message)) Then
                            If (ex.InnerException IsNot Nothing) Then
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                            Else
                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                            End If
                        End If
                    End Try
                Next
            End If

        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return vpchecked
    End Function
    ''' <summary>
    ''' Kills every msedgewebview2 process whose parent process can no longer be found. It relies on
    ''' WMI, so it works on Windows only. Each call starts with a TTSWS (1000 ms) wait, so calls
    ''' inside loops add a second each.
    ''' </summary>
    Public Async Function KillWebView2Orphans() As Task
        Try

            Await System.Threading.Tasks.Task.Delay(TTSWS)
            Dim killedProcessCount As Integer = 0
            Dim allWebView2 As Process() = Process.GetProcessesByName(WebView2ProcessName)
            If Not (allWebView2 Is Nothing) AndAlso allWebView2.Length > 0 Then
                For Each p As Process In allWebView2
                    Try
                        Using processHandle As System.Management.ManagementObject = New System.Management.ManagementObject("win32_process.handle='" & p.Id.ToString & "'")
                            processHandle.Get()
                            ' GetProcessById throws when the parent id is gone. That exception, or
                            ' any WMI failure, is what marks the process as orphaned. A parent id
                            ' now used by another process counts as alive.
                            Dim parentProcess As Process = Process.GetProcessById(Convert.ToInt32(processHandle("ParentProcessId")))
                        End Using
                    Catch ex As Exception
                        Killit(p)
                        killedProcessCount += 1
                    End Try
                Next
                If killedProcessCount > 0 Then
                    WriteError($"{Date.Now.ToString} KillWebView2Orphans: {killedProcessCount.ToString} verwaiste(r) {WebView2ProcessName} Prozess(e) beendet.", True)
                End If
            End If
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads the server time and writes it to the system clock. Main runs this before the first
    ''' Startup, so players start with the corrected time. No timeout is set, so an unreachable
    ''' server holds Main for HttpClient's default of 100 seconds.
    ''' </summary>
    Public Async Function SetSystemTimeAsync() As Task
        Dim httpClient = New HttpClient
        Try

            WriteError($"{Date.Now.ToString} SetSystemTime: Hole Datum/Zeit von {cddomain}", True)
            'In Webserverzeit holen
            Dim url As String = $"http://{cddomain}/CDManagement.svc/GetDateTime"

            Using request As New HttpRequestMessage(HttpMethod.Get, url)
                Using response As HttpResponseMessage = Await httpClient.SendAsync(request)
                    response.EnsureSuccessStatusCode()
                    Dim streamOut As String = Await response.Content.ReadAsStringAsync()
                    If Not String.IsNullOrEmpty(streamOut) Then
                        ' Drops five leading characters and the last one, then surrounding quotes.
                        ' A body shorter than 6 characters throws here and ends up in the log.
                        Dim value As String = streamOut.Substring(5, streamOut.Length - 6).Trim(ControlChars.Quote)
                        Dim parsedDate As DateTime
                        ' The exact day-first formats are tried first; the invariant-culture
                        ' fallback reads other layouts.
                        If Not DateTime.TryParseExact(value, {"dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy H:mm:ss"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                            If Not DateTime.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, parsedDate) Then
                                WriteError($"{Date.Now.ToString} SetSystemTime: Server-Antwort konnte nicht geparst werden: {streamOut}", True)
                                Return
                            End If
                        End If
                        ' The server time is taken as local time of this machine and turned into
                        ' UTC, which SetSystemTime expects. On a machine at UTC+1, a server time
                        ' of 10:00:00 is set as 09:00:00 UTC.
                        Dim utcDate = TimeZoneInfo.ConvertTimeToUtc(parsedDate, TimeZoneInfo.Local)
                        Dim systime = New SYSTEMTIME With {
                            .wYear = utcDate.Year,
                            .wMonth = utcDate.Month,
                            .wDay = utcDate.Day,
                            .wHour = utcDate.Hour,
                            .wMinute = utcDate.Minute,
                            .wSecond = utcDate.Second,
                            .wMilliseconds = utcDate.Millisecond
                        }
                        'SETEN METHODE
                        WriteError($"{Date.Now.ToString} SetSystemTime: Setze Datum/Zeit am Player", True)
                        Dim setSystemTimeReturn As UInteger = SetSystemTime(systime)
                        If setSystemTimeReturn = 0 Then ' setSystemTimeReturn = 0 = false, failed
                            WriteError($"{Date.Now.ToString} SetSystemTime: SetSystemTime hat false zurückgegeben (evtl. fehlende Admin-Rechte).", True)
                        End If
                    Else
                        WriteError($"{Date.Now.ToString} SetSystemTime: Leere Server-Antwort erhalten.", True)
                    End If
                End Using
            End Using
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        Finally
            httpClient?.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Installs a staged player update from update\cosplayer into ExeDir. Returns True whenever the
    ''' updatevp.txt marker was present, even if copying failed or the folder was missing, so
    ''' callers skip their own work for this round.
    ''' </summary>
    Private Async Function Check4Update(inStartup As Boolean) As Task(Of Boolean)
        Dim UpdateFound As Boolean = False
        Try
            'cosWatcher : 2.4.0.0
            'Update verify: einfaches File Abgleich
            'Update retry bei fehlerhaften Files
            'cosPlayer beim Update moeglicherweise nicht neu gestartet, jetzt fix
            'Zeitspanne beenden und starten Player: 5000 (bei langsamerem Start), vorher zu schnell bsp.: Nur 1 Player nach dem Update.
            'Fix: Bei Beenden des cosPlayer kurz warten, sonst startet der cosPlayer nicht mehr neu. Bsp. der Taste E cosPlayer neu starten (Punkt 71)
            'Fix: bei mehreren updates nur neusten Starten (VPlayerPs.Find(Function(x) x.Playername = titlePlayername.ToLower)
            'update delete file = updatevp.txt

            Dim UpdateMarkerFile As String = IO.Path.Combine(UpdateDir, "updatevp.txt")
            ' The marker must hold a timestamp, parsed with the machine culture. Unparsable or
            ' older than 15 minutes counts as stale: a marker stamped 10:00 is honoured until
            ' 10:15. After a stale marker is deleted, no update runs.
            If IO.File.Exists(UpdateMarkerFile) Then
                Try
                    Dim fileModTime As DateTime
                    If DateTime.TryParse(IO.File.ReadAllText(UpdateMarkerFile), fileModTime) Then
                        If DateTime.Compare(fileModTime.AddMinutes(15), DateTime.Now) < 0 Then
                            ' file older than 15 minutes
                            IO.File.Delete(UpdateMarkerFile)
                            WriteError("Check4Update: deleted outdated updatevp.txt", False)
                        End If
                    Else
                        ' invalid timestamp
                        IO.File.Delete(UpdateMarkerFile)
                        WriteError("Check4Update: deleted outdated updatevp.txt with invalid timestamp", False)
                    End If
                Catch ex As Exception
                    WriteError($"Check4Update: error checking / deleting outdated updatevp.txt, Error Message: {ex.Message}", False)
                End Try
            End If

            If IO.File.Exists(UpdateMarkerFile) Then
                UpdateFound = True
                'Update on host is available
                VPUpdaterunning = True

                ' The timer is paused so no tick runs between the kills and the copying. The
                ' Finally below restarts it.
                If Not theTimer Is Nothing Then
                    theTimer.Stop()
                    theTimer.Enabled = False
                End If
                WriteError($"{Date.Now.ToString} Check4Update: cosPlayer Update gefunden --> Bestehende cosPlayer Prozesse beenden...", True)

                'Kill all running cosPlayer
                WriteError($"{Date.Now.ToString} Check4Update: Warte absichtlich 5s damit keine locked Files und keine noch nicht beendeten Prozesse existieren", True)
                Dim allVPlayer As Process() = Process.GetProcessesByName(ProcessName)
                If Not (allVPlayer Is Nothing) AndAlso allVPlayer.Count > 0 Then
                    For Each p As Process In allVPlayer
                        Killit(p)
                    Next
                    WriteError($"{Date.Now.ToString} Check4Update: {allVPlayer.Count.ToString} bestehende(r) cosPlayer Prozess(e) beendet.", True)
                Else
                    WriteError($"{Date.Now.ToString} Check4Update: keine cosPlayer Prozesse aktiv.", True)
                End If
                Await KillWebView2Orphans()

                Dim UpdateFailed As Boolean = False
                Dim UpdateErrorText As String = ""
                Dim UpdateDirCosPlayer As String = IO.Path.Combine(UpdateDir, "cosplayer")
                If IO.Directory.Exists(UpdateDirCosPlayer) Then
                    ' Every file under update\cosplayer, subfolders included, maps to the same
                    ' relative path under ExeDir.
                    Dim UpdateFiles As String() = IO.Directory.GetFiles(UpdateDirCosPlayer, "*.*", IO.SearchOption.AllDirectories)
                    For Each filePath As String In UpdateFiles
                        If Not String.IsNullOrEmpty(filePath) Then
                            'UpdateFileFullPath 
                            Dim TargetFullPath As String = MapSourceFileToExeDir(UpdateDirCosPlayer, filePath)
                            Dim TargetDir As String = IO.Path.GetDirectoryName(TargetFullPath)
                            If Not String.IsNullOrEmpty(TargetDir) AndAlso Not IO.Directory.Exists(TargetDir) Then
                                IO.Directory.CreateDirectory(TargetDir)
                            End If
                            'Sichern neues File
                            Try
                                If IO.File.Exists($"{TargetFullPath}_save") Then
                                    IO.File.Delete($"{TargetFullPath}_save")
                                End If
                                If IO.File.Exists(TargetFullPath) Then
                                    ' Save current file
                                    IO.File.Copy(TargetFullPath, $"{TargetFullPath}_save")
                                End If
                            Catch ex As Exception
                                WriteError($"{Date.Now.ToString} Check4Update: Fehler beim Sichern von {TargetFullPath} in _save. Fehlermeldung: {ex.Message} ", True)
                                UpdateFailed = True
                                UpdateErrorText = ex.Message
                                Exit For
                            End Try
                        End If
                    Next
                    If Not UpdateFailed Then
                        Dim updatedVPaths As List(Of String) = New List(Of String)
                        'Kopieren neue Files
                        For Each filePath As String In UpdateFiles
                            If Not String.IsNullOrEmpty(filePath) Then
                                Dim TargetFullPath As String = MapSourceFileToExeDir(UpdateDirCosPlayer, filePath)
                                Try
                                    If IO.File.Exists(filePath) Then
                                        If IO.File.Exists(TargetFullPath) Then
                                            IO.File.Delete(TargetFullPath)
                                        End If
                                        IO.File.Copy(filePath, TargetFullPath)
                                        updatedVPaths.Add(TargetFullPath)
                                    Else
                                        WriteError($"{Date.Now.ToString} Check4Update: Fehler beim File kopieren update --> new von {filePath}. Fehlermeldung: Datei existiert nicht. ", True)
                                        UpdateFailed = True
                                        UpdateErrorText = $"{Date.Now.ToString} Check4Update: Fehler beim File kopieren update --> new von {filePath}. Fehlermeldung: Datei existiert nicht. "
                                        Exit For
                                    End If
                                Catch ex As Exception
                                    WriteError($"{Date.Now.ToString} Check4Update: Fehler beim File kopieren update --> new von {TargetFullPath}. Fehlermeldung: {ex.Message} ", True)
                                    UpdateFailed = True
                                    UpdateErrorText = ex.Message
                                    Exit For
                                End Try
                            End If
                        Next
                        ' Phase 3, on success, removes the backups. A backup that can't be deleted
                        ' is only logged.
                        If Not UpdateFailed Then
                            'Löschen von _save
                            For Each filePath As String In UpdateFiles
                                If Not String.IsNullOrEmpty(filePath) Then
                                    Dim TargetFullPath As String = MapSourceFileToExeDir(UpdateDirCosPlayer, filePath)
                                    Try
                                        If IO.File.Exists($"{TargetFullPath}_save") Then
                                            IO.File.Delete($"{TargetFullPath}_save")
                                        End If
                                    Catch ex As Exception
                                        WriteError($"{Date.Now.ToString} Check4Update: Fehler beim Löschen des _save Files {TargetFullPath}. Fehlermeldung: {ex.Message} ", True)
                                    End Try
                                End If
                            Next
                        Else
                            'Löschen alle Files die erfolgreich geupdated wurden von update
                            For Each filePath In updatedVPaths
                                Try
                                    If IO.File.Exists(filePath) Then IO.File.Delete(filePath)
                                    If IO.File.Exists($"{filePath}_save") Then IO.File.Copy($"{filePath}_save", filePath)
                                Catch exErr As Exception
                                End Try
                            Next
                            'original Files wiederherstellen
                            Dim AllSaveFiles As String() = IO.Directory.GetFiles(ExeDir, "*_save", IO.SearchOption.AllDirectories)
                            For Each filePath As String In AllSaveFiles
                                Try
                                    Dim originalFile As String = filePath.Replace("_save", "")
                                    If IO.File.Exists(originalFile) Then IO.File.Delete(originalFile)
                                    IO.File.Copy(filePath, originalFile)
                                    IO.File.Delete(filePath)
                                Catch ex As Exception
                                    WriteError($"{Date.Now.ToString} Check4Update: Fehler beim Originalzustand wiederherstellen (Step 2) von {filePath}. Fehlermeldung: {ex.Message} ", True)
                                End Try
                            Next
                        End If
                    Else
                        'original Files wiederherstellen
                        Dim AllSaveFiles As String() = IO.Directory.GetFiles(ExeDir, "*_save", IO.SearchOption.AllDirectories)
                        For Each filePath As String In AllSaveFiles
                            Try
                                Dim originalFile As String = filePath.Replace("_save", "")
                                If IO.File.Exists(originalFile) Then IO.File.Delete(originalFile)
                                IO.File.Copy(filePath, originalFile)
                                IO.File.Delete(filePath)
                            Catch ex As Exception
                                WriteError($"{Date.Now.ToString} Check4Update: Fehler beim Originalzustand wiederherstellen von {filePath}. Fehlermeldung: {ex.Message} ", True)
                            End Try
                        Next
                    End If

                    'Update beendet: Cleanup
                    Dim UpdateStatusFN As String = IO.Path.Combine(UpdateDir, "updatevp_status.txt")
                    If IO.File.Exists(UpdateStatusFN) Then
                        IO.File.Delete(UpdateStatusFN)
                    End If
                    If UpdateFailed Then
                        WriteError($"{Date.Now.ToString} Check4Update: Fehler beim Kopieren der Update Files. Originalzustand wurde wieder hergestellt.", True)
                        Try
                            Using objUpdateVPStatusFile As IO.StreamWriter = IO.File.CreateText(UpdateStatusFN)
                                objUpdateVPStatusFile.Write($"{UpdateErrorText}")
                                objUpdateVPStatusFile.Close()
                            End Using
                        Catch ex As Exception
                            WriteError($"Check4Update: error creating {UpdateStatusFN}, Error Message: {ex.Message}")
                        End Try
                    Else
                        WriteError($"{Date.Now.ToString} Check4Update: cosPlayer Update war erfolgreich.", True)
                        Try
                            Using objUpdateVPStatusFile As IO.StreamWriter = IO.File.CreateText(UpdateStatusFN)
                                objUpdateVPStatusFile.Write($"true")
                                objUpdateVPStatusFile.Close()
                            End Using
                        Catch ex As Exception
                            WriteError($"Check4Update: error creating {UpdateStatusFN}, Error Message: {ex.Message}")
                        End Try
                    End If
                    Try
                        If IO.File.Exists(UpdateMarkerFile) Then
                            IO.File.Delete(UpdateMarkerFile)
                        End If
                        ' The marker and staged files are removed whatever the outcome, so a
                        ' failed update is not retried unless it is staged again. The folder named
                        ' after this process's bitness (x64 or x86) goes as well.
                        DeleteDirectoryRecursive(UpdateDirCosPlayer)
                        If IO.Directory.Exists(IO.Path.Combine(UpdateDir, bitness)) Then DeleteDirectoryRecursive(IO.Path.Combine(UpdateDir, bitness))
                    Catch ex As Exception
                        WriteError($"{Date.Now.ToString} Check4Update: Fehler beim Löschen der Update Files. Fehlermeldung: {ex.Message} ", True)
                    End Try
                Else
                    ' Without staged files the marker is still removed, True is still returned,
                    ' and outside startup all players are restarted below.
                    WriteError($"{Date.Now.ToString} Check4Update: cosPlayer Update Verzeichnis existiert nicht, Update abgebrochen: {UpdateDirCosPlayer}", True)
                    If IO.File.Exists(UpdateMarkerFile) Then
                        IO.File.Delete(UpdateMarkerFile)
                    End If
                End If
                VPUpdaterunning = False
                'Starte den Player neu
                If inStartup Then
                    'nur falls cosWatcher gerade erst startet. Falls Windows angesteckt wird und cosWatcher bereits die Player steuert muss die Neustart Massnahme der Player bei einem Update übernommen werden.
                Else
                    Await Startup(False)
                End If
            End If
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        Finally
            ' Only a timer this function paused for an update is restarted here; otherwise the
            ' caller's own check is still running and restarts it when done.
            If (theTimer IsNot Nothing) AndAlso UpdateFound Then
                theTimer.Enabled = True
                theTimer.Start()
            End If
        End Try
        Return UpdateFound
    End Function
    Private Async Sub OnTimedEvent(source As Object, e As System.Timers.ElapsedEventArgs)
        Await CheckProcess()
    End Sub
    ''' <summary>
    ''' Raised on a thread-pool thread when a watched player process ends. While an update is being
    ''' installed the kills are expected, so nothing happens here. Otherwise the check timer is
    ''' paused for the whole handler and restarted in the Finally below.
    ''' </summary>
    Private Async Sub VPProcess_Exited(sender As Object, e As EventArgs)
        If Not VPUpdaterunning Then
            'stop timer
            Try
                If Not theTimer Is Nothing Then
                    theTimer.Stop()
                    theTimer.Enabled = False
                End If
                Dim affectedProcess As Process = CType(sender, Process)
                Dim affectedVPlayerP As VplayerP = Nothing
                If Not (affectedProcess.Id = 0) Then
                    ' Lookup is by process id first. The fallback name is that of the player whose
                    ' process object raised the event: an adopted process has no start info to read.
                    affectedVPlayerP = FindPlayerInLocalDB(affectedProcess.Id, If(VplayerPs.Find(Function(x) x.VPProcess Is affectedProcess)?.Playername, ""))
                    If Not (affectedVPlayerP Is Nothing) Then
                        ' Exit code 99, logged as a plain exit, gets a full StartPlayer restart.
                        ' Code 1, logged as a restart by the player itself, only waits for the new
                        ' process and adopts it. Any other code does nothing here; the next
                        ' CheckProcess tick restarts the player if AutoStart is set.
                        If affectedProcess.ExitCode = 99 Then
                            WriteError($"{Date.Now.ToString} VPProcess_Exited: cosPlayer {affectedVPlayerP.Playername} wurde beendet (Exit). Exit time: {affectedProcess.ExitTime.ToString}, Exit code: {affectedProcess.ExitCode.ToString} --> Da Exit neu starten", True)
                            Dim newVPlayer As VplayerP = Await StartPlayer(affectedVPlayerP)
                            affectedVPlayerP = newVPlayer
                        ElseIf affectedProcess.ExitCode = 1 Then
                            WriteError($"{Date.Now.ToString} VPProcess_Exited: cosPlayer {affectedVPlayerP.Playername} wurde beendet (Restart). Exit time: {affectedProcess.ExitTime.ToString}, Exit code: {affectedProcess.ExitCode.ToString} --> Da Restart NICHT neu starten", True)
                            Dim checkPlayer As VplayerP = Await GetPlayerProcessData(affectedVPlayerP)
                            affectedVPlayerP = checkPlayer
                        End If
                    Else
                        ' 66 only changes the log text. An unknown player is never restarted from
                        ' here.
                        If (affectedProcess.ExitCode = 66) Then
                            WriteError($"{Date.Now.ToString} VPProcess_Exited: ein unbekannter cosPlayer wurde unerwartet beendet. Exit time: {affectedProcess.ExitTime.ToString}, Exit code: {affectedProcess.ExitCode.ToString} --> kein Bildschirm gefunden für den Player --> nichts tun", True)
                        Else
                            WriteError($"{Date.Now.ToString} VPProcess_Exited: ein unbekannter cosPlayer wurde unerwartet beendet. Exit time: {affectedProcess.ExitTime.ToString}, Exit code: {affectedProcess.ExitCode.ToString} --> nichts tun", True)
                        End If
                    End If
                End If
            Catch ex As Exception
                If (Not String.IsNullOrEmpty(ex.Message)) Then
                    If (ex.InnerException IsNot Nothing) Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                    End If
                End If
            Finally
                If Not theTimer Is Nothing Then
                    theTimer.Enabled = True
                    theTimer.Start()
                End If
            End Try
        End If

    End Sub
    '_____________________________________________________________________________________________
    ' Correct window even if the app name is too long
    '_____________________________________________________________________________________________
    Private Async Function CheckWaitMWT(p As Process) As Task(Of Process)
        Dim processResult As Process = p
        Try
            If (Not String.IsNullOrEmpty(p.MainWindowTitle)) AndAlso p.MainWindowTitle.Contains(":") Then
                Return p
            End If
            Dim RetryIntervall As Integer = TTSRIntervall
            Dim RetryCounter As Integer = 1
            While RetryCounter <= RetryIntervall
                WriteError($"{Date.Now.ToString} CheckWaitMWT: warte auf Start von cosPlayer. Intervall: {RetryCounter.ToString}", True)
                Await Threading.Tasks.Task.Delay(TTSWI)
                ' A fresh Process object is fetched each round because a Process instance keeps
                ' the main window data it read first.
                Dim thisProcess As Process = Process.GetProcessById(p.Id)
                If Not thisProcess Is Nothing AndAlso Not String.IsNullOrEmpty(thisProcess.MainWindowTitle) AndAlso thisProcess.MainWindowTitle.Contains(":") Then
                    processResult = thisProcess
                    Exit While
                End If
                RetryCounter += 1
            End While
        Catch ex As Exception
            If (Not String.IsNullOrEmpty(ex.Message)) Then
                If (ex.InnerException IsNot Nothing) Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        ' If no title appears, or the process is gone and GetProcessById throws, the original
        ' object comes back unchanged. Callers must still check the title.
        Return processResult
    End Function
End Module
