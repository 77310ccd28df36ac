Imports System.IO

Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Module UnZipper

  ''' <summary>
  ''' All handlers below share this writer, so UnZipDirectory must set it before extraction starts.
  ''' </summary>
  Private t_LogWriter As StreamWriter

  ''' <summary>
  ''' Logs each directory name with a time stamp and lets the scan continue.
  ''' </summary>
  Public Sub MyDirEventHandler(ByVal Sender As Object, ByVal e As DirectoryEventArgs)
    Dim marcFileEventArgs As ScanEventArgs = e
    marcFileEventArgs.ContinueRunning = True
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " >> " & e.Name
    t_LogWriter.WriteLine(t_time)
  End Sub
  Public Sub MyFileEventHandler(ByVal Sender As Object, ByVal e As ScanEventArgs)
    Dim marcFileEventArgs As ScanEventArgs = e
    marcFileEventArgs.ContinueRunning = True
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " >> " & e.Name
    t_LogWriter.WriteLine(t_time)
  End Sub
  '
  Public Sub MyDirFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    Dim t_marcFileEventArgs As ScanFailureEventArgs = e
    ' A failure stops the scan, notes the entry name in the log, and ends the whole process
    ' through AbEnd.
    t_marcFileEventArgs.ContinueRunning = False
    t_LogWriter.WriteLine("[>>>ERROR<<<], MyDirFailureEventHandler")
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " [>>>ERROR<<<] " & e.Name
    t_LogWriter.WriteLine(t_time)
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub
  Public Sub MyFileFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    Dim t_marcFileEventArgs As ScanFailureEventArgs = e
    t_marcFileEventArgs.ContinueRunning = False
    t_LogWriter.WriteLine("[>>>ERROR<<<], MyFileFailureEventHandler")
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " [>>>ERROR<<<] " & e.Name
    t_LogWriter.WriteLine(t_time)
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub


  ''' <summary>
  ''' Extracts the whole archive into p_UnzippingDir, keeping empty folders and always overwriting
  ''' existing files. Any failure ends the process instead of returning False.
  ''' </summary>
  Function UnZipDirectory(ByVal p_UnzippingDir As String, ByVal p_ZippedPath As String, ByVal p_logfile As StreamWriter) As Boolean
    Try
      PushLog()
      t_LogWriter = p_logfile
      t_LogWriter.WriteLine("UnZipDirectory")
      t_LogWriter.WriteLine("UnzippingDir: " & p_UnzippingDir)
      t_LogWriter.WriteLine("ZippedPath: " & p_ZippedPath)

      Dim t_marcArchiveEvent As New FastZipEvents
      AddHandler t_marcArchiveEvent.ProcessDirectory, AddressOf MyDirEventHandler
      t_marcArchiveEvent.ProcessFile = New ProcessFileHandler(AddressOf MyFileEventHandler)
      t_marcArchiveEvent.DirectoryFailure = New DirectoryFailureHandler(AddressOf MyDirFailureEventHandler)
      t_marcArchiveEvent.FileFailure = New FileFailureHandler(AddressOf MyFileFailureEventHandler)

      Dim filterzipx As New FastZip(t_marcArchiveEvent)
      Dim zipped_Dirx As String = p_ZippedPath 'ZIP 檔案名稱含路徑
      Dim unzip_Dirx As String = p_UnzippingDir
      filterzipx.CreateEmptyDirectories = True
      ' No confirm delegate is needed because Overwrite.Always never asks. The final False leaves
      ' extracted files with their extraction time instead of the archived one.
      filterzipx.ExtractZip(zipped_Dirx, unzip_Dirx, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, False)

      Writelog(Boolean.TrueString)
      PopLog()
      UnZipDirectory = True
    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Function

End Module
