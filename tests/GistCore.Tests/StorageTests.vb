Imports GisTypeLib

Public Class StorageTests

    <Fact>
    Public Sub SystemFileAndSettings_AreReadAndTheCobolTagsWrittenBack()
        ' The same server name srv01 is given as both NomeServer and AcuThinServerNameIP. The
        ' NomeIpServer check below therefore cannot tell which of the two fills it.
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData("[COBOL]", "SetLine=@PROP::SERVERCOBOL=9032",
                        "[Unattended]", "IsOn=true", "Sigla=DEMO", "NomeServer=srv01", "TipoClient=acucvm",
                        "[GisLive]", "IsOn=true", "Modo=auto", "AcuThinServerNameIP=srv01",
                        "[MultInstaller]", "ListaNomi=A,B,", "MUILayout=Is_A_ClientSite", "MUIForceLocalInstaller=false")
        ' GISTEMP comes from the system file's TEMP entry, which WriteSystemFile sets to the
        ' shared gistemp folder.
        Assert.Equal(CoreSetup.GisTemp, gd.gv_GSYS.GetGistallerSysData.GISTEMP)
        Assert.Equal("DEMO", gd.GistSettings.Unattended.Sigla)
        ' The text "acucvm" must map to the CVM client type.
        Assert.Equal(Enums.e__TipoClent.CVM, gd.GistSettings.Unattended.TipoClient)
        Assert.True(gd.GistSettings.GisLive.IsOn)
        Assert.Equal("srv01", gd.UIforms.NomeIpServer)
        Assert.Equal(Enums.e__GisLayout.Is_A_ClientSite, gd.ActiveGIS.GisLayout)
        ' SYSTEMDIR in the system file is the BTech root, so the giserver paths are built below
        ' it.
        Assert.StartsWith(CoreSetup.BT, gd.Paths.giserver_P.giserver)

        gd.Product.GistallerProduct = Enums.e__GistallerProduct.Applicativo
        gd.UpdatingCOBOL.Version = Enums.e__COBOL.COBOL_9232
        ' Writing version 9232 must replace both GIDESKCOBOL and SERVERCOBOL. SERVERCOBOL_LASTRUN
        ' must keep its 8032, and the warning text must be added to the file.
        Assert.True(GistCore.Storage.Update_GISTALLERSYS_COBOL(gd))
        Dim t_sys As String = File.ReadAllText(gd.gv_GSYS.GetGistallerSysPath)
        Assert.Contains("@PROP::GIDESKCOBOL=9232", t_sys)
        Assert.Contains("@PROP::SERVERCOBOL=9232", t_sys)
        Assert.Contains("@PROP::SERVERCOBOL_LASTRUN=8032", t_sys)
        Assert.Contains(Konstants.k__gsyswarn08, t_sys)

        ' Expects GIDESKCOBOL_LASTRUN to become 9032. That is the value the settings' SetLine
        ' carries, not the 9232 written just before.
        Assert.True(GistCore.Storage.SetBack_GISTALLERSYS_GIDESKCOBOL(gd))
        Assert.Contains("@PROP::GIDESKCOBOL_LASTRUN=9032", File.ReadAllText(gd.gv_GSYS.GetGistallerSysPath))
    End Sub
End Class

Public Class VersionCompareTests
    <Fact>
    Public Sub InstalledVersion_ComparesMinorPartsFrom22Up()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        ' Minor parts are compared as numbers. For example, 22 > 9, so 2.22 is above 2.9; and 22 <
        ' 30, so 2.22 is not at least 2.30. A text comparison would get both cases wrong.
        Assert.True(GistCore.CoreSupportFx.IsInstalledVersionXopPatchVersionY(gd, "2.22.0.0", "2.9.0.0", ">"))
        Assert.False(GistCore.CoreSupportFx.IsInstalledVersionXopPatchVersionY(gd, "2.22.0.0", "2.30.0.0", ">="))
    End Sub
End Class

