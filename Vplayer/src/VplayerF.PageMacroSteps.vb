' These methods fill, tick, select or click elements inside a WebView2 page by building small
' JavaScript snippets and running them through ExecuteScriptWithResultAsync. Each public method
' first turns the field into a JavaScript expression with GetQuerySelector. It then runs a probe
' script that checks the element resolves, and only if checkScriptInjection does not report
' "cosfalse" runs a second script that changes or clicks the element. Text values are embedded as
' JSON string literals produced by ToScriptString. Failures go to DebugWrite and exceptions to
' WriteError, after which the Boolean result stays at its default of False.
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class VplayerF
    Inherits Form


    ''' <summary>
    ''' Collapses each doubled backslash to a single one, then JSON-serializes the text so it
    ''' arrives as a quoted JavaScript string literal with quotes and control characters escaped.
    ''' For example, a\\b becomes a\b, serialized as "a\\b", which the page reads back as a\b.
    ''' </summary>
    Private Shared Function ToScriptString(value As String) As String
        Return JsonSerializer.Serialize(value.Replace("\\", "\"))
    End Function

    ''' <summary>
    ''' Types a text value into the element and returns True only when the element's value, read
    ''' back afterwards, equals the value with doubled backslashes collapsed.
    ''' </summary>
    Public Async Function FillTag(b4u As WebView2, field As String, value As String) As Task(Of Boolean)
        Dim fieldname As String
        Try

            ' A null or empty field returns False before any script is built or run.
            If String.IsNullOrEmpty(field) Then
                Return False
            End If

            ' The result is pasted unquoted into the scripts below, so it has to be a JavaScript
            ' expression that evaluates to the element.
            fieldname = GetQuerySelector(field)

            ' The probe yields true only when the expression produces a truthy element, so a
            ' missing element fails here rather than throwing inside the second script.
            Dim script As String = "
                     (function() {
                        var fieldname = " + fieldname + ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

            Dim result As CoreWebView2ExecuteScriptResult
            Dim retscript As String
            ' If the control or its CoreWebView2 is not available, the whole block is skipped and
            ' the function ends with its default result False.
            If b4u?.CoreWebView2 IsNot Nothing Then
                ' Hier die JavaScript-Funktion ausführen
                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script)

                ' A "cosfalse" result from checkScriptInjection is compared case-insensitively and
                ' treated as the probe failing.
                If checkScriptInjection(result).ToLower = "cosfalse" Then
                    DebugWrite(GetCaller(), $"execute Error Check Field: {field}, value: {value}")
                    Return False
                End If

                Dim rnd As New Random()
                ' Next(10000) gives 0 to 9999, for example "event4821". The name only labels a
                ' local variable inside the script's function wrapper.
                Dim eventname As String = "event" + rnd.Next(10000).ToString

                ' insertText goes through the page's editing path the way typing would. The direct
                ' value assignment afterwards makes the final content exactly the given value even
                ' if insertText added to existing text or did nothing. The change event then
                ' notifies listeners, and the returned value is used for verification.
                Dim script2 As String = "
                        (function() {
                            var fieldname = " + fieldname + ";
                            fieldname.focus();
                            document.execCommand('insertText', false, " + ToScriptString(value) + ");
                            fieldname.value = " + ToScriptString(value) + ";
                            var " + eventname + " = new Event('change');
                            fieldname.dispatchEvent(" + eventname + ");
                            return fieldname.value
                        })();"
                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script2)
                retscript = checkScriptInjection(result)
                If Not retscript = "cosfalse" Then
                    ' The expected text is collapsed the same way ToScriptString collapsed it, so
                    ' an input of C:\\dir is checked against C:\dir. The comparison is
                    ' case-sensitive.
                    If retscript = value.Replace("\\", "\") Then
                        Return True
                    Else
                        DebugWrite(GetCaller(), $"execute Error Script Field: {field}, value: {value}")
                        Return False
                    End If
                Else
                    ' No Return here, so execution reaches the end and the result is False.
                    DebugWrite(GetCaller(), $"execute Error Script Field: {field}, value: {value}")
                End If
            End If

        Catch ex As Exception
            ' Logs the outer message plus the innermost message, looking at most two levels of
            ' InnerException deep.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: { If(Not ex.InnerException.InnerException Is Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function
    ''' <summary>
    ''' Sets a checkbox state from value. Success only means the second script did not produce
    ''' "cosfalse"; the checked state is not read back.
    ''' </summary>
    Public Async Function SetCheckBoxTag(b4u As WebView2, field As String, value As String) As Task(Of Boolean)
        Dim fieldname As String
        Try

            If String.IsNullOrEmpty(field) Then
                Return False
            End If

            fieldname = GetQuerySelector(field)

            Dim script As String = "
                     (function() {
                        var fieldname = " + fieldname + ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

            Dim result As CoreWebView2ExecuteScriptResult
            If b4u?.CoreWebView2 IsNot Nothing Then
                ' Hier die JavaScript-Funktion ausführen
                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script)

                If checkScriptInjection(result).ToLower = "cosfalse" Then
                    DebugWrite(GetCaller(), $"execute Error Check Field: {field}, value: {value}")
                    Return False
                End If

                Dim rnd As New Random()
                Dim eventname As String = "event" + rnd.Next(10000).ToString
                Dim script2 As String = ""
                ' Only "false", in any letter case, unchecks the box. Every other value, including
                ' "true" and the empty string, checks it.
                If value.ToLower = "false" Then
                    ' Both the attribute and the live property are cleared, so the serialized
                    ' markup and the current state agree before the change event fires.
                    script2 = "
                                (function() {
                                    var fieldname = " + fieldname + ";
                                    fieldname.removeAttribute('checked');
                                    fieldname.checked = false;
                                    var " + eventname + " = new Event('change');
                                    fieldname.dispatchEvent(" + eventname + ");
                                    return fieldname.value
                                })();"
                Else
                    ' Sets the checked attribute and the checked property together, mirroring the
                    ' uncheck branch.
                    script2 = "
                                (function() {
                                    var fieldname = " + fieldname + ";
                                    fieldname.setAttribute('checked', 'checked');
                                    fieldname.checked = true;
                                    var " + eventname + " = new Event('change');
                                    fieldname.dispatchEvent(" + eventname + ");
                                    return fieldname.value
                                })();"
                End If

                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script2)
                ' The script returns the checkbox's value attribute, not its checked state, so
                ' only the "cosfalse" marker decides the result.
                If Not checkScriptInjection(result) = "cosfalse" Then
                    Return True
                Else
                    DebugWrite(GetCaller(), $"execute Error Script Field: {field}, value: {value}")
                End If
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: { If(Not ex.InnerException.InnerException Is Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function
    ''' <summary>
    ''' Selects an option by assigning the element's value and checks the read-back value. For a
    ''' select element, a value that matches no option reads back as an empty string, so the
    ''' comparison fails and False is returned.
    ''' </summary>
    Public Async Function SetSelectBoxTag(b4u As WebView2, field As String, value As String) As Task(Of Boolean)
        Dim fieldname As String
        Try

            If String.IsNullOrEmpty(field) Then
                Return False
            End If

            fieldname = GetQuerySelector(field)

            Dim script As String = "
                     (function() {
                        var fieldname = " + fieldname + ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

            Dim result As CoreWebView2ExecuteScriptResult
            Dim retscript As String
            If b4u?.CoreWebView2 IsNot Nothing Then
                ' Hier die JavaScript-Funktion ausführen
                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script)

                If checkScriptInjection(result).ToLower = "cosfalse" Then
                    DebugWrite(GetCaller(), $"execute Error Check Field: {field}, value: {value}")
                    Return False
                End If

                Dim rnd As New Random()
                Dim eventname As String = "event" + rnd.Next(10000).ToString
                ' Unlike FillTag, this sets the value directly without focusing the element or
                ' calling insertText, then fires change.
                Dim script2 As String = "
                        (function() {
                            var fieldname = " + fieldname + ";
                            fieldname.value = " + ToScriptString(value) + ";
                            var " + eventname + " = new Event('change');
                            fieldname.dispatchEvent(" + eventname + ");
                            return fieldname.value
                        })();"
                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script2)
                retscript = checkScriptInjection(result)
                If Not retscript = "cosfalse" Then
                    ' Uses the same backslash collapsing as ToScriptString, so the compared text
                    ' matches what was actually sent to the page.
                    If retscript = value.Replace("\\", "\") Then
                        Return True
                    Else
                        DebugWrite(GetCaller(), $"execute Error Script Field: {field}, value: {value}")
                        Return False
                    End If
                Else
                    DebugWrite(GetCaller(), $"execute Error Script Field: {field}, value: {value}")
                End If
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: { If(Not ex.InnerException.InnerException Is Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function
    ''' <summary>
    ''' Clicks the element. It takes no value, and success again depends only on the second script
    ''' not producing "cosfalse".
    ''' </summary>
    Public Async Function TriggerTag(b4u As WebView2, field As String) As Task(Of Boolean)
        Dim fieldname As String
        Try

            If String.IsNullOrEmpty(field) Then
                Return False
            End If

            fieldname = GetQuerySelector(field)

            Dim script As String = "
                     (function() {
                        var fieldname = " + fieldname + ";
                        if (fieldname && fieldname !== undefined) { return true}
                        else {return false};
                    })();"

            Dim result As CoreWebView2ExecuteScriptResult
            If b4u?.CoreWebView2 IsNot Nothing Then
                ' Hier die JavaScript-Funktion ausführen
                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script)

                If checkScriptInjection(result).ToLower = "cosfalse" Then
                    DebugWrite(GetCaller(), $"execute Error Check Field: {field}")
                    Return False
                End If

                ' The element expression is called directly with click(). The wrapper returns
                ' nothing, so the script result carries no page value to compare.
                Dim script2 As String = "
                            (function() {
                                 " + fieldname + ".click();
                            })();"
                result = Await b4u.CoreWebView2.ExecuteScriptWithResultAsync(script2)
                If Not checkScriptInjection(result) = "cosfalse" Then
                    Return True
                Else
                    DebugWrite(GetCaller(), $"execute Error Script Field: {field}")
                End If
            End If

        Catch ex As Exception
            ' Logs exceptions in the same way as the other methods; the function then returns its
            ' default False.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: { If(Not ex.InnerException.InnerException Is Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function

End Class
