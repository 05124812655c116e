Imports System.IO.Ports

''' <summary>Serial devices (SerComm) as the player opens them from serial.json, each on a socat pseudo-terminal pair.</summary>
Public Class SerialTests

    ''' <summary>A socat pair: the player opens COMn beside its exe, the test plays the device on the other end.</summary>
    Private NotInheritable Class Device
        Implements IDisposable
        ''' <summary>
        ''' Kept so Dispose can kill it.
        ''' </summary>
        Private ReadOnly Socat As Process
        Public ReadOnly Port As SerialPort

        Public Sub New(name As String)
            ' The test's end gets a GUID suffix in the temp folder, while the player's end is the
            ' bare name, such as COM7, in the exe folder, matching the Comport in serial.json.
            Dim deviceEnd As String = Path.Combine(Path.GetTempPath(), name & "_" & Guid.NewGuid().ToString("N"))
            Socat = Process.Start("socat", $"pty,raw,echo=0,link={Path.Combine(PlayerHost.ExeDir, name)} pty,raw,echo=0,link={deviceEnd}")
            ' socat makes both links asynchronously, and opening the port before they exist would
            ' fail.
            PlayerHost.WaitFor(Function() File.Exists(deviceEnd) AndAlso File.Exists(Path.Combine(PlayerHost.ExeDir, name)), "socat")
            ' The ten-second timeout makes a byte that never comes fail with a TimeoutException
            ' instead of hanging the test.
            Port = New SerialPort(deviceEnd) With {.ReadTimeout = 10000}
            Port.Open()
        End Sub

        Public Sub Send(line As String)
            ' The carriage return matches pad's ReceiveEOL "cr".
            Port.Write(line & vbCr)
        End Sub

        Public Function Receive(count As Integer) As Byte()
            Dim data(count - 1) As Byte
            Dim read As Integer = 0
            ' Read may return fewer bytes than asked, so the loop fills the rest of the buffer;
            ' for count 5, reads of 2 and 3 fill data(0..1) and then data(2..4).
            While read < count
                read += Port.Read(data, read, count - read)
            End While
            Return data
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Port.Close()
            Socat.Kill()
        End Sub
    End Class

    ''' <summary>
    ''' pad reads ASCII lines, lamp writes ASCII ending in a line feed, and relay writes hex.
    ''' </summary>
    Private Const SerialJson As String = "{""version"":1,""serials"":[" &
        "{""pid"":""pad"",""Name"":""pad"",""Comport"":""COM7"",""Protocol"":""ascii"",""ReceiveEOL"":""cr"",""commands"":[" &
            "{""Name"":""button"",""ReadCommand"":""BTN?"",""isRead"":true,""cid"":""b1"",""Targets"":[{""type"":""cos"",""eventid"":""ev1"",""datas2send"":[{""parameter"":""p"",""value"":""1""}]}]}," &
            "{""Name"":""light"",""ReadCommand"":""LIGHT"",""isRead"":true,""cid"":""b2"",""log"":true,""intervall"":60,""logvalue"":""on"",""Targets"":[{""type"":""local"",""eventid"":""lamp"",""datas2send"":[{""parameter"":""v"",""value"":""AB""}]}]}]}," &
        "{""pid"":""lamp"",""Name"":""lamp"",""Comport"":""COM8"",""Protocol"":""ascii"",""SendEOL"":""lf"",""commands"":[" &
            "{""Name"":""lamp"",""cid"":""lamp"",""isWrite"":true,""StartCommand"":""<"",""EndCommand"":"">""}," &
            "{""Name"":""strip"",""cid"":""strip"",""isWrite"":true,""Valuerule"":""*52""}]}," &
        "{""pid"":""relay"",""Name"":""relay"",""Comport"":""COM9"",""Protocol"":""hex"",""commands"":[" &
            "{""Name"":""relay"",""cid"":""relay"",""isWrite"":true,""StartCommand"":""AA"",""EndCommand"":""55""}]}]}"

    Private Shared Function Start() As PlayerHost
        Return New PlayerHost(prepare:=Sub(h) File.WriteAllText(Path.Combine(PlayerHost.ExeDir, "serial.json"), SerialJson))
    End Function

    ''' <summary>A matching line goes to the page (target cos) or to the device that owns the target command (target local).</summary>
    <Fact>
    Public Sub LinesFromADeviceReachThePageAndOtherDevices()
        ' The Devices come first in the Using list so their links exist before the player starts;
        ' Using disposes in reverse order, host first.
        Using pad As New Device("COM7"), lamp As New Device("COM8"), relay As New Device("COM9"), host As PlayerHost = Start()
            Assert.Equal(3, host.Form.SerCommList.Count)
            pad.Send("BTN5")
            ' "BTN5" matches "BTN?", and the cos target sends datas2send as {"p":"1"} in a page
            ' eventtrigger for ev1.
            PlayerHost.WaitFor(Function() host.PageScripts().Contains("DataManagement('eventtrigger','ev1','{""p"":""1""}');"), "the page event")
            pad.Send("LIGHT")
            ' The lamp command's "<" and ">" around AB, plus the line feed of SendEOL lf, make
            ' five bytes.
            Assert.Equal("<AB>" & vbLf, Text.Encoding.ASCII.GetString(lamp.Receive(5)))
        End Using
    End Sub

    ''' <summary>A logging command writes its line into the day's ItemReport file.</summary>
    <Fact>
    Public Sub LoggingCommandWritesTheItemReport()
        Using pad As New Device("COM7"), lamp As New Device("COM8"), relay As New Device("COM9"), host As PlayerHost = Start()
            ' The file is named by the day as dd.MM.yyyy plus "_S.json".
            Dim report As String = Path.Combine(PlayerHost.ItemReportPath, Date.Now.Date.ToString("dd.MM.yyyy") & "_S.json")
            pad.Send("LIGHT")
            PlayerHost.WaitFor(Function() File.Exists(report), "the item report")
            Dim lines As String() = File.ReadAllLines(report)
            ' Despite the .json name, the file holds comma-separated text: this header, then a row
            ' per logged line.
            Assert.Equal("cid,Name,Description,Command,Time,Value", lines(0))
            ' The row holds cid b2, Name light, an empty Description and Command LIGHT; the
            ' changing Time is not checked, and the row ends with logvalue "on".
            Assert.StartsWith("b2,light,,LIGHT,", lines(1))
            Assert.EndsWith(",on", lines(1))
        End Using
    End Sub

    ''' <summary>WriteSerialCommand writes to the listed ports: start/end commands, the *52 rule, line ending, hex output.</summary>
    <Fact>
    Public Sub WriteSerialCommandWritesToTheListedPorts()
        Using pad As New Device("COM7"), lamp As New Device("COM8"), relay As New Device("COM9"), host As PlayerHost = Start()
            Dim vi2vp As Object = host.HostObject("vi2vp")
            ' Ports, cid and value are split at ";", giving "<CD>" plus the line feed.
            vi2vp.WriteSerialCommand("COM8;lamp;CD")
            Assert.Equal("<CD>" & vbLf, Text.Encoding.ASCII.GetString(lamp.Receive(5)))
            vi2vp.WriteSerialCommand("COM8;strip;x")
            ' Valuerule "*52" repeats the value 52 times, and with the line feed that is 53 bytes.
            Assert.Equal(New String("x"c, 52) & vbLf, Text.Encoding.ASCII.GetString(lamp.Receive(53)))
            ' Ports are split at ",", and the hex protocol sends AA, 01 and 55 as three raw bytes.
            vi2vp.WriteSerialCommand("COM9,COM8;relay;01")
            Assert.Equal({&HAA, &H1, &H55}, relay.Receive(3).Select(Function(b) CInt(b)).ToArray())
        End Using
    End Sub

    ''' <summary>"?" matches any one character of a line of the pattern's length; without it the match is exact.</summary>
    <Fact>
    Public Sub ReadCommandMatching()
        Using pad As New Device("COM7"), lamp As New Device("COM8"), relay As New Device("COM9"), host As PlayerHost = Start()
            ' Only BTN9 matches: BTX5 differs, "light" differs in case from LIGHT, BTN is one
            ' character short and BTN55 one too long for "BTN?".
            pad.Send("BTX5")
            pad.Send("light")
            pad.Send("BTN")
            pad.Send("BTN55")
            pad.Send("BTN9")
            PlayerHost.WaitFor(Function() host.PageScripts().Any(Function(s) s.StartsWith("DataManagement")), "the page event")
            ' The pause lets a wrongly matched line raise a second event before the count.
            Thread.Sleep(300)
            Assert.Single(host.PageScripts().Where(Function(s) s.StartsWith("DataManagement")))
            ' An empty lamp buffer shows that "light" did not fire LIGHT.
            Assert.Equal(0, lamp.Port.BytesToRead)
            Assert.DoesNotContain("UseCommand", host.ErrorLog())
        End Using
    End Sub
End Class
