Imports GisTypeLib
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One server-and-client tree for the whole test run ($R/win the system file, $R/gistemp GISTEMP
''' and TEMP, $R/bt the BTech root), and a GlobalData set up as the program does it.
''' </summary>
Public Module CoreSetup
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "gistcore_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly GisTemp As String = Path.Combine(Root, "gistemp")
    Public ReadOnly BT As String = Path.Combine(Root, "bt")
    ''' <summary>gisupdate.exe and the libraries it is deployed with on a server.</summary>
    Public ReadOnly UpdaterFiles As String() = {"gisupdate.exe", "GisHelperFx.dll", "GisIniFile.dll", "GisTypeLib.dll", "GSysFile.dll", "GiSystemInfo.dll", "ICSharpCode.SharpZipLib.dll"}

    Sub New()
        For Each t_dir As String In {"gistemp/Gistaller.logs/logclient", "gistemp/Gistaller.boot", "gistemp/Gistaller.tmp", "win", "bt/giserver/ini"}
            Directory.CreateDirectory(Path.Combine(Root, t_dir))
        Next
        Environment.SetEnvironmentVariable("TEMP", GisTemp)
        Environment.SetEnvironmentVariable("SystemRoot", Path.Combine(Root, "win"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "reg"))
    End Sub

    Public Sub WriteSystemFile()
        Write("win/GISTALLER_V7.SYS", "[SECTION_OS]", "@PROP::OSPA=64", "[SECTION_DIRECTORY]", "@PROP::TEMP=" & GisTemp,
              "@PROP::SYSTEMDRIVE=", "@PROP::SYSTEMDIR=" & BT, "@PROP::APPLIDRIVE=", "@PROP::APPLIDIR=" & Path.Combine(Root, "gisroot"),
              "[SECTION_COBOL]", "@PROP::GIDESKCOBOL=8032", "@PROP::GIDESKCOBOL_LASTRUN=8032", "@PROP::SERVERCOBOL=8032",
              "@PROP::SERVERCOBOL_LASTRUN=8032", "[SECTION_OPTIONS]", "@PROP::DEBUGLEVEL=0", "[SECTION_INSPRODUCT]")
    End Sub

    ''' <summary>Writes a text file below Root, creating its folder.</summary>
    Public Function Write(ByVal p_relpath As String, ByVal ParamArray p_lines() As String) As String
        Dim t_path As String = Path.Combine(Root, p_relpath)
        Directory.CreateDirectory(Path.GetDirectoryName(t_path))
        File.WriteAllLines(t_path, p_lines)
        Return t_path
    End Function

    ''' <summary>
    ''' GistCore's own start: defaults, system file, log, paths, settings; on a fresh system file and
    ''' a GistSettings.ini of these lines (none: no such file).
    ''' </summary>
    Public Function NewGlobalData(ByVal ParamArray p_settings() As String) As GistCore.GlobalData
        WriteSystemFile()
        File.Delete(Path.Combine(GisTemp, "Gistaller.boot/GistSettings.ini"))
        If p_settings.Length > 0 Then Write("gistemp/Gistaller.boot/GistSettings.ini", p_settings)
        Dim gd As New GistCore.GlobalData
        gd.AssignDefaultGlobalValues()
        Assert.True(GistCore.Storage.Get_GISTALLERSYS(gd))
        GistCore.Logging.StartLog(Path.Combine(GisTemp, "Gistaller.logs/logclient/test.log"))
        gd.ReAssignGlobalVars()
        Assert.True(GistCore.Storage.Get_GistSettings(gd))
        Return gd
    End Function

    ''' <summary>Runs p_call while pressing Return on every box it shows.</summary>
    Public Function AnsweringBoxes(Of T)(ByVal p_call As Func(Of T)) As T
        Dim t_done As Boolean = False
        Dim t_presser As New Threading.Thread(Sub()
                                                  Do Until t_done
                                                      Threading.Thread.Sleep(500)
                                                      Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False}).WaitForExit()
                                                  Loop
                                              End Sub)
        t_presser.Start()
        Try
            Return p_call()
        Finally
            t_done = True
            t_presser.Join()
        End Try
    End Function
End Module
