Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports GisHelperFx.CommonFX
Imports GisIniFile
''' <summary>
''' Runs a COBOL function through the acu runtime. GetAcurunpath builds the command, parameters and
''' working directory from the GISTALLER section of the acuthin ini. ExecuteCobolFunction then
''' starts that command and waits for it to finish.
''' </summary>
Module LocalCmd

    ''' <summary>
    ''' The three inputs are only substituted into the parameter template. Success requires the
    ''' process to exit with code 0 within the timeout.
    ''' </summary>
    Public Function ExecuteCobolFunction(ByVal p_cobolfx As String _
                                       , ByVal p_delim As String _
                                       , ByVal p_parms As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("ExecuteCobolFunction")

            Dim l_runparms As String = String.Empty
            Dim l_runcmd As String = String.Empty
            Dim l_runwdir As String = String.Empty
            If Not GetAcurunpath(p_cobolfx, p_delim, p_parms, l_runparms, l_runcmd, l_runwdir) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Dim p As New Process
            With p.StartInfo
                .Arguments = l_runparms
                .CreateNoWindow = True
                .ErrorDialog = False
                .FileName = l_runcmd
                .WindowStyle = ProcessWindowStyle.Hidden
                .WorkingDirectory = l_runwdir
                .UseShellExecute = False
            End With

            Logging.Writelog("starting runtime....")
            p.Start()

            'attende la chiusura, timeout a 7200 s
            Logging.Writelog("waiting....")
            ' i counts elapsed seconds in steps of 5, one step per 5000 ms wait. The loop ends at
            ' exactly 7200, after 1440 waits, and then kills the process. An earlier exit jumps
            ' past the kill.
            Dim i As Int32 = 0
            Do
                p.WaitForExit(5000)
                If p.HasExited Then
                    GoTo l_exited
                End If
                i += 5
            Loop Until i = 7200

            p.Kill()
            Terminate.AbEnd(1, "(timeout) Errore in esecuzione: " & l_runcmd & " " & l_runparms, "")

l_exited:
            ' A nonzero exit code aborts, with the full command line and the code in the message.
            If p.ExitCode <> 0 Then
                Terminate.AbEnd(1, "(badexitcode) Errore in esecuzione: " & l_runcmd & " " & l_runparms & " - errno: " & p.ExitCode.ToString, "")
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Results come back through the three ByRef strings. Returns True once a command with a
    ''' license file has been chosen.
    ''' </summary>
    Public Function GetAcurunpath(ByVal p_cobolfx As String _
                                , ByVal p_delim As String _
                                , ByVal p_parms As String _
                                , ByRef p_runparms As String _
                                , ByRef p_runcmd As String _
                                , ByRef p_runwdir As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetAcurunpath")

            ' All four entries default to empty strings, so a missing entry becomes an empty
            ' command, template or folder.
            Dim gf As New GetPut
            With gf
                .FileName = gv_AcuthinIniPath
                .SectionName = "GISTALLER"
                .DefaultValue = String.Empty
                .EntryName = "CVMCMDloc"
            End With


            Dim t_cobol_runcmdl As String = gf.GetValue
            gf.DefaultValue = String.Empty
            gf.EntryName = "CVMCMDrem"

            Dim t_cobol_runcmdr As String = gf.GetValue
            gf.DefaultValue = String.Empty
            gf.EntryName = "CVMPARMS"

            Dim t_cobol_licpath As String
            Dim t_cobol_runparms As String = gf.GetValue
            gf.DefaultValue = String.Empty
            gf.EntryName = "CVMWDIR"

            Dim t_cobol_runwdir As String = gf.GetValue

            ' %afolder% is replaced only in the two commands, with the COBOL version folder. The
            ' parameters and working directory get only %gsd% and %gistemp%.
            t_cobol_runcmdl = t_cobol_runcmdl.Replace("%gsd%", SupportFx.Fx_ComposeBTdir)
            t_cobol_runcmdl = t_cobol_runcmdl.Replace("%gistemp%", gv_GISTEMP)
            t_cobol_runcmdl = t_cobol_runcmdl.Replace("%afolder%", GlobalData.COBOL.VersionFolder)

            t_cobol_runcmdr = t_cobol_runcmdr.Replace("%gsd%", SupportFx.Fx_ComposeBTdir)
            t_cobol_runcmdr = t_cobol_runcmdr.Replace("%gistemp%", gv_GISTEMP)
            t_cobol_runcmdr = t_cobol_runcmdr.Replace("%afolder%", GlobalData.COBOL.VersionFolder)

            t_cobol_runparms = t_cobol_runparms.Replace("%gsd%", SupportFx.Fx_ComposeBTdir)
            t_cobol_runparms = t_cobol_runparms.Replace("%gistemp%", gv_GISTEMP)

            '<caller> attenzione a non dimenticare lo spazio finale: "cvm "
            If arg_Mode = "Interactive" Then
                ' The trailing space separates the caller word from what follows it in the
                ' template. For example, template "<caller><fx>" in Interactive mode with function
                ' X gives "cvm X"; other modes give "acuthin_rem X".
                t_cobol_runparms = t_cobol_runparms.Replace("<caller>", "cvm ")
            Else
                t_cobol_runparms = t_cobol_runparms.Replace("<caller>", "acuthin_rem ")
            End If

            t_cobol_runparms = t_cobol_runparms.Replace("<fx>", p_cobolfx)
            t_cobol_runparms = t_cobol_runparms.Replace("<delim>", p_delim)
            ' <parms> expands to the caller's parameters, then the system drive, the COBOL-form BT
            ' dir and GISTEMP, separated by spaces. GISTEMP is wrapped in double quotes so a path
            ' with spaces stays one token.
            t_cobol_runparms = t_cobol_runparms.Replace("<parms>", p_parms _
                                                                & " " & gv_GSYS.GetGistallerSysData.GISYSTEMDRIVE _
                                                                & " " & SupportFx.Fx_ComposeBTdir4COBOL _
                                                                & " """ & gv_GISTEMP & """")


            t_cobol_runwdir = t_cobol_runwdir.Replace("%gsd%", SupportFx.Fx_ComposeBTdir)
            t_cobol_runwdir = t_cobol_runwdir.Replace("%gistemp%", gv_GISTEMP)

            Dim t_cobol_runcmd As String = String.Empty

            ' The license check chooses between the two commands. The license file path is made by
            ' replacing "wrun32.exe" in the command path (a case-sensitive Replace): .alc.alias
            ' for 9032 and 9232, otherwise .alc or .3lc. The remote command is checked after the
            ' local one, so when both have a license the remote command wins.
            If GlobalData.COBOL.Version = GisTypeLib.Enums.e__COBOL.COBOL_9032 Or GlobalData.COBOL.Version = GisTypeLib.Enums.e__COBOL.COBOL_9232 Then

                t_cobol_licpath = t_cobol_runcmdl.Replace("wrun32.exe", "wrun32.alc.alias")

                Writelog("Controllo licenza: " & t_cobol_licpath)
                If File.Exists(t_cobol_licpath) Then t_cobol_runcmd = t_cobol_runcmdl

                t_cobol_licpath = t_cobol_runcmdr.Replace("wrun32.exe", "wrun32.alc.alias")
                Writelog("Controllo licenza: " & t_cobol_licpath)
                If File.Exists(t_cobol_licpath) Then t_cobol_runcmd = t_cobol_runcmdr

            Else

                t_cobol_licpath = t_cobol_runcmdl.Replace("wrun32.exe", "wrun32.alc")

                Writelog("Controllo licenza: " & t_cobol_licpath)
                If File.Exists(t_cobol_licpath) Then t_cobol_runcmd = t_cobol_runcmdl

                t_cobol_licpath = t_cobol_runcmdl.Replace("wrun32.exe", "wrun32.3lc")
                Writelog("Controllo licenza: " & t_cobol_licpath)
                If File.Exists(t_cobol_licpath) Then t_cobol_runcmd = t_cobol_runcmdl


                t_cobol_licpath = t_cobol_runcmdr.Replace("wrun32.exe", "wrun32.alc")

                Writelog("Controllo licenza: " & t_cobol_licpath)
                If File.Exists(t_cobol_licpath) Then t_cobol_runcmd = t_cobol_runcmdr

                t_cobol_licpath = t_cobol_runcmdr.Replace("wrun32.exe", "wrun32.3lc")
                Writelog("Controllo licenza: " & t_cobol_licpath)
                If File.Exists(t_cobol_licpath) Then t_cobol_runcmd = t_cobol_runcmdr

            End If


            Logging.Writelog("Running command: " & t_cobol_runcmd)
            Logging.Writelog("Running parms..: " & t_cobol_runparms)
            Logging.Writelog("Running wkdir..: " & t_cobol_runwdir)

            ' Neither command has a license file, so the run aborts with code 1.
            If t_cobol_runcmd.Trim.Length < 1 Then
                Terminate.AbEnd(1, "Non trovo licenze acu, il comando non è eseguibile.", "")
            End If

            ' Each value is trimmed and passed through SynResolver. The working directory also
            ' loses any double quotes because it is used as a plain path, not a command-line
            ' token.
            p_runparms = SupportFx.SynResolver(t_cobol_runparms.TrimEnd)
            p_runcmd = SupportFx.SynResolver(t_cobol_runcmd.TrimEnd)
            p_runwdir = SupportFx.SynResolver(t_cobol_runwdir.TrimEnd.Replace("""", String.Empty))

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

End Module
