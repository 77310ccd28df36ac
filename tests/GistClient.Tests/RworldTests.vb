''' <summary>The RWORLD client around an install: stop signal, then a restart through gnclientrw.cmd.</summary>
Public Class RworldTests

    <Fact>
    Public Sub StopThenRestart_SignalsTheClientAndWaitsForItsStart()
        Using t As New ClientTree
            ' The user folder name is the account name with non-alphanumerics dropped, in lower
            ' case.
            Dim t_user As String = Text.RegularExpressions.Regex.Replace(Environment.UserName, "[^A-Za-z0-9]", String.Empty).ToLower()
            Directory.CreateDirectory(Path.Combine(t.BT, "giserver/tecno/svcsignal"))
            Directory.CreateDirectory(Path.Combine(t.BT, "giserver/usrtemp", t_user))
            Dim t_cmd As String = t.Write("bt/giserver/gnode/last/ini/gnclientrw.cmd", "#!/bin/sh", "echo clientid=CID-1 > ""${1}giserver/usrtemp/$3/gnodeclientid.ini""",
                                          "echo ""GNC_USERDPRANGE=$GNC_USERDPRANGE"" > ""$4/env.txt""", "touch ""$4/gnclient.started""", "sleep 5")
            Process.Start("chmod", "+x """ & t_cmd & """").WaitForExit()
            Dim gd As GistCore.GlobalData = t.NewGlobalData()
            ' This key lands in the in-process Mono registry under ProcessTemp.
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Environment").SetValue("PROCESSOR_ARCHITECTURE", "AMD64")
            Dim t_signal As String = Path.Combine(t.BT, "giserver/tecno/svcsignal/gnode.client.stop.all")
            Dim t_signalSeen As Boolean = False
            ' Looks 3 s into StopGNClient for the stop signal file. The assert after the call
            ' expects the file to be gone once StopGNClient returns.
            Dim t_watch As New Threading.Thread(Sub()
                                                    Threading.Thread.Sleep(3000)
                                                    t_signalSeen = File.Exists(t_signal)
                                                End Sub)
            t_watch.Start()

            Assert.True(GistClient.RWORLDHelper.StopGNClient(gd))
            t_watch.Join()
            Assert.True(t_signalSeen)
            Assert.False(File.Exists(t_signal))

            Assert.True(GistClient.RWORLDHelper.RestartGNClient(gd))
            ' Stops the log so its text is complete before it is read.
            GistCore.Logging.StopLog()
            Assert.Contains("gnclientid: CID-1", t.Read("gistemp/Gistaller.logs/logclient/Gistaller.log"))
            ' The folder given as $4 is logs/client/<user>/gnwkdir, and the range passed is 1.
            Assert.Equal("GNC_USERDPRANGE=1", t.Read("bt/giserver/logs/client/" & t_user & "/gnwkdir/env.txt").Trim())
        End Using
    End Sub
End Class
