' Ends the process and reports results through files. SignalReturnBack writes one return value to
' two return files. AbEnd records an error either in the open log or, when no log is ready,
' through Dumper, then removes the lock file and exits with the given code. Dumper writes
' C:\gisupdatedump.log, removes the lock and exits itself, so AbEnd's own cleanup after calling it
' never runs.
Imports System
Imports System.IO

Module Terminate

#Region "Return Msg-Signal"
  ''' <summary>
  ''' Both files are overwritten with the same value, "0" by default, each followed by a newline. A
  ''' failure on either one sends the run to AbEnd.
  ''' </summary>
  Function SignalReturnBack(Optional ByVal p_rtnval As String = "0") As Boolean
    Try
      PushLog()
      Writelog("SignalReturnBack")
      Writelog("gv_GISTx_rtnpath: " & GlobalData.gv_GISTx_rtnpath)
      Writelog("gv_UPD_rtnpath..: " & GlobalData.gv_UPD_rtnpath)
      Writelog("p_rtnval........: " & p_rtnval)

      Dim t_rtnGIST As New StreamWriter(GlobalData.gv_GISTx_rtnpath)
      t_rtnGIST.WriteLine(p_rtnval)
      t_rtnGIST.Close()
      Dim t_rtnUPD As New StreamWriter(GlobalData.gv_UPD_rtnpath)
      t_rtnUPD.WriteLine(p_rtnval)
      t_rtnUPD.Close()

      PopLog()
      SignalReturnBack = True
    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Function
#End Region


  ''' <summary>
  ''' Never returns normally: every path ends in Environment.Exit, with p_errno, or with 6003
  ''' through Dumper from the catch, or with Dumper's 6004. p_otherinfos is only recorded in the
  ''' Dumper branch.
  ''' </summary>
  Function AbEnd(ByVal p_errno As Integer, ByVal p_msg As String, Optional ByVal p_otherinfos As String = "") As Boolean
    Try
      If gv_IsLogReady = True Then
        '先關閉 swlog 再做 Abnormal End 工作
        Writelog("[AbEnd]-Closing gisupdate.exe with errno: " & p_errno.ToString)
        Writelog(p_msg)
        LogWriter.Close()
        ' The flag is cleared so the log is not treated as open after Close.
        gv_IsLogReady = False
      Else
        Terminate.Dumper(p_errno, p_msg, p_otherinfos)
      End If

      '20101209 1500009970 
      '清除 gistupdate.lock
      If File.Exists(gv_gistlockpath) Then
        File.Delete(gv_gistlockpath)
      End If

      Environment.Exit(p_errno)

    Catch ex As Exception
      Terminate.Dumper(6003, "[>>>Function Terminate.AbEnd()<<<]" & vbCrLf & ex.Message)
    End Try
  End Function

  Function Dumper(ByVal p_errno As Integer, ByVal p_msg As String, Optional ByVal p_otherinfos As String = "") As Boolean
    Try
      ' The timestamp is H.mm.ss.fff with an unpadded hour, e.g. 9:05:07.042 becomes 9.05.07.042.
      Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c)
      '=========================== 開始(產 log) ===========================
      Dim t_dumper As New StreamWriter("C:\gisupdatedump.log")
      t_dumper.WriteLine("t_time:   " & t_time.ToString)
      t_dumper.WriteLine("p_errno:  " & p_errno.ToString)
      t_dumper.WriteLine("p_msg:    " & p_msg.ToString)
      t_dumper.WriteLine("p_others: " & p_otherinfos.ToString)
      t_dumper.Flush()
      t_dumper.Close()
      '===========================  結束  ===========================
      ' The run's lock goes too; before AssignVar there is no lock path yet.
      If File.Exists(gv_gistlockpath) Then File.Delete(gv_gistlockpath)
      Environment.Exit(p_errno)
    Catch ex As Exception
      ' 6004 marks a failure while dumping; nothing more is written.
      Environment.Exit(6004)
    End Try
  End Function

End Module
