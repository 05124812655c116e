' Drives pages hosted in WebView2 by injecting JavaScript, either to submit one element or to run
' a line-based macro against a frame. SubmitTag first runs a script that tests whether the element
' expression is truthy, and only then runs a second script calling submit() on it.
' ExecutePageMacroF splits a data4url's macro text into lines and parses each into a command with
' up to two parameters. It then dispatches each command to a frame helper, with one pass/fail flag
' gating later steps and alternateN markers switching between fallback blocks. Both methods log
' exceptions and do not rethrow them.
Imports System.Data.Common
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class VplayerF
    Inherits Form

    ''' <summary>
    ''' Returns True only when the existence check and the submit call both come back as something
    ''' other than the "cosfalse" marker from checkScriptInjection. An empty field, a missing
    ''' CoreWebView2, a failed check or an exception all leave the result False.
    ''' </summary>
    Public Async Function SubmitTag(b4u As Microsoft.Web.WebView2.WinForms.WebView2, field As String) As Task(Of Boolean)
        Dim success As Boolean = False
        Try
            ' With an empty field no script runs at all, and the method returns False.
            If Not String.IsNullOrEmpty(field) Then
                ' The returned selector text is pasted straight into both scripts as a JavaScript
                ' expression, so it must evaluate to the element itself and not to a quoted
                ' string.
                Dim fieldname As String = GetQuerySelector(field)

                ' The wrapper is an immediately invoked function, so its return value is the
                ' script result: true when the element expression is truthy, false otherwise.
                Dim scriptcode As String =
                $"
                     (function() {{
                        var fieldname = {fieldname};
                        if (fieldname && fieldname !== undefined) {{ return true}}
                        else {{return false}};
                    }})();"

                ' The null-conditional access treats a Nothing control and a control whose core is
                ' not initialised yet the same way: nothing runs and the result stays False.
                If b4u?.CoreWebView2 IsNot Nothing Then
                    Dim result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(scriptcode)

                    ' Any result other than the "cosfalse" marker counts as a found element,
                    ' compared case-insensitively here.
                    If checkScriptInjection(result).ToLower <> "cosfalse" Then

                        Dim jScript As String =
                            $"
                            (function() {{
                                 {fieldname}.submit();
                            }})();"
                        ' The submit script returns nothing on success, so the result differs from
                        ' the marker unless checkScriptInjection reports a failure.
                        Dim jResult = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(jScript)
                        If checkScriptInjection(jResult) <> "cosfalse" Then
                            success = True
                        Else
                            DebugWrite(GetCaller("SubmitTag"), $"execute Error Script Field: {field}")
                        End If

                    Else
                        DebugWrite(GetCaller("SubmitTag"), $"execute Error Check Field: {field}")
                    End If
                End If

            End If
        Catch ex As Exception
            ' Messages from the outer exception and the deepest of up to two inner levels are
            ' logged. Nothing is rethrown, so callers only see a False result.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("SubmitTag")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("SubmitTag")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Returns nothing to the caller. Success or failure of the steps shows only in the debug log,
    ''' and an exception ends the remaining lines and is logged by the outer handler.
    ''' </summary>
    Public Async Function ExecutePageMacroF(b4u As Microsoft.Web.WebView2.Core.CoreWebView2Frame, d4Url As data4url) As Task

        Try
            ' An empty or missing macro text runs nothing.
            If Not String.IsNullOrEmpty(d4Url.macrotext) Then

                ' Trenne den Text mit den Makronamen und Link
                Dim macros() As String
                ' Lines are split on LF only. A trailing CR from CRLF text is removed by the later
                ' Trim, and blank lines are dropped by RemoveEmptyEntries.
                Dim tseparator() As Char = {CChar(vbLf)}

                macros = d4Url.macrotext.Split(tseparator, StringSplitOptions.RemoveEmptyEntries)

                If macros IsNot Nothing AndAlso macros.Length > 0 Then

                    Dim lineseparator() As Char = {CChar(" ")}

                    ' pageReturnState starts True and gates every action command and wait. Once a
                    ' step fails, later steps are skipped until an alternate marker resets the
                    ' flag. The altN flags record whether an earlier block succeeded.
                    Dim pageReturnState As Boolean = True
                    Dim altReturnState As Boolean = False
                    Dim alt1ReturnState As Boolean = False
                    Dim alt2ReturnState As Boolean = False
                    Dim alt3ReturnState As Boolean = False
                    Dim alt4ReturnState As Boolean = False


                    ' Lines run strictly in order, and each awaited helper finishes before the
                    ' next line is parsed.
                    For Each rmacro In macros
                        If Not String.IsNullOrEmpty(rmacro) Then
                            Dim line2execute = rmacro.Trim()
                            Dim ignorError As Boolean = False

                            ' The ignoreerror marker may sit anywhere in the line. It is matched
                            ' case-insensitively and removed before parsing, and the flag then
                            ' turns a failed step into a pass.
                            If line2execute.ToLower().Contains("ignoreerror") Then
                                ignorError = True
                                line2execute = Regex.Replace(line2execute, "ignoreerror", "", RegexOptions.IgnoreCase)
                                line2execute = line2execute.Trim()
                            End If

                            Dim lineSplitArray() As String = Nothing

                            ' Erstelle einen neuen regulären Ausdruck mit dem aktuellen Text
                            If Not String.IsNullOrWhiteSpace(line2execute) Then
                                ' Group 1 is the command, group 2 a double-quoted first parameter
                                ' (quotes dropped), group 3 an unquoted first parameter and group
                                ' 4 the rest of the line. Example: fill "#user name" John Doe
                                ' gives command fill, parameter1 #user name, parameter2 John Doe.
                                Dim cmdarea As New Regex("^\s*(\S+)(?:\s+(?:""([^""]*)""|(\S+))(?:\s+(.*))?)?\s*$")
                                Dim msg = cmdarea.Match(line2execute)

                                If msg.Success Then
                                    Dim command = msg.Groups(1).Value
                                    Dim parameter1 As String = Nothing
                                    Dim parameter2 As String = Nothing

                                    ' Only one of groups 2 and 3 can succeed, so parameter1 takes
                                    ' the quoted form when it is present.
                                    If msg.Groups(2).Success Then
                                        parameter1 = msg.Groups(2).Value
                                    ElseIf msg.Groups(3).Success Then
                                        parameter1 = msg.Groups(3).Value
                                    End If

                                    ' Everything after the first parameter stays in one string, so
                                    ' a second parameter may contain spaces without quotes.
                                    If msg.Groups(4).Success AndAlso msg.Groups(4).Value.Length > 0 Then
                                        parameter2 = msg.Groups(4).Value
                                    End If

                                    ' aNo counts only non-empty parts and sizes the array from
                                    ' that count. For fill "" x the count is 2, so slot 1 receives
                                    ' the empty parameter1 and x is not stored.
                                    Dim aNo = 0
                                    If Not String.IsNullOrEmpty(command) Then
                                        command = command.Trim()
                                        aNo += 1
                                    End If
                                    If Not String.IsNullOrEmpty(parameter1) Then
                                        parameter1 = parameter1.Trim()
                                        aNo += 1
                                    End If
                                    If Not String.IsNullOrEmpty(parameter2) Then
                                        parameter2 = parameter2.Trim()
                                        aNo += 1
                                    End If

                                    ' A line that does not match the pattern leaves lineSplitArray
                                    ' Nothing, and the check below then skips it.
                                    If aNo = 1 Then
                                        ReDim lineSplitArray(0)
                                        lineSplitArray(0) = command
                                    ElseIf aNo = 2 Then
                                        ReDim lineSplitArray(1)
                                        lineSplitArray(0) = command
                                        lineSplitArray(1) = parameter1
                                    ElseIf aNo = 3 Then
                                        ReDim lineSplitArray(2)
                                        lineSplitArray(0) = command
                                        lineSplitArray(1) = parameter1
                                        lineSplitArray(2) = parameter2
                                    End If

                                End If
                            End If

                            ' Commands are matched case-insensitively. An unknown command falls
                            ' into Case Else and does not change pageReturnState, but it is still
                            ' logged below.
                            If lineSplitArray IsNot Nothing AndAlso lineSplitArray.Length > 0 AndAlso Not String.IsNullOrEmpty(lineSplitArray(0)) Then

                                Select Case lineSplitArray(0).ToLower()

                                    Case "wait"

                                        Try
                                            ' Waits are skipped once the current block has failed.
                                            ' A missing parameter also skips the wait.
                                            If pageReturnState AndAlso lineSplitArray.Length > 1 Then
                                                ' The parameter is read as milliseconds. A
                                                ' non-numeric value throws in CInt, and the empty
                                                ' handler below swallows it without changing
                                                ' pageReturnState.
                                                Await Task.Delay(CInt(lineSplitArray(1)))
                                                DebugWrite(GetCaller("ExecutePageMacroF"), $"Wait milliseconds: {lineSplitArray(1)}")
                                            End If
                                        Catch ex As Exception
                                        End Try

                                    Case "fill"

                                        ' If the helper throws, the step counts as failed, or as
                                        ' passed with ignoreerror. The same holds for the other
                                        ' action commands.
                                        Try
                                            ' Fill needs both a target and a value (three parts).
                                            ' With fewer parts the step is skipped and
                                            ' pageReturnState keeps its prior value.
                                            If pageReturnState AndAlso lineSplitArray.Length > 2 Then
                                                pageReturnState = Await FillTagF(b4u, lineSplitArray(1), lineSplitArray(2))
                                                If ignorError AndAlso Not pageReturnState Then
                                                    pageReturnState = True
                                                End If
                                            End If
                                        Catch ex As Exception
                                            pageReturnState = ignorError
                                        End Try

                                    ' Trigger, like submit, takes a single target parameter, so
                                    ' two parts are enough.
                                    Case "trigger"

                                        Try
                                            If pageReturnState AndAlso lineSplitArray.Length > 1 Then
                                                pageReturnState = Await TriggerTagF(b4u, lineSplitArray(1))
                                                If ignorError AndAlso Not pageReturnState Then
                                                    pageReturnState = True
                                                End If
                                            End If
                                        Catch ex As Exception
                                            pageReturnState = ignorError
                                        End Try

                                    Case "checkbox"

                                        Try
                                            ' Checkbox and selectbox take a target and a value,
                                            ' the same three-part form as fill.
                                            If pageReturnState AndAlso lineSplitArray.Length > 2 Then
                                                pageReturnState = Await SetCheckBoxTagF(b4u, lineSplitArray(1), lineSplitArray(2))
                                                If ignorError AndAlso Not pageReturnState Then
                                                    pageReturnState = True
                                                End If
                                            End If
                                        Catch ex As Exception
                                            pageReturnState = ignorError
                                        End Try

                                    Case "selectbox"

                                        Try
                                            If pageReturnState AndAlso lineSplitArray.Length > 2 Then
                                                pageReturnState = Await SetSelectBoxTagF(b4u, lineSplitArray(1), lineSplitArray(2))
                                                If ignorError AndAlso Not pageReturnState Then
                                                    pageReturnState = True
                                                End If
                                            End If
                                        Catch ex As Exception
                                            pageReturnState = ignorError
                                        End Try

                                    Case "submit"

                                        Try
                                            If pageReturnState AndAlso lineSplitArray.Length > 1 Then
                                                ' The frame helper SubmitTagF is called here, not
                                                ' SubmitTag above, because the macro works on a
                                                ' CoreWebView2Frame.
                                                pageReturnState = Await SubmitTagF(b4u, lineSplitArray(1))
                                                If ignorError AndAlso Not pageReturnState Then
                                                    pageReturnState = True
                                                End If
                                            End If
                                        Catch ex As Exception
                                            pageReturnState = ignorError
                                        End Try

                                    ' A marker ends the block before it. If that block failed, the
                                    ' flag is reset to True so the next block runs as a fallback.
                                    ' If it succeeded, the flag is set False so the next block's
                                    ' steps are skipped.
                                    Case "alternate1"

                                        ' Example: a fill fails, so pageReturnState is False.
                                        ' Alternate1 sets altReturnState False and pageReturnState
                                        ' True, so the next block runs. If that block succeeds,
                                        ' alternate2 sets alt1ReturnState True and pageReturnState
                                        ' False, skipping the third block.
                                        If Not pageReturnState Then
                                            altReturnState = False
                                            pageReturnState = True
                                        Else
                                            altReturnState = True
                                            pageReturnState = False
                                        End If
                                        DebugWrite(GetCaller("ExecutePageMacroF"), $"Alternate 1 base: {altReturnState.ToString}, pr: {pageReturnState.ToString}")

                                    ' Each later alternateN reads only the flag written by
                                    ' alternate(N-1). When that flag is True, pageReturnState is
                                    ' left as it is and this marker's own flag is set True, so an
                                    ' earlier success skips every later block. The flags are
                                    ' local to this call and only set by these markers, so markers
                                    ' are expected in order 1 to 5.
                                    Case "alternate2"

                                        ' altReturnState False means no earlier block has
                                        ' succeeded yet, so this marker judges the block just run.
                                        ' Otherwise it only passes the success on through its own
                                        ' flag.
                                        If Not altReturnState Then
                                            If Not pageReturnState Then
                                                alt1ReturnState = False
                                                pageReturnState = True
                                            Else
                                                alt1ReturnState = True
                                                pageReturnState = False
                                            End If
                                        Else
                                            alt1ReturnState = True
                                        End If
                                        DebugWrite(GetCaller("ExecutePageMacroF"), $"Alternate 2 alt1: {alt1ReturnState.ToString}, pr: {pageReturnState.ToString}")

                                    Case "alternate3"

                                        If Not alt1ReturnState Then
                                            If Not pageReturnState Then
                                                alt2ReturnState = False
                                                pageReturnState = True
                                            Else
                                                alt2ReturnState = True
                                                pageReturnState = False
                                            End If
                                        Else
                                            alt2ReturnState = True
                                        End If
                                        DebugWrite(GetCaller("ExecutePageMacroF"), $"Alternate 3 alt2: {alt2ReturnState.ToString}, pr: {pageReturnState.ToString}")

                                    Case "alternate4"

                                        If Not alt2ReturnState Then
                                            If Not pageReturnState Then
                                                alt3ReturnState = False
                                                pageReturnState = True
                                            Else
                                                alt3ReturnState = True
                                                pageReturnState = False
                                            End If
                                        Else
                                            alt3ReturnState = True
                                        End If
                                        DebugWrite(GetCaller("ExecutePageMacroF"), $"Alternate 4 alt3: {alt3ReturnState.ToString}, pr: {pageReturnState.ToString}")

                                    Case "alternate5"

                                        If Not alt3ReturnState Then
                                            If Not pageReturnState Then
                                                alt4ReturnState = False
                                                pageReturnState = True
                                            Else
                                                alt4ReturnState = True
                                                pageReturnState = False
                                            End If
                                        Else
                                            alt4ReturnState = True
                                        End If
                                        DebugWrite(GetCaller("ExecutePageMacroF"), $"Alternate 5 alt4: {alt4ReturnState.ToString}, pr: {pageReturnState.ToString}")

                                    ' Unrecognised commands are ignored and do not stop the macro.
                                    Case Else

                                End Select

                                ' Each parsed line is logged with the flag as it stands after that
                                ' line, which is how the outcome of a step can be traced.
                                DebugWrite(GetCaller("ExecutePageMacroF"), $"line2execute: {line2execute}, pageReturnState: {pageReturnState.ToString}")

                            End If

                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            ' Any exception not caught per step, including one from a wait's log call or from
            ' parsing, ends the remaining macro lines and is logged here.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("ExecutePageMacroF")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller("ExecutePageMacroF")}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function


End Class
