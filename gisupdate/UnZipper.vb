' Extracts a zip archive into a folder with SharpZipLib's FastZip, logging each directory and file
' to a writer the caller supplies. UnZipDirectory stores that writer in the module field and wires
' the four handlers to FastZipEvents before extracting. Normal events let extraction continue. A
' failure stops scanning, logs the entry and ends the process through Terminate.AbEnd.
Imports System.IO

Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Module UnZipper

  ''' <summary>
  ''' Shared by all the handlers and only set by UnZipDirectory, so the handlers must not run before
  ''' that call.
  ''' </summary>
  Private t_LogWriter As StreamWriter

  Public Sub MyDirEventHandler(ByVal Sender As Object, ByVal e As DirectoryEventArgs)
    e.ContinueRunning = True
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " >> " & e.Name
    t_LogWriter.WriteLine(t_time)
  End Sub
  Public Sub MyFileEventHandler(ByVal Sender As Object, ByVal e As ScanEventArgs)
    e.ContinueRunning = True
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " >> " & e.Name
    t_LogWriter.WriteLine(t_time)
  End Sub
  '
  Public Sub MyDirFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    ' Stops the scan, logs the failed entry, then AbEnd exits with code 1 and the exception
    ' message.
    e.ContinueRunning = False
    t_LogWriter.WriteLine("[>>>ERROR<<<], MyDirFailureEventHandler")
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " [>>>ERROR<<<] " & e.Name
    t_LogWriter.WriteLine(t_time)
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub
  Public Sub MyFileFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    e.ContinueRunning = False
    t_LogWriter.WriteLine("[>>>ERROR<<<], MyFileFailureEventHandler")
    Dim t_time As String = Now.Hour.ToString() & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " [>>>ERROR<<<] " & e.Name
    t_LogWriter.WriteLine(t_time)
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub


  Function UnZipDirectory(ByVal p_UnzippingDir As String, ByVal p_ZippedPath As String, ByVal p_logfile As StreamWriter) As Boolean
    Try
      PushLog()
      ' The writer is not closed here; the caller keeps ownership of it.
      t_LogWriter = p_logfile
      t_LogWriter.WriteLine("UnZipDirectory")
      t_LogWriter.WriteLine("UnzippingDir: " & p_UnzippingDir)
      t_LogWriter.WriteLine("ZippedPath: " & p_ZippedPath)

      Dim t_events As New FastZipEvents
      AddHandler t_events.ProcessDirectory, AddressOf MyDirEventHandler
      t_events.ProcessFile = New ProcessFileHandler(AddressOf MyFileEventHandler)
      t_events.DirectoryFailure = New DirectoryFailureHandler(AddressOf MyDirFailureEventHandler)
      t_events.FileFailure = New FileFailureHandler(AddressOf MyFileFailureEventHandler)

      Dim t_fastzip As New FastZip(t_events)
      t_fastzip.CreateEmptyDirectories = True
      ' Overwrite.Always replaces existing files with no confirm callback (Nothing). Empty filters
      ' select every entry, and CreateEmptyDirectories keeps empty folders.
      t_fastzip.ExtractZip(p_ZippedPath, p_UnzippingDir, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, False)

      Writelog(Boolean.TrueString)
      PopLog()
      UnZipDirectory = True
    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Function

End Module
