' Reconciles the close-popup settings in a local JSON file with a per-device copy on the customer
' server, then sets the form's ClosePopupConfig and HasClosePopup from whichever copy wins. The
' method reads and parses the local file, downloads and parses the cloud file, and compares their
' version numbers. The outcome is one of three: upload the local text, replace the local file with
' the cloud text after backing it up, or keep the local copy. Flags set during the comparison pick
' the branch that applies the result, and errors are logged through WriteError instead of thrown.
Imports System.IO
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports pellaVik
Imports System.Net.NetworkInformation
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json



Partial Public Class VplayerF
    Inherits Form

#Region "CheckClosePopupVersion funktioniert"
    ''' <summary>
    ''' Returns early when the player's load URL starts with the given prefix (compared in lower
    ''' case) or when did is empty, leaving ClosePopupConfig and HasClosePopup at their previous
    ''' values.
    ''' </summary>
    Private Async Function CheckClosePopupVersion() As Task
        If Player.loadurl.ToLower.StartsWith("https://cdpo") Then Exit Function
        If String.IsNullOrEmpty(did) Then Exit Function
        ' The client is disposed when the Using block ends, after any upload awaited inside it.
        Using HttpClient = GetHTTPClient(), response As New HttpResponseMessage
            Try

                ' Datei auslesen
                Dim HasClosePopupConfig As Boolean = False
                ' HasCloudProperty becomes True only when the cloud text parses to an object other
                ' than Nothing. UploadConfig and UpdateMainJson then select the branch taken
                ' further down.
                Dim HasCloudProperty As Boolean = False
                Dim UploadConfig As Boolean = False
                Dim UpdateMainJson As Boolean = False
                Dim ClosePopupConfig As closePopupData = Nothing
                Dim ClosePopupCloudData As closePopupData = Nothing
                Dim ClosePopupString As String = String.Empty
                Dim CloudString As String = String.Empty


                ' A missing or empty local file leaves HasClosePopupConfig False. A read or parse
                ' error is logged and treated the same way, so the cloud copy alone can still
                ' apply.
                If File.Exists(ClosePopupFFP) Then
                    Try
                        ClosePopupString = File.ReadAllText(ClosePopupFFP)

                        If Not String.IsNullOrEmpty(ClosePopupString) Then
                            ClosePopupConfig = JsonConvert.DeserializeObject(Of closePopupData)(ClosePopupString)
                            HasClosePopupConfig = True
                        End If
                    Catch ex As Exception
                        If Not String.IsNullOrEmpty(ex.Message) Then
                            If ex.InnerException IsNot Nothing Then
                                ' Logs the innermost message found up to two InnerException levels
                                ' deep, prefixed by the caller name from GetCaller.
                                WriteError(String.Format("{2}: ClosePopup lesen Fehlermeldung: {0}, InnerException: {1}",
                                    ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller))
                            Else
                                WriteError(String.Format("{1}: ClosePopup lesen Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller))
                            End If

                        End If

                    End Try

                End If


                ' The cloud file is addressed per device: CustomerUrl, then /devices/vp/, the did
                ' value and closepopup.json.
                Dim SliderUrl = $"{CustomerUrl}/devices/vp/{did}/closepopup.json"
                Dim cloudUnreadable As Boolean = False
                Try
                    ' A missing cloud file (404) leaves CloudString empty, so the local copy is
                    ' uploaded. After any other error the local copy is used but not uploaded.
                    ' Because of ConfigureAwait(False), the code after this line may not run on
                    ' the UI thread.
                    CloudString = Await HttpClient.GetStringAsync(SliderUrl).ConfigureAwait(False)
                Catch ex As Exception
                    cloudUnreadable = Not IsMissingFile(ex)
                End Try


                If Not String.IsNullOrEmpty(CloudString) Then
                    ' A cloud file that is not valid JSON counts as none, so the local copy is
                    ' still applied.
                    Try
                        ClosePopupCloudData = JsonConvert.DeserializeObject(Of closePopupData)(CloudString)
                    Catch ex As Exception
                        WriteError($"CheckClosePopupVersion: closepopup.json der Cloud ist ungültig: {ex.Message}")
                    End Try

                    If ClosePopupCloudData IsNot Nothing Then
                        HasCloudProperty = True
                        If HasClosePopupConfig Then
                            ' The higher version wins. With local 3 and cloud 5, UpdateMainJson is
                            ' set and the cloud text replaces the file. With local 5 and cloud 3,
                            ' UploadConfig is set and the local text is sent up. Equal versions
                            ' change nothing.
                            If ClosePopupConfig.version < ClosePopupCloudData.version Then
                                UploadConfig = False
                                UpdateMainJson = True
                            ElseIf ClosePopupConfig.version = ClosePopupCloudData.version Then
                                UploadConfig = False
                                UpdateMainJson = False
                            ElseIf ClosePopupConfig.version > ClosePopupCloudData.version Then
                                UploadConfig = True
                                UpdateMainJson = False

                            End If
                        Else
                            ' With a valid cloud copy but no usable local one, the cloud copy is
                            ' written to disk.
                            UploadConfig = False
                            UpdateMainJson = True
                        End If
                    Else
                        ' Cloud text that parsed to Nothing is treated like a missing cloud file.
                        ' HasCloudProperty stays False, so this flag is acted on in the Else
                        ' branch further down.
                        UploadConfig = True
                        UpdateMainJson = False
                    End If
                Else
                    ' Empty cloud text requests an upload unless the download failed for a reason
                    ' other than a missing file. The upload below still needs a local config.
                    UploadConfig = Not cloudUnreadable
                    UpdateMainJson = False
                End If


                ' Inside this branch, UploadConfig can only be True from the local-newer case, so
                ' a local config exists whenever it is uploaded.
                If HasCloudProperty Then
                    If UploadConfig Then
                        ' The local file's text is passed as read, not re-serialized from
                        ' ClosePopupConfig.
                        Await UploadConfig_Universal("closepopup.json", ClosePopupString)
                        Me.ClosePopupConfig = ClosePopupConfig
                        HasClosePopup = True

                    ElseIf UpdateMainJson Then
                        'jemand hat den json in der Cloud neueren Zeitstempel und andere daten

                        'Vorher Bacup des Files machen
                        ' Backup-Kopie erstellen
                        Dim backupPathOld As String = $"{ClosePopupFFP}_{DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss")}"
                        ' Two backups are kept. One is a timestamped copy accurate to the second,
                        ' which is overwritten if the method runs twice within the same second.
                        ' The other is a .save file holding only the most recent previous version.
                        If File.Exists(ClosePopupFFP) Then
                            File.Copy(ClosePopupFFP, backupPathOld, True)
                        End If

                        'Vorher Backup des Files machen
                        ' Backup-Kopie erstellen
                        If File.Exists(ClosePopupFFP & ".save") Then File.Delete(ClosePopupFFP & ".save")
                        ' The old .save is deleted first because File.Move throws when the target
                        ' already exists. After the move, WriteAllText creates the file anew with
                        ' the cloud text.
                        If File.Exists(ClosePopupFFP) Then File.Move(ClosePopupFFP, ClosePopupFFP & ".save")
                        File.WriteAllText(ClosePopupFFP, CloudString)

                        ' These placeholders stay in the log message when a version can't be read.
                        ' ClosePopupConfig is Nothing when no local file was parsed, so the
                        ' null-conditional yields Nothing and the default remains.
                        Dim lokalversion As String = "null"
                        Dim ccversion As String = "mull"

                        If Not String.IsNullOrEmpty(ClosePopupConfig?.version.ToString) Then lokalversion = ClosePopupConfig.version.ToString

                        If Not String.IsNullOrEmpty(ClosePopupCloudData?.version.ToString) Then ccversion = ClosePopupCloudData.version.ToString
                        WriteError($"CheckClosePopupVersion: neuere closepopup.Json in der Cloud gefunden. Cloud Version: {ccversion}, lokale Version: {lokalversion} --> downloaded und ersetzt")
                        ' The object parsed from the cloud is used directly, so memory matches the
                        ' text just written to disk.
                        Me.ClosePopupConfig = ClosePopupCloudData
                        HasClosePopup = True

                    Else    ' keinen UpdateProzess starten sondern nur gegebenfalus aktuelle Config übernehmen
                        ' Reached only when both versions are equal, which requires a local
                        ' config, so this check always passes here.
                        If HasClosePopupConfig Then
                            Me.ClosePopupConfig = ClosePopupConfig
                            HasClosePopup = True
                        End If

                    End If
                Else
                    If HasClosePopupConfig Then
                        ' UploadConfig is True here only when the cloud has no file (404) or its
                        ' text parsed to Nothing.
                        If UploadConfig Then    'hat noch keine closepopupq.json in der Cloud sehr unwahrscheinlich


                            Await UploadConfig_Universal("closepopup.json", ClosePopupString)
                            Me.ClosePopupConfig = ClosePopupConfig
                            HasClosePopup = True

                        Else
                            ' Reached only when the cloud could not be read for a reason other
                            ' than a missing file, so the local config is used without uploading.
                            Me.ClosePopupConfig = ClosePopupConfig
                            HasClosePopup = True
                        End If
                    Else
                        ' Neither a valid cloud copy nor a local config exists, so the close popup
                        ' is marked unavailable while ClosePopupConfig keeps its previous value.
                        HasClosePopup = False
                    End If
                End If

            Catch ex As Exception
                ' Errors not caught inside, such as a failing file copy, move, write or upload,
                ' end up here and are logged, so the returned task completes without an exception.
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), VplayerF.GetCaller))
                    Else
                        WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, VplayerF.GetCaller))
                    End If

                End If
            End Try
        End Using
        Return
    End Function
#End Region

End Class
