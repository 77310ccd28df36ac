<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A client machine for one install: $R/win the system file, $R/gistemp GISTEMP and TEMP with the
''' installer's autosetup tree (the CLIPACK pack, the product list, the server's pre ini files, the
''' COBOL runtime stand-in as thin client) and, as the current folder, client.zip and setup.sh;
''' $R/bt the BTech root; $R/home and $R/reg the Mono registry.
''' </summary>
Public Class ClientTree
    Implements IDisposable

    ''' <summary>
    ''' TEMP and the machine registry of in-process runs: GistCore and Mono keep the folders they
    ''' first meet, so every tree of this process shares them.
    ''' </summary>
    Shared ReadOnly ProcessTemp As String = Path.Combine(Path.GetTempPath(), "gistclient_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Each tree gets its own folder under the system temp path. Only the Shared ProcessTemp is
    ''' common to all trees of the process.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "gistclient_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Property GisTemp As String = Path.Combine(Root, "gistemp")
    Public ReadOnly Property BT As String = Path.Combine(Root, "bt")

    Public Sub New()
        ' Created up front so the log folder the tests read, and bt/giserver/ini, exist before any
        ' run.
        Directory.CreateDirectory(Path.Combine(Root, "gistemp/Gistaller.logs/logclient"))
        Directory.CreateDirectory(Path.Combine(Root, "bt/giserver/ini"))
        ' The system file points TEMP at GisTemp and SYSTEMDIR at BT. It starts with GIDESKCOBOL
        ' at 7032 while the last run's is 9032, and the first install test expects 9032
        ' afterwards.
        Write("win/GISTALLER_V7.SYS", "[SECTION_OS]", "@PROP::OSPA=64", "[SECTION_DIRECTORY]", "@PROP::TEMP=" & GisTemp,
              "@PROP::SYSTEMDRIVE=", "@PROP::SYSTEMDIR=" & BT, "@PROP::APPLIDRIVE=", "@PROP::APPLIDIR=" & Path.Combine(Root, "gisroot"),
              "[SECTION_COBOL]", "@PROP::GIDESKCOBOL=7032", "@PROP::GIDESKCOBOL_LASTRUN=9032", "@PROP::SERVERCOBOL=7032",
              "@PROP::SERVERCOBOL_LASTRUN=9032", "[SECTION_OPTIONS]", "@PROP::DEBUGLEVEL=0", "[SECTION_INSPRODUCT]")
        ' Unattended by default; a test switches it off by calling Settings again.
        Settings("IsOn=true")
        Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/pre/GIS.ini", "[GIS]", "TrasportoDati=ftp", "OS=WinOS")
        Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/pre/GIS_acu.ini", "[ACU]", "AcuHost=srv01", "PortaAthin=5632", "AcuVersion=9032", "AcuVersionFolder=900")
        Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/pre/GIS_ftp.ini", "[FTP]", "gftp_NomeServer=${nomeserver}")
        Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/pre/gisroot.ini", "[GIS]", "GisRoot=" & Path.Combine(Root, "gisroot"))
        ' The product list maps Nome CLI to the internal name CLIPACK, the only pack Prodotti.lst
        ' names below.
        Write("gistemp/Gistaller/autosetup/Gistudio/ElencoProdotti.ini", "Ini_Lista", "Ini_Prodotto", "Nome=CLI", "Desc=Client test",
              "NomeProdotto=CLIPACK", "Fine_Prodotto", "Fine_Lista")
        Write("gistemp/Gistaller/autosetup/dvd.ini", "[DVD]")
        ' THINCMD runs AcuRuntime.exe from the test output folder as the COBOL thin client.
        ' THINPARMS_9032 is the argument template for version 9032.
        Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/ACURT.Gistaller.ini", "[GISTALLER]", "THINCMD=" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AcuRuntime.exe"),
              "THINPARMS_9032=<server> <porta> <caller><fx> <delim> '<parms>'", "THINWDIR=%gistemp%")
        For Each t_menu As String In {"gismenu_base.ini", "gismenu_app_server.ini"}
            Write("gistemp/Gistaller/autosetup/Gistaller/WinOS/ini/" & t_menu, "Ini_Menu", "Ini_Nodo", "Id=APPNET", "Fine_Nodo", "Fine_Menu")
        Next
        Write("gistemp/Gistaller/autosetup/Gistudio/AP/Prodotti.lst", "Prodotto=CLIPACK")
        ' The pack has three archives. LiveSolve files are unzipped into ${GISTtmp} with nothing
        ' deleted. Client files go into "unzipped", with old content deleted and setup.sh run with
        ' "hello" while the install waits. other.zip is never created and sits behind the
        ' condition False.x, which the first install test expects to be skipped.
        Write("gistemp/Gistaller/autosetup/Gistudio/AP/CLIPACK/ini/CLIPACK.ini", "Ini_Prodotto", "Name=CLIPACK", "PackDesc=Client test pack",
              "TipoGist=ba", "VersioneProdotto=2024.1.0.0", "ACURTiniPath=${GISTUDIO}/LS_FILE/ini/ACURT.ini", "COBOLLOADnome=GISLOAD",
              "ListaArchivi_Ini",
              "Archivio_Ini", "Desc=LiveSolve files", "InstallGroup=GRP_lsolve", "InstallManager=null", "InstallCondition=null",
              "ListViewShow_Enabled=False", "UpdateMode=standard", "PreDelete=!nodel!", "ZipFilePath=client.zip", "UnzipDir=${GISTtmp}",
              "PostActions=null", "SetupLineCmd=null", "SetupLineParms=null", "SetupLineMode=null", "SetupDeleteAfter=null",
              "Archivio_Fine",
              "Archivio_Ini", "Desc=Client files", "InstallGroup=GRP_giscommon", "InstallManager=null", "InstallCondition=null",
              "ListViewShow_Enabled=False", "UpdateMode=standard", "PreDelete=!del!", "ZipFilePath=client.zip", "UnzipDir=unzipped",
              "PostActions=CLIrebootAtEnd:N", "SetupLineCmd=setup.sh", "SetupLineParms=hello", "SetupLineMode=%wait", "SetupDeleteAfter=null",
              "Archivio_Fine",
              "Archivio_Ini", "Desc=Other files", "InstallGroup=GRP_other", "InstallManager=null", "InstallCondition=False.x",
              "ListViewShow_Enabled=False", "UpdateMode=standard", "PreDelete=!nodel!", "ZipFilePath=other.zip", "UnzipDir=other",
              "PostActions=null", "SetupLineCmd=null", "SetupLineParms=null", "SetupLineMode=null", "SetupDeleteAfter=null",
              "Archivio_Fine",
              "ListaArchivi_Fine", "Fine_Prodotto")
        ' Stale content that PreDelete=!del! on the client archive has to remove.
        Write("gistemp/unzipped/old.txt", "old")
        ' Both archives name client.zip by a relative path, and the file sits in GisTemp, the
        ' folder runs start in. Each entry's text is its own name.
        Using t_zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(Path.Combine(GisTemp, "client.zip"), IO.Compression.ZipArchiveMode.Create)
            For Each t_entry As String In {"a.txt", "sub/b.txt"}
                Using t_out As New StreamWriter(t_zip.CreateEntry(t_entry).Open())
                    t_out.Write(t_entry)
                End Using
            Next
        End Using
        ' The default setup writes its arguments, its current folder and the listing of
        ' Gistaller.tmp/Client_test into ran.txt, which the first install test compares.
        Setup("echo ""$@"" > ran.txt", "pwd >> ran.txt", "ls Gistaller.tmp/Client_test >> ran.txt")
    End Sub

    ''' <summary>GistSettings.ini with this [Unattended] IsOn line, for the sigla DEMO on the server srv01.</summary>
    Public Sub Settings(ByVal p_ison As String)
        ' Everything but the IsOn line is fixed: server COBOL 9032, sigla DEMO on srv01, GisLive
        ' on and the client-site layout.
        Write("gistemp/Gistaller.boot/GistSettings.ini", "[COBOL]", "SetLine=@PROP::SERVERCOBOL=9032", "[Unattended]", p_ison,
              "Sigla=DEMO", "IPserver=srv01", "[GisLive]", "IsOn=true", "[MultInstaller]", "MUILayout=Is_A_ClientSite")
    End Sub

    ''' <summary>Writes a text file below Root, creating its folder.</summary>
    Public Function Write(ByVal p_relpath As String, ByVal ParamArray p_lines() As String) As String
        ' p_relpath is relative to Root, and WriteAllLines overwrites any existing file. The full
        ' path is returned for callers that need it, such as a later chmod.
        Dim t_path As String = Path.Combine(Root, p_relpath)
        Directory.CreateDirectory(Path.GetDirectoryName(t_path))
        File.WriteAllLines(t_path, p_lines)
        Return t_path
    End Function

    ''' <summary>The pack's setup program: an executable shell script with these lines.</summary>
    Public Sub Setup(ByVal ParamArray p_lines() As String)
        Dim t_path As String = Path.Combine(GisTemp, "setup.sh")
        ' LF endings and the sh shebang are written whatever the platform newline is, so sh can
        ' run the script.
        File.WriteAllText(t_path, "#!/bin/sh" & vbLf & String.Join(vbLf, p_lines) & vbLf)
        ' The pack starts the script as a program, so it must be executable. Waiting for chmod
        ' keeps a run from starting before the mode is set.
        Process.Start("chmod", "+x """ & t_path & """").WaitForExit()
    End Sub

    Public Function Read(ByVal p_relpath As String) As String
        Return File.ReadAllText(Path.Combine(Root, p_relpath))
    End Function

    Public Function Exists(ByVal p_relpath As String) As Boolean
        Return File.Exists(Path.Combine(Root, p_relpath)) OrElse Directory.Exists(Path.Combine(Root, p_relpath))
    End Function

    ''' <summary>
    ''' Runs App.exe in GISTEMP as the boot script would, with TMY on or off in its App.exe.config,
    ''' pressing Return on every box it shows; returns the exit code.
    ''' </summary>
    Public Function RunApp(Optional ByVal p_tmy As Boolean = False) As Integer
        ' The config sits beside the test binaries, shared by every tree, so it is rewritten
        ' before each run. Its URLs are the ports of the TMY test's servers, and TMYenabled turns
        ' collection on or off.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe.config"),
                          "<configuration><appSettings><add key=""GiSocketHttp.PostUrl"" value=""http://127.0.0.1:8089/tmy/"" />" &
                          "<add key=""SysinfoHelper.CheckIPUrl"" value=""http://127.0.0.1:8090/"" />" &
                          "<add key=""TMYenabled"" value=""" & p_tmy.ToString & """ /></appSettings></configuration>")
        Return Run("App.exe")
    End Function

    ''' <summary>Runs a program of the test folder as RunApp does.</summary>
    Public Function Run(ByVal p_exe As String, ByVal ParamArray p_args() As String) As Integer
        ' Programs run under mono. p_args are joined with single spaces and left unquoted, so
        ' callers quote any argument that has spaces.
        Dim t_psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p_exe) & """ " & String.Join(" ", p_args)) With {
            .UseShellExecute = False, .WorkingDirectory = GisTemp}
        ' Points TEMP, SystemRoot, HOME and the Mono registry into this tree. MONO_IOMAP=all lets
        ' Mono map backslashes and letter case in Windows-style paths.
        For Each t_var As String() In {New String() {"TEMP", GisTemp}, New String() {"SystemRoot", Path.Combine(Root, "win")},
                                       New String() {"HOME", Path.Combine(Root, "home")}, New String() {"MONO_REGISTRY_PATH", Path.Combine(Root, "reg")},
                                       New String() {"MONO_IOMAP", "all"}}
            t_psi.EnvironmentVariables(t_var(0)) = t_var(1)
        Next
        Using t_proc As Process = Process.Start(t_psi)
            Dim t_deadline As Date = Date.Now.AddMinutes(3)
            ' Polls every 500 ms for up to three minutes, sending Return through xdotool between
            ' polls to close any box. If xdotool is missing, the Win32Exception is ignored and
            ' waiting goes on.
            Do Until t_proc.WaitForExit(500) OrElse Date.Now > t_deadline
                Try
                    Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False}).WaitForExit()
                Catch ex As ComponentModel.Win32Exception
                End Try
            Loop
            ' A run still going at the deadline is killed. The final wait lets ExitCode be read in
            ' both cases.
            If Not t_proc.HasExited Then t_proc.Kill()
            t_proc.WaitForExit()
            Return t_proc.ExitCode
        End Using
    End Function

    ''' <summary>Starts a stand-in server of the test folder and waits until it says it listens.</summary>
    Public Function StartServer(ByVal p_exe As String, ByVal ParamArray p_args() As String) As Process
        Dim t_proc As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p_exe) & """ " & String.Join(" ", p_args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks on the first output line, so a test only posts after the server reports it
        ' listens. The caller owns the process and kills it.
        Assert.Equal("listening", t_proc.StandardOutput.ReadLine())
        Return t_proc
    End Function

    ''' <summary>GistCore set up in this process as App does it, on this machine's files.</summary>
    Public Function NewGlobalData() As GistCore.GlobalData
        ' Runs GistCore inside the test process. TEMP and the registry go to ProcessTemp, which
        ' all trees share, while SystemRoot and the current folder follow this tree.
        Directory.CreateDirectory(Path.Combine(ProcessTemp, "Gistaller.logs/logclient"))
        Environment.SetEnvironmentVariable("TEMP", ProcessTemp)
        Environment.SetEnvironmentVariable("SystemRoot", Path.Combine(Root, "win"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(ProcessTemp, "reg"))
        Environment.CurrentDirectory = GisTemp
        Dim gd As New GistCore.GlobalData
        ' Steps in App's order: defaults, then the system file, then the log in this tree's
        ' GisTemp, then the globals reassigned from what was read, and finally GistSettings.ini.
        gd.AssignDefaultGlobalValues()
        Assert.True(GistCore.Storage.Get_GISTALLERSYS(gd))
        GistCore.Logging.StartLog(Path.Combine(GisTemp, "Gistaller.logs/logclient/Gistaller.log"))
        gd.ReAssignGlobalVars()
        Assert.True(GistCore.Storage.Get_GistSettings(gd))
        Return gd
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Setting KEEP leaves the tree on disk for inspection. Delete failures are swallowed
            ' so cleanup never fails a test.
            If Environment.GetEnvironmentVariable("KEEP") Is Nothing Then Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
