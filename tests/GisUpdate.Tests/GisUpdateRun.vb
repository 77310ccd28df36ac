Imports System.Diagnostics

''' <summary>
''' A server tree for one gisupdate run: $R/win holds the system file, $R/gistemp the GISTEMP
''' layout, $R/bt the BTech root, $R/gisroot the application root; the process runs in $R/run.
''' </summary>
Public Class GisUpdateRun
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "gisupd_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Property GisTemp As String = Path.Combine(Root, "gistemp")
    Public ReadOnly Property BT As String = Path.Combine(Root, "bt")
    Public ReadOnly Property GisRoot As String = Path.Combine(Root, "gisroot")

    Public Sub New()
        For Each t_dir As String In {"gistemp/Gistaller.locks", "gistemp/Gistaller.tmp/rtnparms", "gistemp/Gistaller.logs/logserver",
                                     "run/C:", "win", "bt/giserver/ini", "bt/giserver/ver", "bt/giserver/tmp", "gisroot/GiStorico"}
            Directory.CreateDirectory(Path.Combine(Root, t_dir))
        Next
        Write("win/GISTALLER_V7.SYS", "[SECTION_OS]", "@PROP::OSPA=64", "[SECTION_DIRECTORY]", "@PROP::TEMP=" & GisTemp,
              "@PROP::SYSTEMDRIVE=", "@PROP::SYSTEMDIR=" & BT, "@PROP::APPLIDRIVE=", "@PROP::APPLIDIR=" & GisRoot,
              "[SECTION_COBOL]", "@PROP::SERVERCOBOL_LASTRUN=9032", "[SECTION_OPTIONS]", "@PROP::DEBUGLEVEL=0")
        Write("bt/giserver/ini/gisroot.ini", "[GIS]", "GisRoot=" & GisRoot)
    End Sub

    ''' <summary>Writes a text file below Root, creating its folder.</summary>
    Public Function Write(ByVal p_relpath As String, ByVal ParamArray p_lines() As String) As String
        Dim t_path As String = Path.Combine(Root, p_relpath)
        Directory.CreateDirectory(Path.GetDirectoryName(t_path))
        File.WriteAllLines(t_path, p_lines)
        Return t_path
    End Function

    ''' <summary>
    ''' Writes a zip below Root from pairs of entry name and content: text, or "@" and the path of a
    ''' file to store whole.
    ''' </summary>
    Public Function Zip(ByVal p_relpath As String, ByVal ParamArray p_entries() As String) As String
        Dim t_path As String = Path.Combine(Root, p_relpath)
        Directory.CreateDirectory(Path.GetDirectoryName(t_path))
        File.Delete(t_path)
        Using t_zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(t_path, IO.Compression.ZipArchiveMode.Create)
            For i As Integer = 0 To p_entries.Length - 2 Step 2
                Dim t_bytes As Byte() = If(p_entries(i + 1).StartsWith("@"), File.ReadAllBytes(p_entries(i + 1).Substring(1)),
                                           Text.Encoding.UTF8.GetBytes(p_entries(i + 1)))
                Using t_out As Stream = t_zip.CreateEntry(p_entries(i)).Open()
                    t_out.Write(t_bytes, 0, t_bytes.Length)
                End Using
            Next
        End Using
        Return t_path
    End Function

    ''' <summary>Runs gisupdate.exe with GISTEMP (or p_gistemp) and the other arguments; returns the exit code.</summary>
    Public Function Run(ByVal ParamArray p_args() As String) As Integer
        Return RunWith(GisTemp, p_args)
    End Function

    Public Function RunWith(ByVal p_gistemp As String, ByVal ParamArray p_args() As String) As Integer
        Dim t_exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gisupdate.exe")
        Dim t_psi As New ProcessStartInfo("mono", """" & t_exe & """ """ & p_gistemp & """ " & String.Join(" ", p_args)) With {
            .UseShellExecute = False, .WorkingDirectory = Path.Combine(Root, "run")}
        t_psi.EnvironmentVariables("SystemRoot") = Path.Combine(Root, "win")
        t_psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using t_proc As Process = Process.Start(t_psi)
            t_proc.WaitForExit()
            Return t_proc.ExitCode
        End Using
    End Function

    ''' <summary>The answer both rtn files hold; they must agree.</summary>
    Public Function Answer() As String
        Dim t_gist As String = File.ReadAllLines(Path.Combine(GisTemp, "Gistaller.tmp/rtnparms/GISTx.rtn"))(0)
        Assert.Equal(t_gist, File.ReadAllLines(Path.Combine(GisTemp, "Gistaller.tmp/rtnparms/gisupdate.rtn"))(0))
        Return t_gist
    End Function

    ''' <summary>All the run logs of gisupdate, as one text.</summary>
    Public Function Logs() As String
        Return String.Join(vbLf, Array.ConvertAll(Directory.GetFiles(Path.Combine(GisTemp, "Gistaller.logs/logserver")), AddressOf File.ReadAllText))
    End Function

    Public Function Exists(ByVal p_relpath As String) As Boolean
        Return File.Exists(Path.Combine(Root, p_relpath))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Environment.GetEnvironmentVariable("KEEP") Is Nothing Then Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
