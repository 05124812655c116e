' Fills in and submits forms and drives an on-screen keyboard inside WebView2 pages by running
' JavaScript through ExecuteScriptAsync. SubmitTagF first asks a frame whether the element picked
' by a field's selector exists, and only then calls submit on it. ManageJSKeyboard downloads
' keyboard scripts as text from the server under CustomerUrl. It runs them in the control's main
' document or, lacking one, in a given frame. It can also rebind the focus and input listeners of
' the page's text inputs. Failures are logged through DebugWrite or WriteError rather than thrown,
' so callers learn of them only from the return values.
Imports System
Imports System.Net.Http
Imports System.Windows.Forms
Imports System.IO.Ports
Imports System.Management
Imports System.Runtime
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Security.Principal
Imports System.Media
Imports System.Media.SoundPlayer
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Drawing.Printing
Imports Newtonsoft.Json
Imports System.Security.AccessControl
Imports System.Threading.Thread
Imports System.ComponentModel.BackgroundWorker
Imports Microsoft.Win32.SystemEvents ' handle powermodes
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Text.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading.Tasks
Partial Public Class VplayerF
   Inherits Form

   ''' <summary>
   ''' Returns True only when the existence check passes and the converted answer of the submit
   ''' script is not cosfalse. An empty field, a failed check or any exception yields False, and an
   ''' empty field is not logged.
   ''' </summary>
   Public Async Function SubmitTagF(ByVal b4u As CoreWebView2Frame, field As String) As Task(Of Boolean)

      Dim todo As String
      Dim result As Boolean = False

      Try

         If Not String.IsNullOrEmpty(field) Then
            ' The selector is pasted into both scripts below as code, so it must be a JavaScript
            ' expression that evaluates to an element, not a bare CSS string.
            Dim querySelector As String = GetQuerySelector(field)
            Dim script As String

            ' The function returns a boolean so that the JSON answer of ExecuteScriptAsync is true
            ' or false; the doubled braces are literal braces in the interpolated string.
            script = $"
                     (function() {{
                        var fieldname = {querySelector};
                        if (fieldname && fieldname !== undefined) {{ return true}}
                        else {{return false}};
                    }})();"

            Dim response As String

            response = Await b4u.ExecuteScriptAsync(script)

            ' The converted answer is lowercased before comparing, so any casing of cosfalse
            ' counts as a failed check and skips the submit.
            If convertExecuteScriptResponse(response).ToLower = "cosfalse" Then
               ' Skips the submit and goes to the check-error log at jump1; result stays False and
               ' is returned at the end.
               GoTo jump1
            End If

            ' The submit function returns no value, so success is judged only by the converted
            ' response not being cosfalse.
            todo = $"
                            (function() {{
                                 {querySelector}.submit();
                            }})();"

            Dim temp As String
            temp = Await b4u.ExecuteScriptAsync(todo)

            ' This comparison is case-sensitive, unlike the existence check above.
            If convertExecuteScriptResponse(temp) = "cosfalse" Then
               DebugWrite(GetCaller, String.Format("execute Error Script Field: {0}", field))
            Else
               result = True
            End If

            Return result

jump1:
            DebugWrite(GetCaller, String.Format("execute Error Check Field: {0}", field))
         End If

      Catch ex As Exception
         ' The message of the inner exception's own inner exception is preferred when there is
         ' one, otherwise the direct inner message; deeper nesting is not walked.
         If Not String.IsNullOrEmpty(ex.Message) Then
            If ex.InnerException IsNot Nothing Then
               WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller))
            Else
               WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller))
            End If
         End If
      End Try

      ' Reached after an empty field, a failed check or an exception, so it returns False.
      Return result

   End Function

   Private Async Function ManageJSKeyboard(todo As String, wv22inject As Microsoft.Web.WebView2.WinForms.WebView2, Optional wv2iframe2inject As Microsoft.Web.WebView2.Core.CoreWebView2Frame = Nothing) As Task(Of String)

      Dim todoAsString As String = ""
      Dim todoScripts As String = ""
      Dim updatescript As String

      Try

         Select Case todo

            Case "inject"
               ' A new HttpClient is created and disposed per call, and the Accept header is reset
               ' so that only text/plain is requested.
               Using client As New HttpClient
                  Dim response As HttpResponseMessage
                  Dim filePath As String

                  client.DefaultRequestHeaders.Accept.Clear()
                  client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("text/plain"))

                  filePath = String.Format("{0}/customer/scripts/miskeyb.txt", CustomerUrl)

                  Try
                     response = Await client.GetAsync(filePath)
                     ' The body is read before the status is checked, so an error page is
                     ' downloaded but never executed.
                     todoAsString = Await response.Content.ReadAsStringAsync()

                     If response.IsSuccessStatusCode Then
                        todoScripts = "" ' execute WebView2 javascripts
                        If wv22inject IsNot Nothing AndAlso wv22inject.CoreWebView2 IsNot Nothing Then
                           Try
                              ' ExecuteScriptAsync returns the JSON of the script's last value,
                              ' and an undefined value comes back as null. The downloaded script
                              ' must therefore end in a defined value to count as injected.
                              todoScripts = Await wv22inject.CoreWebView2.ExecuteScriptAsync(todoAsString)
                           Catch ex As Exception
                              DebugWrite(GetCaller, String.Format("error injecting WebView2 javascript as string from file: {0}, ErrorMessage: {1}", filePath, ex.Message))
                           End Try
                        ElseIf wv2iframe2inject IsNot Nothing Then
                           Try
                              todoScripts = Await wv2iframe2inject.ExecuteScriptAsync(todoAsString)
                           Catch ex As Exception
                              DebugWrite(GetCaller, String.Format("error injecting WebView2IFrame javascript as string from file: {0}, ErrorMessage: {1}", filePath, ex.Message))
                           End Try
                        End If

                        ' An empty result means the script did not run: it threw, or there was
                        ' neither view nor frame.
                        If String.IsNullOrEmpty(todoScripts) OrElse todoScripts = "null" Then
                           DebugWrite(GetCaller, String.Format("error injecting javascript as string from file: {0}", filePath))
                           Return "error"
                        End If

                        Return "injected"

                     Else
                        ' A non-success HTTP status returns error without running anything or
                        ' logging.
                        Return "error"
                     End If
                  Catch ex As Exception
                     ' After this logs a failed request, control leaves the Using and the Select,
                     ' and the method returns false rather than error.
                     If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                           WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller))
                        Else
                           WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller))
                        End If
                     End If
                  End Try
               End Using
            ' Same flow as inject, but with miskeyb_interval.txt and its own log messages.
            Case "injectinterval"
               Using client As New HttpClient
                  Dim response As HttpResponseMessage
                  Dim filePath As String

                  client.DefaultRequestHeaders.Accept.Clear()
                  client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("text/plain"))

                  filePath = String.Format("{0}/customer/scripts/miskeyb_interval.txt", CustomerUrl)

                  Try
                     response = Await client.GetAsync(filePath)
                     todoAsString = Await response.Content.ReadAsStringAsync()

                     If response.IsSuccessStatusCode Then
                        todoScripts = "" ' execute WebView2 javascripts
                        If wv22inject IsNot Nothing AndAlso wv22inject.CoreWebView2 IsNot Nothing Then
                           Try
                              todoScripts = Await wv22inject.CoreWebView2.ExecuteScriptAsync(todoAsString)
                           Catch ex As Exception
                              DebugWrite(GetCaller, String.Format("error injecting interval WebView2 javascript as string from file: {0}, ErrorMessage: {1}", filePath, ex.Message))
                           End Try
                        ElseIf wv2iframe2inject IsNot Nothing Then
                           Try
                              todoScripts = Await wv2iframe2inject.ExecuteScriptAsync(todoAsString)
                           Catch ex As Exception
                              DebugWrite(GetCaller, String.Format("error injecting interval WebView2IFrame javascript as string from file: {0}, ErrorMessage: {1}", filePath, ex.Message))
                           End Try
                        End If

                        ' An empty result means the script did not run: it threw, or there was
                        ' neither view nor frame.
                        If String.IsNullOrEmpty(todoScripts) OrElse todoScripts = "null" Then
                           DebugWrite(GetCaller, String.Format("error injecting interval javascript as string from file: {0}", filePath))
                           Return "error"
                        End If

                        ' The leading space is part of the returned value.
                        Return " interval injected"

                     Else
                        Return "error"
                     End If
                  Catch ex As Exception
                     If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                           WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller))
                        Else
                           WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller))
                        End If
                     End If
                  End Try
               End Using
            Case "reloadevents"
               ' Removing each listener before adding it leaves exactly one binding per element,
               ' so reloadevents can be run repeatedly. onInputFocus and onInputChange must
               ' already exist in the page, or the script throws.
               updatescript = "_keyb_elem = document.querySelectorAll(
                                                 ""body input:not([type='submit']):not([type='hidden']):not([type='checkbox']), "" +
                                                 ""body textarea:not([type='submit']):not([type='hidden']):not([type='checkbox'])""
                                              );
                                              _keyb_elem.forEach(input => {
                                                   input.removeEventListener('focus', onInputFocus);
                                                   input.addEventListener('focus', onInputFocus);
                                                   input.removeEventListener('input', onInputChange);
                                                   input.addEventListener('input', onInputChange);
                                               });
                                              true;"

               ' Runs only in the control's main document; the frame argument is not used here. If
               ' the control or its CoreWebView2 is Nothing, the exception is logged by the outer
               ' catch.
               todoScripts = Await wv22inject.CoreWebView2.ExecuteScriptAsync(updatescript)
               ' The script ends with true, so "null" means it threw.
               If Not String.IsNullOrEmpty(todoScripts) AndAlso todoScripts = "null" Then
                  DebugWrite(GetCaller, String.Format("error injecting javascript as string: {0}", updatescript))
               End If

         End Select

      Catch ex As Exception
         If Not String.IsNullOrEmpty(ex.Message) Then
            If ex.InnerException IsNot Nothing Then
               WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller))
            Else
               WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller))
            End If
         End If
      End Try

      Return "false"

   End Function

End Class
