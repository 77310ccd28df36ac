' Stand-in for the COBOL runtime and thin client (wrun32.exe, acuthin.exe) with the server's Gistaller
' COBOL programs, which these machines lack. ACURT.Gistaller.ini names it as THINCMD, THINLOCALCMD or
' CVMCMD*; it is started with "... <fx> <delim> '<parms> <drive> <BT dir> <GISTEMP>'", does the plain
' file work the command names on this machine, writes the answer Gistaller reads under
' <GISTEMP>/Gistaller.tmp/rtnparms and exits 0. It runs no COBOL: there are no sessions to count
' and no COBOL code to patch.
Imports System.IO

Module AcuRuntime
    Function Main(ByVal args As String()) As Integer
        Dim t_at As Integer = Array.FindIndex(args, Function(a) a.StartsWith("f6X(") OrElse a.StartsWith("f10X("))
        Dim t_fx As String = args(t_at).Substring(args(t_at).IndexOf("(") + 1).TrimEnd(")"c)
        ' Mono reads a backslash in the arguments as an escape, so the template quotes '<parms>': the
        ' caller's parameters, the drive, the BT folder and GISTEMP then arrive whole in one argument.
        Dim t_rest() As String = String.Join(" ", args, t_at + 2, args.Length - t_at - 2).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim t_parms() As String = t_rest(0).Replace("\", "/").Split(args(t_at + 1).ToCharArray)
        Dim t_gistemp As String = t_rest(t_rest.Length - 1).Replace("\", "/")
        Dim t_bt As String = t_rest(t_rest.Length - 2).Replace("\", "/")
        Dim t_rtndir As String = Path.Combine(t_gistemp, "Gistaller.tmp", "rtnparms")
        Dim t_answer As String = "0"
        Try
            Select Case t_fx
                Case "GistLock_GS", "StatoGIS"
                    File.WriteAllText(Path.Combine(t_rtndir, "gistatus.rtn"), t_parms(0) & "=0" & vbCrLf)
                Case "patch0000", "patchcodeALL", "CopyBackReLogs", "RemoveReTEMP"
                Case "EseguiShell"
                    Dim t_cmd() As String = t_parms(0).Split("|"c)
                    If t_cmd(0) <> "w_CLEARDIR" Then Throw New NotSupportedException(t_cmd(0))
                    Dim t_dir As String = String.Join(" ", t_parms).Substring(t_cmd(0).Length + 1)
                    If Directory.Exists(t_dir) Then Directory.Delete(t_dir, True)
                    Directory.CreateDirectory(t_dir)
                Case "CopiaCS", "Wupdater"
                    File.Copy(t_parms(1), t_parms(2), True)
                Case "TrasfInfos"
                    ' The server's sigle are the folders of giserver/dbp/sigle; its ini files go along.
                    Dim t_info As String = Path.Combine(t_gistemp, "Gistaller.tmp", "infoserver")
                    Directory.CreateDirectory(t_info)
                    Dim t_sigle As String = Path.Combine(t_bt, "giserver", "dbp", "sigle")
                    File.WriteAllLines(Path.Combine(t_info, "listasigle.lst"),
                                       If(Directory.Exists(t_sigle), Array.ConvertAll(Directory.GetDirectories(t_sigle), AddressOf Path.GetFileName), New String() {}))
                    For Each t_ini As String In {"GIS.ini", "infogiserver.ini", "infogistudio.ini"}
                        Dim t_src As String = Path.Combine(t_bt, "giserver", "ini", t_ini)
                        If File.Exists(t_src) Then File.Copy(t_src, Path.Combine(t_info, t_ini), True)
                    Next
                Case "_gisupdate"
                    ' gisupdate.exe of the server's bin writes its own answer files.
                    Dim t_psi As New ProcessStartInfo(Path.Combine(t_bt, "giserver", "bin", "gisupdate.exe"),
                                                      """" & t_gistemp & """ " & String.Join(" ", Array.ConvertAll(t_parms, Function(p) """" & p & """"))) With {
                                                      .UseShellExecute = False}
                    Process.Start(t_psi).WaitForExit()
                    Return 0
                Case Else
                    Throw New NotSupportedException(t_fx)
            End Select
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            t_answer = "1"
        End Try
        File.WriteAllText(Path.Combine(t_rtndir, "GISTx.rtn"), t_answer & vbCrLf)
        Return 0
    End Function
End Module
