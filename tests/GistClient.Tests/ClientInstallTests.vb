''' <summary>The client install as App.exe runs it, with the TMY collection inside RunInstall.</summary>
Public Class ClientInstallTests

    ''' <summary>
    ''' Registry values file of Mono's per-user AppCompat layers key, kept under the tree's home
    ''' folder. The first test seeds a RUNASADMIN entry for Gistart.exe here and expects the install
    ''' to remove it.
    ''' </summary>
    Const k__LayersKey As String = "home/.mono/registry/CurrentUser/software/microsoft/windows nt/currentversion/appcompatflags/layers/values.xml"

    <Fact>
    Public Sub AppInstallsThePackForTheUnattendedSigla()
        Using t As New ClientTree
            ' A lock file and a GSysFile.log stand in for leftovers from an earlier run. The
            ' closing asserts expect a successful install to delete both.
            t.Write("gistemp/Gistaller.locks/Gistaller.lock", "lock")
            t.Write("gistemp/GSysFile.log", "log")
            t.Write(k__LayersKey, "<values>", "<value name=""" & t.BT & "/Gistart\Gistart.exe"" type=""string"">RUNASADMIN</value>", "</values>")

            Assert.Equal(0, t.RunApp())

            ' client.zip holds a.txt and sub/b.txt. old.txt goes because that archive has
            ' PreDelete=!del!, and "other" never appears because its archive's InstallCondition is
            ' False.x.
            Assert.True(t.Exists("gistemp/unzipped/sub/b.txt"))
            Assert.False(t.Exists("gistemp/unzipped/old.txt"))
            Assert.False(t.Exists("gistemp/other"))
            ' the setup saw the LiveSolve archive unzipped in ${GISTtmp}, the product's folder
            Assert.Equal("hello" & vbLf & t.GisTemp & vbLf & "a.txt" & vbLf & "sub" & vbLf, t.Read("gistemp/ran.txt"))
            Dim t_sigla As String = t.Read("bt/GiDesk/DEMO/ini/sigla.ini")
            ' 9032 matches AcuVersion in GIS_acu.ini and the SetLine of GistSettings.ini, while
            ' the system file starts at 7032. srv01 and 5632 come from AcuHost and PortaAthin in
            ' the same file.
            Assert.Contains("Version=9032", t_sigla)
            Assert.Contains("NomeServer=srv01", t_sigla)
            Assert.Contains("PortaThin=5632", t_sigla)
            ' The expected option is the pack's ACURTiniPath with ${GISTUDIO} replaced by the
            ' gisroot folder and each slash turned into a backslash.
            Assert.Contains("OpzioniCVM=-c " & Path.Combine(t.Root, "gisroot").Replace("/", "\") & "\LS_FILE\ini\ACURT.ini", t_sigla)
            Assert.Contains("Id=S_DEMO", t.Read("bt/GiDesk/Gis/ini/gismenu_app.ini"))
            Assert.Contains("V_GISERVER=2024.1.0.0", t.Read("bt/GiDesk/Gis/ver/v_server.ini"))
            Assert.True(t.Exists("bt/GiDesk/Gis/ver/dvd.ini"))
            ' The tree's system file starts with GIDESKCOBOL=7032, so this proves the run rewrote
            ' it.
            Assert.Contains("@PROP::GIDESKCOBOL=9032", t.Read("win/GISTALLER_V7.SYS"))
            Assert.Contains("GISJREC864", t.Read("reg/LocalMachine/system/currentcontrolset/control/session manager/environment/values.xml"))
            ' 36 characters is the length of a GUID in its hyphenated text form.
            Assert.Equal(36, t.Read("bt/giserver/ini/gis.guid").Length)
            Assert.True(t.Exists("bt/giserver/ini/systeminfo.ini"))
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(t.Root, "home"), "*.lnk", SearchOption.AllDirectories))
            Assert.DoesNotContain("Gistart.exe", t.Read(k__LayersKey))
            Assert.False(t.Exists("gistemp/Gistaller.logs"))
            Assert.False(t.Exists("gistemp/Gistaller.boot"))
            Assert.False(t.Exists("gistemp/Gistaller.locks/Gistaller.lock"))
            Assert.False(t.Exists("gistemp/GSysFile.log"))
        End Using
    End Sub

    <Fact>
    Public Sub AFailingSetupProgramEndsTheRunWithAnError()
        Using t As New ClientTree
            t.Setup("exit 3")

            ' RunApp returns App's exit code. Here 1 marks the failed run, and the log names the
            ' bad exit code of setup.sh.
            Assert.Equal(1, t.RunApp())

            Assert.Contains("(badexitcode)", t.Read("gistemp/Gistaller.logs/logclient/Gistaller.log"))
            Assert.False(t.Exists("bt/GiDesk/Gis/ver/v_server.ini"))

            ' not unattended: nothing to install
            t.Settings("IsOn=false")
            Assert.Equal(1, t.RunApp())
            Assert.Contains("Nessun pacchetto da installare", t.Read("gistemp/Gistaller.logs/logclient/Gistaller.log"))
            Assert.False(t.Exists("bt/GiDesk/Gis/ver/v_server.ini"))
        End Using
    End Sub

    <Fact>
    Public Sub AppWithTmyPostsTheScrambledPackToTheCollectionServer()
        Using t As New ClientTree
            t.Write("gistemp/GisUpdates/gisroot.ini", "[GIS]", "GisRoot=" & Path.Combine(t.Root, "gisroot"))
            t.Write("gistemp/GisUpdates/infogiserver.ini", "[giserver]", "giserverDir=C:\GIS\giserver")
            t.Write("gisroot/GiStorico/.GPIACU/tly.w", "tally")
            Dim t_received As String = Path.Combine(t.Root, "received")
            ' 8089 and 8090 are the ports RunApp writes into App.exe.config for the TMY post and
            ' the address check. StartServer returns only after each server says it listens.
            Using t_receiver As Process = t.StartServer("TmyReceiver.exe", "http://127.0.0.1:8089/tmy/", """" & t_received & """"),
                  t_checkip As Process = t.StartServer("CheckIpService.exe", "http://127.0.0.1:8090/")
                Try
                    Assert.Equal(0, t.RunApp(True))
                Finally
                    t_receiver.Kill()
                    t_checkip.Kill()
                End Try
            End Using

            ' Assert.Single fails unless exactly one file reached the receiver's TMY folder.
            Dim t_posted As String = Assert.Single(Directory.GetFiles(Path.Combine(t_received, "TMY")))
            Assert.Matches("^[0-9A-Fa-f]{32}$", Path.GetFileName(t_posted))
            Dim t_post As Byte() = File.ReadAllBytes(t_posted)
            Assert.Equal(New Byte() {22, 1}, t_post.Take(2).ToArray())
            ' The zip inside, each byte unmasked as RepackTly masks it, holds the address the service saw.
            Dim t_bytes As Byte() = t_post.Skip(2).ToArray()
            Dim t_zip(t_bytes.Length - 1) As Byte
            Dim t_blocks As Integer = (t_bytes.Length Mod 1024) + 1
            For idx As Integer = 0 To t_bytes.Length - 1
                Dim t_key2 As Integer = ((idx + 1) Mod 255) + 1
                ' Worked example for a 1500-byte body: t_blocks is 1500 Mod 1024 + 1 = 477. At idx
                ' 0 the first mask is 1 + 477 Mod 255 = 223, and t_key2 is 2. The second mask is 1
                ' + (2 * (954 Mod 512 + 1)) Mod 255 = 122, so byte 0 is XORed with 223 and 122
                ' only. Each later byte is also XORed with the received byte before it, not the
                ' unmasked one.
                t_zip(idx) = CByte(t_bytes(idx) Xor (1 + ((idx + 1) * t_blocks) Mod 255) Xor (1 + (t_key2 * (((t_key2 * t_blocks) Mod 512) + 1)) Mod 255) Xor
                                   If(idx = 0, 0, t_bytes(idx - 1)))
            Next
            Using t_archive As New IO.Compression.ZipArchive(New MemoryStream(t_zip)),
                  t_myip As New StreamReader(t_archive.Entries.Single(Function(e) e.Name = "myip.ini").Open())
                Assert.Equal("127.0.0.1", t_myip.ReadLine())
            End Using
            ' The sigla folder keeps no .tmy or .tly after the post.
            Assert.False(t.Exists("bt/GiDesk/DEMO/.tmy"))
            Assert.False(t.Exists("bt/GiDesk/DEMO/.tly"))
        End Using
    End Sub
End Class
