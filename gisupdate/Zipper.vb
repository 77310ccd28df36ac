' Zips a folder with SharpZipLib's FastZip, letting normal directory and file events continue and
' ending the process through Terminate.AbEnd on the first failure. Unlike UnZipper, these handlers
' log nothing.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Module Zipper

  Public Sub MyDirEventHandler(ByVal Sender As Object, ByVal e As DirectoryEventArgs)
    e.ContinueRunning = True
  End Sub
  Public Sub MyFileEventHandler(ByVal Sender As Object, ByVal e As ScanEventArgs)
    e.ContinueRunning = True
  End Sub
  '
  Public Sub MyDirFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    ' Failures stop the scan and exit with code 1.
    e.ContinueRunning = False
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub
  Public Sub MyFileFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    e.ContinueRunning = False
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub


  Sub ZipDir(ByVal p_sourcedir As String, ByVal p_destzipfile As String)
    Try
      Dim t_events As New FastZipEvents
      AddHandler t_events.ProcessDirectory, AddressOf MyDirEventHandler
      t_events.ProcessFile = New ProcessFileHandler(AddressOf MyFileEventHandler)
      t_events.DirectoryFailure = New DirectoryFailureHandler(AddressOf MyDirFailureEventHandler)
      t_events.FileFailure = New FileFailureHandler(AddressOf MyFileFailureEventHandler)

      Dim t_fastzip As New FastZip(t_events)
      t_fastzip.CreateEmptyDirectories = True
      ' True recurses into subfolders. Empty filters include every file and folder, and
      ' CreateEmptyDirectories adds entries for empty folders.
      t_fastzip.CreateZip(p_destzipfile, p_sourcedir, True, "", "")

    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Sub


End Module
