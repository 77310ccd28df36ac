Imports GisTypeLib

''' <summary>A real FTP server on this machine (Debian's pyftpdlib) serving $R/ftproot, the server's application root.</summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' Each server gets its own new folder under the shared root. A pack left behind by one test
    ''' therefore never shows up in another test's remote tree.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(CoreSetup.Root, "ftproot_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly m_process As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' A listener bound to port 0 lets the system choose a free loopback port. Its number is
        ' read back, and the listener is stopped so that the FTP process can bind that port
        ' itself.
        Dim t_probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        t_probe.Start()
        Port = CType(t_probe.LocalEndpoint, Net.IPEndPoint).Port
        t_probe.Stop()
        ' pyftpdlib listens on loopback only. The -w flag gives the single user gis write access,
        ' and "secret" is its password. The folder path is quoted so that it stays one argument
        ' even if it contains spaces.
        m_process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -w -u gis -P secret -d """ & Folder & """") With {.UseShellExecute = False})
        ' Waits for the server to accept TCP connections: up to 50 attempts, 200 ms apart, which
        ' is about ten seconds. The first successful connect ends the loop. If no attempt
        ' succeeds, the constructor still returns and the transfer under test fails instead.
        For t_try As Integer = 1 To 50
            Try
                ' The connection is opened and closed at once; it only shows that the port is now
                ' being served.
                Using t_client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    ''' <summary>The connection ini GistCore reads for a server, here with this password.</summary>
    Public Sub WriteIni(ByVal p_path As String, ByVal p_password As String)
        Directory.CreateDirectory(Path.GetDirectoryName(p_path))
        ' Writes the [FTP] section with this server's loopback address and port and the login gis.
        ' The password is the caller's, so passing anything other than "secret" produces a
        ' connection the server refuses.
        File.WriteAllLines(p_path, {"[FTP]", "gftp_IpServer=127.0.0.1", "gftp_PortaRemota=" & Port, "gftp_Login=gis", "gftp_Pwd=" & p_password, "gftp_PathCompleto=NO"})
    End Sub

    ''' <summary>
    ''' Kills the server and waits for it to exit, so its port is free once the Using block of a
    ''' test ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_process.Kill()
        m_process.WaitForExit()
    End Sub
End Class

