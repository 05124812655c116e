' Tears down the embedded WebView2 browser and fetches a JWT for the form. When StopCEF or
' StopBrowser is called from another thread, it first moves onto the UI thread. StopCEF then
' awaits StopBrowser, which deactivates, waits, detaches the control from its panel and the form,
' unhooks its events and disposes it. GetJWT posts the device id and customer as JSON to the
' customer service and stores the returned token in the jwt field. All three methods log
' exceptions through WriteError instead of rethrowing them.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO.Ports
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports System.Data.Common
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

#Disable Warning IDE1006 ' Benennungsstile

    Public Async Function StopBrowser() As Task
        Try
            ' Off the UI thread, the method re-enters itself through Invoke so the controls are
            ' removed and disposed on the thread that owns them, and awaits the task it returns.
            If InvokeRequired Then
                Dim d As New StopBrowserDelegate(AddressOf StopBrowser)
                ' Invoke returns the Task started by the nested call on the UI thread, so awaiting
                ' it keeps this call pending until the teardown there finishes.
                Await CType(Invoke(d), Task)
            Else
                SetActivate("false")
                ' The delay is awaited rather than blocked, so the form stays responsive during
                ' the two seconds between SetActivate and teardown.
                Await Task.Delay(2000)

                ' Failures during removal or disposal are swallowed here, so they are neither
                ' logged by the outer handler nor passed on.
                Try
                    BrowserP.Controls.Remove(chromeBrowser)
                    Controls.Remove(BrowserP)
                    ' After a completed teardown the field is Nothing, so a repeated call skips
                    ' the stop and dispose steps.
                    If chromeBrowser IsNot Nothing Then
                        chromeBrowser.Stop()
                        ' Handlers are detached before Dispose so the released control keeps no
                        ' references to this form's methods.
                        RemoveHandler chromeBrowser.CoreWebView2InitializationCompleted, AddressOf chromeBrowser_CoreWebView2InitializationCompleted
                        RemoveHandler chromeBrowser.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                        RemoveHandler chromeBrowser.NavigationCompleted, AddressOf chromeBrowser_NavigationCompleted
                        RemoveHandler chromeBrowser.KeyDown, AddressOf chromeBrowser_KeyDown
                        chromeBrowser.Dispose()
                        chromeBrowser = Nothing
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Logging picks the deepest message up to two levels. For Outer→Inner→Root only Root's
            ' message is appended, and for Outer→Inner the Inner message is. An exception with an
            ' empty message is not logged at all.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    If ex.InnerException.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {ex.InnerException.InnerException.Message}")
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {ex.InnerException.Message}")
                    End If
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function


    Public Async Function StopCEF() As Task
        Try
            If InvokeRequired Then
                Dim d As New StopCEFDelegate(AddressOf StopCEF)
                Await CType(Invoke(d), Task)
            Else
                ' StopBrowser is already on the UI thread here, so it goes straight to its
                ' teardown branch.
                DebugWrite("StopCEF", "gestartet...")
                Await StopBrowser()
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    If ex.InnerException.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {ex.InnerException.InnerException.Message}")
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {ex.InnerException.Message}")
                    End If
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try

    End Function


    Private Async Function GetJWT() As Task
        Dim Httpclient As HttpClient = GetHTTPClient()
        Dim msg As New HttpResponseMessage

        Try

            ' A load URL starting with this prefix, compared in lower case, skips the request.
            ' Exit Function still runs the Finally block, so the client and the empty response are
            ' disposed.
            If Player.loadurl.ToLower.StartsWith("https://cdpo") Then Exit Function

            ' Without a device id no request is sent, and jwt keeps whatever value it had.
            If String.IsNullOrEmpty(did) Then Exit Try

            ' Because nulls are ignored, a Nothing Customer is left out of the JSON instead of
            ' being sent as null.
            Dim settings As JsonSerializerSettings = New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore,
                .Formatting = Formatting.None
            }

            Dim data As Object = New Dynamic.ExpandoObject
            data.did = did
            data.customer = Customer
            data.hash = "YOUR_DEVICE_HASH"
            Dim postdata As String = JsonConvert.SerializeObject(data, settings)

            ' ConfigureAwait(False) lets the rest of the method, including the write to jwt,
            ' continue on a thread-pool thread rather than the UI thread.
            msg = Await (Httpclient.PostAsync($"{CustomerUrl}/FileManagement2.svc/GetrenveNoDeviceJWT", New StringContent(postdata, Encoding.UTF8, "application/json"))).ConfigureAwait(False)
            If msg.IsSuccessStatusCode Then
                Dim resp As String = Await msg.Content.ReadAsStringAsync.ConfigureAwait(False)
                ' The service wraps its result in an object whose d property carries the token
                ' string.
                Dim erg As RespString = JsonConvert.DeserializeObject(Of RespString)(resp)

                ' A null object or an empty d is only logged, and jwt is replaced only by a
                ' non-empty token.
                If Not String.IsNullOrEmpty(erg?.d) Then
                    jwt = erg.d
                Else
                    WriteError($"{GetCaller()}: Response ist null oder empty")
                End If
            Else
                WriteError($"{GetCaller()}: Fehler beim Versuch den JWT zu holen")
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    If ex.InnerException.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {ex.InnerException.InnerException.Message}")
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {ex.InnerException.Message}")
                    End If
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        Finally
            ' The null-conditional calls dispose both objects whichever path left the Try.
            Httpclient?.Dispose()
            msg?.Dispose()
        End Try

    End Function

End Class
#Enable Warning IDE1006 ' Benennungsstile
