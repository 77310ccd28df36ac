Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Module Zipper

  ''' <summary>
  ''' The progress handlers only keep the scan running and log nothing.
  ''' </summary>
  Public Sub MyDirEventHandler(ByVal Sender As Object, ByVal e As DirectoryEventArgs)
    Dim marcFileEventArgs As ScanEventArgs = e
    marcFileEventArgs.ContinueRunning = True
  End Sub
  Public Sub MyFileEventHandler(ByVal Sender As Object, ByVal e As ScanEventArgs)
    Dim marcFileEventArgs As ScanEventArgs = e
    marcFileEventArgs.ContinueRunning = True
  End Sub
  '
  Public Sub MyDirFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    Dim t_marcFileEventArgs As ScanFailureEventArgs = e
    t_marcFileEventArgs.ContinueRunning = False
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub
  ''' <summary>
  ''' A file or directory failure stops the scan and ends the process through AbEnd.
  ''' </summary>
  Public Sub MyFileFailureEventHandler(ByVal Sender As Object, ByVal e As ScanFailureEventArgs)
    Dim t_marcFileEventArgs As ScanFailureEventArgs = e
    t_marcFileEventArgs.ContinueRunning = False
    Terminate.AbEnd(1, e.Exception.Message)
  End Sub


  ''' <summary>
  ''' Zips p_sourcedir recursively into p_destzipfile and keeps empty folders. Any failure ends the
  ''' process rather than returning to the caller.
  ''' </summary>
  Sub ZipDir(ByVal p_sourcedir As String, ByVal p_destzipfile As String)
    Try
      Dim t_marcArchiveEvent As New FastZipEvents
      AddHandler t_marcArchiveEvent.ProcessDirectory, AddressOf MyDirEventHandler
      t_marcArchiveEvent.ProcessFile = New ProcessFileHandler(AddressOf MyFileEventHandler)
      t_marcArchiveEvent.DirectoryFailure = New DirectoryFailureHandler(AddressOf MyDirFailureEventHandler)
      t_marcArchiveEvent.FileFailure = New FileFailureHandler(AddressOf MyFileFailureEventHandler)

      Dim filterzipx As New FastZip(t_marcArchiveEvent)
      filterzipx.CreateEmptyDirectories = True
      filterzipx.CreateZip(p_destzipfile, p_sourcedir, True, "", "")

    Catch ex As Exception
      Terminate.AbEnd(1, ex.Message)
    End Try
  End Sub


End Module