''' <summary>
''' Packs and patches sent to the server's history by FTP, the remote folder cleared by a server
''' command (the COBOL runtime stand-in), and the tally file fetched back.
''' </summary>
Public Class FtpTransferTests

    ''' <summary>
    ''' Starts from the server-command setup and then switches to a remote layout and the AcuGT
    ''' product. It points gisroot.ini and the GlobalData root at the FTP folder. The connection
    ''' ini's name begins with srv01, the server name ServerGlobalData sets.
    ''' </summary>
    Private Shared Function FtpGlobalData(ByVal p_server As FtpServer, ByVal p_password As String) As GistCore.GlobalData
        Dim gd As GistCore.GlobalData = ServerCommandTests.ServerGlobalData()
        gd.ActiveGIS.GisLayout = Enums.e__GisLayout.Is_A_RemoteUnx
        gd.Product.GistallerProduct = Enums.e__GistallerProduct.AcuGT
        CoreSetup.Write("gistemp/Gistaller.tmp/infoserver/gisroot.ini", "[GIS]", "GisRoot=" & p_server.Folder)
        CoreSetup.Write("gistemp/Gistaller.tmp/infoserver/GIS.ini", "[GIS]", "OS=WinOS")
        gd.Ini.gisrootini.GisAppliRootPath = p_server.Folder
        p_server.WriteIni(Path.Combine(gd.Paths.GisTmpInfoserverDir, "srv01_ftp.ini"), p_password)
        ' Registers the GISPAGHE pack with two archives, whose history folder is H2024.
        TransferTests.AddPack(gd)
        Return gd
    End Function

    <Fact>
    Public Sub ProductPack_IsSentIntoANewHistoryFolder()
        Using t_server As New FtpServer
            Dim gd As GistCore.GlobalData = FtpGlobalData(t_server, "secret")
            ' This file sits directly in the history folder the pack goes to. The test expects it
            ' to be gone after the transfer, so the folder is cleared before the pack is uploaded
            ' below it.
            Dim t_stale As String = Path.Combine(t_server.Folder, "GiStorico/GISPAGHE/H2024/old.txt")
            Directory.CreateDirectory(Path.GetDirectoryName(t_stale))
            File.WriteAllText(t_stale, "old")

            Assert.True(GistCore.RemoteDataTransport.CopiaAutoUpdateGISSulServer(gd, gd.Product.PackProdottoAttivo))

            Assert.False(File.Exists(t_stale))
            Assert.True(File.Exists(Path.Combine(t_server.Folder, "GiStorico/GISPAGHE/H2024/GISPAGHE/ini/GISPAGHE.def")))
            ' AddPack writes each archive's own name as its content, so reading "b.zip" back shows
            ' the file arrived whole.
            Assert.Equal("b.zip", File.ReadAllText(Path.Combine(t_server.Folder, "GiStorico/GISPAGHE/H2024/GISPAGHE/ARKIVE/b.zip")).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub PatchesGoUpAndTheTallyFileComesBack()
        Using t_server As New FtpServer
            Dim gd As GistCore.GlobalData = FtpGlobalData(t_server, "secret")
            TransferTests.AddPatches()

            Assert.True(GistCore.RemoteDataTransport.CopiaPreGideskSuStorico(gd))
            Assert.True(GistCore.RemoteDataTransport.CopiaPreGiserver(gd))
            Assert.True(File.Exists(Path.Combine(t_server.Folder, "GiStorico/GiDesk/mp/mp.zip")))
            Assert.True(File.Exists(Path.Combine(t_server.Folder, "GiStorico/giserver/giserverUpd.ini")))

            ' Puts a tally file in the server's .GPIACU folder for the download below to fetch.
            Directory.CreateDirectory(Path.Combine(t_server.Folder, "GiStorico/.GPIACU"))
            File.WriteAllText(Path.Combine(t_server.Folder, "GiStorico/.GPIACU/tly.w"), "tally")
            CoreSetup.Write("gistemp/GisUpdates/gisroot.ini", "[GIS]", "GisRoot=" & t_server.Folder)
            CoreSetup.Write("gistemp/GisUpdates/infogiserver.ini", "[giserver]", "giserverDir=C:\GIS\giserver")
            t_server.WriteIni(Path.Combine(CoreSetup.GisTemp, "GisUpdates/GIS_ftp.ini"), "secret")
            Assert.True(GistCore.RemoteDataTransport_FTP.CopiaTlyFromServer(gd))
            ' The download lands below the BTech root in GiDesk/DEMO/.tly, where DEMO is the site
            ' name ServerGlobalData sets.
            Assert.Equal("tally", File.ReadAllText(Path.Combine(CoreSetup.BT, "GiDesk/DEMO/.tly/tly.w")).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLogin_StopsTheTransfer()
        Using t_server As New FtpServer
            Dim gd As GistCore.GlobalData = FtpGlobalData(t_server, "wrong")
            ' The login fails, so the call is expected to return False. AnsweringBoxes presses
            ' Return on any message box shown meanwhile, so the test does not hang.
            Assert.False(CoreSetup.AnsweringBoxes(Function() GistCore.RemoteDataTransport.CopiaAutoUpdateGISSulServer(gd, gd.Product.PackProdottoAttivo)))
            ' A refused login must leave no product folder behind in the history.
            Assert.False(Directory.Exists(Path.Combine(t_server.Folder, "GiStorico/GISPAGHE/H2024/GISPAGHE")))
        End Using
    End Sub
End Class
