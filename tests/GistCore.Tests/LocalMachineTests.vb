Imports GisTypeLib

''' <summary>What GistCore checks on the local machine: the COBOL licences.</summary>
Public Class LocalMachineTests

    <Fact>
    Public Sub CobolLicences_AreMissingWithoutTheirFiles()
        ' A freshly set-up GlobalData has no licence files, so both checks are expected to return
        ' False.
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        Assert.False(GistCore.ACUhelper.ExistAcuCVMlicense(gd))
        Assert.False(GistCore.ACUhelper.ExistAcuconnectLicense(gd))
    End Sub
End Class

''' <summary>The Windows services, here the files of the service manager stand-in's folder.</summary>
Public Class ServiceTests

    <Fact>
    Public Sub Services_AreFoundStoppedAndStarted_AndAcuConnectIsSeenOnItsPort()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        ' Points service lookups at a folder in which each file is named after a service and holds
        ' its state as text.
        Environment.SetEnvironmentVariable("GIST_SERVICES_DIR", Path.Combine(CoreSetup.Root, "services"))
        ' The name carries port 5632, the same value as PortaAthin in the GIS_acu.ini written
        ' below. The status check at the end looks this service up through that pairing.
        Dim t_acuconnect As String = CoreSetup.Write("services/AcuConnect 5632", "Running")
        CoreSetup.Write("services/FileZilla Server", "Stopped")
        Dim t_paused As String = CoreSetup.Write("services/GisPaused", "Paused")
        Dim t_commanded As String = CoreSetup.Write("services/GisCommanded", "Running")
        Assert.True(GistCore.Storage.Get_GisAcuini(gd, CoreSetup.Write("bt/giserver/ini/GIS_acu.ini", "[ACU]", "AcuHost=srv01", "PortaAthin=5632", "AcuVersion=8032", "AcuVersionFolder=800")))
        ' Creates the AcuConnect folder named by the ini that was just read, so the status check
        ' can find an installation.
        Directory.CreateDirectory(gd.ActiveGIS.COBOL.AcuConnectDir)

        Dim t_services As New GistCore.OServices
        Assert.True(t_services.SearchServiceByName(gd, "FileZilla Server"))
        ' No file has this name, so the service is not found.
        Assert.False(t_services.SearchServiceByName(gd, "Spooler"))
        Assert.False(t_services.IsServiceRunning(gd, "FileZilla Server"))
        Assert.True(t_services.StartService(gd, "FileZilla Server"))
        Assert.True(t_services.IsServiceRunning(gd, "FileZilla Server"))
        Assert.True(t_services.StopServiceByName(gd, "AcuConnect 5632"))
        Assert.Equal("Stopped", File.ReadAllText(t_acuconnect).Trim())
        ' A paused service must end up Running once it is started.
        Assert.True(t_services.StartService(gd, "GisPaused"))
        Assert.Equal("Running", File.ReadAllText(t_paused).Trim())
        ' a custom command that leaves the service running is followed by a plain stop
        Assert.True(t_services.StopServiceByName(gd, "GisCommanded", 128))
        Assert.Equal("Stopped", File.ReadAllText(t_commanded).Trim())
        t_services.ReleaseAll()

        Dim t_any, t_active, t_updating, t_running, t_registered As Boolean
        ' The five flags come back through ByRef parameters. The service was stopped above, so it
        ' is expected to be registered and active but not running.
        GistCore.ACUhelper.Get_AcuConnectStatus(gd, t_any, t_active, t_updating, t_running, t_registered)
        Assert.True(t_registered)
        Assert.False(t_running)
        Assert.True(t_active)
    End Sub
End Class
