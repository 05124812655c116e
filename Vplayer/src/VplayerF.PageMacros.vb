' Runs text macros that drive web pages shown in WebView2. ExecuteMacro4iframe takes a JSON
' request for one page frame and turns it into a data4url. It checks that the frame is still alive
' and is listed in CBIFrames, then awaits ExecutePageMacroF with the frame and the decoded
' request. ExecutePageMacro reads a macro line by line against a WebView2 control, keeping one
' success flag across all lines. Action commands run only while that flag is True and overwrite it
' with their outcome; restartonce and the alternate1 to alternate5 markers read or flip it to form
' fallback chains. Both methods catch their own exceptions and report them through WriteError
' instead of passing them on.
Imports System.Drawing.Printing
Imports System.Security.AccessControl
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.[Core]
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits Form

    ''' <summary>
    ''' ExecuteMacro4iframe ruft ein Macro auf
    ''' </summary>
    Public Async Function ExecuteMacro4iframe(wv2IFrame As CoreWebView2Frame, parameter As String) As Task(Of Boolean)
        ' Returns True only when the JSON decodes into a data4url with a non-empty id and url,
        ' whether or not the macro then runs. Every other path ends at the final Return False,
        ' including an empty parameter, broken JSON and any caught exception.
        Try
            If Not (String.IsNullOrEmpty(parameter)) Then

                ' Called off the UI thread, the method runs itself again on the UI thread through
                ' Me.Invoke, which blocks until that call returns. The Task it hands back is not
                ' awaited, and this outer call then falls through to Return False.
                If Me.InvokeRequired Then
                    Dim d As New ExecuteMacro4iframeDelegate(AddressOf ExecuteMacro4iframe)
                    Me.Invoke(d, New Object() {wv2IFrame, parameter})
                Else
                    ' d4Url stays Nothing when the JSON cannot be read, so the checks below are
                    ' skipped and the method ends at Return False after the error has been logged.
                    Dim d4Url As data4url = Nothing
                    Try
                        d4Url = JsonConvert.DeserializeObject(Of data4url)(parameter)
                    Catch ex As Exception
                        WriteError($"parameter deserialize: {GetCaller("ExecuteMacro4iframe")}: Fehlermeldung: {ex.Message}")
                    End Try
                    If (Not (d4Url Is Nothing)) Then
                        ' An empty id or url also leads to Return False, without any log entry.
                        If Not (String.IsNullOrEmpty(d4Url.id)) Then
                            If Not (String.IsNullOrEmpty(d4Url.url)) Then
                                ' IsDestroyed returns an integer that is zero while the frame is
                                ' alive. A frame that has been torn down must not be handed to the
                                ' macro code.
                                If (Not (wv2IFrame Is Nothing)) AndAlso (wv2IFrame.IsDestroyed() = 0) Then
                                    ' Find matches by reference identity against the entries held
                                    ' in CBIFrames. A live frame that was never registered is
                                    ' refused and logged with the same "destroyed" message as a
                                    ' dead frame.
                                    If (CBIFrames.Find(Function(ifr)
                                                           Return (ifr.wv2IFrame Is wv2IFrame)
                                                       End Function)) IsNot Nothing Then
                                        DebugWrite(GetCaller("ExecuteMacro4iframe"), $"ExecuteMacro4iframe vor Macro URL: {d4Url.url}")
                                        ' Awaited, so the True below is returned only once the
                                        ' macro has finished. An exception from it is caught below
                                        ' and turns the result into False.
                                        Await ExecutePageMacroF(wv2IFrame, d4Url)
                                    Else
                                        DebugWrite("ExecuteMacro4iframe", $"Frame is destroyed, can not execute Macro: {d4Url.url}")
                                    End If
                                Else

                                    DebugWrite("ExecuteMacro4iframe", $"Frame is destroyed, can not execute Macro: {d4Url.url}")

                                End If
                                ' Reached for every request with an id and url, even when the
                                ' frame was refused. True therefore means that the request was
                                ' accepted, not that the macro ran.
                                Return (True)
                            End If
                        End If
                    End If
                End If
            Else
                WriteError($"{GetCaller("ExecuteMacro4iframe")}: parameter is null or empty")
            End If
        Catch ex As Exception
            ' Logs the message together with the inner exception's own inner message when there is
            ' one, otherwise the inner message. Deeper levels are not walked.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("ExecuteMacro4iframe")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("ExecuteMacro4iframe")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        Return (False)
    End Function

    ''' <summary>
    ''' ExecutePageMacro arbeit einelnen Zeilen des Macros ab
    ''' </summary>
    ''' <param name="b4u">WebView2</param>
    ''' <param name="d4Url">Macro</param>
    Public Async Function ExecutePageMacro(b4u As WebView2, d4Url As data4url) As Task
        ' Handles the lines strictly in order, with no jumps. Each line is split into a command
        ' and up to two parameters, and the Select Case uses the shared flag to decide whether
        ' that command acts. The task completes without a result, so outcomes show only through
        ' the log and d4Url.isRestartet.
        Try
            If Not String.IsNullOrEmpty(d4Url.macrotext) Then

                ' Splitting only on LF leaves a CR at the end of CRLF lines, which the Trim below
                ' removes. Empty lines are dropped here.
                Dim array4line = d4Url.macrotext.Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If array4line IsNot Nothing Then
                    If array4line.Length > 0 Then
                        Dim separator As Char() = {" "c}
                        ' Success flag shared by all lines. It starts True so the first action can
                        ' run; after that, any False blocks every later action until an alternate
                        ' marker resets it.
                        Dim boPreviousReturnState As Boolean = True
                        ' alternateN records whether the branch before marker N, or one before it,
                        ' already succeeded. Later markers read it so they keep skipping once a
                        ' branch has worked. None of these flags is reset during a run.
                        Dim alternate1 As Boolean = False
                        Dim alternate2 As Boolean = False
                        Dim alternate3 As Boolean = False
                        Dim alternate4 As Boolean = False
                        Dim alternate5 As Boolean = False

                        For Each line In array4line
                            If Not String.IsNullOrEmpty(line) Then

                                Dim line2execute = line
                                line2execute = line2execute.Trim()
                                Dim boIgnoreError = False
                                ' The keyword is found anywhere in the line, in any case, and
                                ' every occurrence is removed, including inside a parameter. For
                                ' example, "fill #name value IgnoreError" becomes "fill #name
                                ' value" with boIgnoreError True.
                                If line2execute.ToLower().Contains("ignoreerror") Then
                                    boIgnoreError = True
                                    line2execute = Regex.Replace(line2execute, "ignoreerror", "", RegexOptions.IgnoreCase)
                                    line2execute = line2execute.Trim()
                                End If
                                Dim parameter As String() = Nothing
                                If Not String.IsNullOrWhiteSpace(line2execute) Then
                                    ' Group 1 is the command, group 2 a quoted first parameter
                                    ' without its quotes, group 3 an unquoted first parameter, and
                                    ' group 4 everything after it. Example: fill "#login form"
                                    ' some text gives command fill, param1 #login form and param2
                                    ' some text. A quoted parameter cannot itself contain a double
                                    ' quote.
                                    Dim pattern As String = "^\s*(\S+)(?:\s+(?:""([^""]*)""|(\S+))(?:\s+(.*))?)?\s*$"
                                    Dim macroRegex As Regex = New Regex(pattern)
                                    Dim lineMatch As Match = macroRegex.Match(line2execute)
                                    ' A quote that is never closed falls back to the unquoted
                                    ' form: fill "a b gives param1 "a and param2 b.
                                    If lineMatch.Success Then
                                        Dim command As String = lineMatch.Groups(1).Value
                                        Dim param1 As String = Nothing
                                        Dim param2 As String = Nothing

                                        ' Überprüfen, ob ein in Anführungszeichen stehender oder nicht in Anführungszeichen stehender Parameter gefunden wurde
                                        If lineMatch.Groups(2).Success Then
                                            param1 = lineMatch.Groups(2).Value
                                        ElseIf lineMatch.Groups(3).Success Then
                                            param1 = lineMatch.Groups(3).Value
                                        End If

                                        ' Überprüfen, ob ein zweiter Parameter gefunden wurde
                                        If lineMatch.Groups(4).Success AndAlso lineMatch.Groups(4).Value.Length > 0 Then
                                            param2 = lineMatch.Groups(4).Value
                                        End If

                                        ' partCount counts the non-empty parts, and the array
                                        ' built below has that length. The later Length checks
                                        ' rely on it: trigger #btn gives two parts, so parameter =
                                        ' {trigger, #btn}.
                                        Dim partCount As Integer = 0

                                        ' Die Werte in die Variablen einfügen
                                        If Not (String.IsNullOrEmpty(command)) Then
                                            command = command.Trim()
                                            partCount += 1
                                        End If
                                        If Not (String.IsNullOrEmpty(param1)) Then
                                            param1 = param1.Trim()
                                            partCount += 1
                                        End If
                                        If Not (String.IsNullOrEmpty(param2)) Then
                                            param2 = param2.Trim()
                                            partCount += 1
                                        End If
                                        If partCount = 1 Then

                                            parameter = {command}

                                        ElseIf partCount = 2 Then

                                            parameter = {command, param1}

                                        ElseIf partCount = 3 Then

                                            parameter = {command, param1, param2}

                                        End If

                                    End If

                                End If

                                If (Not (parameter Is Nothing)) Then
                                    If parameter.Length > 0 Then
                                        If Not String.IsNullOrEmpty(parameter(0)) Then
                                            ' Commands are matched in any case. An unknown command
                                            ' changes no flag and only appears in the log line
                                            ' after the Select.
                                            Select Case parameter(0).ToLower()
                                                ' wait runs only while the flag is True, so it is
                                                ' skipped inside a failed branch. For example, wait
                                                ' 1500 pauses for 1.5 seconds. A value that CInt
                                                ' cannot convert throws, the exception is swallowed
                                                ' and the flag stays as it was.
                                                Case "wait"
                                                    Try
                                                        If boPreviousReturnState Then
                                                            If parameter.Length > 1 Then
                                                                DebugWrite(GetCaller("ExecutePageMacro"), $"Wait milliseconds: {parameter(1)}")
                                                                Await Task.Delay(CInt(parameter(1)))
                                                            End If
                                                        End If
                                                    Catch ex As Exception

                                                    End Try
                                                    Exit Select
                                                Case "restartonce" ' imerhalb eines Macro wird eine Seite mit Hilfe des Restartonce-Tag neu geladen und nur 1x wiederholt
                                                    Try
                                                        ' Acts only after a failed step and leaves the flag
                                                        ' False, so the following actions stay skipped. The
                                                        ' mark is set on the same d4Url object the caller
                                                        ' passed in, so the caller can read it after the
                                                        ' run.
                                                        If boPreviousReturnState = False Then
                                                            d4Url.isRestartet = True
                                                            DebugWrite(GetCaller("ExecutePageMacro"), "restartonce")
                                                        End If
                                                    Catch ex As Exception

                                                    End Try
                                                    Exit Select
                                                Case "fill"
                                                    Try
                                                        If boPreviousReturnState Then
                                                            ' fill needs a target and a value, which means at
                                                            ' least three parts including the command.
                                                            If parameter.Length > 2 Then
                                                                ' If FillTag throws, the step counts as failed.
                                                                ' ignoreerror turns a failure into True.
                                                                ' Too few parameters skip the step without touching
                                                                ' the state. The same rules hold for trigger,
                                                                ' checkbox, selectbox and submit.
                                                                boPreviousReturnState = Await FillTag(b4u, parameter(1), parameter(2))
                                                                If boIgnoreError Then
                                                                    If boPreviousReturnState = False Then
                                                                        boPreviousReturnState = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        boPreviousReturnState = boIgnoreError
                                                    End Try
                                                    Exit Select
                                                Case "trigger"
                                                    Try
                                                        If boPreviousReturnState Then
                                                            ' trigger takes a single parameter; a second one, if
                                                            ' given, is ignored. submit below follows the same
                                                            ' rule.
                                                            If parameter.Length > 1 Then
                                                                boPreviousReturnState = Await TriggerTag(b4u, parameter(1))
                                                                If boIgnoreError Then
                                                                    If boPreviousReturnState = False Then
                                                                        boPreviousReturnState = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        boPreviousReturnState = boIgnoreError
                                                    End Try
                                                    Exit Select
                                                Case "checkbox"
                                                    Try
                                                        If boPreviousReturnState Then
                                                            ' checkbox needs a target and a value. The value
                                                            ' string is passed to SetCheckBoxTag unchanged, and
                                                            ' that method decides how to read it.
                                                            If parameter.Length > 2 Then
                                                                boPreviousReturnState = Await SetCheckBoxTag(b4u, parameter(1), parameter(2))
                                                                If boIgnoreError Then
                                                                    If boPreviousReturnState = False Then
                                                                        boPreviousReturnState = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        boPreviousReturnState = boIgnoreError
                                                    End Try
                                                    Exit Select
                                                Case "selectbox"
                                                    Try
                                                        If boPreviousReturnState Then
                                                            ' selectbox also needs a target and a value, which
                                                            ' go to SetSelectBoxTag unchanged.
                                                            If parameter.Length > 2 Then
                                                                boPreviousReturnState = Await SetSelectBoxTag(b4u, parameter(1), parameter(2))
                                                                If boIgnoreError Then
                                                                    If boPreviousReturnState = False Then
                                                                        boPreviousReturnState = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        boPreviousReturnState = boIgnoreError
                                                    End Try
                                                    Exit Select
                                                Case "submit"
                                                    Try
                                                        If boPreviousReturnState Then
                                                            If parameter.Length > 1 Then
                                                                boPreviousReturnState = Await SubmitTag(b4u, parameter(1))
                                                                If boIgnoreError Then
                                                                    If boPreviousReturnState = False Then
                                                                        boPreviousReturnState = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        boPreviousReturnState = boIgnoreError
                                                    End Try
                                                    Exit Select
                                                Case "alternate1"
                                                    ' Marks the start of the first fallback. After a
                                                    ' failure it sets the flag True so the fallback
                                                    ' lines run, and alternate1 stays False. After a
                                                    ' success it sets alternate1 True and the flag
                                                    ' False, so the fallback lines are skipped. Example:
                                                    ' fill a b fails, so the flag is False; alternate1
                                                    ' then gives a flag of True, alternate1 False, and
                                                    ' the next fill runs.
                                                    If (boPreviousReturnState = False) Then
                                                        alternate1 = False
                                                        boPreviousReturnState = True
                                                    Else
                                                        alternate1 = True
                                                        boPreviousReturnState = False
                                                    End If
                                                    DebugWrite(GetCaller("ExecutePageMacro"), $"Alternate 1 base: {alternate1.ToString()}, pr: {boPreviousReturnState.ToString()}")
                                                    Exit Select
                                                Case "alternate2"
                                                    ' Evaluated only when alternate1 is False, either
                                                    ' because it never ran or because the main steps
                                                    ' failed. It then flips the state as alternate1
                                                    ' does, and alternate2 records whether the first
                                                    ' fallback succeeded. When alternate1 is True, the
                                                    ' state keeps its value and alternate2 becomes True,
                                                    ' so an earlier success skips every later fallback.
                                                    ' The flags are never reset within one macro run.
                                                    If (alternate1 = False) Then
                                                        If (boPreviousReturnState = False) Then
                                                            alternate2 = False
                                                            boPreviousReturnState = True
                                                        Else
                                                            alternate2 = True
                                                            boPreviousReturnState = False
                                                        End If
                                                    Else
                                                        alternate2 = True
                                                    End If
                                                    DebugWrite(GetCaller("ExecutePageMacro"), $"Alternate 2 alt1: {alternate2.ToString()}, pr: {boPreviousReturnState.ToString()}")
                                                    Exit Select
                                                Case "alternate3"
                                                    ' Same rule as alternate2, chained on alternate2.
                                                    ' Trace: main steps fail, alternate1 resets the
                                                    ' flag, the first fallback fails again, then
                                                    ' alternate2 leaves alternate2 False with the flag
                                                    ' True. Here alternate3 sees alternate2 False and
                                                    ' the flag True only if the second fallback
                                                    ' succeeded; in that case it blocks the third
                                                    ' fallback.
                                                    If (alternate2 = False) Then
                                                        If (boPreviousReturnState = False) Then
                                                            alternate3 = False
                                                            boPreviousReturnState = True
                                                        Else
                                                            alternate3 = True
                                                            boPreviousReturnState = False
                                                        End If
                                                    Else
                                                        alternate3 = True
                                                    End If
                                                    DebugWrite(GetCaller("ExecutePageMacro"), $"Alternate 3 alt2: {alternate3.ToString()}, pr: {boPreviousReturnState.ToString()}")
                                                    Exit Select
                                                Case "alternate4"
                                                    ' Same rule, chained on alternate3. Once any earlier
                                                    ' branch has succeeded, alternate3 is True, so this
                                                    ' marker only passes True on and leaves the flag
                                                    ' False.
                                                    If (alternate3 = False) Then
                                                        If (boPreviousReturnState = False) Then
                                                            alternate4 = False
                                                            boPreviousReturnState = True
                                                        Else
                                                            alternate4 = True
                                                            boPreviousReturnState = False
                                                        End If
                                                    Else
                                                        alternate4 = True
                                                    End If
                                                    DebugWrite(GetCaller("ExecutePageMacro"), $"Alternate 4 alt3: {alternate4.ToString()}, pr: {boPreviousReturnState.ToString()}")
                                                    Exit Select
                                                Case "alternate5"
                                                    ' Last link of the chain, keyed on alternate4. No
                                                    ' further marker reads alternate5 in this method.
                                                    If (alternate4 = False) Then
                                                        If (boPreviousReturnState = False) Then
                                                            alternate5 = False
                                                            boPreviousReturnState = True
                                                        Else
                                                            alternate5 = True
                                                            boPreviousReturnState = False
                                                        End If
                                                    Else
                                                        alternate5 = True
                                                    End If
                                                    DebugWrite(GetCaller("ExecutePageMacro"), $"Alternate 5 alt4: {alternate5.ToString()}, pr: {boPreviousReturnState.ToString()}")
                                                    Exit Select
                                            End Select
                                            ' Logged for every parsed line, whether its command is
                                            ' known or not, and shows the flag as that line left
                                            ' it.
                                            DebugWrite(GetCaller("ExecutePageMacro"), $"line2execute: {line2execute}, pageReturnState: {boPreviousReturnState.ToString()}")
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception raised outside the per-command Try blocks, for example from a Nothing
            ' d4Url, stops the whole macro here. The remaining lines are not run, and the caller
            ' sees only a completed task.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("ExecutePageMacro")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("ExecutePageMacro")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Function

End Class
