' Routes the installer's server-side copy operations to one of two transport back ends,
' RemoteDataTransport_COPY or RemoteDataTransport_FTP. Each operation first calls DetectProtocol,
' which picks the protocol from the run modes and the active GIS layout. The choice is stored in
' the shared rdt_proto field, and the operation then branches on that field. On the COPY path a
' small frm_Infos window with a copy message stays open for the duration of the call; the FTP path
' runs without it. Results pass through the shared m_return field, and an unhandled protocol or an
' exception is reported through AbEnd.
#Region " Option "
Option Explicit On
Option Strict Off
#End Region

#Region " Imports "
Imports System.Windows.Forms
Imports GisTypeLib.Structures
Imports GisTypeLib.Enums
#End Region

Public Module RemoteDataTransport
#Region " Enums "
    ''' <summary>
    ''' Holds the last protocol chosen by DetectProtocol. It starts as undefinded and keeps its
    ''' value between calls, so it reflects the current modes only right after a detection.
    ''' </summary>
    <CLSCompliant(False)> _
    Public rdt_proto As e__RDTprotocol = e__RDTprotocol.undefinded
#End Region

    ''' <summary>
    ''' Holds the back end's result just long enough to log and return it. It is shared by every
    ''' dispatch function in the module.
    ''' </summary>
    Private m_return As Boolean

    ''' <summary>
    ''' Dispatches the auto-update copy for the product pack to the back end that matches the
    ''' detected protocol. It returns False when detection fails. If AbEnd returns on an unhandled
    ''' protocol or an exception, the function ends without a Return and yields Boolean's default
    ''' False.
    ''' </summary>
    <CLSCompliant(False)> _
    Function CopiaAutoUpdateGISSulServer(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        Try
            PushLog()
            WriteLog("CopiaAutoUpdateGISSulServer")
            ' Detection runs on every call rather than being cached, so a change in modes or
            ' layout between calls is picked up.
            If Not DetectProtocol(p_GlobalData) Then
                WriteLog(False.ToString)
                PopLog()
                Return False
            End If
            WriteLog("RDTproto is: " & rdt_proto.ToString)
            Select Case rdt_proto
                Case e__RDTprotocol.COPY
                    ' The info window is shown, activated and refreshed before the blocking copy
                    ' call, so its text is painted while the UI thread is busy. It is closed as
                    ' soon as the back end returns.
                    Dim f As New frm_Infos
                    f.txt_Info.Text = "Copia files ..."
                    f.Show()
                    f.Activate()
                    f.Refresh()

                    ' Both back ends receive the same arguments; only the transport differs.
                    m_return = RemoteDataTransport_COPY.CopiaAutoUpdateGISSulServer(p_GlobalData, p_propack)
                    f.Close()
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case e__RDTprotocol.FTP
                    m_return = RemoteDataTransport_FTP.CopiaAutoUpdateGISSulServer(p_GlobalData, p_propack)
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                ' Reached only when rdt_proto holds a value other than COPY or FTP, such as
                ' undefinded.
                Case Else
                    AbEnd(p_GlobalData, 1, , , "Protocollo non gestito: " & rdt_proto.ToString, "Protocollo non gestito: " & rdt_proto.ToString)
            End Select
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, , GetTraceInfos(ex), ex.Message)
        End Try
    End Function
    'Crea directory storico
    <CLSCompliant(False)> _
    Function CreaDirStorico(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        ' Uses the same detect-then-dispatch sequence and window handling as
        ' CopiaAutoUpdateGISSulServer, forwarding the product pack to the back end's
        ' CreaDirStorico.
        Try
            PushLog()
            WriteLog("CreaDirStorico")
            If Not DetectProtocol(p_GlobalData) Then
                WriteLog(False.ToString)
                PopLog()
                Return False
            End If
            WriteLog("RDTproto is: " & rdt_proto.ToString)
            Select Case rdt_proto
                Case e__RDTprotocol.COPY
                    Dim f As New frm_Infos
                    f.txt_Info.Text = "Copia files ..."
                    f.Show()
                    f.Activate()
                    f.Refresh()

                    m_return = RemoteDataTransport_COPY.CreaDirStorico(p_GlobalData, p_propack)
                    f.Close()
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case e__RDTprotocol.FTP
                    m_return = RemoteDataTransport_FTP.CreaDirStorico(p_GlobalData, p_propack)
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case Else
                    AbEnd(p_GlobalData, 1, , , "Protocollo non gestito: " & rdt_proto.ToString, "Protocollo non gestito: " & rdt_proto.ToString)
            End Select
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, , GetTraceInfos(ex), ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same sequence again, forwarding to the back end's CopiaListeSuStorico. The COPY
    ''' path shows the same generic copy message.
    ''' </summary>
    <CLSCompliant(False)> _
    Function CopiaListeSuStorico(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        Try
            PushLog()
            WriteLog("CopiaListeSuStorico")
            If Not DetectProtocol(p_GlobalData) Then
                WriteLog(False.ToString)
                PopLog()
                Return False
            End If
            WriteLog("RDTproto is: " & rdt_proto.ToString)
            Select Case rdt_proto
                Case e__RDTprotocol.COPY
                    Dim f As New frm_Infos
                    f.txt_Info.Text = "Copia files ..."
                    f.Show()
                    f.Activate()
                    f.Refresh()

                    m_return = RemoteDataTransport_COPY.CopiaListeSuStorico(p_GlobalData, p_propack)
                    f.Close()
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case e__RDTprotocol.FTP
                    m_return = RemoteDataTransport_FTP.CopiaListeSuStorico(p_GlobalData, p_propack)
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return

                Case Else
                    AbEnd(p_GlobalData, 1, , , "Protocollo non gestito: " & rdt_proto.ToString, "Protocollo non gestito: " & rdt_proto.ToString)
            End Select
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, , GetTraceInfos(ex), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the pack-based operations, this one needs only the global data, and that is all
    ''' either back end receives.
    ''' </summary>
    Function CopiaPreGideskSuStorico(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            PushLog()
            WriteLog("CopiaPreGideskSuStorico")
            If Not DetectProtocol(p_GlobalData) Then
                WriteLog(False.ToString)
                PopLog()
                Return False
            End If
            WriteLog("RDTproto is: " & rdt_proto.ToString)
            Select Case rdt_proto
                Case e__RDTprotocol.COPY
                    Dim f As New frm_Infos
                    f.txt_Info.Text = "Copia files ..."
                    f.Show()
                    f.Activate()
                    f.Refresh()

                    m_return = RemoteDataTransport_COPY.CopiaPreGideskSuStorico(p_GlobalData)
                    f.Close()
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case e__RDTprotocol.FTP
                    m_return = RemoteDataTransport_FTP.CopiaPreGiDeskSuStorico(p_GlobalData)
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case Else
                    AbEnd(p_GlobalData, 1, , , "Protocollo non gestito: " & rdt_proto.ToString, "Protocollo non gestito: " & rdt_proto.ToString)
            End Select
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, , GetTraceInfos(ex), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Both branches call the back ends' CopiaPreGiserverSuStorico, with only the global data.
    ''' </summary>
    Function CopiaPreGiserver(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            PushLog()
            WriteLog("CopiaPreGiserver")
            If Not DetectProtocol(p_GlobalData) Then
                WriteLog(False.ToString)
                PopLog()
                Return False
            End If
            WriteLog("RDTproto is: " & rdt_proto.ToString)
            Select Case rdt_proto
                Case e__RDTprotocol.COPY
                    Dim f As New frm_Infos
                    f.txt_Info.Text = "Copia files ..."
                    f.Show()
                    f.Activate()
                    f.Refresh()

                    m_return = RemoteDataTransport_COPY.CopiaPreGiserverSuStorico(p_GlobalData)
                    f.Close()
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case e__RDTprotocol.FTP
                    m_return = RemoteDataTransport_FTP.CopiaPreGiserverSuStorico(p_GlobalData)
                    WriteLog(m_return.ToString)
                    PopLog()
                    Return m_return
                Case Else
                    AbEnd(p_GlobalData, 1, , , "Protocollo non gestito: " & rdt_proto.ToString, "Protocollo non gestito: " & rdt_proto.ToString)
            End Select
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, , GetTraceInfos(ex), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets rdt_proto and returns True for every recognised case. Precedence is the
    ''' UseLocalInstaller flag first, then the GisSVR installer type, then the GIS layout. For
    ''' example, a GisOffline layout still gives COPY when the local installer is in use, because
    ''' the first check returns before the layout is read.
    ''' </summary>
    Function DetectProtocol(ByVal p_globaldata As GlobalData) As Boolean
        Try
            PushLog()
            WriteLog("DetectProtocol")
            ' All three deciding inputs are logged before any decision is made, so the log shows
            ' why a protocol was chosen.
            WriteLog("p_globaldata.Modes.UseLocalInstaller...: " & p_globaldata.Modes.UseLocalInstaller.ToString)
            WriteLog("p_globaldata.Modes.GistallerType.......: " & p_globaldata.Modes.GistallerType.ToString)
            WriteLog("p_globaldata.ActiveGIS.GisLayout.......: " & p_globaldata.ActiveGIS.GisLayout.ToString)

            If p_globaldata.Modes.UseLocalInstaller Then
                rdt_proto = e__RDTprotocol.COPY
                WriteLog("Proto: " & rdt_proto.ToString)
                WriteLog(True.ToString)
                PopLog()
                Return True
            End If

            If p_globaldata.Modes.GistallerType = e__GistallerType.GisSVR Then
                rdt_proto = e__RDTprotocol.COPY
                WriteLog("Proto: " & rdt_proto.ToString)
                WriteLog(True.ToString)
                PopLog()
                Return True
            End If

            ' The layouts map as follows: GisOffline, Is_A_RemoteUnx and GisDebug use FTP, while
            ' Is_A_LocalSite, GisExternal, Gis, Is_A_ServerSite and GisCloud use COPY.
            Select Case p_globaldata.ActiveGIS.GisLayout

                Case e__GisLayout.GisOffline
                    rdt_proto = e__RDTprotocol.FTP
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                Case e__GisLayout.Is_A_RemoteUnx
                    rdt_proto = e__RDTprotocol.FTP
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                Case e__GisLayout.Is_A_LocalSite
                    ' This branch is reached only when the local installer flag is off and the
                    ' installer type is not GisSVR, yet COPY is still used.
                    WriteLog("Is_A_LocalSite but not uselocal ")
                    rdt_proto = e__RDTprotocol.COPY
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                Case e__GisLayout.GisExternal
                    rdt_proto = e__RDTprotocol.COPY
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                Case e__GisLayout.GisDebug
                    rdt_proto = e__RDTprotocol.FTP
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                Case e__GisLayout.Gis
                    rdt_proto = e__RDTprotocol.COPY
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                Case e__GisLayout.Is_A_ServerSite
                    rdt_proto = e__RDTprotocol.COPY
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                Case e__GisLayout.GisCloud
                    rdt_proto = e__RDTprotocol.COPY
                    WriteLog("Proto: " & rdt_proto.ToString)
                    WriteLog(True.ToString)
                    PopLog()
                    Return True
                ' Any other layout resets rdt_proto to undefinded and reports a critical error. If
                ' AbEnd returns, the function ends without a Return and yields False, so every
                ' caller then returns False as well.
                Case Else
                    rdt_proto = e__RDTprotocol.undefinded
                    WriteLog("Proto: " & rdt_proto.ToString)
                    AbEnd(p_globaldata, GisTypeLib.Konstants.k__TERMINATE_CriticalError, , , , "Unable to detect transport protocol")
            End Select

        Catch ex As Exception
            AbEnd(p_globaldata, 1, , GetTraceInfos(ex), ex.Message)
        End Try
    End Function

End Module
