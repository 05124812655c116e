' Watches whether the page still answers, escalating from a page reload to a cache-clearing
' restart, and captures the form's screen area as JPEG images sent on as Base64. Each alive-timer
' tick raises PPC until it reaches Player.MissingPongCount; then F5C decides between reloading the
' URL and calling ClearCache. ClearCache reports the status, stops Chrome and CEF, and restarts.
' GetScreenshot sends one frame at quality 50, while GetScreenCast sends quality-25 frames until
' ScreenCastDuration, reduced by the timer interval on each call, runs out. Both methods move to
' the UI thread through Invoke before capturing.
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class VplayerF

    ''' <summary>
    ''' Runs for a System.Timers timer, so it is not on the UI thread. Example with MissingPongCount
    ''' 3: ticks with PPC 0, 1 and 2 update the label and count up, and the fourth tick, with PPC 3,
    ''' escalates. Within this code, only the reload branch resets PPC.
    ''' </summary>
    Private Async Sub AliveTimer_tick(source As Object, e As Timers.ElapsedEventArgs)
        Try
            If PPC < Player.MissingPongCount Then
                SetAliveLabel(PPC)
                PPC += 1
                Try
                    ' Send runs HandlePropertyChange synchronously on the sync context's thread
                    ' and blocks this tick until it finishes. Its exceptions are caught here, so a
                    ' failed RSSI update is logged and the tick still counts.
                    syncContext.Send(Sub() HandlePropertyChange("RSSI"), Nothing)
                Catch ex As Exception
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            ' Logs the message two levels deep when it exists, otherwise the first
                            ' inner message.
                            WriteError($"AliveTimer_tick: über syncContext: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")

                        Else
                            WriteError($"AliveTimer_tick: über syncContext: Fehlermeldung: {ex.Message}")

                        End If

                    End If
                End Try
            Else
                ' F5C counts reloads and is not reset in this code. With MaxF5C 2, the first two
                ' escalations reload the page and the third calls ClearCache.
                If F5C < MaxF5C Then
                    WriteError(String.Format("AliveTimer_tick: Missing Pong Counter von {0} überschritten. VI antwortete nicht mehr --> F5", Player.MissingPongCount.ToString))
                    F5C += 1
                    ' Starting again from zero gives the reloaded page a full MissingPongCount of
                    ' ticks before the next escalation.
                    PPC = 0
                    DCR.cr_error = "VI antwortete nicht mehr -> F5"
                    DCR.cr_errortimestamp = DateTime.Now.ToString
                    ' The error status is sent before LoadURL, so the report goes out before the
                    ' page is replaced.
                    Await SendStatus2CD(DCR)
                    LoadURL(Nothing)
                    Exit Sub
                Else
                    WriteError(String.Format("AliveTimer_tick: Missing Pong Counter von {0} nach F5 wieder überschritten. F5 ohne Erfolg -> restart Vplayer", Player.MissingPongCount.ToString))
                    Await ClearCache("AliveTimer_tick")
                    Exit Sub
                End If

            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("AliveTimer_tick")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")

                Else
                    WriteError($"{GetCaller("AliveTimer_tick")}: Fehlermeldung: {ex.Message}")

                End If

            End If
        End Try

    End Sub

    ''' <summary>
    ''' Leaves an empty clearcache.txt next to the executable, creating it only if it is missing. It
    ''' then reports why it ran, kills Chrome, awaits StopCEF, waits five seconds and calls Restart.
    ''' Failures at any step are only logged, and the remaining steps are skipped.
    ''' </summary>
    Public Async Function ClearCache(caller As String) As Task
        Try
            DebugWrite("ClearCache", "started...")
            If Not File.Exists(IO.Path.Combine(ExeDir, "clearcache.txt")) Then
                File.Create(IO.Path.Combine(ExeDir, "clearcache.txt")).Close() ' Eine leere TXT-Datei erstellen und das Handle schließen
            End If
            ' A fresh status object is used rather than DCR, and its error names the caller.
            Dim NewSt As New DCRStatusJSON()
            NewSt.cr_error = "ClearCache und Restart Vplayer wegen Call von " & caller
            NewSt.cr_errortimestamp = DateTime.Now.ToString
            WriteError(NewSt.cr_error)
            Await SendStatus2CD(NewSt)
            KillAllChrome4URL()
            Await StopCEF()
            Await Task.Delay(5000)
            ' Setting the exit code before Restart means it applies whenever this process ends.
            Environment.ExitCode = 1
            Restart("", False)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("ClearCache")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")

                Else
                    WriteError($"{GetCaller("ClearCache")}: Fehlermeldung: {ex.Message}")

                End If

            End If
        End Try
    End Function

    Private Delegate Sub GetScreenshotDelegate()

    ''' <summary>
    ''' When called off the UI thread, it passes itself to Invoke and captures on the UI thread.
    ''' Because it is an Async Sub, Invoke returns at the first Await, not when sending has
    ''' finished.
    ''' </summary>
    Public Async Sub GetScreenshot()
        Try
            ' InvokeRequired required compares the thread ID of the
            ' calling thread to the thread ID of the creating thread.
            ' If these threads are different, it returns true.

            If Me.InvokeRequired Then
                Dim d As New GetScreenshotDelegate(AddressOf GetScreenshot)
                Me.Invoke(d)
            Else
                ' CopyFromScreen copies whatever is on screen at the form's location and size,
                ' including any windows lying over it.
                Using bm As New Bitmap(Me.Width, Me.Height)

                    Using grfx As Graphics = Graphics.FromImage(bm)
                        grfx.CopyFromScreen(Me.Location, New Point(0, 0), Me.Size)
                    End Using

                    ' Save the screenshot as a JPEG image with quality level 50.
                    Dim jgpEncoder As ImageCodecInfo = GetEncoderInfo(ImageFormat.Jpeg)
                    ' Passing one Quality parameter of 50 to the JPEG encoder trades image detail
                    ' for a smaller payload.
                    Dim myEncoder As Encoder = Encoder.Quality
                    Dim myEncoderParameters As New EncoderParameters(1)
                    Dim myEncoderParameter As New EncoderParameter(myEncoder, 50)
                    myEncoderParameters.Param(0) = myEncoderParameter
                    'Convert to Base64
                    Dim ms As New MemoryStream()
                    bm.Save(ms, jgpEncoder, myEncoderParameters)
                    ' Base64 turns each 3 bytes into 4 characters, so a 30000-byte JPEG becomes a
                    ' 40000-character string.
                    Dim b64 As String = Convert.ToBase64String(ms.ToArray())

                    If Not String.IsNullOrEmpty(b64) Then
                        Await SendBase64(b64)
                    Else
                        DebugWrite("GetScreenshot", "Fehler! Fehler beim Umwandeln des Screenshots in Base64")
                    End If
                    b64 = Nothing
                    bm.Dispose()
                End Using

            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("GetScreenshot")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")

                Else
                    WriteError($"{GetCaller("GetScreenshot")}: Fehlermeldung: {ex.Message}")

                End If

            End If
        End Try
    End Sub


    Private Delegate Sub GetScreenCastDelegate()
    ''' <summary>
    ''' Each call counts one timer interval off the remaining duration before deciding. Example: a
    ''' start of 10000 and an interval of 1000 send frames at 9000 down to 1000, which is nine
    ''' frames. The tenth call reaches 0, stops the timer and resets the duration.
    ''' </summary>
    Public Async Sub GetScreenCast()
        Try
            ' InvokeRequired required compares the thread ID of the
            ' calling thread to the thread ID of the creating thread.
            ' If these threads are different, it returns true.

            If Me.InvokeRequired Then
                Dim d As New GetScreenCastDelegate(AddressOf GetScreenCast)
                Me.Invoke(d)
            Else
                ScreenCastDuration = ScreenCastDuration - ScreenCastTimer.Interval
                DebugWrite("GetScreenCast", "ScreenCastDuration: " & ScreenCastDuration.ToString)
                If ScreenCastDuration > 0 Then
                    ' The timer is started again for every frame while time remains.
                    ScreenCastTimer.Start()
                    Using bm As New Bitmap(Me.Width, Me.Height)

                        Using grfx As Graphics = Graphics.FromImage(bm)
                            grfx.CopyFromScreen(Me.Location, New Point(0, 0), Me.Size)
                        End Using

                        ' Save the screenshot as a JPEG image with quality level 25.
                        Dim jgpEncoder As ImageCodecInfo = GetEncoderInfo(ImageFormat.Jpeg)
                        Dim myEncoder As Encoder = Encoder.Quality
                        Dim myEncoderParameters As New EncoderParameters(1)
                        ' Quality 25 is lower than the single screenshot's 50, which keeps
                        ' repeated frames smaller.
                        Dim myEncoderParameter As New EncoderParameter(myEncoder, 25)
                        myEncoderParameters.Param(0) = myEncoderParameter
                        'Convert to Base64
                        Dim ms As New MemoryStream()
                        bm.Save(ms, jgpEncoder, myEncoderParameters)
                        Dim b64 As String = Convert.ToBase64String(ms.ToArray())

                        If Not String.IsNullOrEmpty(b64) Then
                            Await SendBase64(b64)
                        Else
                            WriteError("Fehler! Fehler beim Umwandeln des Screenshots in Base64")
                        End If
                        b64 = Nothing
                        bm.Dispose()
                    End Using
                Else
                    ' The series ends with the duration back at its start, so the page can ask again.
                    ScreenCastTimer.Stop()
                    ScreenCastDuration = ScreenCastStartDuration
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("GetScreenCast")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")

                Else
                    WriteError($"{GetCaller("GetScreenCast")}: Fehlermeldung: {ex.Message}")

                End If

            End If
            ' On any failure the series ends the same way as a normal finish: the timer stops and
            ' the duration is reset.
            ScreenCastTimer.Stop()
            ScreenCastDuration = ScreenCastStartDuration
        End Try
    End Sub

End Class
