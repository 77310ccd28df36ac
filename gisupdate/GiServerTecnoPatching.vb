' Applies a server update bundle and reports which kinds of patch a server still needs, with all
' methods sharing state through globals. ApplyUpdates runs a fixed chain. It extracts the update
' zip to a temporary folder and sets gv_BaseUdir and gv_PatchVer, then extracts and applies the
' mini-patch entries under gv_BaseUdir\mp. Next it installs each archive pack under
' gv_BaseUdir\ARKIVE with that pack's setup program and post-actions, and finally it rewrites the
' server version file. Each step returns False to stop the chain, while exceptions and fatal
' conditions go to Terminate.AbEnd. IfServerDeskRequiresSomePatches and UnzipGiDeskMP are further
' public entry points; the first reads the same version file that the chain's last step rewrites.
' Outside the Catch blocks, each return is preceded by a PopLog that matches the method's opening
' PushLog.
Imports System.Security
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Environment

Imports GisTypeLib.Konstants
Imports GisHelperFx.Terminate
Imports GisHelperFx.Logging
Imports GisHelperFx.UnZipper
Imports GisHelperFx.FS_Access
Imports GisIniFile
Imports GisHelperFx


Module GiServerTecnoPatching

    ''' <summary>
    ''' Order matters: the first step sets gv_BaseUdir and gv_PatchVer, and every later step reads
    ''' one of them. The version file is rewritten only after all patch steps have returned True, so
    ''' a run that fails keeps the old version, unless a post-action has already rewritten it.
    ''' </summary>
    Public Function ApplyUpdates() As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("ApplyUpdates")

            ' Whichever step returns False first logs False and ends the chain here, and the steps
            ' after it are not run.
            If  Not ServerUpdateFile_Unzip() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' This step and the next look under gv_BaseUdir, so they depend on the folder that the
            ' step above extracted.
            If  Not ServerMiniPatch_Unzip() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If  Not ServerMiniPatch_Apply() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If  Not ArkivePatching_Apply() Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' gv_PatchVer is the Version entry that ServerUpdateFile_Unzip read from
            ' giserverUpd.ini.
            If  Not ServerVersion_Update(gv_PatchVer) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True


        Catch err As Exception
            ' Exceptions from any step, including file errors raised by the copy and unzip calls,
            ' are passed to Terminate.AbEnd with code 1.
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function


    '***************************************************************
    ' Sco: Dobbiamo verificare che vserver.cfg sia uguale o inferiore
    '      al livello indicato;
    '      se cosi è, allora, vuol dire che il server tecno è conforme
    '      se invece lo trovo superiore significa che ho già fatto
    '      l'update al server tecno e quindi non devo rifarlo
    ' Rit:
    '***************************************************************
    Public Function IfServerDeskRequiresSomePatches() As String
        Dim TestMiniPatch As Boolean
        Dim TestArkiPatch As Boolean
        ' TestFinale is never reassigned, so it stays True and serves as the case label for the
        ' file-found branch in both Select Case statements below.
        Dim TestFinale As Boolean = TRUE
        Try

            Logging.PushLog()
            Logging.Writelog("IfServerRequiresSomePatches")

            ' Both version lines arrive as arguments, and the literal string "null" marks one that
            ' was not supplied. In that case the matching flag stays False, so that side counts as
            ' needing no patch.
            Dim t_giserverVersionLine as string = arg_giserverVersionLine 'ex 002.008.001.000 X=ARG
            If t_giserverVersionLine = "null" Then
                Logging.Writelog("arg_giserverVersionLine is null")
                ' mi affido alla gestione determinata su Gideskversion, ammesso esso sia stato fornito
                TestMiniPatch = FALSE
            Else
                Logging.Writelog("arg_giserverVersionLine not null")
                Logging.Writelog("gv_VserverFilepath: " & gv_VserverFilepath)

                ' A missing server version file goes to AbEnd. A missing GiDesk version file
                ' further down only forces the archive flag on.
                Select Case File.Exists(gv_VserverFilepath)
                Case False
                    Terminate.AbEnd(1, "Impossibile accedere a: " & gv_VserverFilepath, "")

                Case TestFinale
                    Logging.Writelog("Found: " & gv_VserverFilepath)


                    ' The result is computed from the version file and the supplied line, and it
                    ' becomes the middle digit of the return code.
                    TestMiniPatch = IsPatchVersionXGEPatchVersionY(gv_VserverFilepath, arg_giserverVersionLine)
                    ' This branch only writes log lines and never changes TestMiniPatch. The
                    ' development folder check and the GiStorico\giserver_TECNO check therefore
                    ' affect diagnostics, not the returned code.
                    If Not TestMiniPatch Then
                        ' va bene se c'è la dir di svuluppo (la tengo solo se esiste, al max qualche warning)
                        Dim t_devpath As String = SupportFx.Fx_ComposeAPdir() & k__dsp & "GiSaggiorna"
                        Dim t_checkfilepath As String = SupportFx.Fx_ComposeAPdir() & k__dsp & "GiStorico"
                        t_checkfilepath = Path.Combine(t_checkfilepath, "giserver_TECNO")

                        Select Case Directory.Exists(t_devpath)
                        Case TRUE
                            Logging.Writelog("Assume converting.5 phase, found: " & t_devpath)

                        Case Else
                            If  Not Directory.Exists(t_checkfilepath) Then
                                Logging.Writelog("[>>>WARNING<<<] Non trovo: " & t_checkfilepath)
                            End If
                        End Select
                    End If
                End Select
            End If

            Dim t_GideskVersionLine As String = arg_GideskVersionLine 'ex 002.008.001.000 X=ARG
            If  t_GideskVersionLine = "null" Then
                Logging.Writelog("arg_GideskVersionLine is null")
                TestArkiPatch = FALSE	' assumo la versione sia aggiornata (maggiore di quella corrente)
            Else
                Logging.Writelog("arg_GideskVersionLine not null")
                Logging.Writelog("gv_VgideskFilepath: " & gv_VgideskFilepath)
                ' When the GiDesk version file is missing, TestArkiPatch is set to True, so the
                ' last digit of the code becomes 1 without any version comparison.
                Select Case File.Exists(gv_VgideskFilepath)
                Case FALSE
                    Logging.Writelog("Not Found: " & gv_VgideskFilepath)
                    TestArkiPatch = TRUE

                Case TestFinale
                    Logging.Writelog("Found: " & gv_VgideskFilepath)

                    TestArkiPatch = IsPatchVersionXGEPatchVersionY(gv_VgideskFilepath, arg_GideskVersionLine)
                End Select
            End If

            ' The code is 4 followed by one digit per flag, mini-patch first and archive second.
            ' For example, TestMiniPatch False with TestArkiPatch True gives 401, and two "null"
            ' arguments give 400.
            If  TestMiniPatch And TestArkiPatch Then
                Logging.Writelog("returning: 411")
                Logging.PopLog()
                Return "411"
            ElseIf TestMiniPatch Then
                Logging.Writelog("returning: 410")
                Logging.PopLog()
                Return "410"
            ElseIf TestArkiPatch Then
                Logging.Writelog("returning: 401")
                Logging.PopLog()
                Return "401"
            Else
                Logging.Writelog("returning: 400")
                Logging.PopLog()
                Return "400"
            End If

        Catch err As Exception
            ' Nothing is returned only if AbEnd comes back, and PopLog is not called on this path.
            Terminate.AbEnd(1, err.Message, "")
            Return Nothing
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ServerVersion_Update(p_patchver As String) As Boolean
        Dim t_Vstreamwr As StreamWriter
        Try
            Logging.PushLog()
            Logging.Writelog("ServerVersion_Update")

            Logging.Writelog("p_patchver: " & p_patchver)
            ' A StreamWriter opened on a path creates or overwrites the file. The version file
            ' therefore ends up holding only the two lines written here: section [VERSIONINFO] and
            ' V_GISERVER set to the patch version, for example V_GISERVER=002.008.001.000.
            t_Vstreamwr = New StreamWriter(gv_VserverFilepath)
            t_Vstreamwr.WriteLine ("[VERSIONINFO]")
            t_Vstreamwr.WriteLine ("V_GISERVER=" & p_patchver)
            ' Close flushes the buffered text to disk before True is reported to the caller.
            t_Vstreamwr.Close

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ServerUpdateFile_Unzip() As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("UpdateFile_Unzip()")

            Dim t_sigla As String = arg_sigla
            ' The update bundle is read from GiStorico\giserver_TECNO under gv_GisRootPath. If
            ' that folder is missing, the chain stops with False before anything on disk is
            ' touched.
            Dim t_srcdir as string = Path.Combine(gv_GisRootPath, "GiStorico")
            t_srcdir = Path.Combine(t_srcdir, "giserver_TECNO")

            Select Case Directory.Exists(t_srcdir)
            Case FALSE
                Logging.Writelog("Non trovo: " & t_srcdir)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE

            Case Else
                ' The temporary folder is emptied by deleting and recreating it. Files from an
                ' earlier run therefore cannot mix with this extraction, and the File.Copy further
                ' down, which does not overwrite, cannot collide with an old copy.
                If  Directory.Exists(gv_patchtmpdir) Then
                    Directory.Delete(gv_patchtmpdir, TRUE)
                End If
                Directory.CreateDirectory(gv_patchtmpdir)

            End Select


            ' tutto è già su due linee COINCIDENTI nella patch giserverUPD.ini


            Dim t_patchinipath as string = Path.Combine(t_srcdir, "giserverUpd.ini")

            Logging.Writelog("t_patchinipath: " & t_patchinipath)
            If File.Exists(t_patchinipath) = FALSE Then
                ' A missing giserverUpd.ini is handled differently from a missing source folder:
                ' it goes to AbEnd with the critical-error constant instead of returning False.
                Terminate.AbEnd(k__TERMINATE_CriticalError, "Impossibile accedere al file: " & t_patchinipath, "")
            End If

            Dim t_ffile as string
            Dim t_prodInitialize as New GisIniFile.GetPut
            With  t_prodInitialize
                .FileName = t_patchinipath
                .SectionName = "PREGISERVER"	' su una stessa linea coincidente con VSERVER
                .EntryName = "SetupFileName"
                .DefaultValue = "<undef>"
                t_ffile = .GetValue
                .EntryName = "Version"
                .DefaultValue = "0.0.0.0"
                gv_PatchVer = .GetValue
            End With

            Dim t_zipfilecompletepath as string
            Dim t_ztmp_copied as string

            Logging.Writelog("unzip update file: " & t_ffile)
            t_zipfilecompletepath = Path.Combine(t_srcdir, t_ffile)

            ' scodellamento!
            t_ztmp_copied = Path.Combine(gv_patchtmpdir, Path.GetFileName(t_ffile)) ' esempio: c:\gistemp\zdatabase0x2228x001x000.zip
            ' Only the file-name part of SetupFileName names the copy, so a subfolder in the entry
            ' is read from the source tree while the copy lands directly in the temporary folder.
            ' With the "<undef>" default the path names no usable file, and the exception that
            ' follows reaches the Catch.
            Logging.Writelog("copia: " & t_zipfilecompletepath & " in: " & t_ztmp_copied)
            File.Copy(t_zipfilecompletepath, t_ztmp_copied )

            Logging.Writelog("unzip nella dir temporanea: " & gv_patchtmpdir)
            Logging.Writelog("unzip del file: " & t_ztmp_copied )
            ' The copied zip is extracted inside the temporary folder that holds it, and a False
            ' from UnZipper stops the chain.
            If Not UnZipper.UnZipDirectory(gv_patchtmpdir, t_ztmp_copied , GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            End If

            ' gv_BaseUdir is shared state: the mini-patch and archive steps look for mp, mp\WinOS,
            ' ARKIVE and ini under it. If the zip has no top folder named giserver_TECNO, those
            ' steps find nothing there and report True.
            gv_BaseUdir = Path.Combine(gv_patchtmpdir, "giserver_TECNO")    ' esempio: c:\gistemp\database

            Logging.Writelog("gv_PatchVer: " & gv_PatchVer)
            Logging.Writelog("gv_BaseUdir: " & gv_BaseUdir)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ServerMiniPatch_Unzip() As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("ServerMiniPatch_Unzip")

            ' files.zip is optional. When present, it is extracted into the mp folder itself,
            ' which is where ServerMiniPatch_Apply then looks for the WinOS subfolder.
            Dim t_srcdir as string = Path.Combine(gv_BaseUdir, "mp")
            Dim t_zippedPatch as string = Path.Combine(t_srcdir, "files.zip")

            If File.Exists(t_zippedPatch) = FALSE Then
                Logging.Writelog("Nessuna minipatch da applicare, non trovo: " & t_zippedPatch)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            Logging.Writelog("unzip della minipatch: " & t_zippedPatch)
            If Not UnZipper.UnZipDirectory(t_srcdir, t_zippedPatch, GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE
        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function
    '***************************************************************
    ' Sco:
    '   VER 3.45 caso semplice, applicazione di un file singolo
    '   da copiare sull'albero file; dal momento in cui vererà
    '   copiato il file o alcuni file, potranno essere cambiate
    '   alcune logiche tra cui, ovviamente, il nome dei files
    '   da prendere che saranno disletti
    ' Art:
    '***************************************************************
    Private Function ServerMiniPatch_Apply() As Boolean

        Dim t_targetOK As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("ServerMiniPatch_Apply")

            ' Mini-patches are driven by giserverMP.ini inside gv_BaseUdir\mp\WinOS. A missing
            ' folder or a missing ini means there is nothing to apply, and the method returns
            ' True.
            Dim t_srcdir as string = Path.Combine(gv_BaseUdir, "mp")
            t_srcdir = Path.Combine(t_srcdir, "WinOS")
            If Directory.Exists(t_srcdir) = false Then
                Logging.Writelog("Nessuna MiniPatch WinOS da applicare, no trovo: " & t_srcdir)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            Dim t_miniPatchSrcDir As String = t_srcdir
            Dim t_patchinipath As String = Path.Combine(t_miniPatchSrcDir, "giserverMP.ini")
            Dim t_fixcount as int32 = 0

            Dim t_sourcetype as string
            Dim t_sourcename as string
            Dim t_sourcepath as string
            Dim t_destpath   as string
            Dim t_ifexistdelete as string = Boolean.TrueString
            Dim t_ifexistskip   as string = Boolean.FalseString
            Dim t_targetos   as string

            If File.Exists(t_patchinipath) = FALSE Then
                Logging.Writelog("Nessuna MiniPatch WinOS da applicare, no trovo: " & t_patchinipath)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            ' One reader object serves every section, so FileName, SectionName, EntryName and
            ' DefaultValue are set again before each GetValue.
            Dim t_prodInitialize as New GisIniFile.GetPut

            With  t_prodInitialize
                .FileName = t_patchinipath
                .SectionName = "GLOBALINFO"	' su una stessa linea coincidente con giserverUpdate
                .EntryName = "FixCount"
                .DefaultValue = "0"
                ' A non-numeric FixCount makes Convert.ToInt32 throw, which ends in the Catch. A
                ' value of zero, including a missing entry that falls back to the default, is
                ' rejected below as a bad patch.
                t_fixcount =  convert.toint32(.GetValue)
            End With

            If t_fixcount = 0 Then
                Logging.Writelog("Bad patch, fixcount is zero")
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            Else
                Logging.Writelog("fixcount is: " & t_fixcount.ToString)
            End If

            Dim t_ix As Int32
            ' Entries are numbered from 1 to FixCount, in sections named MPENTRY_ followed by the
            ' index padded to two digits. So 1 gives MPENTRY_01, 12 gives MPENTRY_12, and 100
            ' gives MPENTRY_100, because PadLeft never truncates. A missing section reads every
            ' default, and its TargetOS of bados then skips it.
            For t_ix = 1 to t_fixcount
                With  t_prodInitialize
                    .FileName = t_patchinipath
                    .SectionName = "MPENTRY_" & t_ix.ToString.PadLeft(2, "0"c)
                    .EntryName = "SourceType"
                    .DefaultValue = "badsourcetype"
                    t_sourcetype = .GetValue
                    .EntryName = "SourceName"
                    .DefaultValue = "badsourcename"
                    t_sourcename = .GetValue
                    .EntryName = "DestPath"
                    .DefaultValue = "baddestpath"
                    ' DestPath, IfExistDelete and IfExistSkip pass through SynResolver, while
                    ' SourceType, SourceName and TargetOS are used exactly as read.
                    t_destpath = SynResolver(.GetValue)
                    .EntryName = "IfExistDelete"
                    .DefaultValue = "True"
                    t_ifexistdelete = SynResolver(.GetValue)
                    .EntryName = "IfExistSkip"
                    .DefaultValue = "False"
                    t_ifexistskip = SynResolver(.GetValue)
                    .EntryName = "TargetOS"
                    .DefaultValue = "bados"
                    t_targetos = .GetValue
                    Logging.Writelog("t_targetos: " & t_targetos)
                End With

                Logging.Writelog("gv_GSYS.GetGistallerSysData.IsWinOSx64: " & gv_GSYS.GetGistallerSysData.IsWinOSx64.ToString)

                t_targetOK = false
                ' WinOS and ANY accept any machine, WinOSx32 accepts only a system that is not
                ' 64-bit, and WinOSx64 accepts only a 64-bit one. Every other value, including the
                ' default bados, skips the entry.
                Select Case t_targetos
                Case "WinOS", "ANY"
                    t_targetOK = true

                Case "WinOSx32"
                    If gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                        t_targetOK = false
                    Else
                        t_targetOK = true
                    End If

                Case "WinOSx64"
                    if gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                        t_targetOK = true
                    Else
                        t_targetOK = false
                    End If

                Case Else
                    t_targetOK = false
                End Select

                Logging.Writelog("t_targetOK: " & t_targetOK.ToString)

                If t_targetOK = true Then
                    ' SourceName is resolved relative to the WinOS folder that holds
                    ' giserverMP.ini.
                    t_sourcepath = Path.Combine(t_miniPatchSrcDir, t_sourcename)

                    ' GRANDE IDEA:
                    ' LE PATCH NON DEVONO SOSTITUIRE I FILE CON STESSO
                    ' NOME PROPRIO PERCHè CONTENGONO FINDAMENTILAMENTE
                    ' DEI FIX, QUINDI QUANDAO SUL FILTERPATH C'è DEL CONTENUTO
                    ' QUESTO INIZIALMENTE VA ELIMINATO PERCHè RIMARRà
                    ' NELLA CONFIGURAZIONE O NEL SET DEI FILES SUL NUOVO
                    ' RELEASE; SE PER DISGRAZIA QUESTO FILE NON ESISTESSE
                    ' PIÙ SARà DIASTER, COME PREVISTO
                    Logging.Writelog("Copia minipatch")
                    Logging.Writelog("t_sourcetype...: " & t_sourcetype)
                    Logging.Writelog("t_sourcepath...: " & t_sourcepath)
                    Logging.Writelog("t_destpath.....: " & t_destpath)
                    Logging.Writelog("t_ifexistdelete: " & t_ifexistdelete.ToString)

                    ' A FILE entry is copied with overwrite, unless the destination already exists
                    ' and IfExistSkip reads exactly the string "True".
                    If t_sourcetype = "FILE" Then
                        Logging.Writelog("IsFile, dest: " & t_destpath)
                        Logging.Writelog("IsFile, SKIP?: " & t_ifexistskip)
                        If File.Exists(t_destpath) And t_ifexistskip = Boolean.TrueString Then
                            Logging.Writelog("YES, SKIPthisfile")
                        Else
                            Logging.Writelog("NO, COPYthisfile")
                            File.Copy(t_sourcepath, t_destpath, TRUE)
                        End If

                        ' For FILE entries the IfExistDelete value is treated as a directory path
                        ' rather than a flag. If it names an existing directory, that directory is
                        ' deleted together with its contents.
                        If Directory.Exists(t_ifexistdelete) Then
                            Logging.Writelog("t_ifexistdelete is directoryname, delete: " & t_ifexistdelete)
                            Directory.Delete(t_ifexistdelete, TRUE)
                        End If
                    End If

                    ' A DIR entry is skipped when the destination exists and IfExistSkip is
                    ' "True". Otherwise an existing destination is deleted and recreated only when
                    ' IfExistDelete is "True", and is kept with its contents when it is not. A
                    ' missing destination is created. CFX_CopyDir then copies the source tree, and
                    ' a False from it stops the whole mini-patch step.
                    If t_sourcetype = "DIR" Then
                        Logging.Writelog("IsDir, t_ifexistskip: " & t_ifexistskip)
                        If Directory.Exists(t_destpath) And t_ifexistskip = Boolean.TrueString Then
                            Logging.Writelog("YES, SKIPthisdirectory")
                        Else
                            Logging.Writelog("NO, proceed to copy using rules")

                            Logging.Writelog("IsDir, checkifexist: " & t_destpath)
                            If Directory.Exists(t_destpath) Then
                                Logging.Writelog("t_ifexistdelete: " & t_ifexistdelete)
                                If t_ifexistdelete = Boolean.TrueString Then
                                    Logging.Writelog("PredeleteDir is True: " & t_destpath)
                                    Directory.Delete(t_destpath, TRUE)
                                    Directory.CreateDirectory(t_destpath)
                                End If
                            Else
                                Directory.CreateDirectory(t_destpath)
                            End If

                            Logging.Writelog("Now DIRcopyto: " & t_destpath)
                            If Not CommonFX.CFX_CopyDir(t_sourcepath, t_destpath) Then
                                Logging.Writelog(Boolean.FalseString)
                                Logging.PopLog()
                                Return FALSE
                            End If
                        End If
                    End If


                    ' in questo caso il commander ha ancora ragione d'esistere, è
                    ' comunque uno standard di base, facile da applicare ovunque

                    ' quindi la logica di esecuzione è standard
                    Dim t_sourceAUTORUNpath as string
                    Dim t_destAUTORUNpath   as string
                    ' Every entry whose target matched reaches this point, whatever its SourceType
                    ' or skip outcome, including types other than FILE and DIR that copied
                    ' nothing. The script is looked for at the destination, that is after copying,
                    ' and t_sourceAUTORUNpath is only logged.
                    Logging.Writelog("Check for commander: setup4tecnomp.cmd")
                    t_sourceAUTORUNpath = Path.Combine(t_sourcepath, "setup4tecnomp.cmd")
                    t_destAUTORUNpath   = Path.Combine(t_destpath, "setup4tecnomp.cmd")
                    Logging.Writelog("t_Sautorunpath: " & t_sourceAUTORUNpath)
                    Logging.Writelog("t_Dautorunpath: " & t_destAUTORUNpath)

                    If File.Exists(t_destAUTORUNpath) Then
                        Logging.Writelog("commander FOUND, run...")
                        ' A False from the runner stops the remaining entries. The runner sends
                        ' timeouts and non-zero exit codes to AbEnd instead of returning False.
                        If Not ServerMiniPatch_ARUN(t_destAUTORUNpath) Then
                            Logging.Writelog(Boolean.FalseString)
                            Logging.PopLog()
                            Return FALSE
                        End If
                    Else
                        Logging.Writelog("commander NOT FOUND, continue")
                    End If
                End If
            Next

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function


    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ServerMiniPatch_ARUN(p_autorunpath As String) As Boolean
        Dim t_acurunparms As String
        Dim t_acuruncmd As String
        Dim t_acurunwdir  As String
        Dim t_myprocess As Process
        Dim t_timeoutwatchdog as int32

        Try
            Logging.PushLog()
            Logging.Writelog("ServerMiniPatch_ARUN")

            t_acurunparms  = String.Empty
            t_acuruncmd = String.Empty
            t_acurunwdir  = String.Empty

            ' Only the run command is used below, exported as ACURUNCMD. A False result fails
            ' this entry before any script is started.
            If  Not LocalCmd.GetAcurunpath("null", ",", "null", t_acurunparms, t_acuruncmd, t_acurunwdir ) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            End If

            Logging.Writelog("p_autorunpath:" & p_autorunpath)
            ' The script is started by its file name through the shell, with no arguments and with
            ' its own folder as working directory.
            t_myprocess = New Process

            With  t_myprocess.StartInfo
                .Arguments = String.Empty
                .CreateNoWindow = TRUE
                .ErrorDialog = FALSE
                .FileName = p_autorunpath
                .WindowStyle = ProcessWindowStyle.Normal
                .WorkingDirectory = Path.GetDirectoryName(p_autorunpath)
                .UseShellExecute = TRUE


                Logging.Writelog(".Arguments........: " & .Arguments)
                Logging.Writelog(".CreateNoWindow...: " & .CreateNoWindow.ToString)
                Logging.Writelog(".ErrorDialog......: " & .ErrorDialog.ToString)
                Logging.Writelog(".FileName=........: " & .FileName)
                Logging.Writelog(".WindowStyle......: " & .WindowStyle.ToString)
                Logging.Writelog(".WorkingDirectory.: " & .WorkingDirectory)
                Logging.Writelog(".UseShellExecute..: " & .UseShellExecute.ToString)
            End With

            ' These variables are set on this process before Start, so the script inherits them as
            ' a child process. GISERVER and GISROOT carry the two paths, ACURUNCMD carries the run
            ' command, and OSPA is "64" or "32" according to the system data.
            Environment.SetEnvironmentVariable("GISERVER", gv_giserverdir)
            Environment.SetEnvironmentVariable("GISROOT", gv_GisRootPath)
            Environment.SetEnvironmentVariable("ACURUNCMD", t_acuruncmd)
            If gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                Environment.SetEnvironmentVariable("OSPA", "64")
            Else
                Environment.SetEnvironmentVariable("OSPA", "32")
            End If

            Logging.Writelog("starting autorun")
            t_myprocess.Start()

            Logging.Writelog("waiting autorun to finish ...")
            ' The wait is polled in 5-second slices, and the counter adds 5 for each slice. When
            ' it reaches 7200, about 7200 seconds or two hours, the process is killed and AbEnd is
            ' called. HasExited leaves the loop as soon as the script ends.
            t_timeoutwatchdog = 0
            Do
                ' non facciamo arrabbiare il processore per questo.......
                t_myprocess.WaitForExit(5000)

                If t_myprocess.HasExited  Then Exit Do
                t_timeoutwatchdog += 5
                If t_timeoutwatchdog >= 7200 Then
                    t_myprocess.Kill()
                    Terminate.AbEnd(1, "(timeout) Errore in esecuzione autorun", "")
                    Exit Do
                End If
            Loop


            ' Any non-zero exit code from the script goes to AbEnd.
            If  t_myprocess.ExitCode <> 0 Then
                Dim t_m As string = "(badexitcode) Errore in esecuzione autorun: " & t_myprocess.ExitCode.ToString
                Terminate.AbEnd(1, t_m, "")
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Public Function UnzipGiDeskMP() As Boolean

        Try
            Logging.PushLog()
            Logging.Writelog("UnzipGiDeskMP()")

            Dim t_mpzip As String

            ' The literal argument value "rootlocalpath" selects gv_GisRootPath as the root, and
            ' any other value is used as the root itself.
            Dim t_stodir as string = String.Empty
            Select Case arg_LocalRootPath
            Case "rootlocalpath"
                t_stodir = Path.Combine(gv_GisRootPath, "GiStorico")
            Case Else
                t_stodir = Path.Combine(arg_LocalRootPath, "GiStorico")
            End Select
            Logging.Writelog("t_stodir: " & t_stodir)

            ' Each missing level of GiStorico\GiDesk_TECNO\mp means there is nothing to extract
            ' and returns True. Once mp exists, however, its mp.zip is required, and a missing
            ' mp.zip returns False.
            If Directory.Exists(t_stodir) = false Then
                Logging.Writelog("Non trovo la directory: " & t_stodir)
                Logging.Writelog("assume no unzip")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            t_stodir = Path.Combine(t_stodir, "GiDesk_TECNO")
            If Directory.Exists(t_stodir) = false Then
                Logging.Writelog("Non trovo la directory: " & t_stodir)
                Logging.Writelog("assume no unzip")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE

            End If

            t_stodir = Path.Combine(t_stodir, "mp")
            If Directory.Exists(t_stodir) = false Then
                Logging.Writelog("Non trovo la directory: " & t_stodir)
                Logging.Writelog("assume no unzip")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            t_mpzip = Path.Combine(t_stodir, "mp.zip")
            If File.Exists(t_mpzip) = false Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & t_mpzip)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            End If

            Logging.Writelog("unzip del file: " & t_mpzip)
            ' mp.zip is extracted into the mp folder that holds it.
            If Not UnZipper.UnZipDirectory(t_stodir, t_mpzip, GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ArkivePatching_Apply() As Boolean
        Dim t_inidir As String
        Dim t_zipdir As String
        Dim t_zipfiles() as String
        Try
            Logging.PushLog()
            Logging.Writelog("ArkivePatching_Apply")

            ' Each file directly inside gv_BaseUdir\ARKIVE is one pack, and neither a missing
            ' folder nor an empty one is an error.
            t_zipdir = Path.Combine(gv_BaseUdir, "ARKIVE")
            Logging.Writelog("CheckFor: " & t_zipdir)
            If Directory.Exists(t_zipdir) = FALSE Then
                Logging.Writelog("Nessuna arkipatch da applicare, no trovo: " & t_zipdir)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            ' GetFiles lists only top-level files and guarantees no sort order, so packs are
            ' processed in whatever order the file system yields.
            t_zipfiles = Directory.GetFiles(t_zipdir)
            If t_zipfiles.Length = 0 Then
                Logging.Writelog("Nessuna arkipatch da applicare, no files in: " & t_zipdir)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            ' The ini folder holds one descriptor per pack, which ArkivePatch_InstallOnePack
            ' matches to the pack by file name.
            t_inidir = Path.Combine(gv_BaseUdir, "ini")
            Dim t_ix As Integer
            ' Setup and post actions run after every pack. A pack that ArkivePatch_InstallOnePack
            ' skipped for another platform returns True with neither left to run.
            For t_ix = 0 To t_zipfiles.Length - 1
                If Not ArkivePatch_InstallOnePack(t_inidir, t_zipfiles( t_ix)) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return FALSE
                End If

                ' Setup and post-actions read gSetupLineCmd, gSetupLineMode, gSetupLineParms and
                ' gPostActions, which the install step may reset. Calling them right after it
                ' pairs each pack with its own values before the next pack is read.
                If Not ArkivePatch_Setup() Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return FALSE
                End If

                If Not ArkivePatch_PostActions() Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return FALSE
                End If
            Next

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ArkivePatch_InstallOnePack(p_inidir As String, p_arkivepath As String) As Boolean

        Try
            Logging.PushLog()
            Logging.Writelog("ArkivePatch_InstallOnePack")

            Logging.Writelog("p_inidir....: " & p_inidir)
            Logging.Writelog("p_arkivepath: " & p_arkivepath)

            Dim t_zipfileTofix As String = p_arkivepath

            ' The descriptor name is the pack's file name with .zip or .exe replaced by .ini,
            ' looked up in p_inidir, so ARKIVE\pack01.zip maps to ini\pack01.ini. Replace acts on
            ' every occurrence in the name. The platform, manager and setup globals tested below
            ' are read only after this call.
            If Not Storage.Arkive_ReadIniPack(Path.Combine(p_inidir, Path.GetFileName(p_arkivepath).Replace(".zip", ".ini").Replace(".exe", ".ini"))) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            End If

            ' This is the platform filter. WinOSx32 packs are skipped on 64-bit systems and
            ' WinOSx64 packs on the rest. WinOS packs are filtered by gPA, where 32 or 64 must
            ' match and any other value passes, and any other gOS is skipped. A skip resets
            ' gSetupLineCmd and gPostActions to "null" and returns True, so the setup and
            ' post-action calls that follow do nothing.
            Select Case gOS
            Case "WinOSx32"
                If gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                    Logging.Writelog("NOT for WinOSx64, TARGET gOS is: " & gOS)
                    gSetupLineCmd = "null"
                    gPostActions = "null"
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return TRUE
                End If

            Case "WinOSx64"
                If  Not gv_GSYS.GetGistallerSysData.IsWinOSx64 Then
                    Logging.Writelog("NOT for WinOSx32, TARGET gOS is: " & gOS)
                    gSetupLineCmd = "null"
                    gPostActions = "null"
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return TRUE
                End If

            Case "WinOS"
                If  (gPA = "32" AndAlso gv_GSYS.GetGistallerSysData.IsWinOSx64) Then
                    Logging.Writelog("NOT for this WinOS, TARGET -> gOS:" & gOS & " -> gPA:" & gPA)
                    gSetupLineCmd = "null"
                    gPostActions = "null"
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return TRUE
                End If

                If  (gPA = "64" AndAlso Not gv_GSYS.GetGistallerSysData.IsWinOSx64) Then
                    Logging.Writelog("NOT for this WinOS, TARGET -> gOS:" & gOS & " -> gPA:" & gPA)
                    gSetupLineCmd = "null"
                    gPostActions = "null"
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return TRUE
                End If

            Case Else
                Logging.Writelog("NOT for this WinOS, TARGET -> gOS:" & gOS & " -> gPA:" & gPA)
                gSetupLineCmd = "null"
                gPostActions = "null"
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End Select

            ' The managers install the pack themselves and return without touching gSetupLineCmd
            ' or gPostActions, so the pack's own setup and post-actions still run afterwards.
            ' IM_SYSPRE on a local install (gv_IsLocal) installs nothing here and returns True.
            If gImanager = "IM_SYSPRE" Then
                If gv_IsLocal Then

                    ' SOLO GisLive PUO istallare gli update del sys predisposto

                    Logging.Writelog("IsLocal -> SYS update by GisLive")
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return TRUE
                End If

                If Not IMGR_SYSPRE.ApplyUpdates(p_inidir, p_arkivepath) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return FALSE
                End If

                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE

            ElseIf gImanager = "IM_JDKSYS" Then
                ' The jdk and jre managers share one method, told apart by its first argument.
                If Not IMGR_JAVASYS.ApplyUpdates("jdk", p_inidir, p_arkivepath) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return FALSE
                End If
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE

            ElseIf gImanager = "IM_JRESYS" Then
                If Not IMGR_JAVASYS.ApplyUpdates("jre", p_inidir, p_arkivepath) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return FALSE
                End If
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE

            End If


            ' STANDARD MODE, nessun manager indicato,
            ' in questo caso si passa alla standard mode
            ' che è quella "TechObsolete"
            Logging.Writelog("NO/Unknown manager -> try no real zipfile: " & t_zipfileTofix)
            Logging.Writelog("destination dir: " & gUnzipDir)

            ' Without a known manager, a pack whose extension is not .zip, an .exe for example, is
            ' copied into gUnzipDir with overwrite, and a .zip is extracted there instead.
            If Path.GetExtension(t_zipfileTofix) <> ".zip" Then
                Dim t_todir as string = gUnzipDir
                Logging.Writelog("nozip -> simple copy in: " & t_todir)
                File.Copy(t_zipfileTofix, Path.Combine(t_todir, Path.GetFileName(t_zipfileTofix)), TRUE)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            Logging.Writelog("@last try standard unzip arkipatch: " & t_zipfileTofix)
            If Not UnZipper.UnZipDirectory(gUnzipDir, t_zipfileTofix, GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return FALSE
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ArkivePatch_PostActions() As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("ArkivePatch_PostActions")

            ' ART=null:null:
            ' ART=
            '   1: OSrebootAndContinue:
            '   2: GISTrestart:
            '   3: NO/Unknown manager
            Dim t_kparams() as string = GlobalData.gPostActions.Split(","c)
            Dim t_ix as int32

            ' gPostActions is a comma-separated list of name:choice pairs. For example,
            ' "GISTrestart:N,OSrebootAndContinue:S" skips the first pair and, for the second,
            ' rewrites the version file and calls AbEnd with code 0. A token other than null that
            ' has no colon has no second field, so reading the choice raises an exception that
            ' reaches the Catch.
            For t_ix = 0 To t_kparams.length - 1
                Dim t_readparams() As String = t_kparams(t_ix).Split(":"c)
                Logging.Writelog("Try postaction: " & t_readparams(0))

                Select Case t_readparams(0)
                Case "null"
                    Continue For

                Case "OSrebootAndContinue"
                    Select Case t_readparams(1)
                    Case "S"
                        ' The version file is written before AbEnd is called with code 0, so the
                        ' new version is recorded even if this run ends here. Each restart kind
                        ' passes its own code to SignalReturnBack first: 888 here and 777 for
                        ' GISTrestart.
                        If Not ServerVersion_Update(gv_PatchVer) Then
                            Logging.Writelog(Boolean.FalseString)
                            Logging.PopLog()
                            Return FALSE
                        End If
                        Terminate.SignalReturnBack("888")
                        Terminate.AbEnd(0, "gisupdate: Action completata, il server applicativo deve essere riavviato.", "")

                    Case "N"
                        Continue For
                    Case Else
                        Terminate.AbEnd(1, "PostAction errata (S/N): " & GlobalData.gPostActions, "")
                    End Select

                Case "GISTrestart"
                    Select Case t_readparams(1)
                    Case "S"
                        If Not ServerVersion_Update(gv_PatchVer) Then
                            Logging.Writelog(Boolean.FalseString)
                            Logging.PopLog()
                            Return FALSE
                        End If
                        Terminate.SignalReturnBack("777")
                        Terminate.AbEnd(0, "gisupdate: Action completata, l'installatore deve essere riavviato.", "")

                    Case "N"
                        Continue For
                    Case Else
                        Terminate.AbEnd(1, "Selezione PostAction errata (S/N): " & GlobalData.gPostActions, "")
                    End SELECT

                ' An unknown action name goes to AbEnd, and the message quotes the whole list.
                Case Else
                    Terminate.AbEnd(1, "Bad / Invalid PostAction, nome action: " & gPostActions, "")
                End Select
            Next

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

    '***************************************************************
    ' Sco:
    ' Art:
    '***************************************************************
    Private Function ArkivePatch_Setup() As Boolean
        Dim t_myprocess As Process
        Dim t_timeoutwatchdog as int32
        Try
            Logging.PushLog()
            Logging.Writelog("ArkivePatch_Setup")

            ' A setup command of "null" means there is nothing to run, which is also how a pack
            ' skipped by the platform filter arrives here.
            Logging.Writelog("gSetupLineCmd..:" & gSetupLineCmd)
            Logging.Writelog("gSetupLineParms:" & gSetupLineParms)
            Logging.Writelog("gSetupLineMode.:" & gSetupLineMode)

            ' se il setup non è valorizzato non fare nulla
            If gSetupLineCmd = "null" Then
                Logging.Writelog("nothing to setup")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            '
            ' ESEGUI IL SETUP
            '

            If gSetupLineParms = "null" Then gSetupLineParms = String.Empty

            ' Mode flags are matched in lower case, so %WAIT and %wait mean the same. A "null"
            ' mode becomes %wait,%newwin,%shell: wait for exit, show a window and start through
            ' the shell. By this point a "null" parameter list has already become an empty string.
            gSetupLineMode = gSetupLineMode.ToLower

            'Setup=null:null:
            ' SESSION_NC: setup
            ' SESSION:    run interattivo -> %wait ->  %newwin -> %shell (?)
            ' DAEMON:     run in background -> solo %shell (?)

            If gSetupLineMode = "null" Then gSetupLineMode = "%wait,%newwin,%shell" ' default SESSION

            t_myprocess = New Process
            With  t_myprocess.StartInfo
                .Arguments = gSetupLineParms
                ' Each flag is a substring test on the mode. A mode of "%wait" alone gives
                ' CreateNoWindow True, ErrorDialog False and UseShellExecute False, and the call
                ' waits for the process. A mode of "%shell" alone starts through the shell and
                ' returns at once.
                .CreateNoWindow = gSetupLineMode.IndexOf("%newwin") < 0
                .ErrorDialog = gSetupLineMode.IndexOf("%errdlg") >= 0 'Win.Forms
                .FileName = gSetupLineCmd
                .WindowStyle = ProcessWindowStyle.Normal
                ' Double quotes are removed from gv_GISTEMP, so a quoted value becomes a plain
                ' directory path.
                .WorkingDirectory = gv_GISTEMP.Replace("""", String.Empty)
                .UseShellExecute = gSetupLineMode.IndexOf("%shell") >= 0

                Logging.Writelog(".Arguments........: " & .Arguments)
                Logging.Writelog(".CreateNoWindow...: " & .CreateNoWindow.ToString)
                Logging.Writelog(".ErrorDialog......: " & .ErrorDialog.ToString)
                Logging.Writelog(".FileName=........: " & .FileName)
                Logging.Writelog(".WindowStyle......: " & .WindowStyle.ToString)
                Logging.Writelog(".WorkingDirectory.: " & .WorkingDirectory)
                Logging.Writelog(".UseShellExecute..: " & .UseShellExecute.ToString)
            End With

            Logging.Writelog("starting setup")
            t_myprocess.Start()

            ' non aspettarlo se è Daemon....
            If gSetupLineMode.IndexOf("%wait") < 0 Then
                ' Without %wait the process is left running and True is returned at once, so its
                ' exit code is never examined.
                Logging.Writelog("no waiting, return true")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return TRUE
            End If

            Logging.Writelog("waiting setup to finish ...")

            '20200123 - gestione complessiva dell'errore
            t_timeoutwatchdog = 0
            ' The wait uses the same 5-second polling and 7200-second limit as the mini-patch
            ' script runner.
            Do
                ' non facciamo arrabbiare il processore per questo.......
                t_myprocess.WaitForExit(5000)

                If t_myprocess.HasExited Then Exit Do
                t_timeoutwatchdog += 5
                If t_timeoutwatchdog >= 7200 Then
                    t_myprocess.Kill()
                    Terminate.AbEnd(1, "(timeout) Errore in esecuzione setup", "")
                    Exit Do
                End If
            Loop

            ' Any non-zero exit code from a setup that was waited for goes to AbEnd.
            If  t_myprocess.ExitCode <> 0 Then
                Dim t_m As String = "(badexitcode) Errore in esecuzione setup: " & t_myprocess.ExitCode.ToString
                Terminate.AbEnd(1, t_m, "")
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return TRUE

        Catch err As Exception
            Terminate.AbEnd(1, err.Message, "")
        End Try
    End Function

End Module
