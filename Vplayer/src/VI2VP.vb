Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

''' <summary>
''' The host object that page scripts reach as chrome.webview.hostObjects.vi2vp. Each method
''' forwards to the running player, VplayerF.Current, and hands back what that method returns.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)>
Public Class VI2VP

    ''' <summary>
    ''' Read anew on every call, so each member forwards to whatever form VplayerF.Current names at
    ''' that moment, not to one captured when this object was made.
    ''' </summary>
    Private ReadOnly Property VP As VplayerF
        Get
            Return VplayerF.Current
        End Get
    End Property

    ''' <summary>The page's answer to the alive ping (HandlePropertyChange): the watchdog starts counting again.</summary>
    Public Sub Pong()
        ' Zeroing PPC gives the page the full Player.MissingPongCount ticks of AliveTimer_tick
        ' again; F5C, the count of reloads already done, is not touched here.
        VP.PPC = 0
        VP.HasIsAlive = True
    End Sub

    Public Sub VIDocumentReady()
        ' The form's handler receives this host object as sender, with no event data.
        VP.VIDocumentReady(Me, EventArgs.Empty)
    End Sub

    ''' <summary>The page hands over its device id, which becomes PlayerID.</summary>
    Public Function GotDeviceID(deviceid As String) As Task
        ' PlayerID is set before the call below, so GotDeviceID already sees the new id; the Task
        ' it returns is handed straight back, not awaited here.
        VP.PlayerID = deviceid
        Return VP.GotDeviceID(Me, EventArgs.Empty)
    End Function

    ''' <summary>
    ''' Unlike the Task members, the answer is produced synchronously and handed back as a plain
    ''' string.
    ''' </summary>
    Public Function TriggerActioninVI(aid As String, avalue As String) As String
        Return VP.TriggerActioninVI(aid, avalue)
    End Function

    Public Function SetVeltatroArtsInVI(vparts As String, fullflag As String) As String
        Return VP.SetVeltatroArtsInVI(vparts, fullflag)
    End Function

    Public Function GetHuthArts4VI(parameter As String) As Task(Of String)
        Return VP.GetHuthArts4VI(parameter)
    End Function

    Public Function SetVIWSStatusinCP(status As String) As Task
        Return VP.SetVIWSStatusinCP(status)
    End Function

    ''' <summary>
    ''' Declared as a Sub, so nothing comes back to the page through this call.
    ''' </summary>
    Public Sub GetIpAddress()
        VP.GetIpAddress()
    End Sub

    Public Sub addItemReportT(parameter As String)
        VP.addItemReportT(parameter)
    End Sub

    Public Sub addItemReportD(parameter As String)
        VP.addItemReportD(parameter)
    End Sub

    Public Sub SetRegKey(keyname As String, valuename As String, value As String, valuetype As String, valuekind As String)
        VP.SetRegKey(keyname, valuename, value, valuetype, valuekind)
    End Sub

    Public Sub ClearUpdateErrorFile()
        VP.ClearUpdateErrorFile()
    End Sub

    Public Sub ShowWinCPL(cpl As String)
        VP.ShowWinCPL(cpl)
    End Sub

    Public Sub StartWinApp(parameter As String)
        VP.StartWinApp(parameter)
    End Sub

    Public Sub StopWinApp(parameter As String)
        VP.StopWinApp(parameter)
    End Sub

    Public Sub SetCosPlayerState(parameter As String)
        VP.SetCosPlayerState(parameter)
    End Sub

    Public Sub WriteSerialCommand(parameter As String)
        VP.WriteSerialCommand(parameter)
    End Sub

    Public Sub StartChrome4URL(parameter As String)
        VP.StartChrome4URL(parameter)
    End Sub

    Public Sub StopChrome4URL(id As String)
        VP.StopChrome4URL(id)
    End Sub

    Public Sub RefreshChrome4URL(id As String)
        VP.RefreshChrome4URL(id)
    End Sub

    Public Sub KillAllChrome4URL()
        VP.KillAllChrome4URL()
    End Sub

    Public Sub HideChrome4URL(id As String)
        VP.HideChrome4URL(id)
    End Sub

    Public Sub ShowChrome4URL(id As String)
        VP.ShowChrome4URL(id)
    End Sub

    Public Sub SetDisplayState(state As Integer)
        VP.SetDisplayState(state)
    End Sub

    Public Sub RestartWV2()
        VP.RestartWV2()
    End Sub

    Public Sub RestartPC()
        VP.RestartPC()
    End Sub

    Public Sub UpdateConfigFile(filepath As String)
        VP.UpdateConfigFile(filepath)
    End Sub

    Public Sub UploadConfigFile(filepath As String)
        VP.UploadConfigFile(filepath)
    End Sub

    ''' <summary>
    ''' The form's GetScreenCast is an Async Sub that catches its own errors, so this call returns
    ''' no result and reports no failure to the page.
    ''' </summary>
    Public Sub GetScreenCast()
        VP.GetScreenCast()
    End Sub

    Public Sub GetTVID(parameter As String)
        VP.GetTVID(parameter)
    End Sub

    ''' <summary>
    ''' Not awaited here, so completion and any fault are left to whoever awaits the returned Task.
    ''' </summary>
    Public Function ClearLogFiles(parameter As String) As Task
        Return VP.ClearLogFiles(parameter)
    End Function

    Public Function GetMacroString(macroname As String) As Task(Of String)
        Return VP.GetMacroString(macroname)
    End Function

    Public Function CheckNetAndURLAsync(url As String) As Task(Of String)
        Return VP.CheckNetAndURLAsync(url)
    End Function

    ''' <summary>The status comes from the page as DStatusJSON in JSON.</summary>
    Public Sub AddDeviceSatus(data As String)
        ' Deserializing happens here, before the form is reached: text that does not parse as JSON
        ' throws in this method, and the text null reaches AddDeviceSatus as Nothing.
        VP.AddDeviceSatus(JsonConvert.DeserializeObject(Of DStatusJSON)(data))
    End Sub

    Public Function MakeCosUpdate(parameter As String) As Task
        Return VP.MakeCosUpdate(parameter)
    End Function

    ''' <summary>
    ''' The four strings, password included, are passed on unchanged and in the same order.
    ''' </summary>
    Public Function cdpoInitDone(domain As String, did As String, dname As String, password As String) As Task
        Return VP.cdpoInitDone(domain, did, dname, password)
    End Function
End Class