Public Class StorageWritersTests

    <Fact>
    Public Sub PreFiles_AreSeededIntoGiserverAndReadAndTheAcuFileWrittenBack()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        gd.Product.InfoProdottoAttivo.NomeInterno = "GISPAGHE"
        ' In each array the first element is the pre file's path and the remaining elements are
        ' its lines.
        For Each t_def As String() In {New String() {gd.Paths.GisiniPrePathDef, "[GIS]", "TrasportoDati=ftp", "OS=WinOS"},
                                       New String() {gd.Paths.GisAcuiniPrePathDef, "[ACU]", "AcuHost=srv01", "PortaAthin=5632", "AcuVersion=9032", "AcuVersionFolder=900"},
                                       New String() {gd.Paths.GISftpiniPrePathDef, "[FTP]", "gftp_NomeServer=${nomeserver}"},
                                       New String() {gd.Paths.gisrootiniPrePathDef, "[GIS]", "GisRoot=" & Path.Combine(CoreSetup.Root, "gisroot")},
                                       New String() {gd.Paths.Gistaller_P.GistallerPrePathDef, "[GISTALLER]"}}
            Directory.CreateDirectory(Path.GetDirectoryName(t_def(0)))
            File.WriteAllLines(t_def(0), t_def.Skip(1).ToArray())
        Next
        ' Only the folder is created. GistSettings.ini itself does not exist for this step.
        Directory.CreateDirectory(Path.GetDirectoryName(gd.Paths.GistSettingsIniPath))

        ' Set_Pre seeds the real files from these pre files, and Get_PreAppli then reads them
        ' back.
        Assert.True(GistCore.Storage.Set_Pre(gd))
        Assert.True(GistCore.Storage.Get_PreAppli(gd))

        Assert.Equal(5632, gd.Ini.GISacuini.PortaAthin)
        Assert.Equal(Path.Combine(CoreSetup.Root, "gisroot"), gd.Ini.gisrootini.GisAppliRootPath)
        ' The ${nomeserver} placeholder must be replaced with this machine's name.
        Assert.Contains("gftp_NomeServer=" & Environment.MachineName, File.ReadAllText(gd.Paths.GISftpiniPath))
        Assert.True(File.Exists(gd.Paths.Gistaller_P.GistallerUserPath))

        gd.Ini.GISacuini.PortaAthin = 5700
        Assert.True(GistCore.Storage.Update_GisAcuini(gd, gd.Paths.GisAcuiniPath))
        Dim t_acu As String = File.ReadAllText(gd.Paths.GisAcuiniPath)
        Assert.Contains("PortaAthin=5700", t_acu)
        ' Only the port changes. AcuVersion stays 8032, the system file's value, not the 9032 from
        ' the pre file.
        Assert.Contains("AcuVersion=8032", t_acu)
    End Sub

    <Fact>
    Public Sub MultiInstallQueue_MovesToTheNextProductAndIsWrittenBack()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData("[COBOL]", "SetLine=@PROP::SERVERCOBOL=9032",
                        "[MultInstaller]", "IsFirstRun=false", "NomeIpServer=srv01", "Sigla=DEMO", "ListaNomi=GISPAGHE,GISCONT,", "MUILayout=Is_A_ClientSite", "MUIForceLocalInstaller=false")

        ' From the list GISPAGHE,GISCONT, the next product chosen is GISCONT.
        Assert.True(GistCore.Storage.Update_GistSettingsMultiList(gd))
        Assert.Equal("GISCONT", gd.GistSettings.MultInstaller.PRODUCT_NextInstallName)
        Assert.True(GistCore.Storage.Update_GistSettingsMultiIni(gd))
        Assert.True(GistCore.Storage.Update_GISTALLERSYS_MUI(gd))

        Dim t_settings As String = File.ReadAllText(gd.Paths.GistSettingsIniPath)
        ' The written list keeps only GISCONT, with its trailing comma.
        Assert.Contains("ListaNomi=GISCONT,", t_settings)
        Assert.Contains("MUILayout=Is_A_ClientSite", t_settings)
    End Sub

    <Fact>
    Public Sub ServerHistoryAndGiDeskUpdateList_AreMerged()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        Directory.CreateDirectory(Path.GetDirectoryName(gd.Paths.GiDesk_P.GideskServerListIniPath))
        ' New String(32) has slots 0 to 32, which makes 33 names, the size the history is held at
        ' below.
        gd.UIforms.ServerNameHistory = New String(32) {}
        gd.UIforms.ServerNameHistory(0) = "srv01"
        gd.UIforms.ServerNameHistory(1) = "srv02"
        gd.UIforms.ServerNameHistoryCount = 2
        gd.UIforms.NomeIpServer = "srv02"
        Assert.True(GistCore.Storage.Update_ServerNamesHistory(gd))
        ' The current server srv02 moves to the top, giving S00=srv02 and S01=srv01.
        Assert.Equal({"[LRU]", "S00=srv02", "S01=srv01"}, File.ReadAllLines(gd.Paths.GiDesk_P.GideskServerListIniPath).Take(3).ToArray())
        ' a full history drops its last name for a new one, and moves a known one to the top
        For t_ix As Integer = 0 To 32
            gd.UIforms.ServerNameHistory(t_ix) = "srv" & t_ix
        Next
        ' With all 33 slots full, srvnew pushes out the last name and the count stays 33. Then
        ' srv5, which is already listed, moves to the top, and srvnew slides down to index 1.
        gd.UIforms.ServerNameHistoryCount = 33
        For Each t_name As String In {"srvnew", "srv5"}
            gd.UIforms.NomeIpServer = t_name
            Assert.True(GistCore.Storage.Update_ServerNamesHistory(gd))
            Assert.Equal(33, gd.UIforms.ServerNameHistoryCount)
            Assert.Equal(t_name, gd.UIforms.ServerNameHistory(0))
        Next
        Assert.Equal("srvnew", gd.UIforms.ServerNameHistory(1))

        ' HomeDir "home" is relative, so it resolves against the current directory. That directory
        ' is process-wide, which is safe only because test parallelization is disabled for the
        ' assembly.
        Environment.CurrentDirectory = CoreSetup.Root
        gd.Paths.HomeDir = "home"
        CoreSetup.Write("home/Gistudio.auto/GiDesk.upd/GiDeskUpd.ini", "Version=3.6.0.0", "Build=12")
        CoreSetup.Write("bt/giserver/ini/gisroot.ini", "[GIS]", "GisRoot=" & Path.Combine(CoreSetup.Root, "gisroot"))
        CoreSetup.Write("gisroot/GiStorico/GiDesk.upd/GiDeskUpd.lst", "Version=3.5.0.0")
        Assert.True(GistCore.Storage.Update_GDKUversion(gd))
        Assert.Equal({"Build=12", "Version=3.5.0.0"}, File.ReadAllLines(Path.Combine(CoreSetup.Root, "gisroot/GiStorico/GiDesk.upd/GiDeskUpd.lst")))
    End Sub
End Class
