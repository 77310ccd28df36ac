Imports GisTypeLib

''' <summary>What GistCore runs and checks on the local machine: the prerequisites pack and the COBOL licences.</summary>
Public Class LocalMachineTests

    <Fact>
    Public Sub PrerequisitesPack_IsUnpackedAndItsSetupRunInItsFolder()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        gd.Modes.UseLocalInstaller = True
        Dim t_zip As String = Path.Combine(CoreSetup.Root, "prereq.zip")
        File.Delete(t_zip)
        Using t_archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(t_zip, IO.Compression.ZipArchiveMode.Create)
            ' A managed program runs without an execute bit: the setup stand-in lays "release" in its folder.
            IO.Compression.ZipFileExtensions.CreateEntryFromFile(t_archive, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JdkSelfExtract.exe"), "SETUP.cmd")
        End Using
        Dim t_dir As String = CoreSetup.Write("prereq/old.txt", "old")
        Dim t_pack As New Structures.s__Archivio With {.ZipFilePath = t_zip, .UnzipDir = Path.GetDirectoryName(t_dir)}

        Assert.True(GistCore.PreReq.Install(gd, t_pack))
        Assert.True(File.Exists(Path.Combine(CoreSetup.Root, "prereq/release")))
        Assert.False(File.Exists(t_dir))
    End Sub

    <Fact>
    Public Sub CobolLicences_AreMissingWithoutTheirFiles()
        Dim gd As GistCore.GlobalData = CoreSetup.NewGlobalData()
        Assert.False(GistCore.ACUhelper.ExistAcuCVMlicense(gd))
        Assert.False(GistCore.ACUhelper.ExistAcuconnectLicense(gd))
    End Sub
End Class
