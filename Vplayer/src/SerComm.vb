' Drives one serial controller described by an scomm configuration: the constructor copies its
' settings, opens the port and, when any command reads, starts listening for lines. Each received
' line is matched against every command's ReadCommand by UseCommand; a match raises events in the
' player for "cos" targets, writes to other controllers in the player's SerCommList for "local"
' targets, and may append a row to the daily report through addItemReportS. LogTimer throttles
' that reporting by counting each command's iTick down once a second and re-arming its canLog
' flag. Outgoing frames are built and sent by Write2Port, reached from WriteLocalCommand or from
' another controller's local target. The serial receive thread, the timer's thread-pool thread and
' report tasks all touch the same Command objects, and Close shuts the port and stops and disposes
' the timer.
Imports System.ComponentModel
Imports System.Dynamic
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.CompilerServices

Public Class SerComm

    ''' <summary>
    ''' Created in Init only when the configuration has at least one command; otherwise it stays
    ''' Nothing.
    ''' </summary>
    Private _serialPort As SerialPort

    ''' <summary>
    ''' The configuration this controller was built from; Write2Port still reads its SendEOL on
    ''' every send.
    ''' </summary>
    Private _sp As scomm
    Public pid As String = "" 'id of serial controller
    Public name As String = "" 'name of serial controller
    Public Port As String = "" 'COM port name the controller was opened on
    Private description As String = "" 'description of serial controller
    Private protocol As String = "" 'supported protocol of serial controller
    ''' <summary>
    ''' Set to True by the constructor before Init runs, so it is True even when Init fails or skips
    ''' the port.
    ''' </summary>
    Public isUsed As Boolean = False 'is use to execute cos functions
    ''' <summary>
    ''' True only once Open succeeded in Init; a "local" target in another controller writes here
    ''' only when this is True.
    ''' </summary>
    Public isInitialized As Boolean = False 'is initialized by calling init
    ''' <summary>
    ''' True when at least one command has isRead set; decides whether StartReading runs.
    ''' </summary>
    Private canRead As Boolean = False 'true if serial commands are execute
    ''' <summary>
    ''' True when at least one command has isWrite set; both WriteLocalCommand and "local" targets
    ''' require it.
    ''' </summary>
    Private canWrite As Boolean = False 'true if serial commands can be executed from cos

    ''' <summary>
    ''' Case-sensitive comparer under the de-DE culture, used by UseCommand for commands without "?"
    ''' wildcards.
    ''' </summary>
    Private _stringComparer As StringComparer
    ''' <summary>
    ''' Holds the same list object as sc.commands, not a copy, so iTick and canLog changes land on
    ''' the configuration's Command objects.
    ''' </summary>
    Private AllCommands As New List(Of scomm.Command)


    ''' <summary>
    ''' Taken once at construction from VplayerF.Current; every error and event goes through this
    ''' instance.
    ''' </summary>
    Private MyVplayer As VplayerF = VplayerF.Current

    ''' <summary>
    ''' A System.Timers.Timer, so Elapsed runs on a thread-pool thread alongside the serial receive
    ''' thread.
    ''' </summary>
    Private LogTimer As New Timers.Timer

    Public Sub New(sc As scomm)


        ' Kept so Write2Port can read SendEOL later.
        _sp = sc
        ' Culture-aware comparison: "ABC" and "abc" differ because ignoreCase is False.
        _stringComparer = StringComparer.Create(New System.Globalization.CultureInfo("de-DE"), False)
        isUsed = True
        Init(sc)
    End Sub

    ''' <summary>
    ''' Nothing is configured unless the command list is non-empty: a Nothing list makes the ?.
    ''' comparison Nothing, which If treats as False.
    ''' </summary>
    Private Sub Init(sc As scomm)
        Try
            If sc.commands?.Count > 0 Then
                If Not String.IsNullOrEmpty(sc.pid) Then
                    pid = sc.pid
                End If
                If Not String.IsNullOrEmpty(sc.Name) Then
                    name = sc.Name
                End If
                If Not String.IsNullOrEmpty(sc.Description) Then
                    description = sc.Description
                End If

                If Not String.IsNullOrEmpty(sc.Protocol) Then
                    protocol = sc.Protocol
                End If
                If sc.commands?.Count > 0 Then

                    ' Only non-empty command lists reach here, so this always replaces the initial
                    ' empty list.
                    AllCommands = sc.commands

                End If

                ' A single command with isRead or isWrite is enough to enable reading or writing
                ' for the whole controller.
                For Each aCom As scomm.Command In AllCommands
                    If aCom.isRead = True Then
                        canRead = True
                    End If
                    If aCom.isWrite = True Then
                        canWrite = True
                    End If
                Next

                _serialPort = New SerialPort()
                ' SetPortName falls back to "com3" when Comport is empty or does not start with
                ' "com".
                _serialPort.PortName = Me.SetPortName(sc.Comport)
                Port = _serialPort.PortName
                _serialPort.BaudRate = Me.SetPortBaudRate(sc.Baudrate)
                _serialPort.Parity = Me.SetPortParity(sc.Parity)
                _serialPort.DataBits = Me.SetPortDataBits(sc.Databits)
                _serialPort.StopBits = Me.SetPortStopBits(sc.Stopbits)
                _serialPort.Handshake = Me.SetPortHandshake(sc.Handshake)
                ' ReadLine and Write give up after 500 ms; DataReceivedHandler swallows read
                ' timeouts, while Write2Port logs write timeouts.
                _serialPort.ReadTimeout = 500
                _serialPort.WriteTimeout = 500
                ' ReadLine ends a received line at ReceiveEOL.
                Select Case If(sc.ReceiveEOL, "").ToLower
                    Case "cr+lf"
                        _serialPort.NewLine = vbCrLf
                    Case "cr"
                        _serialPort.NewLine = vbCr
                    Case "lf"
                        _serialPort.NewLine = vbLf
                End Select

                ' Repeats the assignment above; AllCommands still refers to sc.commands.
                AllCommands = sc.commands

                ' An open failure is logged here without leaving Init, so logging setup and
                ' StartReading still run with isInitialized False.
                Try
                    If Not _serialPort.IsOpen Then
                        _serialPort.Open()
                    End If

                    isInitialized = True
                Catch ex As Exception
                    ' Logs the message plus the innermost of at most two inner-exception levels;
                    ' every method in this class ends with this same pattern.
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            MyVplayer.WriteError($"{GetCaller("Init")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                        Else
                            MyVplayer.WriteError($"{GetCaller("Init")}: Fehlermeldung: {ex.Message}")
                        End If
                    End If
                End Try
                ' Only commands with log set and a non-zero intervall take part in reporting; they
                ' start with canLog True, so their first match is reported at once.
                Dim addreporterS As Boolean = False
                For Each aCom As scomm.Command In AllCommands
                    If aCom.log = True AndAlso aCom.intervall <> Nothing AndAlso aCom.intervall <> 0 Then
                        aCom.iTick = aCom.intervall
                        aCom.canLog = True
                        addreporterS = True
                    End If
                Next

                ' The timer is started only when at least one command qualified above.
                If addreporterS = True Then
                    LogTimer.AutoReset = True
                    ' One tick per second, so intervall counts seconds.
                    LogTimer.Interval = 1000 'Eine Sekunde
                    LogTimer.Enabled = True
                    AddHandler LogTimer.Elapsed, AddressOf LogTimer_tick
                End If
                ' StartReading may open the port again if the open above failed.
                If canRead = True Then
                    StartReading()
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("Init")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("Init")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Counts each logging command down by one per second; with intervall 5, iTick goes 5, 4, ...
    ''' 0, -1 and on the sixth tick resets to 5 and re-arms canLog, whether or not the command
    ''' matched in between.
    ''' </summary>
    Private Sub LogTimer_tick(source As Object, e As Timers.ElapsedEventArgs)

        Try
            ' The filter checks only log, not intervall, so it also walks commands that were not
            ' armed in Init.
            For Each aCommand As scomm.Command In AllCommands.Where(Function(x) x.log = True)
                aCommand.iTick -= 1
                If aCommand.iTick < 0 Then
                    aCommand.iTick = aCommand.intervall
                    aCommand.canLog = True
                End If
            Next

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("LogTimer_tick")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("LogTimer_tick")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Called from Init only when canRead is True.
    ''' </summary>
    Private Sub StartReading()
        Try

            ' The handler is attached before opening so no data event is missed after Open.
            AddHandler _serialPort.DataReceived, AddressOf DataReceivedHandler
            If Not _serialPort.IsOpen Then
                _serialPort.Open()
            End If
            ' Mono's SerialPort raises no DataReceived: there a reader polls the port instead.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                ' The loop ends once Close shuts the port; the handler is called with Nothing
                ' because it only passes e on to its own recursive call.
                Task.Run(Async Function()
                             While _serialPort.IsOpen
                                 ' Sleeps 50 ms only when nothing is waiting, so a burst of lines
                                 ' is drained without delay.
                                 If _serialPort.BytesToRead > 0 Then
                                     DataReceivedHandler(_serialPort, Nothing)
                                 Else
                                     Await Task.Delay(50)
                                 End If
                             End While
                         End Function)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("StartReading")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("StartReading")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This runs on a SerialPort worker thread, not on the UI thread. Each line read is tested
    ''' against every command, so one line can trigger several commands; lines that arrived with it
    ''' are read and tested after it.
    ''' </summary>
    Private Sub DataReceivedHandler(sender As Object, e As SerialDataReceivedEventArgs)
        Try
            Dim indata As String = ""
            ' A timeout or any other read error leaves indata empty, and the call then does
            ' nothing.
            Try
                indata = _serialPort.ReadLine()
            Catch ex1 As Exception
            End Try
            If Not String.IsNullOrEmpty(indata) Then
                ' Removes end-of-line characters ReadLine left behind, e.g. the CR of a CR+LF line
                ' when NewLine is LF.
                indata = indata.Replace(vbCr, "").Replace(vbLf, "")

                ' Every command is tested, not only the first match, so one line can fire several
                ' commands.
                For Each aCom As scomm.Command In AllCommands
                    If UseCommand(indata, aCom.ReadCommand) Then

                        Console.WriteLine($"ReadInput: Command: {aCom.ReadCommand}, CName: {aCom.Name}")
                        ' canLog is cleared before the report is queued so further matches before
                        ' the timer re-arms it are not reported again.
                        If aCom.canLog = True Then
                            aCom.canLog = False
                            ' The report is written on a separate task so file I/O does not hold
                            ' up the serial thread.
                            Task.Run(Sub() Me.addItemReportS(aCom))
                        End If

                        ' A matched command without targets only writes an error.
                        If aCom.Targets.Count > 0 Then
                            For Each aTarget As scomm.target In aCom.Targets

                                ' Target types are compared case-sensitively; any type other than
                                ' "cos" or "local" is ignored.
                                If aTarget.type = "cos" Then
                                    If aTarget.datas2send.Count > 0 Then
                                        ' An ExpandoObject used as a dictionary serializes to a
                                        ' flat JSON object, e.g. parameters "a" and "b" give
                                        ' {"a":...,"b":...}; a repeated parameter name makes Add
                                        ' throw, which the outer catch logs and which ends
                                        ' handling of this line.
                                        Dim obj As IDictionary(Of String, Object) = New ExpandoObject
                                        Dim haserror As Boolean = False
                                        For Each aData As scomm.datas In aTarget.datas2send
                                            ' One data item with an empty parameter name makes the
                                            ' event fire with an empty payload instead of partial
                                            ' JSON.
                                            If String.IsNullOrEmpty(aData.parameter) Then
                                                haserror = True
                                                Exit For
                                            Else
                                                obj.Add(aData.parameter, aData.value)
                                            End If
                                        Next
                                        If haserror = True Then
                                            MyVplayer.TriggerEventinVI(aTarget.eventid, "", "")

                                        Else

                                            Dim json As String
                                            ' Null values are dropped from the JSON, and the
                                            ' output is one line without indentation.
                                            Dim settings As New Newtonsoft.Json.JsonSerializerSettings
                                            settings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                                            settings.Formatting = Newtonsoft.Json.Formatting.None
                                            json = Newtonsoft.Json.JsonConvert.SerializeObject(obj, settings)

                                            MyVplayer.TriggerEventinVI(aTarget.eventid, "", json)

                                        End If
                                    Else
                                        MyVplayer.TriggerEventinVI(aTarget.eventid, "", "")

                                    End If
                                ElseIf aTarget.type = "local" Then
                                    ' The event id of a "local" target names the cid of a command
                                    ' on some controller; every controller holding such a cid
                                    ' (case-insensitive) is a receiver.
                                    If aTarget.datas2send.Count > 0 Then

                                        'hier den port ermitteln und schreiben

                                        Dim found As List(Of SerComm) = MyVplayer.SerCommList.FindAll(Function(x) x.AllCommands.Any(Function(y) y.cid.ToLower = aTarget.eventid.ToLower))

                                        ' Each data value is written in turn to every found
                                        ' controller, so two values and two controllers give four
                                        ' writes.
                                        If found.Count > 0 Then
                                            For Each atData As scomm.datas In aTarget.datas2send
                                                For Each aSC As SerComm In found
                                                    ' Only the receiving controller's canWrite is
                                                    ' checked here; unlike WriteLocalCommand, the
                                                    ' command's own isWrite flag is not required.
                                                    If aSC.canWrite = True AndAlso aSC.isInitialized = True Then
                                                        Dim WriteCom As scomm.Command = aSC.AllCommands.Find(Function(y) y.cid.ToLower = aTarget.eventid.ToLower)
                                                        If WriteCom IsNot Nothing Then
                                                            ' The receiver's own protocol is passed, so the same
                                                            ' value goes out as text or as hex bytes depending
                                                            ' on that controller.
                                                            aSC.Write2Port(WriteCom, aSC.protocol, atData.value)
                                                        End If
                                                    End If
                                                Next

                                            Next

                                        End If


                                    End If

                                End If

                            Next
                        Else
                            MyVplayer.WriteError($"No Target for CommandID {aCom.cid} defined")
                        End If
                    End If
                Next

                ' One event can bring several lines; the next complete one is handled the same way.
                If _serialPort.BytesToRead > 0 Then DataReceivedHandler(sender, e)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("DataReceivedHandler")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("DataReceivedHandler")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when input equals ReadCommand, where each "?" in ReadCommand accepts any single
    ''' character; e.g. "A?C" matches "ABC" and "AXC" but not "AB" or "ABCD".
    ''' </summary>
    Private Function UseCommand(input As String, ReadCommand As String) As Boolean
        Dim result As Boolean = False
        Try
            If ReadCommand.Contains("?") Then
                ' The wildcard path compares characters ordinally and case-sensitively, not with
                ' _stringComparer.
                Dim inarr As Char() = input.ToCharArray
                Dim rdarr As Char() = ReadCommand.ToCharArray
                ' Only an input of the pattern's length can match.
                Dim hasfalse As Boolean = inarr.Length <> rdarr.Length
                ' The loop runs over the shorter length so indexing stays in range when lengths
                ' differ; a length mismatch already makes the result False.
                For i As Integer = 0 To Math.Min(inarr.Length, rdarr.Length) - 1
                    If rdarr(i) = "?"c Then

                    Else
                        If inarr(i).Equals(rdarr(i)) = False Then
                            hasfalse = True
                            Exit For
                        End If
                    End If
                Next
                If hasfalse = False Then
                    result = True
                End If
            Else
                ' Without "?" the whole line must equal the pattern under the de-DE,
                ' case-sensitive comparer.
                If _stringComparer.Equals(input, ReadCommand) = True Then
                    result = True
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("UseCommand")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("UseCommand")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Closing the port also ends the polling loop started by StartReading.
    ''' </summary>
    Public Sub Close()
        Try

            If _serialPort.IsOpen Then
                _serialPort.Close()
            End If
            ' Detaching after Close keeps the handler from running on a closed port.
            RemoveHandler _serialPort.DataReceived, AddressOf DataReceivedHandler
            LogTimer.Stop()
            RemoveHandler LogTimer.Elapsed, AddressOf LogTimer_tick
            ' The timer is disposed, so it is not restarted on this instance.
            LogTimer.Dispose()
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("Close")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("Close")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns portName unchanged when it starts with "com" in any case, otherwise "com3"; e.g.
    ''' "COM7" stays "COM7", "" gives "com3".
    ''' </summary>
    Public Function SetPortName(portName As String) As String
        Dim result As String = "com3"
        Try
            If Not String.IsNullOrEmpty(portName) AndAlso portName.ToLower.StartsWith("com") Then
                result = portName
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("SetPortName")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("SetPortName")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Zero, which is also what Nothing means for an Integer, selects 115200; any other value is
    ''' passed through unchecked.
    ''' </summary>
    Public Function SetPortBaudRate(baudRate As Integer) As Integer
        Dim result As Integer = 115200
        Try
            If baudRate <> Nothing AndAlso baudRate <> 0 Then
                result = baudRate
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("SetPortBaudRate")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("SetPortBaudRate")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parses the name case-insensitively, e.g. "even" gives Parity.Even; an unknown name throws,
    ''' is logged, and leaves Parity.None.
    ''' </summary>
    Private Function SetPortParity(parity As String) As Parity
        Dim result As Parity = IO.Ports.Parity.None
        Try
            If Not String.IsNullOrEmpty(parity) Then
                result = [Enum].Parse(GetType(Parity), parity, True)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("SetPortParity")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("SetPortParity")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try


        Return result
    End Function
    ''' <summary>
    ''' Zero selects 8 data bits; other values are passed through and checked only when the
    ''' SerialPort property is set.
    ''' </summary>
    Public Function SetPortDataBits(dataBits As Integer) As Integer
        Dim result As Integer = 8
        Try
            If dataBits <> Nothing AndAlso dataBits <> 0 Then
                result = dataBits
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("SetPortDataBits")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("SetPortDataBits")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The number is parsed as the enum's numeric value: 2 gives StopBits.Two, 3 gives
    ''' OnePointFive, and 0 falls back to One.
    ''' </summary>
    Public Function SetPortStopBits(stopBits As Integer) As StopBits
        Dim result As StopBits = IO.Ports.StopBits.One
        Try
            If stopBits <> Nothing AndAlso stopBits <> 0 Then
                result = [Enum].Parse(GetType(StopBits), CStr(stopBits), True)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("SetPortStopBits")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("SetPortStopBits")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Names are parsed case-insensitively, e.g. "requesttosend"; empty gives Handshake.None and an
    ''' unknown name is logged and also gives None.
    ''' </summary>
    Public Function SetPortHandshake(handshake As String) As Handshake
        Dim result As Handshake = IO.Ports.Handshake.None
        Try
            If Not String.IsNullOrEmpty(handshake) Then
                result = [Enum].Parse(GetType(Handshake), handshake, True)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("SetPortHandshake")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("SetPortHandshake")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Every call in this class passes the method name explicitly, so CallerMemberName is never
    ''' used and the argument is returned as given.
    ''' </summary>
    Public Shared Function GetCaller(<CallerMemberName> Optional memberName As String = "") As String
        Return memberName
    End Function


    ''' <summary>
    ''' Public write entry point: looks up cid case-insensitively and sends only when both the
    ''' controller and that command are write-enabled; every refusal is logged.
    ''' </summary>
    Public Sub WriteLocalCommand(cid As String, sendmessage As String)

        Try
            If Not String.IsNullOrEmpty(cid) Then
                Dim aCom As scomm.Command = AllCommands.Find(Function(x) x.cid.ToLower = cid.ToLower)
                If aCom IsNot Nothing Then
                    If Me.canWrite = True AndAlso aCom.isWrite = True Then
                        Write2Port(aCom, Me.protocol, sendmessage)
                    Else
                        MyVplayer.WriteError($"Command Object {cid} isnot write enabled")
                    End If
                Else
                    MyVplayer.WriteError($"No Object for CommandID {cid} defined")

                End If
            Else
                MyVplayer.WriteError($"CommandID {cid} is null or empty")
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("WriteLocalCommand")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("WriteLocalCommand")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try


    End Sub
    ''' <summary>
    ''' The frame is StartCommand, the value (repeated if Valuerule says so), EndCommand, then the
    ''' SendEOL characters; only TimeoutException is caught here, so other errors reach the caller's
    ''' catch.
    ''' </summary>
    Private Sub Write2Port(theCommand As scomm.Command, protocol As String, sendmessage As String)


        Try

            Dim FixValue As String = ""
            ' A non-empty message is sent as is, or converted when Valueconvert is set; an empty
            ' message uses the command's Fixvalue instead.
            If Not String.IsNullOrEmpty(sendmessage) Then

                If Not String.IsNullOrEmpty(theCommand.Valueconvert) Then
                    Dim valueConvert As String = theCommand.Valueconvert.ToLower
                    ' Any other Valueconvert leaves FixValue empty, so nothing is sent.
                    If valueConvert = "prodvx" Then
                        'Farbwechsel 
                        Dim PortData(3) As String

                        ' Surrounding spaces and "#" are removed and six hex digits get "FF"
                        ' appended; the text must then hold at least eight hex digits or Substring
                        ' throws.
                        Dim myColor As String = sendmessage.Trim.Trim("#"c)
                        If myColor.Length = 6 Then
                            myColor = myColor & "FF"
                        End If

                        ' Worked example for "#FF8000": it becomes "FF8000FF"; pair 0 is 255/36=7
                        ' giving "70" in slot 2, pair 1 is 128/36 rounded to 4 giving "40" in slot
                        ' 3, pair 2 is 0 giving "00" in slot 1, and pair 3 is 255/22 rounded to
                        ' 12, "C" replaced by "B", giving "FB" in slot 0, so the result is
                        ' "FB007040".
                        For ic = 0 To 3
                            'read value in Decimal 
                            Dim strValue As String = myColor.Substring(ic * 2, 2)
                            Select Case ic
                                Case 0
                                    ' CInt rounds to the nearest integer with ties to even, so
                                    ' 255/36 gives 7 and the first three pairs always end in the
                                    ' range 0 to 7.
                                    Dim decValue As Integer = CInt(Convert.ToByte(strValue, 16) / 36)
                                    If decValue > 7 Then decValue = 7
                                    If decValue < 0 Then decValue = 0

                                    Dim hexValue As String = decValue.ToString("X")
                                    PortData(2) = hexValue & "0"

                                Case 1
                                    Dim decValue As Integer = CInt(Convert.ToByte(strValue, 16) / 36)
                                    If decValue > 7 Then decValue = 7
                                    If decValue < 0 Then decValue = 0
                                    Dim hexValue As String = decValue.ToString("X")
                                    PortData(3) = hexValue & "0"

                                Case 2
                                    Dim decValue As Integer = CInt(Convert.ToByte(strValue, 16) / 36)
                                    If decValue > 7 Then decValue = 7
                                    If decValue < 0 Then decValue = 0
                                    Dim hexValue As String = decValue.ToString("X")
                                    PortData(1) = hexValue & "0"
                                Case 3
                                    ' The fourth pair scales to 0 through 12, and 12 is lowered to
                                    ' 11 below, so slot 0 ranges from "F0" to "FB".
                                    Dim decValue As Integer = CInt(Convert.ToByte(strValue, 16) / 22)
                                    If decValue < 0 Then decValue = 0
                                    Dim hexValue As String = decValue.ToString("X")
                                    If hexValue = "C" Then
                                        hexValue = "B"
                                    End If
                                    PortData(0) = "F" & hexValue

                            End Select
                        Next


                        ' The four slots are joined in slot order, 0 to 3, not in the order the
                        ' pairs were read.
                        FixValue = Join(PortData, "")

                    End If


                Else
                    FixValue = sendmessage

                End If
            Else
                If Not String.IsNullOrEmpty(theCommand.Fixvalue) Then
                    FixValue = theCommand.Fixvalue
                End If
            End If

            If Not String.IsNullOrEmpty(FixValue) Then
                Dim outMessage As String = ""
                If Not String.IsNullOrEmpty(theCommand.StartCommand) Then
                    outMessage = theCommand.StartCommand
                End If

                ' Only "*52" is a known rule: the value is repeated 52 times; any other non-empty
                ' rule sends the start and end commands without the value.
                If Not String.IsNullOrEmpty(theCommand.Valuerule) Then
                    Dim outvalue As String = ""
                    Select Case theCommand.Valuerule
                        Case "*52"
                            For i As Integer = 1 To 52
                                outvalue &= FixValue
                            Next
                    End Select
                    outMessage &= outvalue
                Else
                    outMessage &= FixValue
                End If

                If Not String.IsNullOrEmpty(theCommand.EndCommand) Then
                    outMessage &= theCommand.EndCommand
                End If

                ' SendEOL comes from the configuration kept in _sp; an empty or unknown value adds
                ' no line ending.
                Select Case If(_sp.SendEOL, "").ToLower
                    Case "cr+lf"
                        outMessage &= vbCrLf
                    Case "cr"
                        outMessage &= vbCr
                    Case "lf"
                        outMessage &= vbLf

                End Select

                If Not _serialPort.IsOpen Then
                    _serialPort.Open()
                End If
                ' The protocol names are compared case-insensitively; any other protocol writes
                ' nothing.
                If protocol.ToLower = "ascii" Then
                    Console.WriteLine("WriteOutput: " & outMessage)
                    _serialPort.Write(outMessage)
                ElseIf protocol.ToLower = "hex" Then
                    Console.WriteLine("WriteOutput: " & outMessage)
                    ' In hex mode every two characters become one byte, e.g. "FB007040" is sent as
                    ' four bytes FB 00 70 40, so start, end and line-ending text must also be hex
                    ' digits.
                    Dim myarr(CInt((outMessage.Length / 2) - 1)) As Byte
                    For i As Integer = 0 To myarr.Length - 1
                        Dim dez As String = outMessage.Substring(i * 2, 2)
                        myarr(i) = Convert.ToByte(dez, 16)
                    Next
                    _serialPort.Write(myarr, 0, myarr.Length)

                End If

            End If

        Catch e As TimeoutException
            MyVplayer.WriteError($"{GetCaller("Write2Port")}: Fehlermeldung: {e.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Appends one report row per call; it runs on its own task and takes a lock shared by all
    ''' SerComm instances.
    ''' </summary>
    Public Sub addItemReportS(command As scomm.Command)
        Try
            Dim FilePath As String = MyVplayer.ItemReportPath
            ' One file is used per day. Its name is today's date in ItemReportDateFormat,
            ' whatever the culture, followed by "_S.json".
            Dim finalFilePath As String = Path.Combine(FilePath, $"{DateTime.Now.Date.ToString(VplayerF.ItemReportDateFormat)}_S.json")
            ' The first write of the day adds a header row. Each line holds the fields joined by
            ' commas as they are. One writer at a time, so two matches cannot collide on the file.
            SyncLock GetType(SerComm)
                ' File.AppendAllLines creates the file when missing, so both branches append; only
                ' the header row differs.
                If File.Exists(finalFilePath) Then
                    ' The time uses the current culture's default format.
                    Dim lines() As String = {String.Format("{0},{1},{2},{3},{4},{5}", command.cid, command.Name, command.Description, command.ReadCommand, DateTime.Now.ToString(), command.logvalue)}


                    File.AppendAllLines(finalFilePath, lines)
                Else
                    Dim lines() As String = {String.Format("cid,Name,Description,Command,Time,Value"), String.Format("{0},{1},{2},{3},{4},{5}", command.cid, command.Name, command.Description, command.ReadCommand, DateTime.Now.ToString(), command.logvalue)}
                    File.AppendAllLines(finalFilePath, lines)
                End If
            End SyncLock
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    MyVplayer.WriteError($"{GetCaller("addItemReportS")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    MyVplayer.WriteError($"{GetCaller("addItemReportS")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub
End Class
