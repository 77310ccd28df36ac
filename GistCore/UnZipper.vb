' Extracts a zip archive into a folder, advancing an optional WinForms progress bar for each
' directory or file the extractor reports. UnZipDirectory stores the bar, clears the error flag
' and wires the four handlers to a FastZipEvents object. It then resolves both paths through
' Aliaser.SynResolver and runs FastZip.ExtractZip. The failure handlers stop the scan, show the
' message and set m_CriticalError, which UnZipDirectory reads afterwards to return False. The bar
' and the flag are instance fields, so they are shared by every call on the same instance.
Imports ICSharpCode.SharpZipLib.Zip

Public Class UnZipper
#Region "Dichiarazione variabili"
	''' <summary>
	''' Set by UnZipDirectory and stepped by every handler; it may be Nothing, in which case StepIt
	''' does nothing.
	''' </summary>
	Private m_probar As ProgressBar
	''' <summary>
	''' Reset at the start of each UnZipDirectory call, so a failure from an earlier extraction does
	''' not affect the next result.
	''' </summary>
	Private m_CriticalError As Boolean
	Private m_UseEvent As Boolean = True
#End Region
#Region "Decompressione ZIP"
    Public Sub MyDirEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.DirectoryEventArgs)
        ' qui era un bel continue
        e.ContinueRunning = True
        ' DoEvents before and after the step lets the bar repaint while extraction holds the UI
        ' thread.
        System.Windows.Forms.Application.DoEvents()
        StepIt(m_probar)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub MyFileEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.ScanEventArgs)
        ' qui era un bel continue
        e.ContinueRunning = True
        System.Windows.Forms.Application.DoEvents()
        StepIt(m_probar)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub MyDirFailureEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.ScanFailureEventArgs)
        ' se sono qui, è andata male davvero
        e.ContinueRunning = False
        ' Read by UnZipDirectory once ExtractZip returns.
        m_CriticalError = True
        System.Windows.Forms.Application.DoEvents()
        MsgBox(e.Exception.Message, MsgBoxStyle.Critical)
        StepIt(m_probar)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub MyFileFailureEventHandler(ByVal Sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.ScanFailureEventArgs)
        ' se sono qui, è andata male davvero
        e.ContinueRunning = False
        m_CriticalError = True
        System.Windows.Forms.Application.DoEvents()
        MsgBox(e.Exception.Message, MsgBoxStyle.Critical)
        StepIt(m_probar)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Function UnZipDirectory(ByRef p_GlobalData As GlobalData, ByVal p_UnzippingDir As String, ByVal p_ZippedPath As String, ByRef p_progressbar As ProgressBar) As Boolean
        Try
            'creo descrittori evento
            Logging.PushLog()
            Logging.Writelog("UnZipDirectory")
            m_probar = p_progressbar
            System.Windows.Forms.Application.DoEvents()

            ' azzero errori critici
            m_CriticalError = False

            Dim l_ev As New ICSharpCode.SharpZipLib.Zip.FastZipEvents
            Dim l_fz As FastZip = Nothing

            ' imposto eventi standard
            AddHandler l_ev.ProcessDirectory, AddressOf MyDirEventHandler
            l_ev.ProcessFile = AddressOf MyFileEventHandler
            l_ev.DirectoryFailure = AddressOf MyDirFailureEventHandler
            l_ev.FileFailure = AddressOf MyFileFailureEventHandler
            l_fz = New ICSharpCode.SharpZipLib.Zip.FastZip(l_ev)
            System.Windows.Forms.Application.DoEvents()

            ' traccio path con sinonimi 
            Logging.Writelog("(path con sinonimi), p_ZippedPath..: " & p_ZippedPath)
            Logging.Writelog("(path con sinonimi), p_UnzippingDir: " & p_UnzippingDir)
            ' e traduco path
            Dim t_ZippedPath As String = Aliaser.SynResolver(p_ZippedPath, p_GlobalData, GisTypeLib.Enums.e__TipoSubst.Sistema)
            Dim t_UnzippingDir As String = Aliaser.SynResolver(p_UnzippingDir, p_GlobalData, GisTypeLib.Enums.e__TipoSubst.Sistema)
            ' traccio path senza sinonimi
            Logging.Writelog("(path reale), t_ZippedPath..: " & t_ZippedPath)
            Logging.Writelog("(path reale), t_UnzippingDir: " & t_UnzippingDir)

            Logging.Writelog("SKIP !! remove ROflag t_UnzippingDir: " & t_UnzippingDir)

            ' decomprime su path reale
            l_fz.CreateEmptyDirectories = True
            ' Existing files are always replaced, with no confirm callback, empty file and
            ' directory filters, and no restoring of entry dates.
            l_fz.ExtractZip(t_ZippedPath, t_UnzippingDir, ICSharpCode.SharpZipLib.Zip.FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, False)
            System.Windows.Forms.Application.DoEvents()
            ' The failure handlers do not throw, so this flag is the only way a failed entry
            ' reaches the result.
            If m_CriticalError Then
                Logging.Writelog([Boolean].FalseString)
                Logging.PopLog()
                Return False
            End If
            ' traccio fine comando
            Logging.Writelog([Boolean].TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Nothing is accepted, so extraction can run without any progress display.
    ''' </summary>
    Public Function StepIt(ByRef p_probar As ProgressBar) As Boolean
        Try
            If p_probar Is Nothing Then Return True
            p_probar.PerformStep()
        Catch ex As Exception
            Terminate.AbEnd(Nothing, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function
#End Region
End Class
