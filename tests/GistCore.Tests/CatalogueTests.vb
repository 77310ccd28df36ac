Imports GisTypeLib

Public Class CatalogueTests
    ''' <summary>
    ''' Folder of the installer's product packs, relative to CoreSetup's root.
    ''' </summary>
    Private Const AP As String = "gistemp/Gistaller/autosetup/Gistudio/AP/"

    <Fact>
    Public Sub ProductPacks_AreReadFromTheInstallerList()
        CoreSetup.Write(AP & "Prodotti.lst", "Prodotto=CLIPACK")
        CoreSetup.Write(AP & "CLIPACK/ini/CLIPACK.ini", "Ini_Prodotto", "Name=CLIPACK", "PackDesc=Client test pack", "TipoGist=ba",
                        "VersioneProdotto=2024.1.0.0", "ACURTiniPath=${GISTUDIO}/LS_FILE/ini/ACURT.ini", "COBOLLOADnome=GISLOAD",
                        "ListaArchivi_Ini", "Archivio_Ini", "Desc=Client files", "InstallGroup=GRP_giscommon", "InstallManager=null",
                        "InstallCondition=null", "ListViewShow_Enabled=False", "UpdateMode=standard", "PreDelete=!del!",
                        "ZipFilePath=client.zip", "UnzipDir=unzipped", "PostActions=CLIrebootAtEnd:N", "SetupLineCmd=null",
                        "SetupLineParms=null", "SetupLineMode=%wait", "SetupDeleteAfter=null", "Archivio_Fine", "ListaArchivi_Fine", "Fine_Prodotto")
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        ' True reads the installer's Prodotti.lst from gd.Paths. The single pack keeps its
        ' description, version and its one archive.
        Assert.True(GistCore.Storage.Get_ProductPacks(True, gd.Paths.Gistaller_P.GistAppliProLstPath, gd))
        Assert.Equal(1, gd.Product.ProductPacks.Count)
        Dim t_pack As Structures.s__ProductPacking = CType(gd.Product.ProductPacks.GetByIndex(0), Structures.s__ProductPacking)
        Assert.Equal("Client test pack", t_pack.PackDesc)
        Assert.Equal("2024.1.0.0", t_pack.V_product)
        Assert.Equal(1, t_pack.ListaArchivi.Count)

        ' history: the older pack is added, the one of the installer's version stands as the installer's
        For Each t_ver As String In {"2024.0.0.0", "2024.1.0.0"}
            ' Each history entry names an ini file H<version>.ini beside history.lst.
            CoreSetup.Write("gistemp/Gistaller.tmp/infoserver/H" & t_ver & ".ini", "Ini_Prodotto", "Name=CLIPACK", "PackDesc=Client test pack",
                            "VersioneProdotto=" & t_ver, "Fine_Prodotto")
        Next
        Dim t_history As String = CoreSetup.Write("gistemp/Gistaller.tmp/infoserver/history.lst", "Prodotto=H2024.0.0.0", "Prodotto=H2024.1.0.0")
        ' False reads the file as a history list. The count rising to 2, not 3, shows the
        ' 2024.1.0.0 entry merged with the pack already read, keyed by $AA_installatore_,
        ' description and version.
        Assert.True(GistCore.Storage.Get_ProductPacks(False, t_history, gd))
        Assert.Equal(2, gd.Product.ProductPacks.Count)
        Assert.True(CType(gd.Product.ProductPacks("$AA_installatore_|Client test pack|2024.1.0.0"), Structures.s__ProductPacking).IsMostRecentInstalled)
    End Sub

    <Fact>
    Public Sub AliasPaths_KeepEachLogNameApartAndANetworkShare()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        ' Two log-name aliases in one string each resolve to their own name plus digits, and no
        ' brace may remain.
        Dim t_two As String = GistCore.Aliaser.SynResolver("${GISLOGFILE:a}/${GISLOGFILE:b}", gd, Enums.e__TipoSubst.Sistema)
        Assert.DoesNotContain("}", t_two)
        ' Matches a_<digits>, a backslash, then anything up to b_<digits> at the end.
        Assert.Matches("a_\d+\\.*b_\d+$", t_two)
        ' With a UNC root, the leading double backslash survives and the slash after ${GISTUDIO}
        ' becomes a backslash.
        gd.Ini.gisrootini.GisAppliRootPath = "\\srv\gis"
        Assert.Equal("\\srv\gis\x", GistCore.Aliaser.SynResolver("${GISTUDIO}/x", gd, Enums.e__TipoSubst.Sistema))
    End Sub

    <Fact>
    Public Sub InstallTags_AreReplacedAlsoAtTheStartOfALine_CommentsKept()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        ' The tag appears at the start of a line, after a key, and in a comment line starting with
        ' #.
        Dim t_file As String = CoreSetup.Write("work/acualias.ini", "%gsd%giserver", "alias_root=%gsd%giserver", "#keep %gsd%")
        Assert.True(GistCore.Storage.Replace_InstallTags(gd, t_file, "%gsd%"))
        Dim t_lines As String() = File.ReadAllLines(t_file)
        ' %gsd% resolves to BT plus one separator, so "%gsd%giserver" becomes the giserver folder
        ' under BT. The # line stays as written.
        Assert.Equal(CoreSetup.BT & Path.DirectorySeparatorChar & "giserver", t_lines(0))
        Assert.Equal("alias_root=" & CoreSetup.BT & Path.DirectorySeparatorChar & "giserver", t_lines(1))
        Assert.Equal("#keep %gsd%", t_lines(2))
    End Sub

    <Fact>
    Public Sub InstalledSigle_AreListedAndEmptyFoldersDropped()
        ' Removes any GiDesk folder already there so the counts reflect only SIG1.
        If Directory.Exists(Path.Combine(CoreSetup.BT, "GiDesk")) Then Directory.Delete(Path.Combine(CoreSetup.BT, "GiDesk"), True)
        CoreSetup.Write("bt/GiDesk/SIG1/ini/sigla.ini", "[GIDESK]", "TipoClient=acucvm", "Connessione=LA", "[giserver]", "NomeServer=srv01")
        Directory.CreateDirectory(Path.Combine(CoreSetup.BT, "GiDesk/OLD"))
        Directory.CreateDirectory(Path.Combine(CoreSetup.BT, "giserver/ini/loc"))
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        Assert.True(GistCore.InstalledInfos.GetInstallationInfo(gd))
        ' After a second call the counts are still 1, so reading twice adds no duplicates.
        Assert.True(GistCore.InstalledInfos.GetInstallationInfo(gd))
        Assert.True(gd.ActiveGIS.Installazioni.ContainsKey("SIG1"))
        Assert.Equal(1, gd.ActiveGIS.LocalNames.Count)
        Assert.Equal(1, gd.ActiveGIS.SelectedServersCount)
        ' The empty sigla folder OLD is deleted, while SIG1 is written to loc/listasigle.ini.
        Assert.False(Directory.Exists(Path.Combine(CoreSetup.BT, "GiDesk/OLD")))
        Assert.Contains("SIG1", File.ReadAllText(Path.Combine(CoreSetup.BT, "giserver/ini/loc/listasigle.ini")))
    End Sub

    <Fact>
    Public Sub ClientSiglaIni_ThinOptionsNameTheGivenSigla()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        gd.Modes.GistallerType = Enums.e__GistallerType.NET_LOCALS_ONLY
        gd.UpdatingCOBOL.Version = Enums.e__COBOL.COBOL_7032
        ' The sigla to install is SIG1, but the call names CLI2, and the thin options must end
        ' with -w CLI2.
        gd.ActiveGIS.InfoSiglaToInstall.Nome = "SIG1"
        Dim t_ini As String = CoreSetup.Write("bt/GiDesk/CLI2/ini/sigla.ini", "[ACUCORP]", "OpzioniThin=old")
        CoreSetup.Write("bt/GiDesk/Gis/ini/sigla.ini", "[GIDESK]", "Versione=3.4.0000.0000")
        Assert.True(GistCore.DesktopMenu.UpdateSiglaIni_Sigla(gd, False, "CLI2"))
        Assert.Matches("OpzioniThin=.*<connection> -w CLI2\s", File.ReadAllText(t_ini))
    End Sub

    <Fact>
    Public Sub ZipAndUnzip_KeepTheTreeAndTheLogTellsTheSteps()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        CoreSetup.Write("zipsrc/a.txt", "a")
        CoreSetup.Write("zipsrc/sub/b.txt", "b")
        Directory.CreateDirectory(Path.Combine(CoreSetup.Root, "zipsrc/empty"))
        Dim t_zip As String = Path.Combine(CoreSetup.Root, "out.zip")
        ' The source holds a nested file and an empty folder, and the unzip must restore both.
        GistCore.Zipper.ZipDir(Path.Combine(CoreSetup.Root, "zipsrc"), t_zip)
        Dim t_out As String = Path.Combine(CoreSetup.Root, "unzipped")
        Assert.True(New GistCore.UnZipper().UnZipDirectory(gd, t_out, t_zip, Nothing))
        Assert.Equal("b", File.ReadAllText(Path.Combine(t_out, "sub/b.txt")).Trim)
        Assert.True(Directory.Exists(Path.Combine(t_out, "empty")))
        GistCore.Logging.Writelog("zip done")
        ' 16385 more lines go to the log before StopLog. The asserts below expect the closing line
        ' and a CheckLogSize entry.
        For t_line As Integer = 1 To 16385
            GistCore.Logging.Writelog("line " & t_line)
        Next
        GistCore.Logging.StopLog()
        Dim t_log As String = File.ReadAllText(Path.Combine(CoreSetup.GisTemp, "Gistaller.logs/logclient/test.log"))
        ' Each line starts with a time of four dot-separated fields, then a bracket holding one
        ' digit.
        Assert.Matches("\d\d\.\d\d\.\d\d\.\d\d\d - \[ \d\]\.*zip done", t_log)
        Assert.Contains("Chiusura Logfile Gistaller", t_log)
        Assert.Contains("CheckLogSize: ", t_log)
    End Sub

    <Fact>
    Public Sub Unzip_ReportsAFileItCannotWrite()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        CoreSetup.Write("zipbad/a.txt", "a")
        Dim t_zip As String = Path.Combine(CoreSetup.Root, "bad.zip")
        GistCore.Zipper.ZipDir(Path.Combine(CoreSetup.Root, "zipbad"), t_zip)
        Dim t_out As String = Path.Combine(CoreSetup.Root, "unzipbad")
        ' A folder named a.txt blocks the file the archive must write, so UnZipDirectory, run
        ' through AnsweringBoxes, has to return False.
        Directory.CreateDirectory(Path.Combine(t_out, "a.txt"))
        Assert.False(CoreSetup.AnsweringBoxes(Function() New GistCore.UnZipper().UnZipDirectory(gd, t_out, t_zip, Nothing)))
    End Sub

    <Fact>
    Public Sub PCList_HoldsThisMachine()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        Dim t_hosts As SortedList = GistCore.CoreSupportFx.GetPCList(gd)
        ' Keys are host names followed by @, and this machine's name must be among them.
        Assert.Contains(t_hosts.Keys.Cast(Of String), Function(k) k.StartsWith(Environment.MachineName & "@"))
    End Sub
End Class

Public Class ProductListTests
    <Fact>
    Public Sub ProductList_IsReadByNameAndDescription()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        CoreSetup.Write("gistemp/Gistaller/autosetup/Gistudio/ElencoProdotti.ini", "Ini_Lista", "Ini_Prodotto", "Nome=PAGHE",
                        "Desc=Paghe e stipendi", "NomeProdotto=GISPAGHE", "Fine_Prodotto", "Ini_Prodotto", "Nome=SENZA", "Desc=Senza nome interno",
                        "Fine_Prodotto", "Fine_Lista")
        Assert.True(GistCore.Storage.Get_EleProdIni(gd, False))
        ' Entries are keyed by Desc and by Nome. SENZA has no NomeProdotto line and is not keyed
        ' by its Nome.
        Dim t_info As GisTypeLib.Structures.s__InfoProdotto = CType(gd.Product.ElencoProdotti("Paghe e stipendi"), GisTypeLib.Structures.s__InfoProdotto)
        Assert.Equal("GISPAGHE", t_info.NomeInterno)
        Assert.True(gd.Product.ElencoProdotti.ContainsKey("PAGHE"))
        Assert.False(gd.Product.ElencoProdotti.ContainsKey("SENZA"))
    End Sub
End Class
