''' <summary>The version checks (ckver, ckvertecno, ckveruft) and gisupdate's start-up errors.</summary>
Public Class CheckVersionTests

    <Fact>
    Public Sub Ckver_ServerOlderThanItsLine_Answers410()
        Using r As New GisUpdateRun
            ' a minor part of 22 and more overflowed the compare
            r.Write("bt/giserver/ver/v_server.ini", "[VERSIONINFO]", "V_GISERVER=2.22.0.0")
            ' The run itself exits with 0 although the check fails; the verdict reaches the test
            ' only as the answer in the two rtn files.
            Assert.Equal(0, r.Run("Interactive", "N", "f6X(ckver)", "2.30.0.0", "null"))
            Assert.Equal("410", r.Answer())
            ' No lock file may survive a finished check.
            Assert.Empty(Directory.GetFiles(Path.Combine(r.GisTemp, "Gistaller.locks")))
        End Using
    End Sub

    <Fact>
    Public Sub Ckvertecno_DeskOlderThanItsLine_Answers401()
        Using r As New GisUpdateRun
            r.Write("gisroot/GiStorico/GiDesk/upd/GiDeskUpd.ini", "[PREGIDESK]", "Version=3.5.0.0")
            Assert.Equal(0, r.Run("Interactive", "N", "f10X(ckvertecno)", "null", "3.6.0.0"))
            Assert.Equal("401", r.Answer())
        End Using
    End Sub

    <Fact>
    Public Sub Ckveruft_EndsWithCriticalErrorAndAnswerStaysFailed()
        Using r As New GisUpdateRun
            ' The test sees only the low byte of the exit code, so expected error numbers are
            ' masked with 255.
            Assert.Equal(2147483615 And 255, r.Run("Interactive", "N", "f6X(ckveruft)", "null", "null"))
            Assert.Equal("1", r.Answer())
        End Using
    End Sub

    <Fact>
    Public Sub StartErrors_EndWithTheirCodesAndLeaveNoLock()
        Using r As New GisUpdateRun
            ' A GISTEMP folder that does not exist ends the run with errno 5001, which arrives as
            ' 5001 And 255 = 137.
            Assert.Equal(5001 And 255, r.RunWith(Path.Combine(r.Root, "nogistemp"), "Interactive", "N", "f6X(ckver)", "null", "null"))
            Assert.Contains("p_errno:  5001", File.ReadAllText(Path.Combine(r.Root, "run/C:/gisupdatedump.log")))
            ' An unknown function name exits with 1 and still writes answer 1.
            Assert.Equal(1, r.Run("Interactive", "N", "f6X(nothing)", "null", "null"))
            Assert.Equal("1", r.Answer())
            ' With rtnparms gone no answer can be written, so the run ends with errno 4002, seen
            ' as 162 after masking.
            Directory.Delete(Path.Combine(r.GisTemp, "Gistaller.tmp/rtnparms"), True)
            Assert.Equal(4002 And 255, r.Run("Interactive", "N", "f6X(ckver)", "null", "null"))
            Assert.Empty(Directory.GetFiles(Path.Combine(r.GisTemp, "Gistaller.locks")))
        End Using
    End Sub
End Class
