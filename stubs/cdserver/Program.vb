' Stand-in for the content servers that command the players (customer server, CD server, ActionServer, update
' server): a small HTTP server that keeps everything in files of a data folder. Start: cdserver.exe <port> <data folder>.
' It accepts absolute-form targets, so the player reaches it through its Proxy setting whatever host it asks for.
Imports System.Text
Imports Newtonsoft.Json.Linq

Module Program
    Private DataDir As String

    Sub Main(args As String())
        DataDir = Path.GetFullPath(args(1))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://*:{args(0)}/")
        listener.Start()
        Console.WriteLine($"cdserver: port {args(0)}, data {DataDir}")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine($"cdserver: {context.Request.Url}: {ex.Message}")
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>A path below the data folder; ".." cannot leave it.</summary>
    Private Function DataPath(ParamArray parts As String()) As String
        Dim full As String = Path.GetFullPath(Path.Combine(DataDir, Path.Combine(parts.Select(Function(p) If(p, "").Replace("\", "/").TrimStart("/"c)).ToArray())))
        If Not full.StartsWith(DataDir) Then Throw New UnauthorizedAccessException(full)
        Return full
    End Function

    Private Sub Store(file As String, content As String, Optional append As Boolean = False)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        If append Then IO.File.AppendAllText(file, content & vbLf) Else IO.File.WriteAllText(file, content)
    End Sub

    Private Function D(value As String) As String
        Return New JObject(New JProperty("d", value)).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Sub Answer(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim query = request.QueryString
        Dim body As String = New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
        Dim upload As JObject = If(body.StartsWith("{"), CType(JObject.Parse(body)("UploadData"), JObject), Nothing)
        Dim reply As String = Nothing
        Console.WriteLine($"cdserver: {request.HttpMethod} {request.Url}")
        Select Case request.Url.AbsolutePath
            Case "/FileManagement.svc/SaveStringInFile"
                Store(DataPath(upload.Value(Of String)("RSSFeedPath"), upload.Value(Of String)("RSSFeedName")), upload.Value(Of String)("XML"))
                reply = D("true")
            Case "/FileManagement2.svc/SaveBase64ToJPG"
                Dim jpg As String = DataPath("screenshots", upload.Value(Of String)("Vorname"), Date.Now.ToString("yyyyMMdd_HHmmss_fff") & ".jpg")
                Directory.CreateDirectory(Path.GetDirectoryName(jpg))
                IO.File.WriteAllBytes(jpg, Convert.FromBase64String(upload.Value(Of String)("XML")))
                reply = D("true")
            Case "/FileManagement2.svc/ManageJSON"
                Dim stored As String = DataPath(upload.Value(Of String)("RSSFeedPath"), upload.Value(Of String)("RSSFeedName"))
                If upload.Value(Of String)("Betreff") = "getall" AndAlso IO.File.Exists(stored) Then reply = D(IO.File.ReadAllText(stored))
            Case "/FileManagement2.svc/GetrenveNoDeviceJWT"
                Dim device = JObject.Parse(body)
                reply = D(Convert.ToBase64String(Encoding.UTF8.GetBytes($"{device.Value(Of String)("customer")}:{device.Value(Of String)("did")}:{Date.UtcNow:o}")))
            Case "/FileManagement.svc/AddDeviceStatus"
                Dim status = JObject.Parse(body)
                Store(DataPath("status", status.Value(Of String)("deviceid") & ".log"), status.Value(Of String)("statusjson"), True)
                reply = D("pong")
            Case "/FileManagement.svc/SendMessageToAdmins"
                Store(DataPath("admins", "messages.log"), $"{upload.Value(Of String)("UserID")}: {upload.Value(Of String)("Betreff")}: {upload.Value(Of String)("XML")}", True)
                reply = D("true")
            Case "/CDManagement.svc/AddCrashReloadStatus"
                Store(DataPath("crashreload", query("deviceid") & ".log"), query("statusjson"), True)
                reply = D("true")
            Case "/CDManagement.svc/GetDateTime"
                reply = D(Date.Now.ToString("dd.MM.yyyy HH:mm:ss"))
            Case "/CPDManagement/GetHuthArts"
                Dim arts = JObject.Parse(body)
                Store(DataPath("CPDManagement", arts.Value(Of String)("deviceid"), "hutharts.txt"), arts.Value(Of String)("hutharts"))
                reply = D(arts.Value(Of String)("hutharts"))
            Case "/CPDManagement/SetVIWSStatus"
                Store(DataPath("CPDManagement", query("playerid"), "wsstatus.txt"), query("status"))
                reply = D("true")
            Case "/CPDManagement/SetVplayerIP"
                Store(DataPath("CPDManagement", query("deviceid"), "ip.txt"), $"{query("playername")} {query("ip")}")
                reply = D("true")
            Case Else
                Dim file As String = DataPath(Uri.UnescapeDataString(request.Url.AbsolutePath))
                If (request.HttpMethod = "GET" OrElse request.HttpMethod = "HEAD") AndAlso IO.File.Exists(file) Then
                    Dim bytes As Byte() = IO.File.ReadAllBytes(file)
                    If request.HttpMethod = "HEAD" Then context.Response.ContentLength64 = bytes.Length Else context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    Return
                End If
        End Select
        If reply Is Nothing Then
            context.Response.StatusCode = 404
        Else
            context.Response.ContentType = "application/json; charset=utf-8"
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End If
    End Sub
End Module
