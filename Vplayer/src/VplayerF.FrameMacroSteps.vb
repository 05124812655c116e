' Fills text fields, sets checkboxes, selects options and clicks elements inside a WebView2 frame
' by running generated JavaScript through CoreWebView2Frame.ExecuteScriptAsync. Each method
' follows the same two-round-trip pattern. It turns the field into a script expression with
' GetQuerySelector and runs a probe script that tests whether that expression finds an element.
' Only then does it run an action script that changes the element and fires a change event, or
' clicks it. Script responses pass through convertExecuteScriptResponse and are compared against
' the marker "cosfalse", and every method returns False instead of throwing when the field is
' empty, a step fails or an exception occurs.
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports pellaVik

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the text was written and the value read back matches it; a missing
    ''' element, a mismatch or a script error all end in False and a log entry, never an exception
    ''' to the caller.
    ''' </summary>
    Public Async Function FillTagF(ByVal b4u As CoreWebView2Frame, ByVal field As String, ByVal value As String) As Task(Of Boolean)
        Dim res As Boolean = False

        Try

            ' An empty or Nothing field skips all script work, so res stays False and nothing is
            ' logged.
            If Not String.IsNullOrEmpty(field) Then

                ' The selector result is spliced into the scripts as raw script text, not as a
                ' quoted string, so it must already be a JavaScript expression that evaluates to
                ' the element.
                Dim newfield As String = Me.GetQuerySelector(field)

                Dim checkScript As String = "
                     (function() {
                        var fieldname = " & newfield & ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

                ' ExecuteScriptAsync returns the script's result JSON-encoded, which is why the
                ' response goes through convertExecuteScriptResponse before any comparison.
                Dim resultField As String = Await b4u.ExecuteScriptAsync(checkScript)

                ' Only a converted response equal to "cosfalse", ignoring case, aborts here; Exit
                ' Try leaves the block and the method returns the initial False.
                If Me.convertExecuteScriptResponse(resultField).ToLower = "cosfalse" Then
                    Me.DebugWrite(GetCaller, $"execute Error Check Field: {field}, value: {value}")
                    Exit Try
                End If

                Dim rnd As New Random()
                ' Next(10000) yields 0 to 9999, so the event variable gets a name such as event42;
                ' it is declared with var inside the function wrapper and so stays local to each
                ' script run.
                Dim suffix As Integer = rnd.Next(10000)

                Dim eventname As String = "event" & suffix.ToString

                ' VB strings have no escapes, so "\\" means two backslash characters; a value of
                ' C:\\tmp becomes C:\tmp, and serializing it produces a quoted, escaped JavaScript
                ' string literal for splicing into the script. A Nothing value throws here and
                ' ends in the Catch.
                Dim jsValue As String = JsonSerializer.Serialize(value.Replace("\\", "\"))

                ' The text is applied twice: execCommand insertText inserts it at the focused
                ' element through the editing path, then the value property is assigned directly
                ' so the field ends up holding exactly that text, and the change event lets page
                ' handlers react. The script returns the final value for verification.
                Dim actionScript As String = "
                        (function() {
                            var fieldname = " & newfield & ";
                            fieldname.focus();
                            document.execCommand('insertText', false, " & jsValue & ");
                            fieldname.value = " & jsValue & ";
                            var " & eventname & " = new Event('change');
                            fieldname.dispatchEvent(" & eventname & ");
                            return fieldname.value
                        })();"

                Dim resultStart As String = Await b4u.ExecuteScriptAsync(actionScript)

                Dim result As String = Me.convertExecuteScriptResponse(resultStart)

                ' A marker response here means the action script itself failed, which is logged as
                ' a script error rather than a check error.
                If result <> "cosfalse" Then

                    ' Success needs either a literal true or a read-back value equal to the
                    ' de-escaped input; for an input of C:\\tmp the field must report C:\tmp.
                    If result.ToLower = "true" OrElse result = value.Replace("\\", "\") Then
                        res = True
                    Else
                        res = False
                        Me.DebugWrite(GetCaller, $"execute Error Script Field: {field}, value: {value}")
                    End If
                Else
                    Me.DebugWrite(GetCaller, $"execute Error Script Field: {field}, value: {value}")
                End If

            End If

        Catch ex As Exception
            ' The log pairs the outer message with the innermost one at most two levels deep: the
            ' inner exception's inner message if present, otherwise the inner message.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Checks or unchecks a checkbox and reports whether the action script ran without returning
    ''' the failure marker.
    ''' </summary>
    Public Async Function SetCheckBoxTagF(ByVal b4u As CoreWebView2Frame, ByVal field As String, ByVal value As String) As Task(Of Boolean)
        Dim res As Boolean = False

        Try


            If Not String.IsNullOrEmpty(field) Then

                Dim newfield As String = Me.GetQuerySelector(field)

                Dim checkScript As String = "
                     (function() {
                        var fieldname = " & newfield & ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

                Dim resultField As String = Await b4u.ExecuteScriptAsync(checkScript)

                If Me.convertExecuteScriptResponse(resultField).ToLower = "cosfalse" Then
                    Me.DebugWrite(GetCaller, $"execute Error Check Field: {field}, value: {value}")
                    Exit Try
                End If

                Dim rnd As New Random()
                Dim suffix As Integer = rnd.Next(10000)

                Dim eventname As String = "event" & suffix.ToString

                Dim actionScript As String = ""

                ' Only the text false, in any letter case, unchecks; every other value, including
                ' true or an empty string, checks the box. A Nothing value throws here and is
                ' caught.
                If value.ToLower = "false" Then
                    ' Both branches update the checked attribute as well as the checked property,
                    ' so the markup and the live state agree before change is fired.
                    actionScript = "
                                (function() {
                                    var fieldname = " & newfield & ";
                                    fieldname.removeAttribute('checked');
                                    fieldname.checked = false;
                                    var " & eventname & " = new Event('change');
                                    fieldname.dispatchEvent(" & eventname & ");
                                    return fieldname.value
                                })();"

                Else
                    actionScript = "
                                (function() {
                                    var fieldname = " & newfield & ";
                                    fieldname.setAttribute('checked', 'checked');
                                    fieldname.checked = true;
                                    var " & eventname & " = new Event('change');
                                    fieldname.dispatchEvent(" & eventname & ");
                                    return fieldname.value
                                })();"
                End If

                Dim resultStart As String = Await b4u.ExecuteScriptAsync(actionScript)

                ' The script returns the checkbox's value attribute rather than its checked state,
                ' so no read-back comparison is made; any response other than the marker counts as
                ' success.
                If Me.convertExecuteScriptResponse(resultStart) <> "cosfalse" Then
                    res = True
                Else
                    Me.DebugWrite(GetCaller, $"execute Error Script Field: {field}, value: {value}")
                End If

            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Selects an option by assigning the select element's value and verifies the result by reading
    ''' that value back.
    ''' </summary>
    Public Async Function SetSelectBoxTagF(ByVal b4u As CoreWebView2Frame, ByVal field As String, ByVal value As String) As Task(Of Boolean)
        Dim res As Boolean = False

        Try


            If Not String.IsNullOrEmpty(field) Then

                Dim newfield As String = Me.GetQuerySelector(field)

                Dim checkScript As String = "
                     (function() {
                        var fieldname = " & newfield & ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

                Dim resultField As String = Await b4u.ExecuteScriptAsync(checkScript)

                If Me.convertExecuteScriptResponse(resultField).ToLower = "cosfalse" Then
                    Me.DebugWrite(GetCaller, $"execute Error Check Field: {field}, value: {value}")
                    Exit Try
                End If

                Dim rnd As New Random()
                Dim suffix As Integer = rnd.Next(10000)

                Dim eventname As String = "event" & suffix.ToString

                Dim jsValue As String = JsonSerializer.Serialize(value.Replace("\\", "\"))

                ' Unlike FillTagF there is no focus or insertText step; the value property is
                ' assigned directly and then change is dispatched.
                Dim actionScript As String = "
                        (function() {
                            var fieldname = " & newfield & ";
                            fieldname.value = " & jsValue & ";
                            var " & eventname & " = new Event('change');
                            fieldname.dispatchEvent(" & eventname & ");
                            return fieldname.value
                        })();"

                Dim resultStart As String = Await b4u.ExecuteScriptAsync(actionScript)

                Dim result As String = Me.convertExecuteScriptResponse(resultStart)

                If result <> "cosfalse" Then

                    ' If no option carries that value, a select element reports an empty string,
                    ' so the comparison fails and the method returns False; only an exact match
                    ' succeeds.
                    If result = value.Replace("\\", "\") Then
                        res = True
                    Else
                        res = False
                        Me.DebugWrite(GetCaller, $"execute Error Script Field: {field}, value: {value}")
                    End If
                Else
                    Me.DebugWrite(GetCaller, $"execute Error Script Field: {field}, value: {value}")
                End If

            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Clicks an element after confirming it exists; there is no value to verify afterwards.
    ''' </summary>
    Public Async Function TriggerTagF(ByVal b4u As CoreWebView2Frame, ByVal field As String) As Task(Of Boolean)
        Dim res As Boolean = False

        Try


            If Not String.IsNullOrEmpty(field) Then

                Dim newfield As String = Me.GetQuerySelector(field)

                Dim checkScript As String = "
                     (function() {
                        var fieldname = " & newfield & ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

                Dim resultField As String = Await b4u.ExecuteScriptAsync(checkScript)

                If Me.convertExecuteScriptResponse(resultField).ToLower = "cosfalse" Then
                    Me.DebugWrite(GetCaller, $"execute Error Check Field: {field}")
                    Exit Try
                End If

                ' The wrapper function returns nothing, so the response carries no element data;
                ' success only means the converted response was not the marker.
                Dim actionScript As String = "
                            (function() {
                                 " & newfield & ".click();
                            })();"

                Dim resultStart As String = Await b4u.ExecuteScriptAsync(actionScript)

                Dim result As String = Me.convertExecuteScriptResponse(resultStart)
                If result <> "cosfalse" Then
                    res = True
                Else
                    Me.DebugWrite(GetCaller, $"execute Error Script Field: {field}")
                End If


            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    Me.WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

        Return res
    End Function
End Class
