Imports GisTypeLib

''' <summary>
''' Packs and patches sent to the server's history, and the updater deployed, by COPY: with the
''' local installer $R/srv stands for the server.
''' </summary>
Public Class TransferTests
    ''' <summary>
    ''' Relative to the shared root; the pack folder inside the installer's autosetup tree.
    ''' </summary>
    Const k__AP As String = "gistemp/Gistaller/autosetup/Gistudio/AP/"

    ''' <summary>
    ''' With the local installer on, transfers are plain copies, and the srv folder below the shared
    ''' root plays the server's application root.
    ''' </summary>
    Private Shared Function CopyGlobalData() As GistCore.GlobalData
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        gd.Modes.UseLocalInstaller = True
        gd.Paths.gisrootLocalpath = Path.Combine(CoreSetup.Root, "srv")
        AddPack(gd)
        Return gd
    End Function

    ''' <summary>The GISPAGHE pack in the installer (two archives, its lists) as the active pack.</summary>
    Public Shared Sub AddPack(ByVal gd As GistCore.GlobalData)
        ' Shared with the FTP tests, so both transports send the same pack.
        gd.Product.InfoProdottoAttivo = New Structures.s__InfoProdotto With {.NomeInterno = "GISPAGHE", .Desc = "Paghe"}
        Dim t_list As New SortedList
        For Each t_zip As String In {"a.zip", "b.zip"}
            CoreSetup.Write(k__AP & "GISPAGHE/ARKIVE/" & t_zip, t_zip)
            ' The list is keyed by archive file name, and each archive's content is that same
            ' name.
            t_list.Add(t_zip, New Structures.s__Archivio With {.ZipFileName = t_zip})
        Next
        ' gProDir and gStoDir give the same folders as DirProdotto and DirStorico below, so the
        ' pack ends up in GiStorico/GISPAGHE/H2024/GISPAGHE.
        CoreSetup.Write(k__AP & "GISPAGHE/ini/GISPAGHE.def", "gProDir=GISPAGHE", "gStoDir=H2024")
        CoreSetup.Write(k__AP & "GISPAGHE/ini/GISPAGHE.ini", "Ini_Prodotto")
        gd.Product.PackProdottoAttivo = New Structures.s__ProductPacking With {.DirProdotto = "GISPAGHE", .DirStorico = "H2024", .ListaArchivi = t_list}
    End Sub

    ''' <summary>The pack's GiDesk and giserver patches.</summary>
    Public Shared Sub AddPatches()
        ' GiDesk.upd holds an executable, its version ini and mp.zip. giserver.upd holds one zip,
        ' which its ini names through SetupFileName.
        CoreSetup.Write(k__AP & "GISPAGHE/pre/GiDesk.upd/x.exe", "exe")
        CoreSetup.Write(k__AP & "GISPAGHE/pre/GiDesk.upd/GiDeskUpd.ini", "[PREGIDESK]", "Version=3.5.0.0")
        CoreSetup.Write(k__AP & "GISPAGHE/pre/GiDesk.upd/mp.zip", "mp")
        CoreSetup.Write(k__AP & "GISPAGHE/pre/giserver.upd/gs.zip", "gs")
        CoreSetup.Write(k__AP & "GISPAGHE/pre/giserver.upd/giserverUpd.ini", "[PREGISERVER]", "SetupFileName=gs.zip")
    End Sub

    <Fact>
    Public Sub ProductPack_IsCopiedIntoANewHistoryFolder()
        Dim gd As GistCore.GlobalData = CopyGlobalData()
        Dim t_stale As String = CoreSetup.Write("srv/GiStorico/GISPAGHE/H2024/old.txt", "old")

        Assert.True(GistCore.RemoteDataTransport.CopiaAutoUpdateGISSulServer(gd, gd.Product.PackProdottoAttivo))

        Assert.False(File.Exists(t_stale))
        Dim t_hist As String = Path.Combine(CoreSetup.Root, "srv/GiStorico/GISPAGHE/H2024/GISPAGHE")
        Assert.True(File.Exists(Path.Combine(t_hist, "ini/GISPAGHE.def")))
        Assert.True(File.Exists(Path.Combine(t_hist, "ARKIVE/b.zip")))
    End Sub

    <Fact>
    Public Sub GiDeskAndGiserverPatches_GoToTheirHistoryFolders()
        Dim gd As GistCore.GlobalData = CopyGlobalData()
        AddPatches()

        Assert.True(GistCore.RemoteDataTransport.CopiaPreGideskSuStorico(gd))
        Assert.True(GistCore.RemoteDataTransport.CopiaPreGiserver(gd))

        Dim t_hist As String = Path.Combine(CoreSetup.Root, "srv/GiStorico")
        ' The GiDesk ini goes into upd and the zip into mp, while both giserver files land
        ' directly in giserver.
        Assert.True(File.Exists(Path.Combine(t_hist, "GiDesk/upd/GiDeskUpd.ini")))
        Assert.True(File.Exists(Path.Combine(t_hist, "GiDesk/mp/mp.zip")))
        Assert.True(File.Exists(Path.Combine(t_hist, "giserver/gs.zip")))
        Assert.True(File.Exists(Path.Combine(t_hist, "giserver/giserverUpd.ini")))

        ' A second zip in giserver.upd makes the giserver copy fail. The file is deleted
        ' afterwards because the installer tree is shared by every test in the run.
        CoreSetup.Write(k__AP & "GISPAGHE/pre/giserver.upd/gs2.zip", "gs2")
        Assert.False(GistCore.RemoteDataTransport.CopiaPreGiserver(gd))
        File.Delete(Path.Combine(CoreSetup.Root, k__AP & "GISPAGHE/pre/giserver.upd/gs2.zip"))
    End Sub

    <Fact>
    Public Sub UpdaterAndAcurtFiles_AreDeployedToTheServer()
        Dim gd As GistCore.GlobalData = CopyGlobalData()
        ' Marks the server info as already read, so the deploy uses the infogiserver.ini written
        ' below for the server's folder.
        gd.UIforms.IsInfoDbpRead = True
        Dim t_server As String = Path.Combine(CoreSetup.Root, "srv/giserver")
        For Each t_dir As String In {"bin", "code", "ini"}
            Directory.CreateDirectory(Path.Combine(t_server, t_dir))
        Next
        CoreSetup.Write("gistemp/Gistaller.tmp/infoserver/infogiserver.ini", "[giserver]", "giserverDir=" & t_server)
        CoreSetup.Write("gistemp/Gistaller.tmp/infoserver/GIS.ini", "[GIS]", "OS=WinOS")
        ' GisWindows.exe sits at the autosetup root, not in WinOS/bin, yet the test expects it in
        ' the server's bin as well.
        CoreSetup.Write("gistemp/Gistaller/autosetup/GisWindows.exe", "exe")
        For Each t_file As String In CoreSetup.UpdaterFiles
            CoreSetup.Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/bin/" & t_file, t_file)
        Next
        CoreSetup.Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/code/GIST0006.acu", "6")
        CoreSetup.Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/code/GIST0007.acu", "7")
        CoreSetup.Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/ACURT.0.ini", "[ACU]")
        CoreSetup.Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/ACURT.Gistaller.ini", "[GISTALLER]")

        Assert.True(GistCore.RemoteDataTransport_COPY.CopyFile_MasterUpdater(gd))
        ' The ACURT step is expected to place the code files in the server's code folder and both
        ' ini files in its ini folder.
        Assert.True(GistCore.RemoteDataTransport_COPY.CopyFile_ACURTx(gd, gd.Product.PackProdottoAttivo))

        Assert.True(File.Exists(Path.Combine(t_server, "bin/gisupdate.exe")))
        Assert.True(File.Exists(Path.Combine(t_server, "bin/GiSystemInfo.dll")))
        Assert.True(File.Exists(Path.Combine(t_server, "bin/GisWindows.exe")))
        Assert.True(File.Exists(Path.Combine(t_server, "code/GIST0007.acu")))
        Assert.True(File.Exists(Path.Combine(t_server, "ini/ACURT.0.ini")))
        Assert.True(File.Exists(Path.Combine(t_server, "ini/ACURT.Gistaller.ini")))
    End Sub
End Class
