Imports GisTypeLib

Public Class StorageTests

    <Fact>
    Public Sub SystemFileAndSettings_AreReadAndTheCobolTagsWrittenBack()
        CoreSetup.WriteSystemFile()
        CoreSetup.Write("gistemp/Gistaller.boot/GistSettings.ini", "[COBOL]", "SetLine=@PROP::SERVERCOBOL=9032",
                        "[Unattended]", "IsOn=true", "Sigla=DEMO", "NomeServer=srv01", "TipoClient=acucvm",
                        "[GisLive]", "IsOn=true", "Modo=auto", "AcuThinServerNameIP=srv01",
                        "[MultInstaller]", "ListaNomi=A,B,", "MUILayout=Is_A_ClientSite", "MUIForceLocalInstaller=false")
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        Assert.Equal(CoreSetup.GisTemp, gd.gv_GSYS.GetGistallerSysData.GISTEMP)
        Assert.Equal("DEMO", gd.GistSettings.Unattended.Sigla)
        Assert.Equal(Enums.e__TipoClent.CVM, gd.GistSettings.Unattended.TipoClient)
        Assert.True(gd.GistSettings.GisLive.IsOn)
        Assert.Equal("srv01", gd.UIforms.NomeIpServer)
        Assert.Equal(Enums.e__GisLayout.Is_A_ClientSite, gd.ActiveGIS.GisLayout)
        Assert.StartsWith(CoreSetup.BT, gd.Paths.giserver_P.giserver)

        gd.Product.GistallerProduct = Enums.e__GistallerProduct.Applicativo
        gd.UpdatingCOBOL.Version = Enums.e__COBOL.COBOL_9232
        Assert.True(GistCore.Storage.Update_GISTALLERSYS_COBOL(gd))
        Dim t_sys As String = File.ReadAllText(gd.gv_GSYS.GetGistallerSysPath)
        Assert.Contains("@PROP::GIDESKCOBOL=9232", t_sys)
        Assert.Contains("@PROP::SERVERCOBOL=9232", t_sys)
        Assert.Contains("@PROP::SERVERCOBOL_LASTRUN=8032", t_sys)
        Assert.Contains(Konstants.k__gsyswarn08, t_sys)
    End Sub
End Class

Public Class VersionCompareTests
    <Fact>
    Public Sub InstalledVersion_ComparesMinorPartsFrom22Up()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        Assert.True(GistCore.CoreSupportFx.IsInstalledVersionXopPatchVersionY(gd, "2.22.0.0", "2.9.0.0", ">"))
        Assert.False(GistCore.CoreSupportFx.IsInstalledVersionXopPatchVersionY(gd, "2.22.0.0", "2.30.0.0", ">="))
    End Sub
End Class
