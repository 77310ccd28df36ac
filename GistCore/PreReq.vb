' Installs a prerequisite pack on the local PC. Install sets up configuration, wipes and recreates
' the resolved unzip folder, and extracts the pack's zip. It then runs the SETUP.cmd found there
' as a hidden child process and waits for it to finish. A missing SETUP.cmd, a timeout, a nonzero
' exit code or an exception is each reported through AbEnd. While setup runs, the process current
' directory is the unzip folder; afterwards it is moved to the GISTEMP folder.
#Region " Option "
Option Explicit On
Option Strict Off
#End Region

#Region " Imports "
Imports System.Windows.Forms
Imports GisTypeLib.Structures
Imports ICSharpCode.SharpZipLib
Imports GisHelperFx.CommonFX
Imports System.IO
#End Region

#Region "Prerequisiti"

Public Module PreReq
    ''' <summary>
    ''' Returns True after the setup step. The Catch path has no Return statement, so if AbEnd comes
    ''' back there, the function yields Boolean's default False.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function Install(ByVal p_GlobalData As GlobalData, ByVal p_arkivepack As s__Archivio) As Boolean
        Dim _return As Boolean = True
        Try
            PushLog()
            Writelog("PreReq.Install")

            With p_GlobalData

                ' With the local installer, the ini OS value is set directly to 1. Otherwise the
                ' ini data is loaded from storage, and a failed load goes to AbEnd.
                If .Modes.UseLocalInstaller Then
                    .Ini.infogistudioini.OS = 1
                Else
                    If Not Storage.Get_infogistudioini(p_GlobalData) Then
                        AbEnd(p_GlobalData, 1, , , , "Previous error in: Storage.Get_infogistudioini")
                    End If
                End If

                WriteLog("Standard op is minimal: Unzip into tempdir && run setup.cmd")

                Dim _unzipper As New UnZipper
                Dim t_UnzippingDir02 As String
                Dim t_setupcmd As String
                ' The pack's UnzipDir is resolved through SynResolver with system substitution.
                ' The resulting real path is used for the wipe, the SETUP.cmd lookup, the
                ' arguments and the working directory.
                t_UnzippingDir02 = SynResolver(p_arkivepack.UnzipDir, p_GlobalData, GisTypeLib.Enums.e__TipoSubst.Sistema)
                WriteLog("p_arkivepack.UnzipDir: " & p_arkivepack.UnzipDir)
                WriteLog("t_UnzippingDir: " & t_UnzippingDir02)

                ' cancella e ricrea directory di unzip
                If Directory.Exists(t_UnzippingDir02) Then
                    ' Read-only flags are cleared recursively first, because a recursive
                    ' Directory.Delete fails on read-only files.
                    CFX_RemoveReadOnlyFlag(t_UnzippingDir02, True)
                    Directory.Delete(t_UnzippingDir02, True)
                End If
                ' The folder is recreated empty, so files left over from an earlier run cannot mix
                ' with this pack's content.
                Directory.CreateDirectory(t_UnzippingDir02)

                If Not _unzipper.UnZipDirectory(p_GlobalData, p_arkivepack.UnzipDir, p_arkivepack.ZipFilePath, Nothing) Then
                    AbEnd(p_GlobalData, 1, , , "Anomalia Unzip-1 Requisiti PC locale", "Bad IM_PREREQ Installation")
                End If

                t_setupcmd = Path.Combine(t_UnzippingDir02, "SETUP.cmd")
                WriteLog("t_setupcmd: " & t_setupcmd)

                ' A zip that extracted without a SETUP.cmd in the resolved folder is treated as a
                ' broken pack.
                If Not File.Exists(t_setupcmd) Then
                    AbEnd(p_GlobalData, 1, , , "Anomalia Unzip-2 Requisiti PC locale", "Bad IM_PREREQ Installation")
                End If

                ' cambia currentirectory per sicurezza prima di chiamare il setup
                Environment.CurrentDirectory = t_UnzippingDir02

                ' creo istanza run e imposto parametri
                Dim t_setup As New Process
                With t_setup.StartInfo
                    ' Setup receives the unzip folder and then the folder of the installer log,
                    ' each in quotes.
                    .Arguments = """" & t_UnzippingDir02 & """ """ & Path.GetDirectoryName(GistallerLogFilePath) & """"
                    .CreateNoWindow = True
                    .ErrorDialog = True
                    .FileName = t_setupcmd
                    .WindowStyle = ProcessWindowStyle.Hidden
                    .WorkingDirectory = t_UnzippingDir02
                    .UseShellExecute = False

                    With t_setup.StartInfo
                        WriteLog(".Arguments........: " & .Arguments)
                        WriteLog(".CreateNoWindow...: " & .CreateNoWindow.ToString)
                        WriteLog(".ErrorDialog......: " & .ErrorDialog.ToString)
                        WriteLog(".FileName=........: " & .FileName)
                        WriteLog(".WindowStyle......: " & .WindowStyle.ToString)
                        WriteLog(".WorkingDirectory.: " & .WorkingDirectory)
                        WriteLog(".UseShellExecute..: " & .UseShellExecute.ToString)
                    End With
                End With

                WriteLog("starting setup")
                t_setup.Start()

                WriteLog("waiting setup to finish ...")

                ' c counts elapsed seconds in 5-second steps. WaitForExit returns early when setup
                ' ends, so a quick setup leaves the loop on the first check. After 1440 waits
                ' (7200 seconds, two hours) setup is killed and a timeout is reported.
                Dim c As Integer = 0
                Do
                    t_setup.WaitForExit(5000)
                    If t_setup.HasExited Then
                        Exit Do
                    End If
                    c += 5
                    If c >= 7200 Then
                        t_setup.Kill()
                        AbEnd(p_GlobalData, 1, , , , "(timeout) Errore in esecuzione setup")
                        Exit Do
                    End If
                Loop

                ' Any nonzero exit code from SETUP.cmd counts as a failed installation.
                If t_setup.ExitCode <> 0 Then
                    WriteLog("t_setup.ExitCode: " & t_setup.ExitCode.ToString)
                    AbEnd(p_GlobalData, 1, , , , "(badexitcode) Errore in esecuzione setup")

                End If

                ' ripristina currentirectory originale
                Environment.CurrentDirectory = .gv_GSYS.GetGistallerSysData.GISTEMP

                WriteLog("Return True to signal this pack has been installed")
                WriteLog(True.ToString)
                PopLog()
                Return True

            End With
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, , GetTraceInfos(ex), ex.Message)

        End Try

    End Function

End Module
#End Region
