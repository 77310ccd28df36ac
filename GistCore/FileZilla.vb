' Manages a Windows service named by k__FZserviceName and its executable at Paths.FZserverexe. It
' fills in the server's XML configuration from INI values, checks whether the service is
' registered, running and backed by an existing executable, and installs, starts, stops or removes
' it. Each lifecycle action follows one pattern: show an frm_Infos progress form, launch the
' executable from the temp directory with a single switch (-install auto, -start, -stop or
' -uninstall), pause eight seconds, wait up to sixty more for the process to exit, then confirm
' the outcome through OServices. Every method opens with PushLog and sends exceptions to AbEnd.
Imports System
Imports System.ServiceProcess
Imports System.Net.Sockets
Imports System.Data

Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports GisTypeLib.Structures


''' <summary>
''' The module keeps no state of its own. Every public member receives a GlobalData carrying paths,
''' modes and INI locations. The query routines create a new OServices on each call.
''' </summary>
Module FileZilla


#Region "exposed"
    '--------------------------------------------------
    '   program configuration
    '
    Public Function FZServerConfig(ByVal p_GlobalData As GlobalData) As Boolean
        ' Chooses how the server configuration is produced from Modes.UseLocalInstaller; only the
        ' False branch rewrites the XML, through FZServerConfig_Remote. Where AbEnd returns
        ' control, the function reaches End Function with no Return and so yields False, the
        ' Boolean default.
        Const _PROC_ As String = "FZServerConfig"

        Try
            PushLog()
            Writelog(_PROC_)

            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case False

                    If FZServerConfig_Remote(p_GlobalData) Then
                        Writelog(True.ToString)
                        PopLog()
                        Return True
                    Else
                        Writelog(False.ToString)
                        PopLog()
                        Return False
                    End If

                Case True
                    ' Local-installer mode is reported as internal error #10, and no configuration
                    ' file is written in this case.
                    AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #10#")
            End Select

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    '--------------------------------------------------
    '   start FZillaServer
    '
    Public Function Start_FZillaServer(ByVal p_service As OServices, ByVal p_GlobalData As GlobalData, ByVal p_IsFileZillaExecFound As Boolean, ByVal p_IsFileZillaServiceFound As Boolean, ByVal p_IsFileZillaServiceRunning As Boolean) As Boolean
        ' Brings the service to a running state. A registered service only gets the -start run of
        ' ReStart_FZillaServer; an unregistered one is installed first and then started. The
        ' choice is taken from p_IsFileZillaServiceFound, so a found service goes through
        ' ReStart_FZillaServer whatever its current running state.
        Const _PROC_ As String = "Start_FZillaServer"

        Try
            PushLog()
            Writelog(_PROC_)

            If p_IsFileZillaServiceFound = True Then
                Writelog("service found -> restart")

                If ReStart_FZillaServer(p_service, p_GlobalData) Then
                    Writelog(True.ToString)
                    PopLog()
                    Return True
                Else
                    Writelog(False.ToString)
                    PopLog()
                    Return False
                End If

            End If

            Writelog("service not found -> install")

            '   FZ è da installare
            '   install service
            If Install_FZillaServer(p_service, p_GlobalData) = False Then
                Writelog(False.ToString)
                PopLog()
                Return False
            End If
            Writelog("service installed -> start")

            ' Install_FZillaServer has already confirmed registration, so from here starting
            ' follows the same path as for a service found at entry.
            If ReStart_FZillaServer(p_service, p_GlobalData) Then
                Writelog(True.ToString)
                PopLog()
                Return True
            Else
                Writelog(False.ToString)
                PopLog()
                Return False
            End If

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    '---------------------------------------------------------------------
    '   STOP DEL SERVICE FZillaServer gia installato
    '
    Public Function Stop_FZillaServer(ByVal p_service As OServices, ByVal p_GlobalData As GlobalData) As Boolean
        ' Runs the executable with -stop and judges success by IsFZserverRunning returning False
        ' after the waits. The delay is about 8 s before waiting, up to 60 s for the process to
        ' exit and 8 s more before the state check. A call can therefore hold the UI thread for
        ' roughly 76 s, with the form kept painted by Refresh and DoEvents.
        Const _PROC_ As String = "Stop_FZillaServer"

        Try
            PushLog()
            WriteLog(_PROC_)

            Dim wFileZillaService As String = GisTypeLib.Konstants.k__FZserviceName

            'Apro la maschera con le info
            Dim wFRM_Infos As New frm_Infos
            wFRM_Infos.txt_Info.Text = "Chiusura del servizio: " & wFileZillaService
            wFRM_Infos.Show()
            wFRM_Infos.Activate()
            wFRM_Infos.Refresh()

            WriteLog(p_GlobalData.Paths.FZserverexe)

            '   se la directory non esiste, la crea
            If Directory.Exists(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)) = False Then
                Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty))
            End If


            '   chiama il programma di installazione di G-Server
            Dim pFileZilla As New Process
            Dim wWait As Integer

            With pFileZilla.StartInfo
                .Arguments = "-stop"
                .CreateNoWindow = False
                .ErrorDialog = True
                ' FileName starts as the literal text null and is replaced only when the
                ' executable exists on disk. The FileName logged below shows which one was used.
                .FileName = "null"

                If File.Exists(p_GlobalData.Paths.FZserverexe) Then
                    '   se esiste eseguibile, avvio quello!
                    .FileName = p_GlobalData.Paths.FZserverexe
                End If

                .WindowStyle = ProcessWindowStyle.Minimized
                .WorkingDirectory = p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)
                ' With UseShellExecute False, Process.Start launches the file directly and uses
                ' WorkingDirectory as the new process's current directory.
                .UseShellExecute = False

                WriteLog(.FileName)
                WriteLog(.Arguments)
            End With

            '   lancio la parte automatica
            pFileZilla.Start()


            '   animazioni e sleep per verificare la chiusura ...
            For i As Integer = 0 To 7
                ' Eight fixed one-second pauses give the -stop run time to act. Refresh and
                ' DoEvents keep the progress form painted while the UI thread sleeps.
                System.Threading.Thread.Sleep(1000)
                wFRM_Infos.Refresh()
                Windows.Forms.Application.DoEvents()
            Next

            ' Polls for exit at most 60 times, one second each. If the process exits, Exit For
            ' leaves wWait between 0 and 59. If it never exits, the loop ends with wWait = 60, the
            ' only value that makes the test below true.
            For wWait = 0 To 59
                pFileZilla.WaitForExit(1000)
                Windows.Forms.Application.DoEvents()

                If pFileZilla.HasExited Then
                    Exit For
                End If
            Next

            ' Example: a process still alive after the 60th wait leaves wWait at 60, so it is
            ' killed and AbEnd is called with the executable path in the message.
            If wWait > 59 Then
                pFileZilla.Kill()
                AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, Nothing, Nothing, "Errore in stop: " & p_GlobalData.Paths.FZserverexe)
            End If


            '--------------------------------
            '   verifica che il servizio sia stato chiuso
            '   attende un po'
            For i As Integer = 0 To 7
                ' A second eight-second pause comes before the service state is queried.
                System.Threading.Thread.Sleep(1000)
                wFRM_Infos.Refresh()
                Windows.Forms.Application.DoEvents()
            Next

            '   verifica lo stato
            If IsFZserverRunning(p_GlobalData) = True Then
                '   significa che qualcosa è andato storto
                wFRM_Infos.Close()
                ' A service still running after the -stop run and both pauses counts as a failed
                ' stop. The form is closed, the message is shown, and the caller receives False.
                MsgBox("Impossibile fermare il servizio FZserver", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)

                WriteLog(False.ToString)
                PopLog()
                Return False
            End If

            ' Reaching here means the service reports not running. The form is closed only after
            ' the check, so it stays visible through all the waits.
            wFRM_Infos.Close()

            WriteLog(True.ToString)
            PopLog()
            Return True


        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    '---------------------------------------------------------------------
    '   REMOVE SERVICE FZillaServer 
    '
    Public Function Remove_FZillaServer(ByVal p_service As OServices, ByVal p_GlobalData As GlobalData) As Boolean
        ' Follows the same sequence as Stop_FZillaServer but with -uninstall. Success is judged by
        ' IsFZserverRunning returning False, not by the registration disappearing, so a service
        ' that was already stopped passes the final check.
        Const _PROC_ As String = "Remove_FZillaServer"

        Try
            PushLog()
            WriteLog(_PROC_)

            Dim wFileZillaService As String = GisTypeLib.Konstants.k__FZserviceName

            'Apro la maschera con le info
            Dim wFRM_Infos As New frm_Infos
            wFRM_Infos.txt_Info.Text = "Cancellazione di: " & wFileZillaService
            wFRM_Infos.Show()
            wFRM_Infos.Activate()
            wFRM_Infos.Refresh()

            WriteLog(p_GlobalData.Paths.FZserverexe)

            '   se la directory non esiste, la crea
            If Directory.Exists(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)) = False Then
                Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty))
            End If


            '   chiama il programma di installazione di G-Server
            Dim pFileZilla As New Process
            Dim wWait As Integer

            With pFileZilla.StartInfo
                ' -uninstall is the only difference from the stop routine; paths, pauses and
                ' timeout handling are identical.
                .Arguments = "-uninstall"
                .CreateNoWindow = False
                .ErrorDialog = True
                .FileName = "null"

                If File.Exists(p_GlobalData.Paths.FZserverexe) Then
                    '   se esiste eseguibile, avvio quello!
                    .FileName = p_GlobalData.Paths.FZserverexe
                End If

                .WindowStyle = ProcessWindowStyle.Minimized
                .WorkingDirectory = p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)
                .UseShellExecute = False

                WriteLog(.FileName)
                WriteLog(.Arguments)
            End With

            '   lancio la parte automatica
            pFileZilla.Start()


            '   animazioni e sleep per verificare la chiusura ...
            For i As Integer = 0 To 7
                System.Threading.Thread.Sleep(1000)
                wFRM_Infos.Refresh()
                Windows.Forms.Application.DoEvents()
            Next

            For wWait = 0 To 59
                pFileZilla.WaitForExit(1000)
                Windows.Forms.Application.DoEvents()

                If pFileZilla.HasExited Then
                    Exit For
                End If
            Next

            ' wWait reaches 60 only when all sixty waits elapse without the process exiting. In
            ' that case the process is killed and a removal error is reported.
            If wWait > 59 Then
                pFileZilla.Kill()
                AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, Nothing, Nothing, "Errore in cancellazione: " & p_GlobalData.Paths.FZserverexe)
            End If


            '--------------------------------
            '   verifica che il servizio sia stato chiuso
            '   attende un po'
            For i As Integer = 0 To 7
                System.Threading.Thread.Sleep(1000)
                wFRM_Infos.Refresh()
                Windows.Forms.Application.DoEvents()
            Next

            '   verifica lo stato
            If IsFZserverRunning(p_GlobalData) = True Then
                '   significa che qualcosa è andato storto
                wFRM_Infos.Close()
                ' The check after removal looks only at running state, so this message appears
                ' only when the service is still running.
                MsgBox("Impossibile rimuovere il servizio FZserver", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)

                WriteLog(False.ToString)
                PopLog()
                Return False
            End If

            wFRM_Infos.Close()

            WriteLog(True.ToString)
            PopLog()
            Return True


        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    '--------------------------------------------------
    '   Verifica installazione FZillaServer
    '
    Public Sub IsFZserverInstalled(ByVal p_GlobalData As GlobalData, ByRef p_exefound As Boolean, ByRef p_servicefound As Boolean, ByRef p_servicerunning As Boolean)
        ' Reports three facts through ByRef outputs: the executable exists at Paths.FZserverexe,
        ' the service is registered, and the service is running. The outputs are assigned only
        ' after the consistency check. If an exception occurs, they keep whatever values the
        ' caller passed in.
        Const _PROC_ As String = "IsFZserverInstalled"

        Try
            PushLog()
            Writelog(_PROC_)

            Dim myservice As New OServices

            Dim wFileZillaService As String = GisTypeLib.Konstants.k__FZserviceName

            Dim wIsService As Boolean = False
            Dim wIsServiceRunning As Boolean = False
            Dim wIsExe As Boolean = False

            Writelog("tryservice: " & wFileZillaService)
            ' Both queries go through OServices by service name, and the running state is
            ' requested even when the service was not found.
            wIsService = myservice.SearchServiceByName(p_GlobalData, wFileZillaService)
            wIsServiceRunning = myservice.IsServiceRunning(p_GlobalData, wFileZillaService)

            Writelog("trydir: " & p_GlobalData.Paths.FZserverexe)
            wIsExe = IO.File.Exists(p_GlobalData.Paths.FZserverexe)

            Writelog("service installed: " & wIsService.ToString)
            Writelog("FZ.exe exist.....: " & wIsExe.ToString)

            ' Only the combination of a registered service with no executable is rejected. An
            ' executable without a registered service passes this check and is the case
            ' Start_FZillaServer handles by installing.
            If wIsService = True And wIsExe = False Then 'Inconsistente
                Writelog("[>>>ERROR<<<]-FZserver, situazione inconsistente")
                Writelog("[>>>ERROR<<<]-FZserver, il servizio appare registrato ma non esistono i folders del prodotto")
                Writelog("[>>>ERROR<<<]-FZserver, controllore lo stato del servizio e le relative proprietà")

                AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, Nothing, Nothing, "Bad FZserver Status")
            End If

            '   ritorno i risultati
            p_exefound = wIsExe
            p_servicefound = wIsService
            p_servicerunning = wIsServiceRunning

            Writelog("FS.exe found...: " & p_exefound.ToString)
            Writelog("service found..: " & p_servicefound.ToString)
            Writelog("service running: " & p_servicerunning.ToString)

            PopLog()
            Return

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Sub

    '--------------------------------------------------
    '   verifica se il servizio è in esecuzione
    '
    Public Function IsFZserverRunning(ByVal p_GlobalData As GlobalData) As Boolean
        ' Wraps OServices.IsServiceRunning for the configured service name. The stop, remove and
        ' restart routines call it after their waits to decide success. If AbEnd returns from the
        ' catch, the function yields False.
        Const _PROC_ As String = "IsFZserverRunning"

        Try
            PushLog()
            Writelog(_PROC_)

            Dim myservice As New OServices

            Dim wFileZillaService As String = GisTypeLib.Konstants.k__FZserviceName

            '   verifico lo stato del servizio
            Dim wIsServiceRunning As Boolean = myservice.IsServiceRunning(p_GlobalData, wFileZillaService)

            Writelog("service.result:" & wIsServiceRunning.ToString)
            PopLog()
            Return wIsServiceRunning

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    '--------------------------------------------------
    '   verifica se il servizio è registrato
    '
    Public Function IsFZserviceExist(ByVal p_GlobalData As GlobalData) As Boolean
        ' Checks registration only, through OServices.SearchServiceByName. Install_FZillaServer
        ' relies on it to confirm that the -install auto run took effect.
        Const _PROC_ As String = "IsFZserviceExist"

        Try
            PushLog()
            Writelog(_PROC_)

            Dim myservice As New OServices

            Dim wFileZillaService As String = GisTypeLib.Konstants.k__FZserviceName

            '   verifico la presenza del servizio
            Dim wIsservice As Boolean = myservice.SearchServiceByName(p_GlobalData, wFileZillaService)

            Writelog("service.result:" & wIsservice.ToString)
            PopLog()
            Return wIsservice

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

