''' <summary>igm (ApplInstaller and the history after it) and tely.</summary>
Public Class ModuleTests
    ''' <summary>
    ''' Builds the twelve arguments of a remote module run: p_isnew goes second, the function third
    ''' and p_last tenth, before two N flags.
    ''' </summary>
    Private Shared Function Args(ByVal p_isnew As String, ByVal p_fx As String, ByVal p_last As String) As String()
        Return {"Remote", p_isnew, p_fx, "GISBASE", "SIG1", "H1", "rootlocalpath", "NoNewRootPath", "pack", p_last, "N", "N"}
    End Function

    Private Shared Sub WriteModule(ByVal r As GisUpdateRun, ByVal ParamArray p_def() As String)
        Const t_ini As String = "gisroot/GiStorico/GISBASE/H1/GISBASE/ini/"
        r.Write(t_ini & "GISBASE.def", p_def)
        r.Write(t_ini & "GISBASE.ini", "[GISBASE]", "installed=1")
        r.Zip("gisroot/GiStorico/GISBASE/H1/GISBASE/ARKIVE/mod1.zip", "m.txt", "m", "mod1.ver", "[VERSIONINFO]" & vbLf & "V_MINIMA=1.0.0.0" & vbLf & "V_RELEASE=5.1.0.0")
        ' ${GISERVER} resolves to $R/bt/giserver because the system file sets SYSTEMDIR to BT, so
        ' mod1 is expected in bt/giserver/mod1.
        r.Write(t_ini & "mod1.ini", "gAddOnName=mod1", "gServerSiteWin=True", "gAddOnVersionFileName=${GISERVER}\mod1\mod1.ver",
                "gUnzipDir=${GISERVER}\mod1", "gSetupLineCmd=null", "gVfileInstallPath=${GISERVER}\ver\mod1.ver")
        ' a pack for the client site only is left alone
        r.Zip("gisroot/GiStorico/GISBASE/H1/GISBASE/ARKIVE/desk.zip", "c.txt", "c")
        r.Write(t_ini & "desk.ini", "gAddOnName=desk", "gClientSite=True", "gUnzipDir=${GISERVER}\desk")
    End Sub

    <Fact>
    Public Sub Igm_InstallsTheModule_SavesItsIni_AndAfterTheLastCleansUp()
        Using r As New GisUpdateRun
            ' gActionx appears twice, and the run still succeeds, so a repeated key is accepted.
            WriteModule(r, "gProNome=Gis Base", "gProDir=GISBASE", "gStoDir=H1", "gProVer=5.1.0.0", "gActionx=A", "gActionx=B")
            ' An ini older than 100 days, by both creation and write time, is what the clean-up
            ' must delete.
            Dim t_old As String = r.Write("gisroot/GiStorico/GISBASE/Install.ini/OLD.ini", "old")
            File.SetCreationTime(t_old, Now.AddDays(-100))
            File.SetLastWriteTime(t_old, Now.AddDays(-100))
            r.Write("bt/giserver/tmp/junk.txt", "junk")

            ' With C as p_last the run also cleans up after installing: the old ini, the H1
            ' history and the junk in tmp all go.
            Assert.Equal(0, r.Run(Args("S", "f6X(igm)", "C")))
            Assert.Equal("0", r.Answer())
            Assert.True(r.Exists("bt/giserver/mod1/m.txt"))
            Assert.True(r.Exists("bt/giserver/ver/mod1.ver"))
            Assert.False(r.Exists("bt/giserver/desk/c.txt"))
            Assert.True(r.Exists("gisroot/GiStorico/GISBASE/Install.ini/H1.ini"))
            Assert.False(r.Exists(t_old))
            Assert.False(Directory.Exists(Path.Combine(r.GisRoot, "GiStorico/GISBASE/H1")))
            Assert.False(r.Exists("bt/giserver/tmp/junk.txt"))
            ' gis.guid holds one GUID in its 36-character hyphenated form.
            Assert.Equal(36, New FileInfo(Path.Combine(r.BT, "giserver/ini/gis.guid")).Length)
            Dim t_info As String = File.ReadAllText(Path.Combine(r.BT, "giserver/ini/systeminfo.ini"))
            Assert.Contains("[WINOS_OSINFO]", t_info)
            Assert.Contains("[SRVWINACU]" & Environment.NewLine & "Folder=900", t_info)
            Assert.Contains("[SRVWINAPP_APPLISIZE]", t_info)
        End Using
    End Sub

    <Fact>
    Public Sub Igm_BadDefOrCobolWithoutRuntimeLicence_EndsWithError()
        Using r As New GisUpdateRun
            WriteModule(r, "gProDir=GISBASE", "gStoDir=H1", "gUnknown=1")
            ' The unknown key gUnknown makes the def be rejected: exit 1, and mod1 is not
            ' unpacked.
            Assert.Equal(1, r.Run(Args("S", "f6X(igm)", "A")))
            Assert.False(r.Exists("bt/giserver/mod1/m.txt"))

            ' A COBOL pre-install with no runtime licence in the tree fails before mod1 is
            ' unpacked, and the log names the missing licence.
            WriteModule(r, "gProDir=GISBASE", "gStoDir=H1", "gPreInstallCobol=GISPRE01")
            Assert.Equal(1, r.Run(Args("S", "f6X(igm)", "A")))
            Assert.False(r.Exists("bt/giserver/mod1/m.txt"))
            Assert.Contains("Non trovo licenze acu", r.Logs())
        End Using
    End Sub

    <Fact>
    Public Sub Tely_BuildsTheScrambledTallyFile()
        Using r As New GisUpdateRun
            r.Write("gisroot/GiStorico/.GPIACU/fres", "fres")
            r.Write("gisroot/GiStorico/.GPIACU/finx", "finx")
            r.Write("gisroot/GiStorico/.GPIACU/finx.vix", "vix")
            r.Write("gisroot/.GPI/old", "old")
            File.WriteAllText(Path.Combine(r.BT, "giserver/ini/gis.guid"), Guid.NewGuid.ToString)
            r.Write("bt/giserver/ini/systeminfo.ini", "#D=today")

            Assert.Equal(0, r.Run(Args("N", "f10X(tely)", "C")))
            Assert.Equal("0", r.Answer())
            Dim t_gpi As String() = Directory.GetFileSystemEntries(Path.Combine(r.GisRoot, "GiStorico/.GPIACU"))
            ' After tely only tly.w remains in .GPIACU; the fres, finx and finx.vix files written
            ' above are gone.
            Assert.Equal({"tly.w"}, Array.ConvertAll(t_gpi, Function(f) Path.GetFileName(f)))
            Dim t_tly As Byte() = File.ReadAllBytes(t_gpi(0))
            Assert.Equal({CByte(22), CByte(1)}, {t_tly(0), t_tly(1)})
            ' Both the .tly work folder and the old .GPI folder are removed.
            Assert.False(Directory.Exists(Path.Combine(r.GisRoot, "GiStorico/.tly")))
            Assert.False(Directory.Exists(Path.Combine(r.GisRoot, ".GPI")))
        End Using
    End Sub
End Class
