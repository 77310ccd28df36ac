Imports GisTypeLib

''' <summary>
''' Server commands through the remote thin client, which ACURT.Gistaller.ini names: here the COBOL
''' runtime stand-in, with gisupdate.exe deployed in the server's bin.
''' </summary>
Public Class ServerCommandTests

    ''' <summary>
    ''' Shared so that the FTP tests can build on it. It names AcuRuntime.exe from the test output
    ''' folder as the thin client. It deploys the updater files into the server's bin, then sets up
    ''' GlobalData as an empty site with site name DEMO and server srv01.
    ''' </summary>
    Public Shared Function ServerGlobalData() As GistCore.GlobalData
        Dim t_bin As String = AppDomain.CurrentDomain.BaseDirectory
        ' The key suffix 8032 matches the COBOL version written by WriteSystemFile. The
        ' angle-bracket placeholders are left for the command builder to fill in.
        CoreSetup.Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/ACURT.Gistaller.ini", "[GISTALLER]",
                        "THINCMD=" & Path.Combine(t_bin, "AcuRuntime.exe"), "THINPARMS_8032=<server> <porta> <caller><fx> <delim> '<parms>'", "THINWDIR=%gistemp%")
        For Each t_dir As String In {"gistemp/Gistaller.tmp/rtnparms", "gistemp/Gistaller.locks", "gistemp/Gistaller.logs/logserver", "bt/giserver/bin"}
            Directory.CreateDirectory(Path.Combine(CoreSetup.Root, t_dir))
        Next
        For Each t_file As String In CoreSetup.UpdaterFiles
            ' Overwrite is on because every test calls this setup again on the same shared root.
            File.Copy(Path.Combine(t_bin, t_file), Path.Combine(CoreSetup.BT, "giserver/bin", t_file), True)
        Next
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        gd.ActiveGIS.GisLayout = Enums.e__GisLayout.Is_A_EmptySite
        gd.ActiveGIS.InfoSiglaToInstall.Nome = "DEMO"
        gd.UIforms.NomeIpServer = "srv01"
        Return gd
    End Function

    <Fact>
    Public Sub UserLocksAndCobolAutopatch_AreAnsweredByTheServer()
        Dim gd As GistCore.GlobalData = ServerGlobalData()
        Assert.True(GistCore.RemoteExecute.GistUserLocks_GetSet(gd))
        ' The server's answer for the site DEMO comes back as the first line of gistatus.rtn.
        Assert.Equal("DEMO=0", File.ReadAllLines(Path.Combine(CoreSetup.GisTemp, "Gistaller.tmp/rtnparms/gistatus.rtn"))(0))
        Assert.True(GistCore.RemoteExecute.AutoPatch_CobolZero(gd))
        Assert.True(GistCore.RemoteExecute.AutoPatch_CobolALL(gd))
    End Sub

    <Fact>
    Public Sub ClearRemoteDirectory_EmptiesTheFolderBelowARootWithSpaces()
        Dim gd As GistCore.GlobalData = ServerGlobalData()
        ' This root contains a space, so the ${GISTUDIO} path has to survive the trip to the
        ' server as a single argument.
        gd.Ini.gisrootini.GisAppliRootPath = Path.Combine(CoreSetup.Root, "srv root")
        Dim t_junk As String = CoreSetup.Write("srv root/GiStorico/GISPAGHE/old.txt", "old")
        Assert.True(GistCore.RemoteExecute.ClearRemoteDirectory(gd, "${GISTUDIO}/GiStorico/GISPAGHE"))
        Assert.False(File.Exists(t_junk))
        ' The folder's content is removed, but the folder itself remains.
        Assert.True(Directory.Exists(Path.GetDirectoryName(t_junk)))
    End Sub

    <Fact>
    Public Sub InstalledSigInfo_IsTransferredFromTheServer()
        Dim gd As GistCore.GlobalData = ServerGlobalData()
        ' SIG1 is the only folder under dbp/sigle, so the returned list must consist of exactly
        ' that one name.
        Directory.CreateDirectory(Path.Combine(CoreSetup.BT, "giserver/dbp/sigle/SIG1"))
        CoreSetup.Write("bt/giserver/ini/GIS.ini", "[GIS]", "OS=WinOS")
        gd.Product.SelectedName = "GISPAGHE"
        gd.Product.ElencoProdotti = New Hashtable From {{"GISPAGHE", New Structures.s__InfoProdotto With {.NomeInterno = "GISPAGHE", .Desc = "Paghe"}}}
        Assert.True(GistCore.RemoteExecute.Get_ExistDirInstalledSigInfo(gd))
        Assert.Equal({"SIG1"}, File.ReadAllLines(gd.Paths.ServerSigListTempPath))
        Assert.True(File.Exists(Path.Combine(gd.Paths.GisTmpInfoserverDir, "Prodotti.lst")))
    End Sub

    <Fact>
    Public Sub GisUpdateAnswers_SetThePatchFlagsOrReportAFailure()
        Dim gd As GistCore.GlobalData = ServerGlobalData()
        CoreSetup.Write("bt/giserver/ini/gisroot.ini", "[GIS]", "GisRoot=" & Path.Combine(CoreSetup.Root, "gisroot"))
        CoreSetup.Write("bt/giserver/ver/v_server.ini", "[VERSIONINFO]", "V_GISERVER=2.8.0.0")
        CoreSetup.Write("gisroot/GiStorico/GiDesk/upd/GiDeskUpd.ini", "[PREGIDESK]", "Version=3.5.0.0")
        Assert.True(GistCore.RemoteExecute.ExecServerSideCommand(gd, "f6X(_gisupdate)", ",", "Interactive,N,f6X(ckver),2.9.0.0,null"))
        Assert.True(gd.Patching.IsServerPatchRequired)

        ' Without v_server.ini no installed version can be read, and the same command is expected
        ' to report failure. Its message boxes are answered automatically.
        File.Delete(Path.Combine(CoreSetup.BT, "giserver/ver/v_server.ini"))
        Assert.False(CoreSetup.AnsweringBoxes(Function() GistCore.RemoteExecute.ExecServerSideCommand(gd, "f6X(_gisupdate)", ",", "Interactive,N,f6X(ckver),2.9.0.0,null")))
    End Sub
End Class
