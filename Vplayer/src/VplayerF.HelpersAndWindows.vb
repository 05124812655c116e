' Helper routines for the player form: they marshal work onto the UI thread, run JavaScript in a
' WebView2 control, query monitors, COM ports and the local IPv4 address, delete directory trees,
' and prepare a WebView2 cache folder with access rules. The Stop, Refresh, Hide and Show routines
' work on the browser entries kept in B4UrlList, matched by id. Each of them first hops to the UI
' thread with a synchronous Invoke and re-enters itself there. Errors are not rethrown: each catch
' logs through WriteError, adding the deepest of up to two inner exception messages and the caller
' name from GetCaller.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class VplayerF
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs an action on the form's UI thread. From a worker thread the action is only queued, so
    ''' this returns at once and any exception the action throws later is not caught by this method.
    ''' On the UI thread it runs synchronously inside the outer Try.
    ''' </summary>
    Private Sub RunOnUI(ByVal action As Action)
        Try
            If Me Is Nothing Then
                Exit Sub
            End If
            ' InvokeRequired is true when the calling thread is not the one that created the
            ' form's handle.
            If InvokeRequired Then
                Try
                    ' BeginInvoke is asynchronous, unlike the Invoke used by ChangeCursor and the
                    ' Chrome4URL routines, so callers never wait for the action to finish.
                    BeginInvoke(action)
                Catch ex As Exception
                    DebugWrite("RunOnUI Error", ex.Message)
                    WriteError(String.Format("RunOnUI Error: Fehlermeldung: {0}", ex.Message))
                End Try
            Else
                ' Already on the UI thread, so the action runs directly and its exceptions reach
                ' the outer Catch below.
                action.Invoke()
            End If
        Catch ex As Exception
            ' Logging pattern used throughout the file: with an inner exception, the message of
            ' the inner-inner exception is preferred over the inner one, so at most two levels are
            ' reported next to the outer message.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Queues a script for a WebView2 control on the UI thread. Blank or whitespace-only scripts
    ''' are dropped before anything is queued.
    ''' </summary>
    Public Sub ExecuteJSinMainUI(ByVal wfb As WebView2, ByVal JSFunction As String)
        Try
            If String.IsNullOrWhiteSpace(JSFunction) Then
                Exit Sub
            End If
            ' The control is only touched inside the queued action, because WebView2 must be used
            ' from its UI thread.
            RunOnUI(Sub()
                        Try
                            ' CoreWebView2 stays Nothing until the control has finished
                            ' initialising, so a script sent before that is silently skipped
                            ' rather than held back.
                            If wfb IsNot Nothing AndAlso wfb.CoreWebView2 IsNot Nothing Then
                                ' The returned task is not awaited: the script is started and the
                                ' action ends without its result, so errors raised while the
                                ' script runs do not reach the Catch below.
                                wfb.ExecuteScriptAsync(JSFunction)
                            End If
                        Catch exJS As Exception
                            If Not String.IsNullOrEmpty(exJS.Message) Then
                                WriteError(String.Format("{1}: Fehlermeldung: {0}", exJS.Message, GetCaller()))
                            End If
                        End Try
                    End Sub)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the physical monitors behind a display monitor handle, or Nothing when either Win32
    ''' query fails or throws.
    ''' </summary>
    Private Function GetPhysicalMonitors(hMonitor As IntPtr) As PHYSICAL_MONITOR()
        Dim Monitors() As PHYSICAL_MONITOR = Nothing
        Dim NumberOfMonitors As UInteger
        Try
            ' The first call only reports how many physical monitors sit behind the handle; that
            ' count sizes the array for the second call.
            If Not GetNumberOfPhysicalMonitorsFromHMONITOR(hMonitor, NumberOfMonitors) Then
                Monitors = Nothing
            Else
                ' ReDim takes the upper bound, so a count of 3 gives an array with indices 0 to 2.
                ReDim Monitors(NumberOfMonitors - 1)
                If Not GetPhysicalMonitorsFromHMONITOR(hMonitor, NumberOfMonitors, Monitors) Then
                    Monitors = Nothing
                End If
            End If
        Catch ex As Exception
            If ex IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                    WriteError(String.Format("GetPhysicalMonitors: Fehlermeldung: {0}, InnerException: {1}", ex.Message, ex.InnerException.Message))
                Else
                    WriteError(String.Format("GetPhysicalMonitors: Fehlermeldung: {0}", ex.Message))
                End If
            End If
        End Try
        ' Callers must check for Nothing before using the result.
        Return Monitors
    End Function

    ''' <summary>
    ''' Builds a text of all serial port names and shows it with ShowMessage.
    ''' </summary>
    Public Sub DisplayCom()
        Try
            Dim IVC As String = "All COM Ports" & vbNewLine
            Dim names() As String
            names = System.IO.Ports.SerialPort.GetPortNames()
            For Each PortNameT In names
                ' Each pass wraps the earlier text with a leading line break, so leading blank
                ' lines grow with each port: for a single port COM1 the text becomes a line break,
                ' "All COM Ports", two line breaks, then "Portname: COM1".
                IVC = String.Format("{0}{1}{0}Portname: {2}", vbNewLine, IVC, PortNameT)
            Next
            ShowMessage("Com Ports: ", IVC)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Hides or shows the mouse cursor. From a worker thread it calls itself on the UI thread
    ''' through Invoke and waits until that call returns.
    ''' </summary>
    Public Sub ChangeCursor(ByVal hide As Boolean)
        Try
            If Me.InvokeRequired Then
                Dim d As New ChangeCursorDelegate(AddressOf ChangeCursor)
                Me.Invoke(d, New Object() {hide})
            Else
                If hide Then
                    ' Windows keeps a display counter for Cursor.Hide and Cursor.Show, so two Hide
                    ' calls need two Show calls before the cursor shows again.
                    Cursor.Hide()
                Else
                    Cursor.Show()
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first IPv4 address of this host whose text does not start with "127", or an
    ''' empty string when there is none or the DNS lookup throws.
    ''' </summary>
    Public Function GetLocalIPAddress() As String
        Dim IP As String = ""
        Try
            ' Get the local computer host name
            Dim localComputerHostName As String = Net.Dns.GetHostName()
            ' Get the local computer IP address
            Dim hostEntry As IPHostEntry = Net.Dns.GetHostEntry(localComputerHostName)
            ' Find the first IPv4 address
            If hostEntry.AddressList.Count > 1 Then
                For Each address As IPAddress In hostEntry.AddressList
                    ' InterNetwork limits the match to IPv4; the text test skips loopback
                    ' addresses, and Exit For keeps the first match in list order.
                    If address.AddressFamily = AddressFamily.InterNetwork AndAlso Not address.ToString().StartsWith("127") Then
                        IP = address.ToString
                        Exit For
                    End If
                Next
            Else
                For Each address As IPAddress In hostEntry.AddressList
                    If address.AddressFamily = AddressFamily.InterNetwork AndAlso Not address.ToString().StartsWith("127") Then
                        IP = address.ToString
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
        ' IP keeps its initial empty string whenever no address matched or an exception was
        ' caught.
        GetLocalIPAddress = IP
    End Function

    ''' <summary>
    ''' Deletes a directory with all its files and subdirectories, depth first; a path that does not
    ''' exist is ignored. A failure stops the current level and is only logged, so the caller cannot
    ''' tell whether anything remains.
    ''' </summary>
    Public Sub DeleteDirectoryRecursive(ByVal path As String)
        Try
            If System.IO.Directory.Exists(path) Then
                ' Files must go before Directory.Delete, which without the recursive flag only
                ' removes an empty directory.
                Dim files As String() = System.IO.Directory.GetFiles(path)
                Dim i As Integer
                For i = 0 To files.Length - 1
                    System.IO.File.Delete(files(i))
                Next i
                Dim directories As String() = System.IO.Directory.GetDirectories(path)
                For Each directory As String In directories
                    ' Each subdirectory empties and removes itself before this level removes its
                    ' own folder.
                    DeleteDirectoryRecursive(directory)
                Next
                ' If any nested delete failed and left content behind, this call throws and the
                ' error is logged once more for this level.
                System.IO.Directory.Delete(path)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same depth-first delete, but it reports the outcome. The result starts as the caller's
    ''' status and can only be cleared to False, never set to True, so pass True to learn whether
    ''' everything went. Example: a locked file two levels down makes that level return False, its
    ''' parent sets status False, then fails its own Directory.Delete because the folder is not
    ''' empty, and the top call returns False.
    ''' </summary>
    Public Function DeleteDirectoryRecursive(ByVal path As String, ByVal status As Boolean) As Boolean
        Try
            If System.IO.Directory.Exists(path) Then
                Dim files As String() = System.IO.Directory.GetFiles(path)
                Dim i As Integer
                For i = 0 To files.Length - 1
                    System.IO.File.Delete(files(i))
                Next i
                Dim directories As String() = System.IO.Directory.GetDirectories(path)
                For Each directory As String In directories
                    ' status is passed by value, so a child's failure only reaches this level
                    ' through the return value tested here.
                    If Not DeleteDirectoryRecursive(directory, status) Then
                        status = False
                    End If
                Next
                System.IO.Directory.Delete(path)
            End If
        Catch ex As Exception
            ' Any failure at this level, including a Directory.Delete that finds leftovers, turns
            ' the result to False.
            status = False
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
        ' A path that does not exist returns the passed status unchanged.
        DeleteDirectoryRecursive = status
    End Function

    ''' <summary>
    ''' Makes sure the given user data folder and its EBWebView subfolder (the folder WebView2 uses
    ''' for its data) exist, then grants the current user and some further accounts access to the
    ''' subfolder. An empty path does nothing.
    ''' </summary>
    Public Sub CreateWV2CacheDirWithACL(ByVal UDF As String)
        Try
            If Not String.IsNullOrEmpty(UDF) Then
                If Not System.IO.Directory.Exists(UDF) Then
                    ' CreateDirectory also creates any missing parent folders.
                    System.IO.Directory.CreateDirectory(UDF)
                End If
                ' Only this subfolder receives the new access rules; the user data folder keeps
                ' the rules it already has.
                Dim CWVCD As String = System.IO.Path.Combine(UDF, "EBWebView")
                If Not System.IO.Directory.Exists(CWVCD) Then
                    System.IO.Directory.CreateDirectory(CWVCD)
                End If
                Dim directoryInfo As New DirectoryInfo(CWVCD)
                Dim directorySecurity As DirectorySecurity = directoryInfo.GetAccessControl()
                ' Read, write, create, delete and attribute rights plus ReadPermissions;
                ' ChangePermissions and TakeOwnership are not part of the mask, so granted
                ' accounts cannot change the folder's rules.
                Dim Rights As FileSystemRights = FileSystemRights.ListDirectory Or FileSystemRights.CreateFiles Or FileSystemRights.AppendData Or FileSystemRights.ReadExtendedAttributes Or FileSystemRights.WriteExtendedAttributes Or FileSystemRights.ExecuteFile Or FileSystemRights.ReadAttributes Or FileSystemRights.WriteAttributes Or FileSystemRights.Delete Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
                ' With both inheritance flags and no propagation limit, each rule covers the
                ' folder itself, its subfolders and its files, including ones created later.
                Dim Flags As InheritanceFlags = InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit
                Dim Strength As PropagationFlags = PropagationFlags.None
                ' The current user's SID is kept to compare against the extra accounts below.
                Dim currentUser As SecurityIdentifier = WindowsIdentity.GetCurrent().User
                Dim ID As New NTAccount(WindowsIdentity.GetCurrent().Name)
                Dim accessRule = New FileSystemAccessRule(ID, Rights, Flags, Strength, AccessControlType.Allow)
                directorySecurity.AddAccessRule(accessRule)
                ' Each account is tried with and without the machine name prefix; names that do
                ' not resolve on this machine are skipped.
                Dim UserA() As String = {Environment.MachineName & "\cos", "cos", Environment.MachineName & "\cosadmin", "cosadmin"}
                For Each Userv In UserA
                    Try
                        Dim currentUser1 As New NTAccount(Userv)
                        currentUser1.Translate(GetType(SecurityIdentifier))
                        Dim currentUser3 As SecurityIdentifier = Nothing
                        Try
                            currentUser3 = DirectCast(currentUser1.Translate(GetType(SecurityIdentifier)), SecurityIdentifier)
                        Catch exp As IdentityNotMappedException
                            currentUser3 = Nothing
                        End Try
                        ' An account that resolves to the running user's own SID is skipped so it
                        ' does not receive a second identical rule.
                        If currentUser3 IsNot Nothing AndAlso Not currentUser.Equals(currentUser3) Then
                            Dim accessRule1 As New FileSystemAccessRule(currentUser1, Rights, Flags, Strength, AccessControlType.Allow)
                            directorySecurity.AddAccessRule(accessRule1)
                        End If
                    Catch exp As System.Security.Principal.IdentityNotMappedException
                    Catch ex As Exception
                    End Try
                Next
                ' Rules added above only live in the in-memory security object; nothing reaches
                ' the folder until this call, so an exception earlier in the method leaves the
                ' folder's rules untouched.
                directoryInfo.SetAccessControl(directorySecurity)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The compiler fills memberName with the name of the calling member, so a call without
    ''' arguments returns the caller's own name for the log lines.
    ''' </summary>
    Public Shared Function GetCaller(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal memberName As String = "") As String
        GetCaller = memberName
    End Function

    ''' <summary>
    ''' Tears down every browser entry in B4UrlList with the given id: closes its popups, stops and
    ''' removes the control from BrowserP, detaches its event handlers, ends its schedule, disposes
    ''' it and drops the entry. An empty id does nothing.
    ''' </summary>
    Public Sub StopChrome4URL(ByVal id As String)
        Try
            If Not String.IsNullOrEmpty(id) Then
                ' Invoke blocks the calling thread until the teardown on the UI thread has
                ' finished.
                If InvokeRequired Then
                    Dim d As New StopChrome4URLDelegate(AddressOf StopChrome4URL)
                    Me.Invoke(d, New Object() {id})
                Else
                    Dim data4ulist As List(Of data4url) = Nothing
                    ' FindAll returns a new list, so removing entries from B4UrlList inside the
                    ' loop does not disturb this loop.
                    data4ulist = B4UrlList.FindAll(Function(x) x.id = id)
                    If data4ulist?.Count > 0 Then
                        For Each data4u4stop As data4url In data4ulist
                            Try
                                ' Each entry has its own Try, so a failure on one entry is logged
                                ' and the remaining entries with the same id are still torn down.
                                ClosePopupRemove(data4u4stop.url)
                                If data4u4stop.b4url IsNot Nothing Then
                                    data4u4stop.b4url.Stop()
                                End If
                                ' The control leaves the panel before it is disposed, so the panel
                                ' no longer holds it when it goes away.
                                BrowserP.Controls.Remove(data4u4stop.b4url)
                                If data4u4stop.b4url IsNot Nothing Then
                                    ' Handlers on CoreWebView2 can only be detached when the core
                                    ' object exists; the control-level handlers are detached in
                                    ' every case.
                                    RemoveHandler data4u4stop.b4url.NavigationStarting, AddressOf chromeBrowser_NavigationStarting
                                    If data4u4stop.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler data4u4stop.b4url.CoreWebView2.FrameCreated, AddressOf chromeBrowser_FrameCreated
                                    RemoveHandler data4u4stop.b4url.NavigationCompleted, AddressOf b4u_NavigationCompleted
                                    If data4u4stop.b4url.CoreWebView2 IsNot Nothing Then RemoveHandler data4u4stop.b4url.CoreWebView2.NewWindowRequested, AddressOf b4u_NewWindowsRequested
                                    RemoveHandler data4u4stop.b4url.KeyDown, AddressOf chromeBrowser_KeyDown
                                    RemoveHandler data4u4stop.b4url.WebMessageReceived, AddressOf allCB_WebMessageReceived
                                    ' The entry's schedule is ended with kill and released before
                                    ' the browser is disposed.
                                    If data4u4stop.fschedule IsNot Nothing Then
                                        data4u4stop.fschedule.kill()
                                        data4u4stop.fschedule = Nothing
                                    End If
                                End If
                                If data4u4stop.b4url IsNot Nothing Then
                                    ' Disposing after the handlers are gone means no handler of
                                    ' this form runs for the control while it shuts down.
                                    data4u4stop.b4url.Dispose()
                                End If
                                ' The entry leaves B4UrlList only after its control is released,
                                ' so a failure above leaves it in the list.
                                B4UrlList.Remove(data4u4stop)
                                DebugWrite(GetCaller(), String.Format("Browser removed url: {0}", data4u4stop.url))
                                data4u4stop = Nothing
                            Catch ex As Exception
                                If Not String.IsNullOrEmpty(ex.Message) Then
                                    If ex.InnerException IsNot Nothing Then
                                        WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                                    Else
                                        WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                                    End If
                                End If
                            End Try
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the page of the first browser entry with the given id after stopping its popups. An
    ''' id that is not found is ignored without a log line.
    ''' </summary>
    Public Sub RefreshChrome4URL(ByVal id As String)
        Try
            If Not String.IsNullOrEmpty(id) Then
                If InvokeRequired Then
                    Dim d As New RefreshChrome4URLDelegate(AddressOf RefreshChrome4URL)
                    Me.Invoke(d, New Object() {id})
                Else
                    ' Find returns only the first match; other entries sharing the id are not
                    ' reloaded.
                    Dim data4u4refresh As data4url = B4UrlList.Find(Function(x) x.id = id)
                    If data4u4refresh IsNot Nothing Then
                        Try
                            ' Popups for the id are stopped before the reload.
                            StopPopup4ID(id)
                            data4u4refresh.b4url.Reload()
                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If ex.InnerException IsNot Nothing Then
                                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                                Else
                                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                                End If
                            End If
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Hides the first browser entry with the given id, stopping its popups first; the control
    ''' stays in the list and in the panel, so ShowChrome4URL can bring it back.
    ''' </summary>
    Public Sub HideChrome4URL(ByVal id As String)
        Try
            If Not String.IsNullOrEmpty(id) Then
                If InvokeRequired Then
                    Dim d As New HideChrome4URLDelegate(AddressOf HideChrome4URL)
                    Me.Invoke(d, New Object() {id})
                Else
                    Dim data4u4hide As data4url = B4UrlList.Find(Function(x) x.id = id)
                    If data4u4hide IsNot Nothing Then
                        Try
                            StopPopup4ID(id)
                            ' Only Visible changes; the page keeps its state.
                            data4u4hide.b4url.Visible = False
                            DebugWrite(GetCaller(), String.Format("Browser hidden url: {0}, id: {1}", data4u4hide.url, data4u4hide.id))
                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If ex.InnerException IsNot Nothing Then
                                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                                Else
                                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                                End If
                            End If
                        End Try
                    Else
                        ' A missing id is only logged at debug level.
                        DebugWrite(GetCaller(), String.Format("Browser not hidden set, because not found id: {0}", id))
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes the first browser entry with the given id visible again, stopping its popups first,
    ''' mirroring HideChrome4URL.
    ''' </summary>
    Public Sub ShowChrome4URL(ByVal id As String)
        Try
            If Not String.IsNullOrEmpty(id) Then
                If InvokeRequired Then
                    Dim d As New ShowChrome4URLDelegate(AddressOf ShowChrome4URL)
                    Me.Invoke(d, New Object() {id})
                Else
                    Dim data4u4show As data4url = B4UrlList.Find(Function(x) x.id = id)
                    If data4u4show IsNot Nothing Then
                        Try
                            StopPopup4ID(id)
                            ' The control is only made visible; it is not moved in front of other
                            ' controls in the panel.
                            data4u4show.b4url.Visible = True
                            DebugWrite(GetCaller(), String.Format("Browser show url: {0}, id: {1}", data4u4show.url, data4u4show.id))
                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If ex.InnerException IsNot Nothing Then
                                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                                Else
                                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                                End If
                            End If
                        End Try
                    Else
                        DebugWrite(GetCaller(), String.Format("Browser not show set, because not found id: {0}", id))
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()))
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()))
                End If
            End If
        End Try
    End Sub

End Class