#End Region

#Region "private"

#Region "config"

    Private Function FZServerConfig_Remote(ByVal p_GlobalData As GlobalData) As Boolean
        ' Produces the final XML at Paths.FZserverxml by textual placeholder substitution. The
        ' whole file is read, ${Serverports} and ${GISTUDIO} are replaced, the result is written
        ' to a sibling .cfgtmp file, and that file is copied over the original. Once the
        ' placeholders are consumed, a later run has nothing to replace and rewrites the text with
        ' only an added line terminator.
        Const _PROC_ As String = "FZServerConfig_Remote"

        Try
            PushLog()
            Writelog(_PROC_)

            '   apro il file sorgente
            Dim _myFileFZserverSrc As New StreamReader(p_GlobalData.Paths.FZserverxml)
            ' Opening the writer before reading creates or truncates the .cfgtmp file. Reading and
            ' writing use different files, so the source stays intact until the final copy.
            Dim _myFileFZserverRes As New StreamWriter(p_GlobalData.Paths.FZserverxml & ".cfgtmp")
            Dim _wtmp As String           'buffer lavoro

            ' The port comes from the FTP section of the INI at GISftpiniPath, entry
            ' gftp_PortaRemota, with 16021 as DefaultValue.
            Dim wFtpPortaRemota As String = New GisIniFile.GetPut With {.FileName = p_GlobalData.Paths.GISftpiniPath, .SectionName = "FTP", _
                                                                        .EntryName = "gftp_PortaRemota", .DefaultValue = "16021"}.GetValue

            ' The root path comes from the GIS section of the INI at GisrootiniPath. Its
            ' DefaultValue is the Fx_ComposeAPdir result with \GISTUDIO appended.
            Dim wGisRoot As String = New GisIniFile.GetPut With {.FileName = p_GlobalData.Paths.GisrootiniPath, .SectionName = "GIS", _
                                                                 .EntryName = "GisRoot", .DefaultValue = Fx_ComposeAPdir(p_GlobalData) & "\GISTUDIO"}.GetValue

            Writelog("ftp port: " & wFtpPortaRemota)
            Writelog("application path: " & wGisRoot)

            '-----------------------------------
            '   leggo l'intero file sorgente
            _wtmp = _myFileFZserverSrc.ReadToEnd
            ' The reader is closed here, before File.Copy below overwrites the same path.
            _myFileFZserverSrc.Close()

            ' Every occurrence of \GISPAGHE is removed, not only a trailing one, and the match is
            ' case-sensitive. For a root of D:\apps\GISPAGHE the placeholder receives D:\apps; a
            ' root without that text is used unchanged.
            Dim wGisRoot_F As String = wGisRoot.Replace("\GISPAGHE", String.Empty)

            ' String.Replace substitutes every occurrence of each placeholder, and a template
            ' without them passes through unchanged.
            _wtmp = _wtmp.Replace("${Serverports}", wFtpPortaRemota)
            _wtmp = _wtmp.Replace("${GISTUDIO}", wGisRoot_F)
            '   Scrivo il file risultante il formato definitivo completo

            _myFileFZserverRes.WriteLine(_wtmp)
            ' Closing flushes the writer. The copy below must come after this, so the copied file
            ' holds the full text.
            _myFileFZserverRes.Close()

            ' Overwrite True replaces the source XML, and the .cfgtmp file remains beside it after
            ' the copy.
            File.Copy(p_GlobalData.Paths.FZserverxml & ".cfgtmp", p_GlobalData.Paths.FZserverxml, True)

            Writelog(True.ToString)
            PopLog()
            Return True

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

