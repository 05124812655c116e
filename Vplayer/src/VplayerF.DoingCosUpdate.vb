Imports System.IO
Imports pellaVik

Partial Public Class VplayerF
    Inherits Form

    ' CEF Browser variante ===============================================================
    Public Async Function DoingCosUpdate(ByVal Program As String, ByVal localsourcdir As String, ByVal newversion As String) As Task
        Try
            ' das update wird nicht gestartet, wenn der Ordner von toUpdate nicht existiert oder keine Files vorhanden sind
            Dim checkDir As DirectoryInfo = New DirectoryInfo(localsourcdir)
            ' GetFiles without options counts only files directly in localsourcdir, so a source
            ' whose files are all in subfolders is treated as empty. A missing folder throws
            ' DirectoryNotFoundException into the outer Catch.
            Dim filesfound As Integer = checkDir.GetFiles().Count
            ' Program is matched case-insensitively. A value other than "watcher" or "player" does
            ' nothing and reports nothing.
            If filesfound > 0 Then
                ' ====================== Hauptupdate für cosWatcher updaten
                If Program.ToLower = "watcher" Then
                    ' Read before the kill loop so it reflects the state before the update. It is
                    ' passed back as the watcher's argument at restart.
                    Dim vwAlreadyRunning As String = IsVWatcherAlive()
                    WriteError(String.Format("DoingCosUpdate: Starte cosWatcher Update auf {0}", newversion))


                    ' Updatevw.txt erzeugen, damit der Watcher weiss, dass der Start wegen Update erfolgte
                    Dim vwliFile As String = Path.Combine(UpdateDir, "updatevw.txt")
                    ' A failure here is only logged and the watcher update still goes ahead,
                    ' unlike the player branch, which aborts.
                    Try
                        If File.Exists(vwliFile) = True Then
                            File.Delete(vwliFile)
                        End If
                        ' in die Datei das Startdatum reinschreiben
                        Using sw As StreamWriter = File.CreateText(vwliFile)
                            ' Sortable local time (yyyy-MM-ddTHH:mm:ss) without offset.
                            sw.Write(DateTime.Now.ToString("s"))
                            sw.Close()
                        End Using
                    Catch ex As Exception
                        WriteError(String.Format("DoingCosUpdate: error creating {0}, Error Message: {1}", vwliFile, ex.Message))
                    End Try

                    ' ein Maximum von vier cosWatcher versuchen von den Tasklisten zu killen
                    For cnt As Integer = 0 To 3
                        ' Up to four passes, and only passes that find a process wait. Kill
                        ' success is not checked, so a process that survives all passes keeps its
                        ' files locked, and step 2 then fails into the restore.
                        Dim running As Process() = Process.GetProcessesByName("cosWatcher")
                        If running IsNot Nothing AndAlso running.Count > 0 Then

                            For Each proc In running
                                Killit(proc)
                            Next

                            ' Gives killed processes time to exit and release their file handles
                            ' before the next pass or the copy.
                            Await Task.Delay(2000)
                        End If
                    Next

                    ' jetzt die working Kopie bereitstellen

                    Dim CopyLoopFailed As Boolean = False
                    Dim CopyloopFailMessage As String = ""

                    Dim allfiles As String()
                    ' ============ step 1 - erzeuge die working Kopien
                    allfiles = Directory.GetFiles(localsourcdir, "*.*", SearchOption.AllDirectories)
                    For Each sourcefile In allfiles
                        If Not String.IsNullOrEmpty(sourcefile) Then
                            Dim FrontendSourceFromDir As String = MapSourceFileToExeDir(localsourcdir, sourcefile)

                            'Mappe das Verzeichnis aus ExeDir und erzeuge es ggf. neu
                            Dim FrontendFileDir As String = Path.GetDirectoryName(FrontendSourceFromDir)
                            ' New subfolders in the update must exist before step 2 copies into
                            ' them.
                            If Not String.IsNullOrEmpty(FrontendFileDir) AndAlso Not Directory.Exists(FrontendFileDir) Then
                                Directory.CreateDirectory(FrontendFileDir)
                            End If
                            Try
                                ' lösche ggf. das _save File davon
                                If File.Exists(FrontendSourceFromDir & "_save") Then
                                    File.Delete(FrontendSourceFromDir & "_save")
                                End If
                                ' erzeuge jetzt das _save File davon (Kopie von orginal aus ExeDir, wird für evtl. rollback benötigt)
                                If File.Exists(FrontendSourceFromDir) Then
                                    ' Only files that already exist get a backup.
                                    File.Copy(FrontendSourceFromDir, FrontendSourceFromDir & "_save")
                                End If
                            Catch ex As Exception
                                WriteError(String.Format("DoingCosUpdate cosWatcher: Fehler beim Sichern von {0} in _save. Fehlermeldung: {1} ", FrontendSourceFromDir, ex.Message))
                                CopyLoopFailed = True
                                CopyloopFailMessage = ex.Message
                                ' Backups made before the failure stay on disk, and the Else
                                ' branch further down turns them back into originals.
                                Exit For
                            End Try
                        End If
                    Next

                    ' ============ Step 2: kopiere die Files new in backend (bin)
                    If CopyLoopFailed = False Then
                        ' File Liste erzeugen, welche kopiert wurde
                        Dim copiedFiles As New List(Of String)
                        ' Re-reads the source. Steps 1 and 2 rely on getting the same file list.
                        allfiles = Directory.GetFiles(localsourcdir, "*.*", SearchOption.AllDirectories)
                        For Each Filetoupdate In allfiles
                            If Not String.IsNullOrEmpty(Filetoupdate) Then
                                Dim filecopied As String = MapSourceFileToExeDir(localsourcdir, Filetoupdate)

                                ' File kopieren
                                Try

                                    ' ============ neues File kopieren
                                    If File.Exists(Filetoupdate) Then
                                        If File.Exists(filecopied) Then
                                            File.Delete(filecopied)
                                        End If
                                        ' A file is added to copiedFiles only after its copy
                                        ' succeeds. If the delete above succeeded and the copy
                                        ' failed, the ExeDir-wide scan below brings the target
                                        ' back.
                                        File.Copy(Filetoupdate, filecopied)
                                        ' filename von kopiertem File abspeichern für kommenden Steps..
                                        copiedFiles.Add(filecopied)
                                    End If


                                Catch ex As Exception
                                    WriteError(String.Format("DoingCosUpdate cosWatcher: Fehler beim File kopieren update --> new von {0}. Fehlermeldung: {1} ", filecopied, ex.Message))
                                    CopyloopFailMessage = ex.Message
                                    CopyLoopFailed = True
                                    Exit For
                                End Try
                            End If
                        Next

                        ' wenn kein Fehler auftrat: alle _save files löschen (nachdem update ok ist)
                        If CopyLoopFailed = False Then
                            ' A failure to delete a backup is only logged, and the update still
                            ' counts as successful.
                            For Each Filetoupdate In allfiles
                                If Not String.IsNullOrEmpty(Filetoupdate) Then
                                    Dim filecopied As String = MapSourceFileToExeDir(localsourcdir, Filetoupdate)
                                    ' ============ jetzt das _save File löschen (original vor Update)
                                    Try
                                        If File.Exists(filecopied & "_save") Then
                                            File.Delete(filecopied & "_save")
                                        End If

                                    Catch ex As Exception
                                        WriteError(String.Format("DoingCosUpdate cosWatcher: Fehler beim Löschen des _save Files {0}. Fehlermeldung: {1} ", filecopied, ex.Message))
                                    End Try

                                End If
                            Next
                        Else
                            ' Fehler beim kopieren new nach Exe, das original wird zurueckkopiert

                            ' 2. copy _save files nach <name> 
                            For Each originalfile In copiedFiles
                                ' A target that had no original got no _save, so it is deleted
                                ' here and not replaced: files that are new in this update are
                                ' removed. A file that cannot be restored is logged, and the scan
                                ' below tries its _save again.
                                Try
                                    If File.Exists(originalfile) Then
                                        File.Delete(originalfile)
                                    End If
                                    If File.Exists(originalfile & "_save") Then
                                        File.Copy(originalfile & "_save", originalfile)
                                    End If
                                Catch ex As Exception
                                    WriteError(String.Format("DoingCosUpdate cosWatcher: Fehler beim Originalzustand wiederherstellen (Step 2) von {0}. Fehlermeldung: {1} ", originalfile, ex.Message))
                                End Try
                            Next
                            ' ===> jetzt alle _save wieder löschen
                            Dim delSaveFiles As String() = Directory.GetFiles(ExeDir, "*_save", SearchOption.AllDirectories)
                            For Each delsavefile In delSaveFiles
                                Try
                                    Dim originalfile As String = delsavefile.Remove(delsavefile.Length - "_save".Length)
                                    If File.Exists(originalfile) Then
                                        File.Delete(originalfile)
                                    End If
                                    ' If the copy fails, the Delete is skipped and the backup
                                    ' stays for a later attempt.
                                    File.Copy(delsavefile, originalfile)
                                    File.Delete(delsavefile)
                                Catch ex As Exception
                                    WriteError(String.Format("DoingCosUpdate cosWatcher: Fehler beim Originalzustand wiederherstellen (Step 2) von {0}. Fehlermeldung: {1} ", delsavefile, ex.Message))
                                End Try
                            Next
                        End If
                    Else
                        ' 2. copy _save files nach <name> 
                        ' ===> jetzt alle _save wieder löschen
                        Dim delSaveFiles As String() = Directory.GetFiles(ExeDir, "*_save", SearchOption.AllDirectories)
                        For Each delsavefile In delSaveFiles
                            Try
                                Dim originalfile As String = delsavefile.Remove(delsavefile.Length - "_save".Length)
                                If File.Exists(originalfile) Then
                                    File.Delete(originalfile)
                                End If
                                File.Copy(delsavefile, originalfile)
                                File.Delete(delsavefile)
                            Catch ex As Exception
                                WriteError(String.Format("DoingCosUpdate cosWatcher: Fehler beim Originalzustand wiederherstellen von {0}. Fehlermeldung: {1} ", delsavefile, ex.Message))
                            End Try
                        Next
                    End If

                    ' send status an DCR
                    If CopyLoopFailed = True Then

                        ' es gab einen Fehler mit dem Kopieren. Dann voriges zustand in backend wieder hergestellt. Kein Update vorgenommen.

                        Dim updFail As New DCRStatusJSON With {
                                    .cr_error = String.Format("DoingCosUpdate cosWatcher: Fehler beim Kopieren der Files von Update: {0}. Originalzustand wurde wieder hergestellt.", newversion),
                                    .cr_errortimestamp = DateTime.Now.ToString
                                                    }
                        WriteError(updFail.cr_error)
                        Await SendStatus2CD(updFail)
                        ' send Fail email to admins
                        Await SendMessagetoAdmins("cosWatcher Update fehlgeschlagen", $"Der cosWatcher Update auf Version {newversion} konnte nicht durchgeführt werden. Player ID: {did}, Fehlermeldung: {CopyloopFailMessage}")
                    Else
                        ' kein Kopierfehler, das Update war erfolgreich. Das vw_updateerror File wird gelöscht wenn vorhanden
                        Dim FailFile As String = $"{UpdateDir}\vw_updateerror.txt"
                        ' Removed only after success. After a failure the file stays.
                        If File.Exists(FailFile) Then
                            File.Delete(FailFile)
                        End If
                        Dim updOK As New DCRStatusJSON With {
                                    .cr_error = String.Format("DoingCosUpdate cosWatcher: Update {0} war erfolgreich.", newversion),
                                    .cr_errortimestamp = DateTime.Now.ToString
                                                    }
                        WriteError(updOK.cr_error)
                        Await SendStatus2CD(updOK)
                        ' send Info email to admins
                        Await SendMessagetoAdmins("cosWatcher Update erfolgreich", $"Der cosWatcher Update auf Version {newversion} wurde erfolgreich durchgeführt. Player ID: {did}")

                    End If

                    ' local update files löschen (unabhänig vom Errorstatus)
                    Try
                        ' updatevw.txt löschen
                        If File.Exists(Path.Combine(UpdateDir, "updatevw.txt")) Then
                            ' All deletions share one Try, so one failure skips the remaining
                            ' ones. They run after success and failure alike.
                            File.Delete(Path.Combine(UpdateDir, "updatevw.txt"))
                        End If

                        ' udpate source files in aktueller Version löschen
                        DeleteDirectoryRecursive(localsourcdir)

                        ' Delete the bitness Folder
                        If Directory.Exists(Path.Combine(UpdateDir, bitness)) = True Then
                            DeleteDirectoryRecursive(Path.Combine(UpdateDir, bitness))
                        End If
                    Catch ex As Exception
                        WriteError(String.Format("DoingCosUpdate cosWatcher: Fehler beim Löschen der Update Files. Fehlermeldung: {0} ", ex.Message))
                    End Try

                    ' starte cosWatcher wieder, der sendet mit der aktuellsten version nach dem Start den StartupMsg
                    Dim starttask As New Process
                    With starttask.StartInfo
                        .FileName = Path.Combine(ExeDir, "cosWatcher.exe")
                        .Arguments = vwAlreadyRunning
                        ' With UseShellExecute True, output redirection must stay False, or Start
                        ' throws InvalidOperationException.
                        .UseShellExecute = True
                        .RedirectStandardOutput = False
                        .CreateNoWindow = False
                    End With
                    starttask.EnableRaisingEvents = True
                    ' The watcher is started after a failed update too, then running the restored
                    ' files.
                    starttask.Start()

                End If

                ' ====================== Hauptupdate für cosPlayer updaten
                If Program.ToLower = "player" Then

                    ' Step 1: ClearCache.txt vorbereiten - dies löscht beim Start das Verzeichnis WVCache um Webview Caching zu vermeiden
                    If File.Exists(Path.Combine(ExeDir, "clearcache.txt")) = False Then
                        ' File.Create returns an open FileStream. Close releases it so the marker
                        ' is not left locked.
                        File.Create(Path.Combine(ExeDir, "clearcache.txt")).Close()
                    End If

                    ' Updatevp.txt erzeugen, damit der Watcher weiss, dass der Start wegen Update erfolgte
                    ' ============= dazu vorher die updatevp.txt prüfen und in Variable eintragen (true oder false )

                    Dim proceed As Boolean = True
                    Dim lastError As String = ""
                    ' Unlike the watcher branch, failing to write this marker aborts the player
                    ' update.
                    Dim vpliFile As String = Path.Combine(UpdateDir, "updatevp.txt")
                    ' in die Datei das Startdatum reinschreiben
                    Try
                        If File.Exists(vpliFile) = True Then
                            File.Delete(vpliFile)
                        End If
                        Using sw As StreamWriter = File.CreateText(vpliFile)
                            sw.Write(DateTime.Now.ToString("s"))
                            sw.Close()
                        End Using
                    Catch ex As Exception
                        proceed = False
                        lastError = ex.Message
                        WriteError(String.Format("DoingCosUpdate: error creating {0}, Error Message: {1}", vpliFile, ex.Message))
                    End Try

                    ' close SerialList and exit cosPlayer --> the watchdog should restart the new one from this update
                    If proceed = True Then

                        ' die vp_updateerror.txt löschen
                        Try
                            Dim vpupdatefailed As String = $"{UpdateDir}\vp_updateerror.txt"
                            If File.Exists(vpupdatefailed) Then
                                File.Delete(vpupdatefailed)
                            End If
                        Catch ex As Exception
                            ' nothing, Fehler spielt hier keine Rolle ...
                        End Try

                        Dim updDone As New DCRStatusJSON With {
                                .cr_error = String.Format("DoingCosUpdate: ClearCache und Restart Vplayer wegen Update auf {0}", newversion),
                                .cr_errortimestamp = DateTime.Now.ToString
                                }
                        WriteError(updDone.cr_error)
                        ' Sent before shutdown because the process ends below.
                        Await SendStatus2CD(updDone)

                        ' closing Chrome App
                        KillAllChrome4URL()

                        ' closing cef
                        Await StopCEF()

                        ' Closing Serial ports
                        If SerCommList.Count > 0 Then
                            For Each Ser As SerComm In SerCommList
                                Ser.Close()
                            Next
                        End If
                        ' Set before exit so it is in effect when the form's closing events run.
                        forceShutdown = True ' disables complete App shutdown via Closing
                        ' Application.MessageLoop is checked for the current thread, so after the
                        ' awaits above the Forms path is taken only if execution resumed on the UI
                        ' thread.
                        If Application.MessageLoop Then
                            ' Use this since we are a Windows Forms app
                            Application.Exit()
                        Else
                            ' Use this since we are a console app
                            Environment.Exit(Environment.ExitCode)
                        End If

                    Else
                        ' Fehler beim Erzeugen der updatevp.txt: Update abbrechen und die Update Files löschen

                        Try
                            ' updatevp.txt löschen
                            If File.Exists(Path.Combine(UpdateDir, "updatevp.txt")) Then
                                File.Delete(Path.Combine(UpdateDir, "updatevp.txt"))
                            End If

                            ' udpate source files in aktueller Version löschen
                            DeleteDirectoryRecursive(localsourcdir)

                            ' Delete the bitness Folder
                            If Directory.Exists(Path.Combine(UpdateDir, bitness)) = True Then
                                DeleteDirectoryRecursive(Path.Combine(UpdateDir, bitness))
                            End If
                        Catch ex As Exception
                            WriteError(String.Format("DoingCosUpdate cosPlayer: Fehler beim Löschen der Update Files. Fehlermeldung: {0} ", ex.Message))
                        End Try

                        ' The abort path logs and reports but sends no admin mail.
                        Dim updFail As New DCRStatusJSON With {
                                .cr_error = String.Format("DoingCosUpdate cosPlayer: Fehler beim Erzeugen der updatevp.txt --> Update abgebrochen, Fehlermeldung: {0}", lastError),
                                .cr_errortimestamp = DateTime.Now.ToString
                                                }
                        WriteError(updFail.cr_error)
                        Await SendStatus2CD(updFail)

                    End If

                End If

            Else
                ' On this path nothing is killed or deleted, and no admin mail goes out.
                Dim updFail As New DCRStatusJSON With {
                    .cr_error = "DoingCosUpdate: no local source files to copy --> Update abgebrochen",
                    .cr_errortimestamp = DateTime.Now.ToString
                                    }
                WriteError(updFail.cr_error)
                Await SendStatus2CD(updFail)
            End If

        Catch ex As Exception

            ' This Catch only logs. An exception after the kill loop, such as one from the
            ' unguarded restore loop, leaves the watcher stopped and its files possibly half
            ' restored, and sends no status or mail.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller}: Fehlermeldung: {ex.Message}")
                End If
            End If

        End Try

    End Function


End Class
