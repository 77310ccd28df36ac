' Ends the installer process from one place: AbEnd logs the error number, shows the matching
' message, runs cleanup and calls Environment.Exit, so it returns only from a nested call. The
' error number passed in drives every cleanup helper, and each helper skips its work for the codes
' it keeps. RemoveRemoteTEMP clears the server or local TEMP, RemoveGistallerFiles with RGF_helper
' clears the local work folders under GISTEMP, and RemoveLockSetting with RLS_helper removes the
' boot ini files and the lock folder. The module fields DebugLevel, UserCancel, FullpackDir and
' IstanceId are shared with the rest of the program and change what is removed, backed up or
' prompted. Imports System.Environment makes CurrentDirectory and StackTrace refer to Environment
' members, so several steps move the process working directory to GISTEMP before they use relative
' paths.
Imports System.Environment
Imports System.IO
Imports System.Security.Permissions
Imports GisTypeLib.Enums
Imports GisTypeLib.Structures
Imports GisTypeLib.Konstants
Imports GisHelperFx.CommonFX
Imports GSysFile

Public Module Terminate

    ''' <summary>
    ''' Read by every cleanup step. NoTempFilesRemove keeps files and locks for errno 0, and keeps
    ''' the remote TEMP also for k__TERMINATE_UserExit. ActivatePause adds pause boxes around
    ''' deletions. BackupTempFiles copies GISTEMP's Gis* folders before RGF_helper deletes them.
    ''' </summary>
    <CLSCompliant(False)> Public DebugLevel As e__DebugLevel
    ''' <summary>
    ''' Suffix of the backup folder that BackupGistallerTEMP creates under GISTEMP; the default
    ''' gives "Backup.GISTEMP_Id".
    ''' </summary>
    Public IstanceId As String = "Id"
    ''' <summary>
    ''' RGF_helper deletes this folder recursively if it exists; the default text is a relative
    ''' name, so it is removed only if a folder by that name sits under the working directory.
    ''' </summary>
    Public FullpackDir As String = "NoFullpackDirDefined"
    ''' <summary>
    ''' When True, AbEnd skips the remote TEMP removal and the reboot prompt; the local file and
    ''' lock cleanup still runs.
    ''' </summary>
    Public UserCancel As Boolean = False
    ''' <summary>
    ''' Counts AbEnd entries and is only ever incremented; since a completed AbEnd ends the process,
    ''' a value above 1 means AbEnd was entered again before the first call finished.
    ''' </summary>
    Private RecursionLevel As Integer = 0

    ''' <summary>
    ''' p_Errno is both the decision key and the process exit code, with 0 meaning success. p_UImsg
    ''' replaces the default box text, while p_LOGmsg and p_TraceInfos go only to the log. The
    ''' normal path runs messages, log lines, remote log copy or GiDesk start restore, remote TEMP
    ''' removal, StopLog, local file removal, lock removal, the bad-terminate marker, an optional
    ''' reboot, and then exit.
    ''' </summary>
    <CLSCompliant(False)> Public Sub AbEnd(ByVal p_globaldata As GlobalData, ByVal p_Errno As Integer, Optional ByVal p_Options As s__TerminateOpt = Nothing, Optional ByVal p_TraceInfos As String = Nothing, Optional ByVal p_UImsg As String = Nothing, Optional ByVal p_LOGmsg As String = Nothing)

        Try

            ' Incremented first, so a re-entry from any step below sees a level of 2 or more.
            RecursionLevel = RecursionLevel + 1

            ' This PushLog is matched by PopLog on the critical and nested paths; the other paths
            ' close the log with StopLog instead.
            PushLog()
            Writelog("[AbEnd]")
            Writelog("errno.........: " & p_Errno.ToString)
            Writelog("debuglevel....: " & DebugLevel.ToString)
            Writelog("RecursionLevel: " & RecursionLevel.ToString)

            ' errno k__TERMINATE_CriticalError skips all cleanup, leaves files and locks in place, and exits with
            ' 501. The lock and file removal helpers also ignore this code.
            If (p_Errno = k__TERMINATE_CriticalError) Then
                MsgBox("Si è verificata una grave anomalia in fase di installazione.", _
                       MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, _
                        GistallerTitle)

                Writelog(">>>>>___________________________________________________________________________________________________")
                Writelog("[>>>CRITICAL ERROR<<<]")

                If p_UImsg IsNot Nothing Then Writelog("p_UImsg: " & p_UImsg)
                If p_LOGmsg IsNot Nothing Then Writelog("p_LOGmsg: " & p_LOGmsg)
                If p_TraceInfos IsNot Nothing Then Writelog("p_TraceInfos: " & p_TraceInfos)

                Writelog("<<<<<___________________________________________________________________________________________________")

                ' The log is popped and stopped before Environment.Exit, because nothing after the
                ' exit runs.
                PopLog()
                StopLog()
                Environment.Exit(501) ' 501 bad termination

            End If


            ' A re-entered call only records its messages and returns to whatever step called it,
            ' leaving the outer AbEnd to finish cleanup and exit.
            If (RecursionLevel > 1) Then
                'ftreturn-to-abend element is REALLY BAD, retur-to-sender,
                'because programing level ised above is totally out of bound
                Writelog(">>>>>___________________________________________________________________________________________________")
                If p_UImsg IsNot Nothing Then Writelog("p_UImsg: " & p_UImsg)
                If p_LOGmsg IsNot Nothing Then Writelog("p_LOGmsg: " & p_LOGmsg)
                If p_TraceInfos IsNot Nothing Then Writelog("p_TraceInfos: " & p_TraceInfos)

                'raise critical debuglevel
                If p_Errno <> 0 Then
                    DebugLevel = e__DebugLevel.NoTempFilesRemove
                    Writelog("Force debuglevel to: " & DebugLevel.ToString)
                End If

                ' Beyond 16 nested entries the process exits with 504 instead of returning yet
                ' again.
                If RecursionLevel > 16 Then
                    Writelog("[>>> FORCE EXIT, AbEnd recursion level is too high <<<]")
                    Environment.Exit(504) ' 504 bad termination
                End If

                Writelog("[>>>RETURN-BACK-FROM-AbEnd, unable to complete this nested AbEnd <<<]")
                Writelog("<<<<<___________________________________________________________________________________________________")
                PopLog()
                Exit Sub
            End If

            ' errno k__TERMINATE_AutoRestartGistaller hands over to AutoRestartGistaller, which ends the process itself
            ' with 0, or with 1 if relaunching fails.
            If p_Errno = k__TERMINATE_AutoRestartGistaller Then
                AutoRestartGistaller(p_globaldata, p_UImsg, p_LOGmsg, p_Errno)
                Environment.Exit(503) ' 503
            End If

            ' The form is created on every path; it is shown only for a successful run that still
            ' needs a manual update, and disposed otherwise.
            Dim t_Frm_ManualUpdate As New frm_ManualUpdate
            ' With errno 0 and either manual update flag set, the user is given a date and the
            ' full cleanup runs with errno 0. The GiDesk menu is then started and the process
            ' exits with 0, skipping the rest of AbEnd.
            If p_Errno = 0 AndAlso _
                (p_globaldata.Patching.ManuallyUpdateALL = True Or p_globaldata.Patching.ManuallyUpdatePREREQ = True) Then

                Dim t_adddays As Integer
                Dim t_date As Date = Date.Today()

                'check if the generic software manual update is required and forward
                t_adddays = 1 + (Date.Now.Minute Mod 3)
                Writelog("t_adddays:" & t_adddays.ToString)
                t_date = t_date.AddDays(t_adddays)
                If t_date.DayOfWeek = DayOfWeek.Saturday Then
                    t_date = t_date.AddDays(2)
                End If
                If t_date.DayOfWeek = DayOfWeek.Sunday Then
                    t_date = t_date.AddDays(1)
                End If

                ' The dialog text holds a ${date} token, replaced by the day number and month of
                ' the computed date; Trim drops any spaces around the formatted text.
                t_Frm_ManualUpdate.Label1.Text = t_Frm_ManualUpdate.Label1.Text.Replace("${date}", t_date.ToString("dd MMMMMMMMMMMMM").Trim)
                t_Frm_ManualUpdate.ShowDialog()

                StopLog()

                Call RemoveRemoteTEMP(p_globaldata, p_Errno)
                Call RemoveGistallerFiles(p_globaldata, p_Errno)
                Call RemoveLockSetting(p_globaldata, False, p_Errno)
                ' Start_GiDeskMenu launches the menu without waiting, so the exit below follows at
                ' once.
                Call Start_GiDeskMenu(p_globaldata)

                Environment.Exit(p_Errno)
            Else
                t_Frm_ManualUpdate.Dispose()
            End If


            ' With no UI message, errno picks the text: 0 shows the finish form, k__TERMINATE_UserExit the
            ' user-close notice, and anything else the generic anomaly box.
            If p_UImsg Is Nothing Then
                'NOP, UImsg is NOTHING
                Select Case p_Errno
                    Case 0
                        Dim t_FrmFinish As New frm_Finish
                        t_FrmFinish.ShowDialog()
                    Case k__TERMINATE_UserExit
                        MsgBox("Chiusura forzata dall'utente.", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, GistallerTitle)

                    Case Else
                        MsgBox("Si è verificata un'anomalia in fase di installazione.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
                End Select
            Else
                ' With a supplied text, errno only picks the icon: Information for 0 and Critical
                ' otherwise. The text is logged after the box closes.
                If p_Errno = 0 Then
                    MsgBox(p_UImsg, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, GistallerTitle) 'Cool, Intallation is OK !
                Else
                    MsgBox(p_UImsg, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle) 'No, there are errors !
                End If
                Writelog("p_UImsg: " & p_UImsg)

            End If


            If p_LOGmsg IsNot Nothing Then Writelog("p_LOGmsg: " & p_LOGmsg)
            ' The trace text is framed by CRLFs so multi-line stack output starts on its own log
            ' line.
            If p_TraceInfos IsNot Nothing Then Writelog("[>>>TRACEINFO<<<]" & vbCrLf & p_TraceInfos & vbCrLf)

            'ho analizzato i parametri iniziali, aggiorno il file di log
            If p_Errno = 0 Then
                Writelog("[>>> Chiusura senza segnalazione di errori relativi all'installazione <<<]")
            Else
                Writelog("[>>>ERROR<<<] - Installazione incompleta")
            End If

            'fine aggiornamento file di log
            If p_globaldata Is Nothing = True Then
                Writelog("[>>>ERROR<<<] - Exiting, p_globaldata is Nothing")
                StopLog()
                Environment.Exit(p_Errno)
            End If

            ' Remote logs are fetched only for errors other than k__TERMINATE_UserExit, and this happens
            ' before the log stops.
            Select Case p_Errno
                ' RestoreGiDeskStart returns 0 or ends the process with 1, so p_Errno stays 0 for
                ' the cleanup calls below.
                Case 0
                    'installazione OK, riattiva la possibilita di avviare gideskstart.exe
                    p_Errno = RestoreGiDeskStart(p_globaldata)

                    'Don't run CopyBackRemoteLogFiles at the end of install because this
                    'operation will be done with f6x(CopyBackLgs) while installing into /GISVB procedure

                Case k__TERMINATE_UserExit
                    'Gistaller suddenly CLOSED by user, do not mess with sat old method...
                    'keep this NOP

                Case Else
                    ' Failures inside are shown or logged but never stop AbEnd.
                    Call CopyBackRemoteLogFiles(p_globaldata)
            End Select

            ' CurrentDirectory is Environment.CurrentDirectory through the Imports; moving it to
            ' GISTEMP makes the relative paths used later resolve there.
            CurrentDirectory = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP

            If DebugLevel = e__DebugLevel.ActivatePause Then
                MsgBox("[DebugPause], Before RemoveRemoteTEMP", MsgBoxStyle.Exclamation)
                MsgBox("[DebugPause], Environment.CurrentDirectory: " & CurrentDirectory, MsgBoxStyle.Exclamation)
            End If

            'remove remote TEMP ONLY at the end of the installation.
            'NEVER remove this because we run GiDesk-like installation at every restart of trivial win*
            'ALWAYS set gideskstart.ini temp dir to a DIFFERENT value from the physical TEMP dir
            ' !! ONLY multiinstall SHOULD be annuled the TEMP remote WHEN the user click ANNULLA/CANCEL

            If UserCancel = False Then

                ' A False result only shows a box; the cleanup continues either way.
                If RemoveRemoteTEMP(p_globaldata, p_Errno) = False Then
                    MsgBox("Cancellazione dei file temporanei remoti non riuscita.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                End If

            End If

            If DebugLevel = e__DebugLevel.ActivatePause Then
                MsgBox("[DebugPause], After RemoveRemoteTEMP", MsgBoxStyle.Exclamation)
            End If

            Writelog("[>>> STOPLOG <<<]")

            ' The remaining steps write nothing to the log; RemoveGistallerFiles and
            ' RemoveLockSetting report only through message boxes.
            StopLog()

            ' For errno k__TERMINATE_UserExit, or any other error without a UI message, this is a second box
            ' after the one shown above.
            If p_Errno <> 0 AndAlso p_UImsg Is Nothing = True Then
                'Installazione non è OK, avvisa se non è gia stato avvisato ...
                MsgBox("Installazione incompleta.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            End If

            If DebugLevel = e__DebugLevel.ActivatePause Then
                MsgBox("[DebugPause], Before RemoveGistallerFiles", MsgBoxStyle.Exclamation)
            End If

            ' The result is ignored, so even after a declined retry the locks are still removed
            ' below.
            RemoveGistallerFiles(p_globaldata, p_Errno)

            'some operation at the end of job

            If DebugLevel = e__DebugLevel.ActivatePause Then
                MsgBox("[DebugPause], After RemoveGistallerFiles", MsgBoxStyle.Exclamation)
            End If

            If DebugLevel = e__DebugLevel.ActivatePause Then
                MsgBox("[DebugPause], Before RemoveLockSetting", MsgBoxStyle.Exclamation)
            End If

            ' This runs after RemoveGistallerFiles, which may already have deleted Gistaller.boot.
            ' RLS_helper checks each file before deleting it, so the missing ini files are simply
            ' skipped.
            RemoveLockSetting(p_globaldata, False, p_Errno)

            If DebugLevel = e__DebugLevel.ActivatePause Then
                MsgBox("[DebugPause], After RemoveLockSetting", MsgBoxStyle.Exclamation)
            End If


            ' With a nonzero errno and a GiStorico folder under GISTEMP, a
            ' GisUpdates\GISLIVE.BadTerminate file holding the time is written. Its relative path
            ' resolves against the working directory, which is GISTEMP at this point.
            Dim t_File As String = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "GiStorico"
            If p_Errno <> 0 And Directory.Exists(t_File) = True Then
                'se sono arrivato qui vuol dire che Istorico è esistente
                '...quindi, non sono riuscito a fare una INSTALL da 0, stando attento che Gisserver non venga disistallato !!
                Dim t_StreamWriter As StreamWriter = New StreamWriter("GisUpdates\GISLIVE.BadTerminate")
                t_StreamWriter.WriteLine("BadTerminate AT: " & Now.ToLongTimeString)
                t_StreamWriter.Close()
            End If

            If DebugLevel = e__DebugLevel.ActivatePause Then
                MsgBox("[DebugPause], Before Exit()", MsgBoxStyle.Exclamation)
            End If

            'ripristino della dir di lavoro. altrimenti con exit viene generato un eccezione
            CurrentDirectory = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP

            If UserCancel = False Then

                'se il file INI richiede il reboot, forza subito il reboot della macchina.
                If p_globaldata.Modes.MustRebootAtEnd = True Then

                    If (MsgBox("E' necessario riavviare il sistema prima di utilizzare l'Applicativo GIS." & vbCrLf & "Vuoi riavviare ora ?" & vbCrLf, MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes) Then

                        ' FunctionMask fills the Reserved argument of Win32Shutdown, which takes
                        ' 0.
                        Dim FunctionMask As Int32 = 0
                        Dim RebootCommand As Int32 = 6 ' reboot + force
                        Dim objWMIService As System.Object

                        'Windows API: http://msdn.microsoft.com/library/default.asp?url=/library/en-us/wmisdk/wmi/win32shutdown_method_of_the_win32_operatingsystem_class.asp

                        objWMIService = GetObject("Winmgmts:{impersonationLevel=impersonate,(Debug,Shutdown)}")

                        'the Win32_OS class has the WIN32SHUTDOWN method, so you need to
                        'grab the Win32_Os object before calling it.

                        For Each ComputerOperatingSystem As Object In objWMIService.InstancesOf("Win32_OperatingSystem")

                            'Win32ShutDown(int32 Flags, int32 Reserved)
                            Dim WMIresult As UInteger = CUInt(ComputerOperatingSystem.Win32Shutdown(RebootCommand, FunctionMask))

                            ' Win32Shutdown returns 0 on success. For any other value the user is
                            ' told, and the process then exits with errno all the same, on the
                            ' first instance of the loop.
                            If WMIresult <> 0 Then
                                MsgBox("Impossibile riavviare il sistema", MsgBoxStyle.Critical)
                            End If

                            'call is OK, EXIT now !!
                            Environment.Exit(p_Errno)


                        Next

                    End If

                End If

            End If

            ' Both branches exit with p_Errno, so p_Options does not change the outcome.
            If (p_Options.Equals(Nothing)) Then
                Environment.Exit(p_Errno)
            Else
                Environment.Exit(p_Errno)
            End If

            MsgBox("[>>>AbEnd Internal Flow Error<<<]", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            Environment.Exit(502) ' 502  bad termination

        Catch ex As Exception
            MsgBox("[>>>AbEnd Internal Exception<<<]", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            ' StackTrace here is Environment.StackTrace, the stack at this catch, not the
            ' exception's own trace.
            MsgBox(StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox("Chiusura Gistaller interrotta in modo anomalo.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)

            ' Whatever step failed, the process still ends with the current p_Errno.
            Environment.Exit(p_Errno) ' bad termination
        End Try


    End Sub

    ''' <summary>
    ''' Puts the saved GiDesk start executable back by copying the backup over the live file and
    ''' then deleting the backup; without a backup nothing changes. It returns 0 or ends the process
    ''' with 1, never another value.
    ''' </summary>
    Private Function RestoreGiDeskStart(ByVal p_globaldata As GlobalData) As Integer

        Dim t_File As String
        Dim t_FileBACK As String

        Try

            t_File = p_globaldata.Paths.GiDesk_P.GideskStartExe
            t_FileBACK = p_globaldata.Paths.GiDesk_P.GideskStartBak

            If File.Exists(t_FileBACK) = True Then
                File.Copy(t_FileBACK, t_File, True)
                File.Delete(t_FileBACK)
            End If

            Return (0)

        Catch ex As Exception
            MsgBox("Errore in [RestoreGiDeskStart]", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)

            Environment.Exit(1) ' bad termination
        End Try

    End Function


    ''' <summary>
    ''' Codes k__TERMINATE_CriticalError and 1 keep the locks; 0 keeps them only at debug level; every other code
    ''' removes them. Returns False only when the user declines a retry.
    ''' </summary>
    Public Function RemoveLockSetting(ByVal p_globaldata As GlobalData, ByVal p_MultinstallMode As Boolean, ByVal p_errno As Integer) As Boolean

        Try
            Select Case p_errno
                Case k__TERMINATE_CriticalError
                    Return (True)
                Case 1
                    Return (True)
                Case 0 ' for DebugLevel troubleshooting
                    If DebugLevel = e__DebugLevel.NoTempFilesRemove Then
                        Return (True)
                    Else
                        'remove locks now
                    End If
                Case k__TERMINATE_AutoRestartGistaller
                    'remove locks now
            End Select

            ' t_loop is never cleared, so the loop ends only by returning. It returns True once
            ' RLS_helper succeeds, and False when the user answers No to the retry.
            Dim t_loop As Boolean = True
            While t_loop = True
                If RLS_helper(p_globaldata, p_MultinstallMode, p_errno) = True Then
                    Return True
                End If

                If MsgBox("Cancellazione dei lock non riuscita." & vbCrLf & "Si consiglia di chiudere tutte le applicazioni e di riprovare." & vbCrLf & "Riprovo ?",
                          MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.SystemModal) = MsgBoxResult.No Then
                    Return False
                End If

            End While

            Return False

        Catch ex As Exception
            MsgBox("Errore in [RemoveLockSetting]", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            ' An exception here ends the process with 1, so a caller never sees an exception from
            ' this function.
            Environment.Exit(1) ' bad termination
        End Try

    End Function
    ''' <summary>
    ''' Deletes, in order, the boot ini files, the GISLIVE.IsInProgress marker and the
    ''' Gistaller.locks folder under GISTEMP. The first failing step skips the rest and returns
    ''' False after showing the error. A retry from RemoveLockSetting repeats every step, and the
    ''' existence checks skip the items already removed.
    ''' </summary>
    Private Function RLS_helper(ByVal p_GlobalData As GlobalData, ByVal p_MultinstallMode As Boolean, ByVal p_errno As Integer) As Boolean
        Try
            'operazione forzata su cartuccella SETUP anche da regedit. only essential und minumum req (?)
            CurrentDirectory = p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP

            ' k__dsp closes the boot folder path with a separator, so the ini file names are
            ' joined to it directly.
            Dim t_bootdir As String = p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.boot" & k__dsp
            Dim t_GistallerBootFileIniBoot As String = t_bootdir & "gisboot.ini"
            ' gisboot.ini stays for multi-install runs and for errno k__TERMINATE_AutoRestartGistaller. GistSettings.ini
            ' below stays only for multi-install runs.
            If (File.Exists(t_GistallerBootFileIniBoot) = True And p_MultinstallMode = False _
                And p_errno <> k__TERMINATE_AutoRestartGistaller) Then
                'rimuovo il file di boot gisboot.ini
                File.Delete(t_GistallerBootFileIniBoot)
            End If

            Dim t_GistallerBootFileIniGis As String = t_bootdir & "GistSettings.ini"
            If (File.Exists(t_GistallerBootFileIniGis) = True And p_MultinstallMode = False) Then
                'rimuovo il file di boot GistSettings.ini
                File.Delete(t_GistallerBootFileIniGis)
            End If

            'faccio puess attenzione ad inserire la gisline (rinomino a GISLIVE.ExecuteUpdates) senza perdere tempo
            'quindi copio subito anche le Gistallerdatafiles.ini, senza perder tempo
            Dim t_GistallerBirthFile As String = p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "GisUpdates\GISLIVE.IsInProgress"
            ' The marker is removed whatever the errno or multi-install mode, unlike the ini files
            ' above.
            If (File.Exists(t_GistallerBirthFile) = True) Then
                'rimuovo il file di verifica nuova istanza (il file dovrebbe gia essere stato cancellato durante l'avvio quando abbiamo verificato immediatamente che non esisteva)
                'N.B.: il file può esistere qui, in presenza di un errore fatale dovuto a problemi gravi del sistema operativo
                File.Delete(t_GistallerBirthFile)
            End If

            Dim t_GistallerLockDir As String = p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.locks"
            If (Directory.Exists(t_GistallerLockDir) = True) Then
                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting t_GistallerLockDir: " & t_GistallerLockDir)
                End If

                ' The delete is recursive, so any file in the lock folder that cannot be removed
                ' makes it throw, and the caller offers a retry.
                Directory.Delete(t_GistallerLockDir, True)
            End If

            Return True
        Catch ex As Exception
            MsgBox("Errore in cancellazione files per lock e impostazioni", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Skips cleanup for k__TERMINATE_AutoRestartGistaller, k__TERMINATE_CriticalError and 1, and for 0 at debug level. Shows a progress
    ''' form while RGF_helper runs and closes it on every non-exception return.
    ''' </summary>
    Private Function RemoveGistallerFiles(ByVal p_globaldata As GlobalData, ByVal p_errno As Integer) As Boolean
        Try
            Select Case p_errno
                Case k__TERMINATE_AutoRestartGistaller
                    Return (True)
                Case k__TERMINATE_CriticalError
                    Return (True)
                Case 1
                    Return (True)
                Case 0 ' for DebugLevel troubleshooting
                    If DebugLevel = e__DebugLevel.NoTempFilesRemove Then
                        Return (True)
                    End If
            End Select

            ' The form is shown modeless so cleanup keeps running on this thread; RGF_helper keeps
            ' activating and refreshing it while it works.
            Dim t_Infos As New frm_Infos
            With t_Infos
                .txt_Info.Text = "Chiusura installatore ..."
                .ShowInTaskbar = False
                .TopLevel = True
                .Show()
                .Activate()
                .Refresh()
            End With

            ' Each retry runs RGF_helper again from its first step.
            Dim t_loop As Boolean = True
            While t_loop = True
                If RGF_helper(p_globaldata, t_Infos, p_errno) = True Then
                    t_Infos.Close()
                    Return True
                End If
                If MsgBox("Cancellazione dei file temporanei non riuscita." & vbCrLf & "Si consiglia di chiudere tutte le applicazioni e di riprovare." & vbCrLf & "Riprovo ?",
                          MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.SystemModal) = MsgBoxResult.No Then
                    t_Infos.Close()
                    Return False
                End If
            End While
            t_Infos.Close()

            Return False

        Catch ex As Exception
            MsgBox("Errore in [RemoveGistallerFiles]", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            Environment.Exit(1) ' bad termination
        End Try

    End Function


    ''' <summary>
    ''' Clears the installer's local work area. That covers log files, the full-pack folder, the
    ''' test and giserver tmp folders, the boot, log, tmp and BILA folders under GISTEMP, and the
    ''' GSy* files in GISTEMP. The first unexpected failure abandons the remaining steps and returns
    ''' False. The exception is the giserver tmp step, whose errors are swallowed.
    ''' </summary>
    Public Function RGF_helper(ByVal p_globaldata As GlobalData, ByVal p_Form As frm_Infos, ByVal p_errno As Integer) As Boolean
        Try
            ' A fresh GSYS is read only for BTechRootDir. If the sys file is missing or
            ' unreadable, t_BTechRootDir keeps the placeholder text and the paths built from it
            ' become relative names under the working directory.
            Dim t_GSYS As New GSYS

            Dim t_BTechRootDir As String = "UndefBTdir"
            If t_GSYS.Exist(e__GSysFiles.GistallerSys, "UndefSigla") = True Then
                If t_GSYS.GistallerSysRead() = True Then
                    t_BTechRootDir = t_GSYS.GetGistallerSysData.BTechRootDir
                End If
            End If


            'operazione di cancellazione su oggetti rilevanti
            CurrentDirectory = t_GSYS.GetGistallerSysData.GISTEMP

            ' The backup runs before any deletion, so it captures the folders as the run left
            ' them.
            If DebugLevel = e__DebugLevel.BackupTempFiles Then
                'operazione di backup
                Call BackupGistallerTEMP(p_globaldata)
            End If

            'operazione forzata su cartuccella SETUP anche da regedit. only essential und minumum req (?)
            CurrentDirectory = t_GSYS.GetGistallerSysData.GISTEMP

            ' Sleep blocks this thread for a second, so the form is activated and refreshed again
            ' afterwards. The same pair after each step repaints the form while this thread is
            ' busy deleting.
            p_Form.Show()
            p_Form.Activate()
            p_Form.Refresh()
            System.Threading.Thread.Sleep(1000)
            p_Form.Activate()
            p_Form.Refresh()

            Dim t_logdir As String = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.logs" & k__dsp
            Dim t_ClientSetupLogFile As String = t_logdir & "logclient" & k__dsp & "Setup.log"
            If (File.Exists(t_ClientSetupLogFile) = True) Then File.Delete(t_ClientSetupLogFile)

            p_Form.Activate()
            p_Form.Refresh()

            Dim t_ClientGISTDEBUG As String = t_logdir & "logclient" & k__dsp & "GistDebug.log"
            If (File.Exists(t_ClientGISTDEBUG) = True) Then File.Delete(t_ClientGISTDEBUG)

            p_Form.Activate()
            p_Form.Refresh()

            Dim t_ClientGistsys As String = t_logdir & "GISTALLERSYS.log"
            If (File.Exists(t_ClientGistsys) = True) Then File.Delete(t_ClientGistsys)

            p_Form.Activate()
            p_Form.Refresh()

            If Directory.Exists(FullpackDir) Then

                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting Terminate.FullpackDir: " & FullpackDir)
                End If

                Directory.Delete(FullpackDir, True)
            End If

            p_Form.Activate()
            p_Form.Refresh()

            'cancella dir di test cartella selezionata...
            'che per ora inseriamo in giserver\tmp
            Dim t_testGisDir As String = t_BTechRootDir & "$testgisdir.tmp"

            ' BTechRootDir is joined without a separator, so it must end with one: "D:\mire\"
            ' gives "D:\mire\$testgisdir.tmp".
            If (Directory.Exists(t_testGisDir)) Then

                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting t_TestGisDir: " & t_testGisDir)
                End If

                Directory.Delete(t_testGisDir, True)
            End If

            p_Form.Activate()
            p_Form.Refresh()

            If (File.Exists(gsys__prelogpath) = True) Then File.Delete(gsys__prelogpath)

            p_Form.Activate()
            p_Form.Refresh()

            'rimuove file GISDUMPER.TXT eventualmente rimasto in c:\ a causa di un anomalo utilizzao scorretto dell'app
            If (File.Exists("C:\GISDUMPER.TXT") = True) Then File.Delete("C:\GISDUMPER.TXT")
            p_Form.Activate()
            p_Form.Refresh()


            Dim t_giserverDir As String = t_BTechRootDir & "giserver"
            Dim t_giserverBinDir As String = t_giserverDir & k__dsp & "bin"
            Dim t_giserverTmpDir As String = t_giserverDir & k__dsp & "tmp"

            ' The giserver tmp folder is emptied by deleting and recreating it. Errors here are
            ' swallowed so that a file that cannot be deleted does not fail the whole cleanup; a
            ' failed delete also skips the recreate.
            If (Directory.Exists(t_giserverTmpDir)) Then

                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting t_giserverTmpDir: " & t_giserverTmpDir)
                End If

                Try
                    Directory.Delete(t_giserverTmpDir, True)
                    Directory.CreateDirectory(t_giserverTmpDir)

                Catch ex As Exception

                End Try

            End If

            p_Form.Activate()
            p_Form.Refresh()

            Dim t_GistallerBootDir As String = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.boot"
            ' Through RemoveGistallerFiles this method never receives
            ' k__TERMINATE_AutoRestartGistaller, so this errno check and the same checks below
            ' matter only to direct callers of RGF_helper.
            If (Directory.Exists(t_GistallerBootDir) = True And p_errno <> k__TERMINATE_AutoRestartGistaller) Then

                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting t_GistallerBootDir: " & t_GistallerBootDir)
                End If


                Directory.Delete(t_GistallerBootDir, True)
            End If

            p_Form.Activate()
            p_Form.Refresh()

            ' Deleting the whole log folder also covers the logclient Setup.log and GistDebug.log
            ' removed one by one above.
            If (Directory.Exists(t_logdir)) Then

                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting t_GistallerLogDir: " & t_logdir)
                End If

                Directory.Delete(t_logdir, True)
            End If

            p_Form.Activate()
            p_Form.Refresh()

            Dim t_GistallerTmpDir As String = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.tmp"
            If (Directory.Exists(t_GistallerTmpDir) = True And p_errno <> k__TERMINATE_AutoRestartGistaller) Then

                ' CFX_RemoveReadOnlyFlag runs before the recursive delete, because
                ' Directory.Delete throws when it meets a read-only file.
                Call CFX_RemoveReadOnlyFlag(t_GistallerTmpDir, True)

                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting t_GistallerTmpDir: " & t_GistallerTmpDir)
                End If

                Directory.Delete(t_GistallerTmpDir, True)
            End If

            p_Form.Activate()
            p_Form.Refresh()


            Dim t_GistallerBILAmpDir As String = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "GistallerBILA.tmp"
            If (Directory.Exists(t_GistallerBILAmpDir) = True And p_errno <> k__TERMINATE_AutoRestartGistaller) Then

                If DebugLevel = e__DebugLevel.ActivatePause Then
                    MsgBox("[DebugPause], Deleting t_GistallerBILAmpDir: " & t_GistallerBILAmpDir)
                End If

                Call CFX_RemoveReadOnlyFlag(t_GistallerBILAmpDir, True)
                Directory.Delete(t_GistallerBILAmpDir, True)
            End If


            p_Form.Activate()
            p_Form.Refresh()

            p_Form.Activate()
            p_Form.Refresh()

            ' Only files directly in GISTEMP whose names match GSy*.* are deleted; subfolders are
            ' not searched.
            Dim GistallerSysFiles() As String = Directory.GetFiles(p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP, "GSy*.*")
            Dim t_SysFile As String
            For Each t_SysFile In GistallerSysFiles
                File.Delete(t_SysFile)
            Next
            p_Form.Activate()
            p_Form.Refresh()

            Return True

        Catch ex As Exception

            ' A DoNotDelete file inside Gistaller.tmp turns any failure into success. No error box
            ' or retry prompt appears, and the remaining steps stay undone.
            If File.Exists(p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.tmp" & k__dsp & "DoNotDelete") = True Then
                'ok la cancellazione non è avvenutra OK in modalità TEST, do not dele
                Return (True)
            End If

            MsgBox("Errore in cancellazione files temporanei", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Copies every Gis* folder directly under GISTEMP into Backup.GISTEMP_ plus IstanceId,
    ''' deleting an earlier backup of that name first so each backup starts empty. The backup
    ''' folder's own name begins with Backup, so the Gis* pattern does not pick it up. Errors are
    ''' shown and give False, which RGF_helper ignores before it goes on deleting.
    ''' </summary>
    Public Function BackupGistallerTEMP(ByVal p_globaldata As GlobalData) As Boolean
        Dim t_backupdir As String

        Try
            t_backupdir = Path.Combine(p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP, "Backup.GISTEMP_" & IstanceId)

            If (Directory.Exists(t_backupdir) = True) Then
                Directory.Delete(t_backupdir, True)
            End If

            Directory.CreateDirectory(t_backupdir)

            'operazione: effettua backup delle directory
            Dim t_AliveFolders() As String = Directory.GetDirectories(p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP, "Gis*")
            Dim i As Integer
            For i = 0 To t_AliveFolders.Length - 1
                Call Fx_CopyDir(p_globaldata, t_AliveFolders(i), t_backupdir)
            Next

            Return (True)

        Catch ex As Exception
            MsgBox("Errore in backup files temporanei", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, GistallerTitle)
        End Try
        Return (False)

    End Function

    ''' <summary>
    ''' Builds a multi-line text of the target method, stack trace and source. A Nothing exception
    ''' gives a fixed text. If building the text throws, for instance when TargetSite or Source is
    ''' Nothing, only a marker and the message are returned.
    ''' </summary>
    Function GetTraceInfos(ByVal p_ex As Exception) As String
        Dim t_trace As String

        Try

            If p_ex Is Nothing Then
                t_trace = "Exception Is Nothing"
                Return (t_trace)
            End If

            t_trace = vbCrLf & _
            "Target site: " & p_ex.TargetSite.ToString() & vbCrLf & _
            "Stack trace: " & p_ex.StackTrace & vbCrLf & _
            "Source: " & p_ex.Source.ToString & vbCrLf

        Catch ex As Exception
            t_trace = "[GetTraceInfos Internal Exception]: " & p_ex.Message
        End Try

        Return (t_trace)

    End Function

    ''' <summary>
    ''' Relaunches the installer: shows p_UImsg, logs p_LOGmsg, stops the log, removes the locks,
    ''' starts PreGis.cmd from Gistaller.tmp and exits with 0. The GEstaller, Install_Autoselect and
    ''' Install_Manualselect modes run the script bare, and every other mode passes RESTART. Any
    ''' exception ends the process with 1.
    ''' </summary>
    Private Sub AutoRestartGistaller(ByVal p_globaldata As GlobalData, ByVal p_UImsg As String, ByVal p_LOGmsg As String, ByVal p_errno As Integer)

        Try
            Writelog("AutoRestarting: ")
            MsgBox(p_UImsg, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, GistallerTitle)
            Writelog("LOGmsg: " & p_LOGmsg)

            StopLog()

            Dim t_Command As String

            Select Case p_globaldata.Modes.UIWizardMode
                Case e__UIWizardMode.GEstaller, e__UIWizardMode.Install_Autoselect, e__UIWizardMode.Install_Manualselect

                    ' With errno k__TERMINATE_AutoRestartGistaller RemoveGistallerFiles returns at once, so Gistaller.tmp
                    ' and PreGis.cmd stay in place.
                    RemoveGistallerFiles(p_globaldata, p_errno)

                    t_Command = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.tmp" & k__dsp & "PreGis.cmd"

                Case Else

                    t_Command = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP & k__dsp & "Gistaller.tmp" & k__dsp & "PreGis.cmd RESTART"

            End Select

            ' Locks go before the relaunch. With errno k__TERMINATE_AutoRestartGistaller, gisboot.ini is kept.
            RemoveLockSetting(p_globaldata, False, p_errno)

            ' Wait is False, so Shell returns as soon as the script starts and the timeout
            ' argument has no effect.
            Shell(t_Command, AppWinStyle.NormalFocus, False, 0)
            Environment.Exit(0) ' no error

        Catch ex As Exception
            MsgBox("Impossibile riavviare l'installatore", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            Environment.Exit(1) ' bad termination
        End Try

    End Sub


    ''' <summary>
    ''' Asks the server side to copy back the remote logs with f6X(CopyBackReLogs). The COPY
    ''' protocol needs no copy. An undefinded protocol is resolved from the GIS ini transport, where
    ''' only FTP is accepted. Every normal return logs True or False and pops the level it pushed;
    ''' exceptions only show boxes, so AbEnd continues.
    ''' </summary>
    Private Sub CopyBackRemoteLogFiles(ByVal p_globaldata As GlobalData)
        Dim Retval As Boolean

        Try

            PushLog()

            Writelog("CopyBackRemoteLogFiles")

            '2012.04.24
            Select Case rdt_proto
                Case e__RDTprotocol.COPY
                    Writelog("[>>> Non è necessario recuperare i log remoti <<<, e__RDTprotocol.COPY]")
                    Writelog(True.ToString)
                    PopLog()
                    Exit Sub

                Case e__RDTprotocol.undefinded

                    ' rdt_proto keeps this value after the call, so a later RemoveRemoteTEMP skips
                    ' its own resolution.
                    With p_globaldata.Ini.GISini
                        Select Case .TrasportoDati
                            Case e__GideskTransportLayer.FTP
                                rdt_proto = e__RDTprotocol.FTP
                            Case Else
                                Writelog("[>>> Impossibile determinare il protocollo di trasporto <<<]")
                                Writelog(False.ToString)
                                PopLog()
                                Exit Sub
                        End Select
                    End With

            End Select


            If p_globaldata Is Nothing = True Then
                Writelog("[>>> Impossibile recuperare i log remoti <<<, p_globaldata Is Nothing]")
                Writelog(False.ToString)
                PopLog()
                Exit Sub
            End If

            Retval = ExecServerSideCommand(p_globaldata, "f6X(CopyBackReLogs)", ",", "null", Nothing)
            If Retval = False Then
                Writelog("[>>> Impossibile recuperare i log remoti <<<, f6X(CopyBackReLogs) failed")
                Writelog(False.ToString)
                PopLog()
                Exit Sub
            End If

            Writelog(True.ToString)
            PopLog()

        Catch ex As Exception
            MsgBox("Errore in procedura copia log remoti", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the server's TEMP folder through f6X(RemoveReTEMP), or the local one when GisLive is
    ''' on. Like CopyBackRemoteLogFiles it resolves an undefinded protocol from the GIS ini. Here,
    ''' though, the COPY protocol is not exempt and still sends the server command.
    ''' </summary>
    Private Function RemoveRemoteTEMP(ByVal p_globaldata As GlobalData, ByVal p_errno As Integer) As Boolean
        Dim Retval As Boolean


        Try

            PushLog()

            Writelog("RemoveRemoteTEMP")

            ' The GisLive branch runs before the errno checks below; RemoveRemoteTEMP_localmachine
            ' applies its own errno rules.
            If p_globaldata.GistSettings.GisLive.IsOn = True Then
                'do simply local remove !
                Writelog("[>>> GisLive.IsOn force local remove <<<]")
                'results obtained because RemoteTEMP is in reality local machine
                Retval = RemoveRemoteTEMP_localmachine(p_globaldata, p_errno)
                If Retval = False Then
                    Writelog("[>>> Impossibile cancellare la TEMP in localmachine <<<, failed]")
                    Writelog(False.ToString)
                    PopLog()
                    Return False
                End If

                Writelog(True.ToString)
                PopLog()
                Return True
            End If

            ' k__TERMINATE_AutoRestartGistaller, k__TERMINATE_CriticalError and 1 skip removal. 0 and k__TERMINATE_UserExit skip it only at debug
            ' level. Any other code returns False, which AbEnd reports as a failed removal.
            Select Case p_errno
                Case k__TERMINATE_AutoRestartGistaller
                    Writelog(True.ToString)
                    PopLog()
                    Return (True)
                Case k__TERMINATE_CriticalError
                    Writelog(True.ToString)
                    PopLog()
                    Return (True)
                Case 1
                    Writelog(True.ToString)
                    PopLog()
                    Return (True)
                Case 0 ' for DebugLevel troubleshooting
                    If DebugLevel = e__DebugLevel.NoTempFilesRemove Then
                        Writelog(True.ToString)
                        PopLog()
                        Return (True)
                    End If
                Case k__TERMINATE_UserExit
                    If DebugLevel = e__DebugLevel.NoTempFilesRemove Then
                        Writelog(True.ToString)
                        PopLog()
                        Return (True)
                    End If
                Case Else
                    Writelog("[>>> Gistaller Internal Error <<<] #16#")
                    Writelog(False.ToString)
                    PopLog()
                    Return False
            End Select
            '-------------------------------------------------------------------------------------

            '2012.04.24
            Select Case rdt_proto
                Case e__RDTprotocol.undefinded

                    With p_globaldata.Ini.GISini
                        Select Case .TrasportoDati
                            Case e__GideskTransportLayer.FTP
                                rdt_proto = e__RDTprotocol.FTP
                            Case Else
                                Writelog("[>>> Impossibile determinare il protocollo di trasporto <<<]")
                                Writelog(False.ToString)
                                PopLog()
                                Return False
                        End Select
                    End With

            End Select

            If p_globaldata Is Nothing = True Then
                Writelog("[>>> Impossibile cancellare la TEMP remota <<<, p_globaldata Is Nothing]")
                Writelog(False.ToString)
                PopLog()
                Return False
            End If

            Retval = ExecServerSideCommand(p_globaldata, "f6X(RemoveReTEMP)", ",", "null", Nothing)
            If Retval = False Then
                Writelog("[>>> Impossibile cancellare la TEMP remota <<<, f6X(RemoveReTEMP) failed]")
                Writelog(False.ToString)
                PopLog()
                Return False
            End If

            Writelog(True.ToString)
            PopLog()
            Return True

        Catch ex As Exception
            MsgBox("Errore in procedura cancellazione TEMP remota", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Removes the TEMP folder named in the client's GIS.ini when GisLive keeps it on this machine.
    ''' Unlike RemoveRemoteTEMP, k__TERMINATE_UserExit and any other unlisted code go on to removal
    ''' here. A missing GIS.ini counts as success, and a failing Get_Gisini returns False.
    ''' </summary>
    Private Function RemoveRemoteTEMP_localmachine(ByVal p_globaldata As GlobalData, ByVal p_errno As Integer) As Boolean
        Dim t_GisIni As String
        Dim t_LocalTEMP As String

        Try
            PushLog()

            Writelog("RemoveRemoteTEMP_localmachine")


            Select Case p_errno
                Case k__TERMINATE_AutoRestartGistaller
                    Writelog(True.ToString)
                    PopLog()
                    Return (True)
                Case k__TERMINATE_CriticalError
                    Writelog(True.ToString)
                    PopLog()
                    Return (True)
                Case 1
                    Writelog(True.ToString)
                    PopLog()
                    Return (True)
                Case 0 ' for DebugLevel troubleshooting
                    If DebugLevel = e__DebugLevel.NoTempFilesRemove Then
                        Writelog(True.ToString)
                        PopLog()
                        Return (True)
                    End If
                Case Else
                    'NOP and continue
            End Select


            ' Path.Combine adds a separator between the folder and GIS.ini only when the folder
            ' lacks one.
            t_GisIni = Path.Combine(p_globaldata.Paths.ClientGisUpdatesDir, "GIS.ini")
            Writelog("get gisini: " & t_GisIni)

            If File.Exists(t_GisIni) = False Then
                Writelog("Impossibile accedere a: " & t_GisIni)
                Writelog("assume special condition, no signal")
                Writelog(True.ToString)
                PopLog()
                Return (True)
            End If

            If Get_Gisini(p_globaldata, t_GisIni) = False Then
                Writelog(False.ToString)
                PopLog()
                Return (False)
            End If

            ' Only the UnxOS setting leads to a deletion, and a RemoteTEMP equal to the local TEMP
            ' variable is kept. The comparison is on the text, so the same folder written
            ' differently, such as with a trailing separator, counts as different.
            If p_globaldata.Ini.GISini.OS = e__eGisOSes.UnxOS Then
                t_LocalTEMP = GetEnvironmentVariable("TEMP")

                If p_globaldata.Ini.GISini.RemoteTEMP <> t_LocalTEMP Then
                    Writelog("Removing: " & p_globaldata.Ini.GISini.RemoteTEMP)
                    If Directory.Exists(p_globaldata.Ini.GISini.RemoteTEMP) = True Then
                        Directory.Delete(p_globaldata.Ini.GISini.RemoteTEMP, True)
                    End If
                End If

            End If

            Writelog(True.ToString)
            PopLog()
            Return (True)

        Catch ex As Exception
            MsgBox("Errore in procedura cancellazione TEMP remota (localmachine)", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Starts the GiDesk menu command line with the TEMP folder as working directory, without
    ''' waiting, so the -1 timeout has no effect. A failure shows the message and ends the process
    ''' with 1. AbEnd calls it only on its manual-update exit path.
    ''' </summary>
    <EnvironmentPermission(SecurityAction.LinkDemand, Unrestricted:=True)>
    Private Sub Start_GiDeskMenu(ByVal p_globaldata As GlobalData)


        Try

            CurrentDirectory = GetEnvironmentVariable("TEMP")
            Shell(p_globaldata.Paths.GiDesk_P.GdkMenuRunCmdLine, AppWinStyle.NormalFocus, False, -1)

        Catch ex As Exception


            MsgBox(ex.Message, MsgBoxStyle.Critical, "Errore in riavvio menu GIS")
            Environment.Exit(1) ' bad termination
        End Try

    End Sub
End Module
