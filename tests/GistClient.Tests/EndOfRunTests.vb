''' <summary>Terminate.AbEnd ends the process, so each case runs in a child (AbEndRunner.exe) on its own tree.</summary>
Public Class EndOfRunTests

    <Fact>
    Public Sub CriticalError_LogsAndLeavesEverythingInPlace()
        Using t As New ClientTree
            t.Write("gistemp/Gistaller.locks/Gistaller.lock", "lock")
            Assert.Equal(501 Mod 256, t.Run("AbEndRunner.exe", "2147483615", "boom"))
            Dim t_log As String = t.Read("gistemp/Gistaller.logs/logclient/Gistaller.log")
            Assert.Contains("[>>>CRITICAL ERROR<<<]", t_log)
            Assert.Contains("p_UImsg: boom", t_log)
            Assert.True(t.Exists("gistemp/Gistaller.locks/Gistaller.lock"))
        End Using
    End Sub

    <Fact>
    Public Sub ManualUpdate_ShowsItsFormCleansUpAndStartsTheMenu()
        Using t As New ClientTree
            t.Write("gistemp/Gistaller.locks/Gistaller.lock", "lock")
            t.Write("gistemp/Gistaller.tmp/x.tmp", "x")
            ' GiDeskMenu.exe is not on this machine: starting it fails, which ends the run with 1.
            Assert.Equal(1, t.Run("AbEndRunner.exe", "0", "manual"))
            Assert.False(t.Exists("gistemp/Gistaller.locks/Gistaller.lock"))
            Assert.False(t.Exists("gistemp/Gistaller.tmp"))
        End Using
    End Sub

    <Fact>
    Public Sub Restart_RelaunchesThePreGisScript()
        Using t As New ClientTree
            Dim t_script As String = t.Write("gistemp/Gistaller.tmp/PreGis.cmd", "#!/bin/sh", "echo ""$@"" > """ & Path.Combine(t.Root, "restarted.txt") & """")
            Process.Start("chmod", "+x """ & t_script & """").WaitForExit()
            Assert.Equal(0, t.Run("AbEndRunner.exe", "2147483647", "again"))
            For t_wait As Integer = 1 To 20
                If t.Exists("restarted.txt") Then Exit For
                Threading.Thread.Sleep(250)
            Next
            Assert.Equal("RESTART", t.Read("restarted.txt").Trim())
        End Using
    End Sub

    <Fact>
    Public Sub PrerequisitesPack_IsUnpackedInItsResolvedFolderAndItsSetupLookedForThere()
        Using t As New ClientTree
            Dim t_zip As String = Path.Combine(t.Root, "prereq.zip")
            Using t_archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(t_zip, IO.Compression.ZipArchiveMode.Create)
                Using t_out As New StreamWriter(t_archive.CreateEntry("SETUP.cmd").Open())
                    t_out.Write("setup")
                End Using
            End Using
            t.Write("bt/giserver/pre/PREREQ vc/old.txt", "old")

            t.Run("AbEndRunner.exe", "prereq", """" & t_zip & """", """${GISERVER}/pre/PREREQ vc""")

            Assert.True(t.Exists("bt/giserver/pre/PREREQ vc/SETUP.cmd"))
            Assert.False(t.Exists("bt/giserver/pre/PREREQ vc/old.txt"))
            ' Mono starts no program whose path begins with "\", as the resolved one does here: the
            ' run ends there on this machine, after SETUP.cmd was found in the folder and the
            ' setup's arguments were set, the folder whole.
            Dim t_dir As String = Path.Combine(t.BT, "giserver/pre/PREREQ vc").Replace("/", "\")
            Dim t_log As String = t.Read("gistemp/Gistaller.logs/logclient/Gistaller.log")
            Assert.Contains("t_setupcmd: " & t_dir & "/SETUP.cmd", t_log)
            Assert.Contains(".Arguments........: """ & t_dir & """ """, t_log)
        End Using
    End Sub
End Class
