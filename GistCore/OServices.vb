' Controls Windows services for the installer through one array of ServiceController objects that
' the constructor fills from ServiceController.GetServices, so every lookup sees the services
' present at construction. The search, stop, start and status methods each scan that array for the
' first entry whose ServiceName equals the given name and act on it, returning False when none
' matches. Each method wraps its work in PushLog and PopLog and logs its result as True or False
' text. GetActiveInstanceCount counts processes instead and does not use the array. Unexpected
' exceptions go to Terminate.AbEnd, and ReleaseAll closes every controller in the array.
Imports System.Threading
Imports System.ServiceProcess
Imports System.Diagnostics

Public Class OServices
    ''' <summary>
    ''' This is a snapshot taken by the constructor. Services installed or removed later are not
    ''' reflected until a new OServices is created.
    ''' </summary>
    Private OSservice() As System.ServiceProcess.ServiceController

    Public Function GetActiveInstanceCount(ByVal p_globaldata As GlobalData, ByVal p_nomeprocesso As String) As Integer
        Try
            Logging.PushLog()
            Logging.Writelog("GetActiveInstanceCount")
            'p_nomeprocesso : without extension (.exe)
            Dim ps() As Process = Process.GetProcessesByName(p_nomeprocesso)
            ' Popped before the count is logged, so the "Found" line appears at the caller's
            ' depth.
            Logging.PopLog()
            ' GetProcessesByName yields an empty array when nothing matches, so the count is 0;
            ' two running copies give 2.
            Dim i As Integer = ps.Length
            Logging.Writelog("Found: " & i.ToString)
            Return i
        Catch ex As Exception
            ' If AbEnd returns, the function ends with Integer's default value 0; the other
            ' methods here likewise end with False.
            GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Function


    Public Function SearchServiceByName(ByVal p_globaldata As GlobalData, ByVal p_nome As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("SearchServiceByName")
            Dim i As Integer
            ' Linear scan; an unknown name simply reaches the not-found path below.
            For i = 0 To OSservice.GetUpperBound(0)
                If OSservice(i).ServiceName = p_nome Then
                    Logging.Writelog("Service found: " & p_nome)
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return True
                End If
            Next
            Logging.Writelog("Service Not Found: " & p_nome)
            Logging.Writelog(Boolean.FalseString)
            Logging.PopLog()
            Return False
        Catch ex As Exception
            GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stops the named service according to its status. A Paused service is stopped directly, and a
    ''' Running one is stopped either after an optional custom command or directly. Every other
    ''' status, pending ones included, is logged as already stopped and returns True. A p_precommand
    ''' value below 128 means no custom command is sent, since custom service control codes start at
    ''' 128.
    ''' </summary>
    Public Function StopServiceByName(ByVal p_globaldata As GlobalData, ByVal p_nome As String, Optional ByVal p_precommand As Integer = 0) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("StopServiceByName")
            Dim i As Integer
            For i = 0 To OSservice.GetUpperBound(0)
                If OSservice(i).ServiceName = p_nome Then
                    If OSservice(i).Status.Equals(ServiceControllerStatus.Paused) Then
                        OSservice(i).Stop()
                        ' WaitForStatus without a timeout blocks until the service reaches
                        ' Stopped, and the status read afterwards reflects the state it refreshed.
                        OSservice(i).WaitForStatus(ServiceControllerStatus.Stopped)
                        If OSservice(i).Status <> ServiceControllerStatus.Stopped Then
                            Logging.Writelog("Paused Service failed to stop: " & p_nome)
                            Logging.Writelog(Boolean.FalseString)
                            Logging.PopLog()
                            Return False
                        Else
                            Logging.Writelog("Paused Service stopped: " & p_nome)
                            Logging.Writelog(Boolean.TrueString)
                            Logging.PopLog()
                            Return True
                        End If
                    ElseIf OSservice(i).Status.Equals(ServiceControllerStatus.Running) Then
                        ' Example: p_precommand 130 sends code 130 and lets the service stop
                        ' itself. If the service is still not Stopped after the pause and the
                        ' bounded wait, about 95 s in total, the code falls back to a plain Stop.
                        If p_precommand >= 128 Then
                            OSservice(i).ExecuteCommand(p_precommand)
                            ' A fixed 5 s pause comes before the wait, and the wait itself lasts
                            ' at most 90 s.
                            Thread.Sleep(5000)
                            Try
                                OSservice(i).WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 90))
                            Catch ex As System.ServiceProcess.TimeoutException
                            End Try
                            If OSservice(i).Status = ServiceControllerStatus.Stopped Then
                                Logging.Writelog("Running Service stopped by command: " & p_nome)
                                Logging.Writelog(Boolean.TrueString)
                                Logging.PopLog()
                                Return True
                            Else
                                ' Fallback after the command, with the same unbounded wait as the
                                ' paused branch.
                                OSservice(i).Stop()
                                OSservice(i).WaitForStatus(ServiceControllerStatus.Stopped)
                                If OSservice(i).Status <> ServiceControllerStatus.Stopped Then
                                    Logging.Writelog("Runing Service failed to command & stop: " & p_nome)
                                    Logging.Writelog(Boolean.FalseString)
                                    Logging.PopLog()
                                    Return False
                                Else
                                    Logging.Writelog("Running Service command & stopped: " & p_nome)
                                    Logging.Writelog(Boolean.TrueString)
                                    Logging.PopLog()
                                    Return True
                                End If
                            End If
                        Else
                            ' Default path when p_precommand is 0 or any value below 128.
                            OSservice(i).Stop()
                            OSservice(i).WaitForStatus(ServiceControllerStatus.Stopped)
                            If OSservice(i).Status <> ServiceControllerStatus.Stopped Then
                                Logging.Writelog("Service failed to stop: " & p_nome)
                                Logging.Writelog(Boolean.FalseString)
                                Logging.PopLog()
                                Return False
                            Else
                                Logging.Writelog("Service stopped: " & p_nome)
                                Logging.Writelog(Boolean.TrueString)
                                Logging.PopLog()
                                Return True
                            End If
                        End If
                    Else
                        ' Reached for Stopped and also for StartPending, StopPending, PausePending
                        ' and ContinuePending.
                        Logging.Writelog("Service already stopped: " & p_nome)
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If
                End If
            Next
            ' The same False is returned for a failed stop, so callers cannot tell a missing
            ' service from a failure by the result alone.
            Logging.Writelog("Service Not Found: " & p_nome)
            Logging.Writelog(Boolean.FalseString)
            Logging.PopLog()
            Return False
        Catch ex As Exception
            GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Paused leads to Continue and Stopped to Start. Any other status, pending states included,
    ''' counts as already running and returns True.
    ''' </summary>
    Public Function StartService(ByVal p_globaldata As GlobalData, ByVal p_nome As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("StartService")
            Dim i As Integer
            For i = 0 To OSservice.GetUpperBound(0)
                If OSservice(i).ServiceName = p_nome Then
                    If OSservice(i).Status.Equals(ServiceControllerStatus.Paused) Or OSservice(i).Status.Equals(ServiceControllerStatus.Stopped) Then
                        Logging.Writelog("Starting...")
                        ' The status is read again here to choose Continue for Paused and Start
                        ' for Stopped.
                        If OSservice(i).Status.Equals(ServiceControllerStatus.Paused) Then OSservice(i).Continue() Else OSservice(i).Start()
                        Logging.Writelog("Waiting (max 90s)...")
                        Dim t As New TimeSpan(0, 0, 90)
                        ' On timeout WaitForStatus throws System.ServiceProcess.TimeoutException.
                        ' It is not caught locally, so a service that does not reach Running
                        ' within 90 s ends up in the AbEnd handler below.
                        OSservice(i).WaitForStatus(ServiceControllerStatus.Running, t)
                        If OSservice(i).Status <> ServiceControllerStatus.Running Then
                            Logging.Writelog("Service failed to start: " & p_nome)
                            Logging.Writelog(Boolean.FalseString)
                            Logging.PopLog()
                            Return False
                        Else
                            Logging.Writelog("Service started: " & p_nome)
                            Logging.Writelog(Boolean.TrueString)
                            Logging.PopLog()
                            Return True
                        End If
                    Else
                        Logging.Writelog("Service already running: " & p_nome)
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If
                End If
            Next
            Logging.Writelog("Service Not Found: " & p_nome)
            Logging.Writelog(Boolean.FalseString)
            Logging.PopLog()
            Return False
        Catch ex As Exception
            GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Function

    Public Function IsServiceRunning(ByVal p_globaldata As GlobalData, ByVal p_nome As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("IsServiceRunning")
            Dim i As Integer
            For i = 0 To OSservice.GetUpperBound(0)
                If OSservice(i).ServiceName = p_nome Then
                    ' Any status except Paused and Stopped counts as running, so StartPending or
                    ' StopPending also return True.
                    If OSservice(i).Status.Equals(ServiceControllerStatus.Paused) Or OSservice(i).Status.Equals(ServiceControllerStatus.Stopped) Then
                        Logging.Writelog("Service Not running: " & p_nome)
                        Logging.Writelog(Boolean.FalseString)
                        Logging.PopLog()
                        Return False
                    Else
                        Logging.Writelog("Service running: " & p_nome)
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If
                End If
            Next
            ' A missing service yields False, the same as a stopped one; SearchServiceByName tells
            ' the two apart.
            Logging.Writelog("Service Not Found: " & p_nome)
            Logging.Writelog(Boolean.FalseString)
            Logging.PopLog()
            Return False
        Catch ex As Exception
            GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Function

    Public Sub New()
        Try
            Logging.PushLog()
            Logging.Writelog("OServices New")
            ' GetServices returns the services of the local machine. A failure here has no
            ' GlobalData to pass, so AbEnd gets Nothing.
            OSservice = ServiceController.GetServices()
            Logging.PopLog()
        Catch ex As Exception
            GistCore.Terminate.AbEnd(Nothing, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Sub

    Public Sub ReleaseAll()
        Try
            Logging.PushLog()
            Logging.Writelog("OServices ReleaseAll")
            Dim i As Integer
            For i = 0 To OSservice.GetUpperBound(0)
                ' Closes each controller's handle; the array itself stays in place.
                OSservice(i).Close()
            Next
            Logging.PopLog()
        Catch ex As Exception
            GistCore.Terminate.AbEnd(Nothing, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Sub
End Class
