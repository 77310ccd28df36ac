' Patches the server program from a staged update package, and separately reports which of the
' server and desk programs still need patching. ApplyUpdates runs a fixed chain of steps.
' ServerUpdateFile_Unzip copies and extracts the package into gv_patchtmpdir and sets gv_PatchVer
' and gv_BaseUdir. The minipatch steps then work under gv_BaseUdir\mp, ArkivePatching_Apply
' processes each zip under gv_BaseUdir\ARKIVE, and ServerVersion_Update finally writes gv_PatchVer
' into the server version file. The archive steps pass data through module-level globals:
' ArkivePatch_Setup and ArkivePatch_PostActions consume gSetupLineCmd, gSetupLineParms,
' gSetupLineMode and gPostActions after each pack is installed. Each method logs between PushLog
' and PopLog and hands unexpected exceptions to Terminate.AbEnd.
Imports System.IO

Module GiServerStandardPatching
    ''' <summary>
    ''' ApplyUpdates
    ''' </summary>
    Public Function ApplyUpdates() As Boolean
        ' Runs the steps in a fixed order and stops at the first one that returns False, logging
        ' False and returning it. Because later steps read globals set by earlier ones, reordering
        ' them would make the minipatch and archive steps look in an unset gv_BaseUdir.
        Try
            Logging.PushLog()
            Logging.Writelog("ApplyUpdates")

            ' Must come first: it extracts the package and sets gv_BaseUdir and gv_PatchVer, which
            ' every step below reads.
            If Not ServerUpdateFile_Unzip() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not ServerMiniPatch_Unzip() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not ServerMiniPatch_Apply() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not ArkivePatching_Apply() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not ServerVersion_Update(gv_PatchVer) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' IfServerDeskRequiresSomePatches
    ''' </summary>
    Public Function IfServerDeskRequiresSomePatches() As String
        ' Computes one flag for the server program and one for the desk program from their version
        ' files and the version lines passed in, then encodes them as a three-character code. An
        ' argument equal to the literal string null skips the version check for that program and
        ' leaves its flag False.
        Try
            Dim l_skipServerProgram As Boolean

            Logging.PushLog()
            Logging.Writelog("IfServerRequiresSomePatches")

            Select Case arg_giserverVersionLine
                Case "null"
                    Logging.Writelog("arg_giserverVersionLine is null")
                    l_skipServerProgram = False

                Case Else
                    Logging.Writelog("arg_giserverVersionLine not null")

                    Logging.Writelog("gv_VserverFilepath: " & gv_VserverFilepath)
                    ' A server version file that does not exist is handed to Terminate.AbEnd
                    ' rather than turned into a flag value, unlike the desk branch below where a
                    ' missing file simply sets the flag.
                    Select Case File.Exists(gv_VserverFilepath)
                        Case True
                            Logging.Writelog("Found: " & gv_VserverFilepath)
                            ' This call alone decides whether the server program needs its patch.
                            l_skipServerProgram = SupportFx.IsPatchVersionXGEPatchVersionY(gv_VserverFilepath, GlobalData.arg_giserverVersionLine)

                            ' When the flag is False only the directory checks below run, and they
                            ' just write to the log: neither the GiSaggiorna check nor the
                            ' GiStorico\giserver check changes the returned code.
                            If Not l_skipServerProgram Then
                                'caso in cui gisupdate sia partito in fase
                                'di upg senza avere prima aggiornato giserver

                                'il server desk non ha ragione di stare in gistorico
                                Dim s_GiSaggiorna As String = SupportFx.Fx_ComposeAPdir() & GisTypeLib.Konstants.k__dsp & "GiSaggiorna"
                                Dim s_GiStorico As String = SupportFx.Fx_ComposeAPdir() & GisTypeLib.Konstants.k__dsp & "GiStorico"
                                s_GiStorico = Path.Combine(s_GiStorico, "giserver")

                                ' GiSaggiorna takes priority: when that folder exists, the
                                ' GiStorico\giserver package is not looked for at all.
                                Select Case Directory.Exists(s_GiSaggiorna)
                                    Case True
                                        Logging.Writelog("Assume converting.5 phase, found: " & s_GiSaggiorna)

                                    Case False
                                        Select Case Directory.Exists(s_GiStorico)
                                            Case True
                                                Logging.Writelog("Found 3.00 compatible giserver package: " & s_GiStorico)

                                            Case False
                                                Logging.Writelog("[>>>WARNING<<<] Non trovo: " & s_GiStorico)
                                        End Select
                                End Select
                            End If

                        Case False
                            Terminate.AbEnd(1, "Impossibile accedere a: " & gv_VserverFilepath, "")
                            'raramente raggiungibile
                    End Select
            End Select

            Dim l_skipDeskProgram As Boolean
            ' Same decision for the desk program, except that a missing version file does not stop
            ' the run.
            Select Case arg_GideskVersionLine
                Case "null"
                    Logging.Writelog("arg_GideskVersionLine is null")
                    l_skipDeskProgram = False

                Case Else
                    Logging.Writelog("arg_GideskVersionLine not null")
                    Logging.Writelog("gv_VgideskFilepath: " & gv_VgideskFilepath)
                    Select Case File.Exists(gv_VgideskFilepath)
                        Case True
                            Logging.Writelog("Found: " & gv_VgideskFilepath)
                            l_skipDeskProgram = SupportFx.IsPatchVersionXGEPatchVersionY(gv_VgideskFilepath, GlobalData.arg_GideskVersionLine)

                        ' A missing desk version file counts as a desk that needs its patch.
                        Case False
                            Logging.Writelog("Not Found: " & gv_VgideskFilepath)
                            l_skipDeskProgram = True

                            'caso in cui gidesk e' stato installato nativo, ovvero
                            'non e' installato con le patch, i files sono presenti
                            'ma non e' specificata la chiave VER_GIDESK nel file
                            'gideskversion.txt
                    End Select
            End Select

            ' The result packs two flags into a code: "4" + server flag + desk flag, where 1 means
            ' that program needs its patch (the l_skip* flags hold IsPatchVersionXGEPatchVersionY).
            ' Both gives "411", server only "410", desk only "401", neither "400".
            If (l_skipServerProgram And l_skipDeskProgram) Then
                ' The combined case is tested first; testing either single flag first would hide
                ' the 411 result.
                Logging.Writelog("returning: 411")
                Logging.PopLog()
                Return "411"
            ElseIf l_skipServerProgram Then
                Logging.Writelog("returning: 410")
                Logging.PopLog()
                Return "410"
            ElseIf l_skipDeskProgram Then
                ' For example, an arg_giserverVersionLine of null gives a server flag of False,
                ' and a missing desk version file gives a desk flag of True, so control reaches
                ' this branch and returns 401.
                Logging.Writelog("returning: 401")
                Logging.PopLog()
                Return "401"
            Else
                'continuiamo come se niente fosse
                Logging.Writelog("returning: 400")
                Logging.PopLog()
                Return "400"
            End If
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' ServerVersion_Update
    ''' </summary>
    Private Function ServerVersion_Update(ByVal p_patchver As String) As Boolean
        ' Overwrites the server version file with two ini-style lines: a VERSIONINFO section
        ' header and V_GISERVER set to p_patchver, so with the default version the second line is
        ' V_GISERVER=0.0.0.0. Earlier content is lost because the StreamWriter is opened without
        ' append. ArkivePatch_PostActions also calls this before a requested restart.
        Try
            Logging.PushLog()
            Logging.Writelog("ServerVersion_Update")
            Logging.Writelog("p_patchver: " & p_patchver)

            Dim t_sw As New System.IO.StreamWriter(gv_VserverFilepath)
            t_sw.WriteLine("[VERSIONINFO]")
            t_sw.WriteLine("V_GISERVER=" & p_patchver)
            t_sw.Close()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' UpdateFile_Unzip
    ''' </summary>
    Private Function ServerUpdateFile_Unzip() As Boolean
        ' Prepares the server update in several steps. It reads giserverUpd.ini from
        ' GiStorico\giserver under gv_GisRootPath, copies the zip named there into a freshly
        ' recreated gv_patchtmpdir, extracts it, and sets gv_BaseUdir to its giserver subfolder. A
        ' missing GiStorico\giserver folder returns False, while a missing ini goes to
        ' Terminate.AbEnd with the critical-error code.
        Try
            Logging.PushLog()
            Logging.Writelog("UpdateFile_Unzip()")

            Dim t_patchini As String
            t_patchini = Path.Combine(GlobalData.gv_GisRootPath, "GiStorico")
            t_patchini = Path.Combine(t_patchini, "giserver")

            Select Case Directory.Exists(t_patchini)
                Case True

                Case False
                    Logging.Writelog("Non trovo: " & t_patchini)
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
            End Select

            ' Deleting and recreating the temporary folder keeps files from an earlier run out of
            ' this package. It also lets the File.Copy below, which does not overwrite, find no
            ' existing target.
            If Directory.Exists(gv_patchtmpdir) Then
                Directory.Delete(gv_patchtmpdir, True)
            End If
            Directory.CreateDirectory(gv_patchtmpdir)

            Dim t_patchinipath As String = Path.Combine(t_patchini, "giserverUpd.ini")

            Logging.Writelog("t_patchinipath: " & t_patchinipath)
            If Not File.Exists(t_patchinipath) Then
                Terminate.AbEnd(GisTypeLib.Konstants.k__TERMINATE_CriticalError, "Impossibile accedere al file: " & t_patchinipath, "")
            End If

            Dim e_genericupdtfile As String
            Dim I_OneFile As New GisIniFile.GetPut
            ' Reads section PREGISERVER. SetupFileName names the zip relative to the
            ' GiStorico\giserver folder, defaulting to <undef>. Version becomes gv_PatchVer,
            ' defaulting to 0.0.0.0. gv_PatchVer is set here even if the copy or extraction below
            ' then fails.
            With I_OneFile
                .FileName = t_patchinipath
                .SectionName = "PREGISERVER"
                .EntryName = "SetupFileName"
                .DefaultValue = "<undef>"
                e_genericupdtfile = .GetValue()

                .EntryName = "Version"
                .DefaultValue = "0.0.0.0"
                gv_PatchVer = .GetValue()
            End With

            Logging.Writelog("unzip update file: " & e_genericupdtfile)

            Dim t_sourcepath, t_destpath As String

            t_sourcepath = Path.Combine(t_patchini, e_genericupdtfile)
            t_destpath = Path.Combine(gv_patchtmpdir, Path.GetFileName(e_genericupdtfile))

            Logging.Writelog("copia: " & t_sourcepath & " in: " & t_destpath)

            File.Copy(t_sourcepath, t_destpath)

            Logging.Writelog("unzip nella dir temporanea: " & gv_patchtmpdir)
            Logging.Writelog("unzip del file: " & t_destpath)

            ' UnZipper.UnZipDirectory takes the destination folder first and the zip second, the
            ' same argument order used by every extraction in this module.
            If Not UnZipper.UnZipDirectory(gv_patchtmpdir, t_destpath, GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' The package is expected to unpack into a top-level giserver folder; the minipatch
            ' and archive steps look for mp, ini and ARKIVE under this path.
            gv_BaseUdir = Path.Combine(gv_patchtmpdir, "giserver")

            Logging.Writelog("gv_PatchVer: " & gv_PatchVer)
            Logging.Writelog("gv_BaseUdir: " & gv_BaseUdir)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()

            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' MiniPatch_Unzip
    ''' </summary>
    Private Function ServerMiniPatch_Unzip() As Boolean
        ' Extracts the optional minipatch archive mp\files.zip under gv_BaseUdir into the mp
        ' folder itself, where ServerMiniPatch_Apply then looks for mp\WinOS. No archive is a
        ' normal case that returns True; only a failed extraction returns False.
        Try
            Logging.PushLog()
            Logging.Writelog("ServerMiniPatch_Unzip")

            'v3.10 KEY_MP changed to confuse in many conditions
            '20111010 do not exists pretending mp name, it may be FIXED, or VERD or GER showing numbers
            '20111010 the content in the direcotry define itself

            Dim r_mpdir As String = Path.Combine(gv_BaseUdir, "mp")
            Dim r_OneMpFile As String = Path.Combine(r_mpdir, "files.zip")

            If Not File.Exists(r_OneMpFile) Then
                Logging.Writelog("Nessuna minipatch da applicare, non trovo: " & r_OneMpFile)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Logging.Writelog("unzip della minipatch: " & r_OneMpFile)
            If Not UnZipper.UnZipDirectory(r_mpdir, r_OneMpFile, GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' ServerMiniPatch_Apply
    ''' </summary>
    Private Function ServerMiniPatch_Apply() As Boolean
        ' Applies the minipatch entries listed in mp\WinOS\giserverMP.ini. A missing WinOS folder
        ' or missing ini means there is nothing to apply and returns True. A FixCount of zero,
        ' which is also the default when the entry is absent, is treated as a bad patch and
        ' returns False.
        Try
            Logging.PushLog()
            Logging.Writelog("ServerMiniPatch_Apply")

            Dim mp_WinOS As String = Path.Combine(gv_BaseUdir, "mp")
            mp_WinOS = Path.Combine(mp_WinOS, "WinOS")

            If Not Directory.Exists(mp_WinOS) Then
                Logging.Writelog("Nessuna MiniPatch WinOS da applicare, no trovo: " & mp_WinOS)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Dim mp_WinOS_dir As String = mp_WinOS
            Dim OneMpIniFile As String = Path.Combine(mp_WinOS_dir, "giserverMP.ini")

            Dim fixcount As Integer = 0

            Dim sourcetype As String
            Dim sourcepath As String
            Dim destpath As String
            ' These starting values are overwritten by each entry's read below; each entry falls
            ' back to True for IfExistDelete and False for IfExistSkip.
            Dim IfExistDelSelf As String = Boolean.TrueString
            Dim IfExistSkipSelf As String = Boolean.FalseString
            Dim targetOS As String

            If Not File.Exists(OneMpIniFile) Then
                Logging.Writelog("Nessuna MiniPatch WinOS da applicare, no trovo: " & OneMpIniFile)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            With New GisIniFile.GetPut
                .FileName = OneMpIniFile
                .SectionName = "GLOBALINFO"
                .EntryName = "FixCount"
                .DefaultValue = "0"
                ' A FixCount that is not a number makes Convert.ToInt32 throw, which lands in the
                ' Catch and Terminate.AbEnd.
                fixcount = Convert.ToInt32(.GetValue())
                If fixcount = 0 Then
                    Logging.Writelog("Bad patch, fixcount is zero")
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If
                Logging.Writelog("fixcount is: " & fixcount.ToString())

                ' Entries are read from sections MPENTRY_01 up to MPENTRY_ followed by FixCount.
                ' The index is padded to two digits, so 1 gives MPENTRY_01, 12 gives MPENTRY_12
                ' and 100 stays MPENTRY_100. Every value is read again with its default, so
                ' nothing carries over between entries, and a missing section gets TargetOS bados
                ' and is skipped.
                For cicloffe As Integer = 1 To fixcount
                    .FileName = OneMpIniFile
                    .SectionName = "MPENTRY_" & cicloffe.ToString().PadLeft(2, "0"c)
                    .EntryName = "SourceType"
                    .DefaultValue = "badsourcetype"
                    sourcetype = .GetValue()
                    .EntryName = "SourceName"
                    .DefaultValue = "badsourcename"
                    sourcepath = .GetValue()
                    .EntryName = "DestPath"
                    .DefaultValue = "baddestpath"
                    ' DestPath, IfExistDelete and IfExistSkip pass through SupportFx.SynResolver
                    ' before use, while SourceName and TargetOS are used as read.
                    destpath = SupportFx.SynResolver(.GetValue())
                    .EntryName = "IfExistDelete"
                    .DefaultValue = Boolean.TrueString
                    IfExistDelSelf = SupportFx.SynResolver(.GetValue())
                    .EntryName = "IfExistSkip"
                    .DefaultValue = Boolean.FalseString
                    IfExistSkipSelf = SupportFx.SynResolver(.GetValue())

                    .EntryName = "TargetOS"
                    .DefaultValue = "bados"
                    targetOS = .GetValue()

                    Logging.Writelog("t_targetos: " & targetOS)
                    Logging.Writelog("gv_GSYS.GetGistallerSysData.IsWinOSx64: " & gv_GSYS.GetGistallerSysData.IsWinOSx64.ToString())

                    Dim t_targetOK As Boolean = False
                    ' WinOS and ANY match any system. WinOSx32 matches only where IsWinOSx64 is
                    ' False, and WinOSx64 only where it is True. Any other value, including the
                    ' default bados, skips the entry without an error.
                    Select Case targetOS
                        Case "WinOS", "ANY"
                            t_targetOK = True
                        Case "WinOSx32"
                            If gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                                t_targetOK = False
                            Else
                                t_targetOK = True
                            End If

                        Case "WinOSx64"
                            If gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                                t_targetOK = True
                            Else
                                t_targetOK = False
                            End If

                        Case Else
                            t_targetOK = False
                    End Select

                    Logging.Writelog("t_targetOK: " & t_targetOK.ToString())

                    If t_targetOK Then
                        Dim t_realsourcepath As String
                        ' SourceName is relative to mp\WinOS, while the resolved DestPath is used
                        ' as given and names the final location.
                        t_realsourcepath = Path.Combine(mp_WinOS_dir, sourcepath)

                        Logging.Writelog("Copia minipatch")
                        Logging.Writelog("t_sourcetype...: " & sourcetype)
                        Logging.Writelog("t_sourcepath...: " & t_realsourcepath)
                        Logging.Writelog("t_destpath.....: " & destpath)
                        Logging.Writelog("t_ifexistdelete: " & IfExistDelSelf.ToString())

                        ' For FILE, the file is copied with overwrite unless the destination
                        ' exists and IfExistSkip is the string True, in which case the existing
                        ' file is kept. Afterwards, if the IfExistDelete value names an existing
                        ' directory, that directory is deleted with its contents, whether or not
                        ' the copy happened.
                        If sourcetype = "FILE" Then
                            Logging.Writelog("IsFile, dest: " & destpath)
                            Logging.Writelog("IsFile, SKIP?: " & IfExistSkipSelf)

                            If File.Exists(destpath) And IfExistSkipSelf = Boolean.TrueString Then
                                Logging.Writelog("YES, SKIPthisfile")
                            Else
                                Logging.Writelog("NO, COPYthisfile")
                                File.Copy(t_realsourcepath, destpath, True)
                            End If

                            If Directory.Exists(IfExistDelSelf) Then
                                Logging.Writelog("t_ifexistdelete is directoryname, delete: " & IfExistDelSelf)
                                Directory.Delete(IfExistDelSelf, True)
                            End If
                        End If

                        ' For DIR, an existing destination with IfExistSkip True is skipped, and
                        ' this wins even if IfExistDelete is also True. Otherwise an existing
                        ' destination is deleted first only when IfExistDelete is True, then the
                        ' source folder is copied. A False from CFX_CopyDir stops the apply with
                        ' False, and entries already applied stay in place.
                        If sourcetype = "DIR" Then
                            'dest = dir
                            'a parte la dir base tutto il resto e' creato
                            'se esiste gia la dir base (pre-esiste) possiamo saltarla
                            'o cancellarla come sopra (anche entrambi insieme)

                            Logging.Writelog("IsDir, t_realdestpath: " & destpath)

                            Logging.Writelog("IsDir, SKIP?: " & IfExistSkipSelf)

                            If Directory.Exists(destpath) And IfExistSkipSelf = Boolean.TrueString Then
                                Logging.Writelog("YES, SKIPthisdirectory")
                            Else
                                Logging.Writelog("NO, proceed to copy using rules")

                                Logging.Writelog("IsDir, checkifexist: " & destpath)
                                If Directory.Exists(destpath) Then
                                    Logging.Writelog("t_ifexistdelete: " & IfExistDelSelf)

                                    If IfExistDelSelf = Boolean.TrueString Then
                                        Logging.Writelog("PredeleteDir is True: " & destpath)
                                        Directory.Delete(destpath, True)
                                    End If
                                End If

                                'se non esiste viene creata
                                Logging.Writelog("copytoParentDir: " & destpath)
                                If Not GisHelperFx.CommonFX.CFX_CopyDir(t_realsourcepath, destpath) Then
                                    Logging.Writelog(Boolean.FalseString)
                                    Logging.PopLog()
                                    Return False
                                End If
                            End If
                        End If

                        'check autosetup, ha un nome convenzionale setup.cmd
                        Dim t_autorunpath_src As String = Path.Combine(t_realsourcepath, "SETUP.cmd")
                        ' SETUP.cmd is looked for in the source, but the script that runs is the
                        ' copy at the destination, so the copy above has to happen first. A
                        ' sourcetype other than FILE or DIR copies nothing, yet still reaches this
                        ' check. A failed run returns False and leaves the remaining entries
                        ' unprocessed.
                        Dim t_autorunpath_tgt As String = Path.Combine(destpath, "SETUP.cmd")

                        Logging.Writelog("Check for source autosetup: " & t_autorunpath_src)
                        If File.Exists(t_autorunpath_src) Then
                            If Not ServerMiniPatch_ARUN(t_autorunpath_tgt) Then
                                Logging.Writelog(Boolean.FalseString)
                                Logging.PopLog()
                                Return False
                            End If
                        End If

                    End If
                Next

            End With

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' ServerMiniPatch_ARUN
    ''' </summary>
    Private Function ServerMiniPatch_ARUN(ByVal p_autorunpath As String) As Boolean
        ' Runs a minipatch SETUP.cmd through the shell, with its own folder as working directory,
        ' and waits for it. ACURUNCMD comes from LocalCmd.GetAcurunpath, and a False from that
        ' call returns False before anything is started.
        Try
            Logging.PushLog()
            Logging.Writelog("ServerMiniPatch_ARUN")

            Dim t_acurunparms As String = String.Empty
            Dim t_acuruncmd As String = String.Empty
            Dim t_acurunwdir As String = String.Empty

            If Not LocalCmd.GetAcurunpath("null", ",", "null", t_acurunparms, t_acuruncmd, t_acurunwdir) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("p_autorunpath:" & p_autorunpath)

            Dim t_proc As New Process
            With t_proc.StartInfo
                .Arguments = String.Empty
                .CreateNoWindow = True
                .ErrorDialog = False
                .FileName = p_autorunpath
                .WindowStyle = ProcessWindowStyle.Normal
                .WorkingDirectory = Path.GetDirectoryName(p_autorunpath)
                .UseShellExecute = True
            End With

            With t_proc.StartInfo
                Logging.Writelog(".Arguments........: " & .Arguments)
                Logging.Writelog(".CreateNoWindow...: " & .CreateNoWindow.ToString())
                Logging.Writelog(".ErrorDialog......: " & .ErrorDialog.ToString())
                Logging.Writelog(".FileName=........: " & .FileName)
                Logging.Writelog(".WindowStyle......: " & .WindowStyle.ToString())
                Logging.Writelog(".WorkingDirectory.: " & .WorkingDirectory)
                Logging.Writelog(".UseShellExecute..: " & .UseShellExecute.ToString())
            End With

            ' GISERVER, GISROOT, ACURUNCMD and OSPA are set on this process before Start, so the
            ' script inherits them. OSPA is 64 or 32 according to IsWinOSx64. The variables also
            ' stay set for any process started later by this program.
            Environment.SetEnvironmentVariable("GISERVER", gv_giserverdir)
            Environment.SetEnvironmentVariable("GISROOT", gv_GisRootPath)
            Environment.SetEnvironmentVariable("ACURUNCMD", t_acuruncmd)
            If gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                Environment.SetEnvironmentVariable("OSPA", "64")
            Else
                Environment.SetEnvironmentVariable("OSPA", "32")
            End If

            Logging.Writelog("starting autorun")
            t_proc.Start()

            Logging.Writelog("waiting autorun to finish ...")
            ' Polls in 5-second waits and adds 5 to max_loop each time, so the limit of 60 * 120 =
            ' 7200 amounts to two hours, or about 1440 polls. After that the script is killed and
            ' the run goes to Terminate.AbEnd.
            Dim max_loop As Integer = 0
            Do
                t_proc.WaitForExit(5 * 1000)
                If t_proc.HasExited = True Then
                    Exit Do
                End If

                max_loop = max_loop + 5
                If max_loop >= (60 * 120) Then
                    t_proc.Kill()
                    Terminate.AbEnd(1, "(timeout) Errore in esecuzione autorun", "")
                    'raramente raggiungibile
                    Exit Do
                End If
            Loop

            ' A nonzero exit code from the script goes to Terminate.AbEnd rather than returning
            ' False.
            If t_proc.ExitCode <> 0 Then
                Terminate.AbEnd(1, "(badexitcode) Errore in esecuzione autorun: " & t_proc.ExitCode.ToString(), "")
                'raramente raggiungibile
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' UnzipGiDeskMP
    ''' </summary>
    Public Function UnzipGiDeskMP() As Boolean
        ' Extracts the desk minipatch mp.zip found under GiStorico\GiDesk\mp into that same mp
        ' folder. The root is arg_LocalRootPath, unless it still holds the literal placeholder
        ' rootlocalpath, in which case gv_GisRootPath is used. Any missing folder along the path
        ' returns True with nothing extracted.
        Try
            Logging.PushLog()
            Logging.Writelog("UnzipGiDeskMP()")

            'v3.10 KEY_MP changed to confuse in many conditions
            '20111010 do not exists pretending mp name, it may be FIXED, or VERD or GER showing numbers
            '20111010 the content in the direcotry define itself

            Dim r_mpdir As String = String.Empty
            Select Case arg_LocalRootPath
                Case "rootlocalpath"
                    'in test e staging nn usiamo rootlocalpath
                    'quindi deve essere dequotato dall ambiente
                    'e segue lo stesso ramo di clientdata
                    r_mpdir = Path.Combine(gv_GisRootPath, "GiStorico")
                Case Else
                    r_mpdir = Path.Combine(arg_LocalRootPath, "GiStorico")
            End Select

            Logging.Writelog("t_stodir: " & r_mpdir)

            If Not Directory.Exists(r_mpdir) Then
                'inverto la logica
                Logging.Writelog("Non trovo la directory: " & r_mpdir)
                Logging.Writelog("assume no unzip")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            r_mpdir = Path.Combine(r_mpdir, "GiDesk")

            If Not Directory.Exists(r_mpdir) Then
                'inverto la logica
                Logging.Writelog("Non trovo la directory: " & r_mpdir)
                Logging.Writelog("assume no unzip")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            r_mpdir = Path.Combine(r_mpdir, "mp")

            If Not Directory.Exists(r_mpdir) Then
                'se nn c'e' e' gia applicato, vedi il seguito di questa routine
                Logging.Writelog("Non trovo la directory: " & r_mpdir)
                Logging.Writelog("assume no unzip")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Dim r_OneMpFile As String = Path.Combine(r_mpdir, "mp.zip")

            ' Reaching this point means the mp folder exists, so a missing zip is treated as an
            ' error and returns False, unlike the missing folders above.
            If Not File.Exists(r_OneMpFile) Then
                'inverso la logica infatti nn dovrebbe capitare, verifiche fatte prima
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & r_OneMpFile)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("unzip del file: " & r_OneMpFile)
            If Not UnZipper.UnZipDirectory(r_mpdir, r_OneMpFile, GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' ArkivePatching_Apply
    ''' </summary>
    Private Function ArkivePatching_Apply() As Boolean
        ' Processes every .zip in gv_BaseUdir\ARKIVE in the order Directory.GetFiles returns them,
        ' each paired with an ini of the same base name in gv_BaseUdir\ini. A missing ARKIVE
        ' folder, or one holding no zip files, is not an error and returns True. The first pack
        ' whose install, setup or post-action step returns False stops the loop with False, and
        ' earlier packs stay applied.
        Try
            Logging.PushLog()
            Logging.Writelog("ArkivePatching_Apply")

            Dim r_mpdir As String = Path.Combine(gv_BaseUdir, "ARKIVE")
            If Not Directory.Exists(r_mpdir) Then
                Logging.Writelog("Nessuna arkipatch da applicare, no trovo: " & r_mpdir)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            ' Only zips directly inside ARKIVE are found; subfolders are not searched.
            Dim r_onfile_zp() As String = Directory.GetFiles(r_mpdir, "*.zip")
            If r_onfile_zp.Length = 0 Then
                Logging.Writelog("Nessuna arkipatch da applicare, zero zip files in: " & r_mpdir)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Dim r_arkiveini As String = Path.Combine(gv_BaseUdir, "ini")
            'From here we enter in a loop with repetition of:
            'ReadInfo, Unzip, Install, etc.. till no other packs to install (normal)
            For ciclo As Integer = 0 To r_onfile_zp.Length - 1
                ' Each pack runs install, setup and post-actions before the next pack starts. A
                ' pack skipped for another OS returns True with no setup and no post-actions left
                ' to run.
                If Not ArkivePatch_InstallOnePack(r_arkiveini, r_onfile_zp(ciclo)) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If

                If Not ArkivePatch_Setup() Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If

                If Not ArkivePatch_PostActions() Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If
            Next

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' ArkivePatch_InstallOnePack
    ''' </summary>
    Private Function ArkivePatch_InstallOnePack(ByVal p_inidir As String, ByVal p_arkivepath As String) As Boolean
        ' Reads the pack's ini, decides from gOS whether the pack targets this system, and if so
        ' extracts the zip into gUnzipDir. The ini path is the zip's file name with .zip replaced
        ' by .ini, placed in p_inidir, so ARKIVE\pack1.zip pairs with ini\pack1.ini. A failed ini
        ' read or extraction returns False.
        Try
            Logging.PushLog()
            Logging.Writelog("ArkivePatch_InstallOnePack")
            Logging.Writelog("p_inidir: " & p_inidir)
            Logging.Writelog("p_arkivepath: " & p_arkivepath)

            Dim e_filetounzip As String = p_arkivepath

            If Not Storage.Arkive_ReadIniPack(Path.Combine(p_inidir, Path.GetFileName(p_arkivepath).Replace(".zip", ".ini"))) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' WinOSx32 packs apply only when IsWinOSx64 is False, WinOSx64 packs only when it is
            ' True, and WinOS packs everywhere; any other gOS value is skipped. Skipping works by
            ' setting gSetupLineCmd and gPostActions to the literal null. That value makes
            ' ArkivePatch_Setup return at its first check and ArkivePatch_PostActions match its
            ' null case.
            Select Case gOS
                Case "WinOSx32"
                    If gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                        'la patch non e' per questo ambiente
                        Logging.Writelog("NOT for WinOSx64, TARGET gOS is: " & gOS)
                        gSetupLineCmd = "null"
                        gPostActions = "null"
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If
                Case "WinOSx64"
                    If Not gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                        'la patch non e' per questo ambiente
                        Logging.Writelog("NOT for WinOSx32, TARGET gOS is: " & gOS)
                        gSetupLineCmd = "null"
                        gPostActions = "null"
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If
                Case Else
                    If gOS <> "WinOS" Then
                        'la patch non e' per questo ambiente
                        'nota: le arkipatch WinOSx64 e x32 non sono mai ANY = x ambedue
                        'Solo quelle espresse come WinOS in giserverinstall.txt mp-section can be of ANY-of-3
                        Logging.Writelog("NOT for WinOS, TARGET gOS is: " & gOS)
                        gSetupLineCmd = "null"
                        gPostActions = "null"
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If
            End Select

            Dim l_unzipdir As String = gUnzipDir

            Logging.Writelog("unzip arkipatch: " & e_filetounzip)
            Logging.Writelog("destination dir: " & l_unzipdir)

            If Not UnZipper.UnZipDirectory(l_unzipdir, e_filetounzip, GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' ArkivePatch_PostActions
    ''' </summary>
    Private Function ArkivePatch_PostActions() As Boolean
        ' Runs the comma-separated post-actions in gPostActions, each written as name:S or name:N.
        ' For example, OSrebootAndContinue:N,GISTrestart:S skips the first entry, then writes the
        ' server version file, signals 777 and calls Terminate.AbEnd with code 0. With S, the
        ' version file is written before the end call, so it already records the package version.
        ' Unknown names, or a choice other than S or N, go to Terminate.AbEnd with code 1.
        Try
            Logging.PushLog()
            '20130523, simil gisupdate 3.04
            Logging.Writelog("ArkivePatch_PostActions")

            ' The literal null splits into a single entry that matches the null case and does
            ' nothing. Names are matched exactly, so a space after a comma makes an entry unknown.
            ' An entry without a colon leaves oneaction with one element, so reading oneaction(1)
            ' throws and ends in the Catch.
            Dim listactions() As String = gPostActions.Split(","c)
            Dim oneaction() As String

            For cicloactions As Integer = 0 To listactions.Length - 1
                oneaction = listactions(cicloactions).Split(":"c)

                Logging.Writelog("Try postaction: " & oneaction(0))

                Select Case oneaction(0)
                    Case "null"
                        'do nothing

                    Case "OSrebootAndContinue"
                        'su winos accade per il 2k8 che lo script lanciato dallo NSB resta bloccato con tutto il setup
                        'pertanto faccio che logga l'esecuzione di rientro dopo il reboot in 888 d'ora in poi
                        '20150729
                        Select Case oneaction(1)
                            Case "S"
                                If Not ServerVersion_Update(gv_PatchVer) Then
                                    Logging.Writelog(Boolean.FalseString)
                                    Logging.PopLog()
                                    Return False
                                End If

                                ' 888 is the code for the reboot request, as opposed to 777 for
                                ' the installer restart below; in both cases the version file has
                                ' just been updated.
                                Terminate.SignalReturnBack("888")
                                Terminate.AbEnd(0, "gisupdate: Action completata, il server applicativo deve essere riavviato.", "")

                            Case "N"
                                'non va fatto il reboot, se occorre lo fara l'utente in maniera autonoma
                                Continue For
                            Case Else
                                Terminate.AbEnd(1, "PostAction errata (S/N): " & gPostActions, "")
                        End Select

                    Case "GISTrestart"
                        Select Case oneaction(1)
                            Case "S"
                                If Not ServerVersion_Update(gv_PatchVer) Then
                                    Logging.Writelog(Boolean.FalseString)
                                    Logging.PopLog()
                                    Return False
                                End If

                                Terminate.SignalReturnBack("777")
                                Terminate.AbEnd(0, "gisupdate: Action completata, l'installatore deve essere riavviato.", "")

                            Case "N"
                                'non va fatto il riavvio, se occorre lo fara l'utente in maniera autonoma
                                Continue For
                            Case Else
                                Terminate.AbEnd(1, "Selezione PostAction errata (S/N): " & gPostActions, "")
                        End Select

                    Case Else
                        Terminate.AbEnd(1, "Bad / Invalid PostAction, nome action: " & gPostActions, "")
                End Select
            Next cicloactions

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' ArkivePatch_Setup
    ''' </summary>
    Public Function ArkivePatch_Setup() As Boolean
        ' Starts gSetupLineCmd from the current pack, with gSetupLineParms as arguments and
        ' gv_GISTEMP, stripped of double quotes, as working directory. A command of null means
        ' nothing to run and returns True, and parameters of null become an empty argument string.
        Try
            Logging.PushLog()
            Logging.Writelog("ArkivePatch_Setup")

            Logging.Writelog("gSetupLineCmd..:" & gSetupLineCmd)
            Logging.Writelog("gSetupLineParms:" & gSetupLineParms)
            Logging.Writelog("gSetupLineMode.:" & gSetupLineMode)

            If gSetupLineCmd = "null" Then
                'non ci dovremmo arrivare in teoria salvo errore strutturale
                Logging.Writelog("nothing to setup")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            If gSetupLineParms = "null" Then
                gSetupLineParms = String.Empty
            End If


            ' The mode is a lowercased list of tokens tested by substring search, defaulting to
            ' %wait,%newwin,%shell. %newwin clears CreateNoWindow, %errdlg sets ErrorDialog,
            ' %shell sets UseShellExecute, and %wait makes the method wait. For example, a mode of
            ' %shell alone sets CreateNoWindow and UseShellExecute to True and returns True right
            ' after Start, without looking at the exit code.
            gSetupLineMode = gSetupLineMode.ToLower()
            If gSetupLineMode = "null" Then
                gSetupLineMode = "%wait,%newwin,%shell"
            End If

            Dim t_proc As New Process
            With t_proc.StartInfo
                .Arguments = gSetupLineParms
                .CreateNoWindow = (gSetupLineMode.IndexOf("%newwin") < 0)
                .ErrorDialog = (gSetupLineMode.IndexOf("%errdlg") >= 0)
                .FileName = gSetupLineCmd
                .WindowStyle = ProcessWindowStyle.Normal
                .WorkingDirectory = gv_GISTEMP.Replace("""", String.Empty)
                .UseShellExecute = (gSetupLineMode.IndexOf("%shell") >= 0)
            End With

            With t_proc.StartInfo
                Logging.Writelog(".Arguments........: " & .Arguments)
                Logging.Writelog(".CreateNoWindow...: " & .CreateNoWindow.ToString())
                Logging.Writelog(".ErrorDialog......: " & .ErrorDialog.ToString())
                Logging.Writelog(".FileName=........: " & .FileName)
                Logging.Writelog(".WindowStyle......: " & .WindowStyle.ToString())
                Logging.Writelog(".WorkingDirectory.: " & .WorkingDirectory)
                Logging.Writelog(".UseShellExecute..: " & .UseShellExecute.ToString())
            End With

            Logging.Writelog("starting setup")
            t_proc.Start()

            If gSetupLineMode.IndexOf("%wait") < 0 Then
                Logging.Writelog("no waiting, return true")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Logging.Writelog("waiting setup to finish ...")
            ' Uses the same two-hour limit as the minipatch autorun: 5-second waits until max_loop
            ' reaches 7200, then the process is killed and the run goes to Terminate.AbEnd. A
            ' nonzero exit code also goes to Terminate.AbEnd rather than returning False.
            Dim max_loop As Integer = 0
            Do
                t_proc.WaitForExit(5 * 1000)
                If t_proc.HasExited = True Then
                    Exit Do
                End If

                max_loop = max_loop + 5
                If max_loop >= (60 * 120) Then
                    t_proc.Kill()
                    Terminate.AbEnd(1, "(timeout) Errore in esecuzione setup", "")
                    Exit Do
                End If
            Loop

            If t_proc.ExitCode <> 0 Then
                Terminate.AbEnd(1, "(badexitcode) Errore in esecuzione setup: " & t_proc.ExitCode.ToString(), "")
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

End Module
