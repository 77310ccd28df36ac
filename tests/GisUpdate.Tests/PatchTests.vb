''' <summary>uzgdk, uzgdkTECNO, gsp and gsp for GISTECNO.</summary>
Public Class PatchTests
    ''' <summary>
    ''' The nine trailing arguments of a gsp run; Args puts mode, N and the function in front, so
    ''' the product lands at index 3.
    ''' </summary>
    Private Shared ReadOnly Gsp13 As String() = {"GISBASE", "SIG1", "H1", "rootlocalpath", "NoNewRootPath", "pack", "C", "N", "N"}

    ''' <summary>
    ''' Example: Args("Remote", "f6X(gsp)", "GISTECNO") gives Remote, N, f6X(gsp), GISTECNO, SIG1,
    ''' H1, rootlocalpath, NoNewRootPath, pack, C, N, N.
    ''' </summary>
    Private Shared Function Args(ByVal p_mode As String, ByVal p_fx As String, ByVal p_prod As String) As String()
        Dim t_args As New List(Of String) From {p_mode, "N", p_fx}
        t_args.AddRange(Gsp13)
        t_args(3) = p_prod
        Return t_args.ToArray
    End Function

    ''' <summary>
    ''' Default of every key a pack ini carries, in the order PackIni writes them.
    ''' </summary>
    Private Shared ReadOnly AllKeys As String() = {"gUnzipDir=", "gImanager=", "gOS=WinOS", "gPA=", "gPostActions=null", "gSetupLineCmd=null",
                                                   "gSetupLineParms=null", "gSetupLineMode=%wait", "gPreCobol=no", "gPostCobol=no", "gSetupDeleteAfter=null"}

    ''' <summary>A pack ini with every key, the given ones overriding.</summary>
    Private Shared Function PackIni(ByVal ParamArray p_keys() As String) As String
        ' For each default key, the first override that starts with the same "name=" replaces it,
        ' so PackIni("gPA=64") changes only the fourth line; overrides naming no key in AllKeys
        ' are dropped.
        Dim t_lines As New List(Of String)
        For Each t_key As String In AllKeys
            Dim t_name As String = t_key.Split("="c)(0) & "="
            Dim t_over As String = Array.Find(p_keys, Function(k) k.StartsWith(t_name))
            t_lines.Add(If(t_over, t_key))
        Next
        Return String.Join(vbLf, t_lines)
    End Function

    ''' <summary>
    ''' A mini-patch of three entries: fix1.txt for any OS, the dirfix folder for 64-bit and
    ''' fix1.txt as x32.txt for 32-bit. The system file reports OSPA=64, so the tests expect the
    ''' first two applied and x32.txt absent.
    ''' </summary>
    Private Shared ReadOnly MpFiles As String() = {
        "WinOS/giserverMP.ini", String.Join(vbLf, "[GLOBALINFO]", "FixCount=3",
            "[MPENTRY_01]", "SourceType=FILE", "SourceName=fix1.txt", "DestPath=${GISERVER}\ini\fix1.txt", "IfExistDelete=False", "IfExistSkip=False", "TargetOS=ANY",
            "[MPENTRY_02]", "SourceType=DIR", "SourceName=dirfix", "DestPath=${GISERVER}\dirfix", "IfExistDelete=True", "IfExistSkip=False", "TargetOS=WinOSx64",
            "[MPENTRY_03]", "SourceType=FILE", "SourceName=fix1.txt", "DestPath=${GISERVER}\x32.txt", "IfExistDelete=False", "IfExistSkip=False", "TargetOS=WinOSx32"),
        "WinOS/fix1.txt", "fix", "WinOS/dirfix/d.txt", "dir"}

    ''' <summary>A pack for a 32-bit OS, whose setup would leave x32.out in GISTEMP, and which would restart the installer.</summary>
    Private Shared Function Pack32(ByVal r As GisUpdateRun, ByVal p_dir As String, ByVal p_os As String) As String()
        ' The setup would touch x32.out in its working folder, GISTEMP, so an absent x32.out
        ' proves the skipped pack never ran its setup; p_os is the key that marks the pack 32-bit
        ' (gOS or gPA).
        r.Write("gistemp/setup_x32.sh", "#!/bin/sh", "touch x32.out")
        ' The "@" entry stores the built zip whole inside the outer patch. Had the pack run,
        ' GISTrestart would change the answer to 777, as the post-action test shows.
        Return {p_dir & "/ARKIVE/pack32.zip", "@" & r.Zip("work/pack32.zip", "q.txt", "q"),
                p_dir & "/ini/pack32.ini", PackIni(p_os, "gUnzipDir=${GISERVER}\pack32out", "gSetupLineCmd=sh", "gSetupLineParms=setup_x32.sh", "gPostActions=GISTrestart:S")}
    End Function

    <Fact>
    Public Sub Uzgdk_ExtractsTheStoredMiniPatchInPlace()
        Using r As New GisUpdateRun
            ' The mini-patch is expected unpacked beside mp.zip, under mp/GiDeskPatch.
            r.Zip("gisroot/GiStorico/GiDesk/mp/mp.zip", "GiDeskPatch/a.txt", "a")
            Assert.Equal(0, r.Run("Interactive", "N", "f6X(uzgdk)", "null", "null"))
            Assert.Equal("0", r.Answer())
            Assert.True(r.Exists("gisroot/GiStorico/GiDesk/mp/GiDeskPatch/a.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub UzgdkTecno_ExtractsFromALocalRoot_AndFailsWithoutTheZip()
        Using r As New GisUpdateRun
            r.Zip("local/GiStorico/GiDesk_TECNO/mp/mp.zip", "GiDeskPatch/t.txt", "t")
            ' The extra sixth argument names the root the TECNO mini-patch is read from and
            ' unpacked into.
            Assert.Equal(0, r.Run("Interactive", "N", "f10X(uzgdkTECNO)", "null", "null", Path.Combine(r.Root, "local")))
            Assert.True(r.Exists("local/GiStorico/GiDesk_TECNO/mp/GiDeskPatch/t.txt"))
            File.Delete(Path.Combine(r.Root, "local/GiStorico/GiDesk_TECNO/mp/mp.zip"))
            ' The same run with mp.zip gone ends with 1.
            Assert.Equal(1, r.Run("Interactive", "N", "f10X(uzgdkTECNO)", "null", "null", Path.Combine(r.Root, "local")))
        End Using
    End Sub

    <Fact>
    Public Sub Gsp_AppliesMiniPatchesAndPacks_RunsTheSetupAndRecordsTheVersion()
        Using r As New GisUpdateRun
            ' The setup records its working folder and its first argument, so the test can check
            ' where and how it was started.
            Dim t_setup As String = r.Write("gistemp/setup_ok.sh", "#!/bin/sh", "pwd > setup.out", "echo $1 > setup.arg")
            Process.Start("chmod", "+x " & t_setup).WaitForExit()
            Dim t_files As String = r.Zip("work/files.zip", MpFiles)
            Dim t_pack As String = r.Zip("work/pack1.zip", "p.txt", "p")
            ' upd.zip nests the mini-patch zip under giserver/mp and the packs under
            ' giserver/ARKIVE, with their inis under giserver/ini; "@" entries copy the zips built
            ' above.
            r.Zip("gisroot/GiStorico/giserver/upd.zip", New String() {"giserver/mp/files.zip", "@" & t_files, "giserver/ARKIVE/pack1.zip", "@" & t_pack,
                  "giserver/ini/pack1.ini", PackIni("gUnzipDir=${GISERVER}\pack1out", "gSetupLineCmd=sh", "gSetupLineParms=setup_ok.sh opt=1")}.Concat(Pack32(r, "giserver", "gOS=WinOSx32")).ToArray())
            ' giserverUpd.ini names the patch and the version that gsp records in v_server.ini on
            ' success.
            r.Write("gisroot/GiStorico/giserver/giserverUpd.ini", "[PREGISERVER]", "SetupFileName=upd.zip", "Version=3.0.0.0")

            Assert.Equal(0, r.Run(Args("Remote", "f6X(gsp)", "GISBASE")))
            Assert.Equal("0", r.Answer())
            Assert.True(r.Exists("bt/giserver/ini/fix1.txt"))
            Assert.True(r.Exists("bt/giserver/dirfix/d.txt"))
            Assert.False(r.Exists("bt/giserver/x32.txt"))
            Assert.True(r.Exists("bt/giserver/pack1out/p.txt"))
            ' The setup runs in GISTEMP, and of gSetupLineParms "setup_ok.sh opt=1" the script
            ' receives opt=1 as its first argument.
            Assert.Equal(r.GisTemp, File.ReadAllText(Path.Combine(r.GisTemp, "setup.out")).Trim)
            Assert.Equal("opt=1", File.ReadAllText(Path.Combine(r.GisTemp, "setup.arg")).Trim)
            Assert.False(r.Exists("bt/giserver/pack32out/q.txt"))
            Assert.False(r.Exists("gistemp/x32.out"))
            Assert.Contains("V_GISERVER=3.0.0.0", File.ReadAllText(Path.Combine(r.BT, "giserver/ver/v_server.ini")))
        End Using
    End Sub

    <Fact>
    Public Sub Gsp_PostActionsAndBadPacks_AnswerAsTheCodeDecides()
        Using r As New GisUpdateRun
            r.Write("gisroot/GiStorico/giserver/giserverUpd.ini", "[PREGISERVER]", "SetupFileName=upd.zip", "Version=3.1.0.0")
            Dim t_pack As String = r.Zip("work/pack1.zip", "p.txt", "p")
            ' Each post action gives its own answer, while the process still exits with 0.
            For Each t_case As String() In {New String() {"GISTrestart:S", "777"}, New String() {"OSrebootAndContinue:S", "888"}}
                r.Zip("gisroot/GiStorico/giserver/upd.zip", "giserver/ARKIVE/pack1.zip", "@" & t_pack,
                      "giserver/ini/pack1.ini", PackIni("gUnzipDir=${GISERVER}\pack1out", "gPostActions=" & t_case(0)))
                Assert.Equal(0, r.Run(Args("Remote", "f6X(gsp)", "GISBASE")))
                Assert.Equal(t_case(1), r.Answer())
            Next
            ' a pack whose ini is missing
            r.Zip("gisroot/GiStorico/giserver/upd.zip", "giserver/ARKIVE/pack1.zip", "@" & t_pack)
            ' A pack in ARKIVE without its ini makes gsp end with 1.
            Assert.Equal(1, r.Run(Args("Remote", "f6X(gsp)", "GISBASE")))
            ' a patch named by giserverUpd.ini that is missing
            File.Delete(Path.Combine(r.GisRoot, "GiStorico/giserver/upd.zip"))
            Assert.Equal(1, r.Run(Args("Remote", "f6X(gsp)", "GISBASE")))
        End Using
    End Sub

    <Fact>
    Public Sub GspTecno_InstallsPacksPrereqsAndJdk_AndAsksForAManualUpdate()
        Using r As New GisUpdateRun
            r.Write("gisroot/GiStorico/GISTECNO/H1/GISTECNO/ini/GISTECNO.def", "gProDir=GISTECNO", "gStoDir=H1")
            r.Write("gisroot/GiStorico/giserver_TECNO/giserverUpd.ini", "[PREGISERVER]", "SetupFileName=tecno.zip", "Version=1.2.0.0")
            r.Write("bt/giserver/tmp/jver.ini", "[JDK]", "V=jdk1.8.0", "U=202")
            Dim t_files As String = r.Zip("work/files.zip", MpFiles)
            Dim t_pack As String = r.Zip("work/pack1.zip", "p.txt", "p")
            Dim t_sys As String = r.Zip("work/sys.zip", "prereq.txt", "pre")
            ' pack1 is marked gPA=64 and installed; sys goes through IM_SYSPRE, jdk.exe through
            ' IM_JDKSYS, and pack32 with gPA=32 is skipped like the gOS=WinOSx32 pack in the plain
            ' gsp test.
            r.Zip("gisroot/GiStorico/giserver_TECNO/tecno.zip", New String() {"giserver_TECNO/mp/files.zip", "@" & t_files,
                  "giserver_TECNO/ARKIVE/pack1.zip", "@" & t_pack, "giserver_TECNO/ini/pack1.ini", PackIni("gUnzipDir=${GISERVER}\pack1out", "gPA=64"),
                  "giserver_TECNO/ARKIVE/sys.zip", "@" & t_sys, "giserver_TECNO/ini/sys.ini", PackIni("gImanager=IM_SYSPRE"),
                  "giserver_TECNO/ARKIVE/jdk.exe", "@" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JdkSelfExtract.exe"),
                  "giserver_TECNO/ini/jdk.ini", PackIni("gImanager=IM_JDKSYS")}.Concat(Pack32(r, "giserver_TECNO", "gPA=32")).ToArray())

            Assert.Equal(0, r.Run(Args("Remote", "f6X(gsp)", "GISTECNO")))
            ' A remote run of the TECNO patch answers 2048, whereas the interactive rerun below
            ' answers 0.
            Assert.Equal("2048", r.Answer())
            Assert.True(r.Exists("bt/giserver/ini/fix1.txt"))
            Assert.True(r.Exists("bt/giserver/pack1out/p.txt"))
            Assert.False(r.Exists("bt/giserver/pack32out/q.txt"))
            Assert.False(r.Exists("gistemp/x32.out"))
            ' In this remote run the prerequisites are unpacked under pre/TECNO.PREREQ.
            Assert.True(r.Exists("bt/giserver/pre/TECNO.PREREQ/prereq.txt"))
            Assert.True(r.Exists("bt/giserver/jdk/jdk1.8.0/release"))
            ' A version.ini is written beside the unpacked runtime.
            Assert.True(r.Exists("bt/giserver/jdk/jdk1.8.0/version.ini"))
            Assert.Contains("V_GISERVER=1.2.0.0", File.ReadAllText(Path.Combine(r.BT, "giserver/ver/v_server.ini")))

            ' an active client keeps the prerequisites in tmp\TECNO and needs no manual update
            Assert.Equal(0, r.Run(Args("Interactive", "f6X(gsp)", "GISTECNO")))
            Assert.Equal("0", r.Answer())
            Assert.True(r.Exists("bt/giserver/tmp/TECNO/prereq.txt"))
        End Using
    End Sub
End Class
