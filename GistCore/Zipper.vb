Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Packs a folder into an archive. Unlike UnZipper it shows no progress, and any scan failure is
''' handed to AbEnd.
''' </summary>
Public Module Zipper

#Region "event handlers"
	' event handlers
    Public Sub MyDirEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.DirectoryEventArgs)
        ' qui era un bel continue
        e.ContinueRunning = True
	End Sub

    Public Sub MyFileEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.ScanEventArgs)
        ' qui era un bel continue
        e.ContinueRunning = True
	End Sub
	
    Public Sub MyDirFailureEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.ScanFailureEventArgs)
        ' se sono qui, è andata male davvero
        e.ContinueRunning = False
        Terminate.AbEnd(Nothing, 1, Nothing, Terminate.GetTraceInfos(e.Exception), e.Exception.Message, Nothing)
	End Sub

    Public Sub MyFileFailureEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.ScanFailureEventArgs)
        ' se sono qui, è andata male davvero
        e.ContinueRunning = False
        Terminate.AbEnd(Nothing, 1, Nothing, Terminate.GetTraceInfos(e.Exception), e.Exception.Message, Nothing)
	End Sub
#End Region

#Region "Comprime DIR"
	''' <summary>
	''' Comprime una DIR
	''' </summary>
	''' <param name="p_sourcedir">DIR sorgente (da comprimere)</param>
	''' <param name="p_destzipfile">Fiel ZIP destinazione (compresso)</param>
    Public Sub ZipDir(ByVal p_sourcedir As String, ByVal p_destzipfile As String)
		Try

			'creo descrittori evento
			Dim ev As ICSharpCode.SharpZipLib.Zip.FastZipEvents = New ICSharpCode.SharpZipLib.Zip.FastZipEvents

			'imposto eventi standard
			AddHandler ev.ProcessDirectory, AddressOf MyDirEventHandler
			ev.ProcessFile = AddressOf MyFileEventHandler
			ev.DirectoryFailure = AddressOf MyDirFailureEventHandler
			ev.FileFailure = AddressOf MyFileFailureEventHandler

			'mi preparo a comprimere
            Dim fz As New FastZip(ev)

			'imposto proprietà
			fz.CreateEmptyDirectories = True

			'comprimo
			fz.CreateZip(p_destzipfile, p_sourcedir, True, "", "")

		Catch ex As Exception
			Terminate.AbEnd(Nothing, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try
	End Sub
#End Region


End Module