#End Region

#Region "install/start FZserver"

    '---------------------------------------------------------------------
    '   INSTALLAZIONE DEL SERVICE
    '
    Private Function Install_FZillaServer(ByVal p_service As OServices, ByVal p_GlobalData As GlobalData) As Boolean
        ' Runs the executable with -install auto and checks registration through IsFZserviceExist
        ' as soon as the process exits or times out. Unlike the stop, remove and restart routines,
        ' it has no second eight-second pause. It shows a message and returns False when the
        ' service is not registered.
        Const _PROC_ As String = "Install_FZillaServer"

        Try
            PushLog()
            WriteLog(_PROC_)

            Dim wFileZillaService As String = GisTypeLib.Konstants.k__FZserviceName

            'Apro la maschera con le info
            Dim wFRM_Infos As New frm_Infos
            wFRM_Infos.txt_Info.Text = "Installazione del servizio: " & wFileZillaService
            wFRM_Infos.Show()
            wFRM_Infos.Activate()
            wFRM_Infos.Refresh()

            WriteLog(p_GlobalData.Paths.FZserverexe)

            '   se la directory non esiste, la crea
            If Directory.Exists(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)) = False Then
                Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty))
            End If


            '   chiama il programma di installazione di G-Server ------------------------------------
            Dim pFileZilla As New Process
            Dim wWait As Integer

            With pFileZilla.StartInfo
                ' The whole switch string is passed as one Arguments value, so the executable
                ' receives two tokens, -install and auto.
                .Arguments = "-install auto"
                .CreateNoWindow = False
                .ErrorDialog = True
                .FileName = "null"

                If File.Exists(p_GlobalData.Paths.FZserverexe) Then
                    '   se esiste un G-Server full, avvio quello!
                    .FileName = p_GlobalData.Paths.FZserverexe
                End If

                .WindowStyle = ProcessWindowStyle.Minimized
                .WorkingDirectory = p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)
                .UseShellExecute = False

                WriteLog(.FileName)
                WriteLog(.Arguments)
            End With

            '   lancio la parte automatica
            pFileZilla.Start()


            '   animazioni e sleep per verificare la chiusura ...

            For i As Integer = 0 To 7
                System.Threading.Thread.Sleep(1000)
                wFRM_Infos.Refresh()
                Windows.Forms.Application.DoEvents()
            Next

            For wWait = 0 To 59
                pFileZilla.WaitForExit(1000)
                Windows.Forms.Application.DoEvents()

                If pFileZilla.HasExited Then
                    Exit For
                End If
            Next

            ' wWait is 60 only after sixty waits without exit. The timeout message names the
            ' executable.
            If wWait > 59 Then
                pFileZilla.Kill()
                AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, Nothing, Nothing, "Timeout in installazione: " & p_GlobalData.Paths.FZserverexe)
            End If


            '--------------------------------
            '   verifica che il servizio sia presente
            If IsFZserviceExist(p_GlobalData) = False Then
                '   significa che qualcosa è andato storto
                wFRM_Infos.Close()
                MsgBox("Impossibile installare il servizio FZserver", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)

                WriteLog(False.ToString)
                PopLog()
                Return False
            End If

            wFRM_Infos.Close()

            WriteLog(True.ToString)
            PopLog()
            Return True

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    '---------------------------------------------------------------------
    '   RESTART DEL SERVICE FZillaServer gia installato
    '
    Private Function ReStart_FZillaServer(ByVal p_service As OServices, ByVal p_GlobalData As GlobalData) As Boolean
        ' Sends -start to the executable and, after the same pause, wait and pause sequence,
        ' requires IsFZserverRunning to be True. Start_FZillaServer calls it both for a service
        ' found at entry and straight after installation. No stop is issued first, so a running
        ' service simply receives another -start.
        Const _PROC_ As String = "ReStart_FZillaServer"

        Try
            PushLog()
            WriteLog(_PROC_)

            Dim wFileZillaService As String = GisTypeLib.Konstants.k__FZserviceName

            '   start service
            'Apro la maschera con le info
            Dim wFRM_Infos As New frm_Infos
            wFRM_Infos.txt_Info.Text = "Riavvio del servizio: " & wFileZillaService
            wFRM_Infos.Show()
            wFRM_Infos.Activate()
            wFRM_Infos.Refresh()

            WriteLog(p_GlobalData.Paths.FZserverexe)

            '   se la directory non esiste, la crea
            If Directory.Exists(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)) = False Then
                Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty))
            End If


            '   chiama il programma di installazione di G-Server
            Dim pFileZilla As New Process
            Dim wWait As Integer

            With pFileZilla.StartInfo
                .Arguments = "-start"
                .CreateNoWindow = False
                .ErrorDialog = True
                .FileName = "null"

                If File.Exists(p_GlobalData.Paths.FZserverexe) Then
                    '   se esiste un G-Server full, avvio quello!
                    .FileName = p_GlobalData.Paths.FZserverexe
                End If

                .WindowStyle = ProcessWindowStyle.Minimized
                .WorkingDirectory = p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace(ControlChars.Quote, String.Empty)
                .UseShellExecute = False

                WriteLog(.FileName)
                WriteLog(.Arguments)
            End With

            '   lancio la parte automatica
            pFileZilla.Start()


            '   animazioni e sleep per verificare la chiusura ...
            For i As Integer = 0 To 7
                System.Threading.Thread.Sleep(1000)
                wFRM_Infos.Refresh()
                Windows.Forms.Application.DoEvents()
            Next

            For wWait = 0 To 59
                pFileZilla.WaitForExit(1000)
                Windows.Forms.Application.DoEvents()

                If pFileZilla.HasExited Then
                    Exit For
                End If
            Next

            ' A start timeout kills the process and reports through AbEnd. The running-state check
            ' below still follows if AbEnd returns.
            If wWait > 59 Then
                pFileZilla.Kill()
                AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, Nothing, Nothing, "Timeout in avvio: " & p_GlobalData.Paths.FZserverexe)
            End If


            '--------------------------------
            '   verifica che il servizio partito
            '   attende un po'
            For i As Integer = 0 To 7
                System.Threading.Thread.Sleep(1000)
                wFRM_Infos.Refresh()
                Windows.Forms.Application.DoEvents()
            Next

            '   verifica lo stato
            If IsFZserverRunning(p_GlobalData) = False Then
                '   significa che qualcosa è andato storto
                wFRM_Infos.Close()
                ' A service that is not running after the start counts as failure, the reverse of
                ' the check in the stop routine.
                MsgBox("Impossibile avviare il servizio FZserver", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)

                WriteLog(False.ToString)
                PopLog()
                Return False
            End If

            wFRM_Infos.Close()

            WriteLog(True.ToString)
            PopLog()
            Return True

        Catch ex As Exception
            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_GenericError, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
#End Region
#End Region

End Module
