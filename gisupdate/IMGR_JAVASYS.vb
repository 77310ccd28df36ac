Imports GisIniFile
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Collections
Imports Microsoft.Win32
Imports GisHelperFx.CommonFX

''' <summary>
''' Installs a JDK or JRE package. ApplyUpdates first loads a version table from the jver.ini staged
''' in the server tmp folder. It then calls Install, which runs the package's self-extractor inside
''' a folder named after that version. The two hashtables below are module state shared by these
''' steps, so GetInstallerVersion must run before Install.
''' </summary>
Module IMGR_JAVASYS

    ''' <summary>
    ''' Keyed by "jdk" and "jre", each holding the V entry of the matching jver.ini section. Install
    ''' uses the value as the name of the version subfolder.
    ''' </summary>
    Private m_jV As New System.Collections.Hashtable
    ''' <summary>
    ''' Keyed like m_jV, holding the U entry of each section.
    ''' </summary>
    Private m_jU As New System.Collections.Hashtable

    ''' <summary>
    ''' p_type is both the table key ("jdk" or "jre") and the target folder name. p_arkivepath is
    ''' the installer executable to copy and run. Returns True only when both steps succeed; a False
    ''' from either step is logged and returned.
    ''' </summary>
    Public Function ApplyUpdates(ByVal p_type As String _
                               , ByVal p_inidir As String _
                               , ByVal p_arkivepath As String) As Boolean
        ' Any exception from either step goes to Terminate.AbEnd with code 1. If AbEnd returns,
        ' the function reaches its end and yields the default False.
        Try
            Logging.PushLog()
            Logging.Writelog("ApplyUpdates")

            '********************************************************************************************************************************
            'get informazioni jdk
            '********************************************************************************************************************************
            If Not GetInstallerVersion() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            '********************************************************************************************************************************
            'install jdk
            '********************************************************************************************************************************
            If Not Install(p_type, p_arkivepath) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If p_type = "jre" Then
                Logging.Writelog("After new jre remove olds ...")
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    Private Function GetInstallerVersion() As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetInstallerVersion")

            ' Install later copies this same file as version.ini, so it must still exist when
            ' Install runs.
            Dim l_read As String = System.IO.Path.Combine(gisupdate.gv_giserverdir, "tmp")
            l_read = System.IO.Path.Combine(l_read, "jver.ini")
            Logging.Writelog("Read standard ini: " & l_read)

            ' Clearing first is required because Hashtable.Add throws on a key that already
            ' exists, and these module fields keep their entries between calls.
            m_jV.Clear()
            m_jU.Clear()
            Dim l_gf As New GetPut
            l_gf.FileName = l_read
            l_gf.SectionName = "JDK"
            l_gf.EntryName = "V"
            ' A missing entry is stored as the literal "<bad>" instead of raising an error; this
            ' method does not check for it.
            l_gf.DefaultValue = "<bad>"
            m_jV.Add("jdk", l_gf.GetValue)
            l_gf.EntryName = "U"
            l_gf.DefaultValue = "<bad>"
            m_jU.Add("jdk", l_gf.GetValue)

            ' The same GetPut instance is reused. Only the section and entry change, so FileName
            ' still points at jver.ini.
            l_gf.SectionName = "JRE"
            l_gf.EntryName = "V"
            l_gf.DefaultValue = "<bad>"
            m_jV.Add("jre", l_gf.GetValue)
            l_gf.EntryName = "U"
            l_gf.DefaultValue = "<bad>"
            m_jU.Add("jre", l_gf.GetValue)

            l_gf = Nothing

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    Private Function Install(ByVal p_moduletype As String _
                           , ByVal p_arkivepath As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("Install")

            Logging.Writelog("p_moduletype: " & p_moduletype)

            ' The target folder is gv_giserverdir\<type>\<V>; for example, type "jre" with V "8"
            ' gives ...\jre\8. Only "jdk" and "jre" have entries in the table.
            Dim t_basedir As String = System.IO.Path.Combine(gv_giserverdir, p_moduletype)
            t_basedir = System.IO.Path.Combine(t_basedir, m_jV.Item(p_moduletype))
            Logging.Writelog("Install dir is: " & t_basedir)

            Logging.Writelog("If exist remove ...")
            ' Any existing folder is wiped so the extractor starts from an empty folder. Read-only
            ' flags are cleared first because a recursive Directory.Delete throws on read-only
            ' files.
            If Directory.Exists(t_basedir) Then
                CFX_RemoveReadOnlyFlag(t_basedir, True)
                Directory.Delete(t_basedir, True)
            End If

            Directory.CreateDirectory(t_basedir)

            ' The installer is copied into the target folder and run with that folder as its
            ' working directory, so its output lands in t_basedir.
            Dim t_installerexe As String = Path.Combine(t_basedir, System.IO.Path.GetFileName(p_arkivepath))
            Logging.Writelog("copy: " & p_arkivepath & " in: " & t_installerexe)

            File.Copy(p_arkivepath, t_installerexe)

            Dim p As New Process
            With p.StartInfo
                .Arguments = String.Empty
                .CreateNoWindow = True
                .ErrorDialog = False
                .FileName = t_installerexe
                .WindowStyle = ProcessWindowStyle.Hidden
                .WorkingDirectory = t_basedir
                ' The copied file is started directly, with no shell, no window and no arguments.
                .UseShellExecute = False
            End With
            With p.StartInfo
                Logging.Writelog(".Arguments........: " & .Arguments)
                Logging.Writelog(".CreateNoWindow...: " & .CreateNoWindow.ToString)
                Logging.Writelog(".ErrorDialog......: " & .ErrorDialog.ToString)
                Logging.Writelog(".FileName=........: " & .FileName)
                Logging.Writelog(".WindowStyle......: " & .WindowStyle.ToString)
                Logging.Writelog(".WorkingDirectory.: " & .WorkingDirectory)
                Logging.Writelog(".UseShellExecute..: " & .UseShellExecute.ToString)
            End With

            Logging.Writelog("starting atoextract...")
            p.Start()

            'attende la chiusura, 120 failure (10 min)
            Logging.Writelog("waiting autoextract to finish, polling 5s, timeout 600s...")
            ' Polls with 5 s waits. j runs from 0 to 120, which is 121 waits, so the extractor
            ' gets up to 605 s before it is killed and the run is aborted with a timeout.
            For j As Integer = 0 To 120
                p.WaitForExit(5000)
                If p.HasExited Then
                    GoTo l_exited
                End If
            Next
            p.Kill()
            Terminate.AbEnd(1, "(timeout) Errore in esecuzione autoextract", "")
l_exited:
            ' Only exit code 0 counts as success; any other code aborts the run with code 1.
            If p.ExitCode <> 0 Then
                Terminate.AbEnd(1, "(badreturncode) Errore in esecuzione autoextract: " & p.ExitCode.ToString, "")
            End If

            Logging.Writelog("autoextract may be locked...")

            Logging.Writelog("try remove (max 60s): " & t_installerexe)
            ' Deletion is retried because the extractor may still hold its own file after exiting.
            ' Each attempt sleeps 1024 ms first, so even a first-try success waits about a second.
            ' After 60 failures the loop ends and the file is left in place without an error.
            Dim i_errors As Int32 = 0
            While i_errors < 60
                Try
                    System.Threading.Thread.Sleep(1024)
                    File.Delete(t_installerexe)
                    Logging.Writelog("Deleted !!")
                    Exit While
                Catch exc As Exception
                    i_errors += 1
                    Logging.Writelog(exc.Message)
                    Logging.Writelog("exc.continue ...")
                End Try
            End While

            Logging.Writelog("copy version ...")
            ' The jver.ini content is stored in the install folder as version.ini. File.Copy does
            ' not overwrite, which is fine because the folder was just recreated.
            Dim sorg As String = System.IO.Path.Combine(System.IO.Path.Combine(gisupdate.gv_giserverdir, "tmp"), "jver.ini")
            Dim sdst As String = System.IO.Path.Combine(t_basedir, "version.ini")
            File.Copy(sorg, sdst)

            ' Clearing read-only flags over the freshly extracted tree keeps a later recursive
            ' delete of this folder from failing.
            CFX_RemoveReadOnlyFlag(t_basedir, True)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

End Module
