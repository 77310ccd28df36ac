' STAND-IN for the Windows service manager (the framework's System.ServiceProcess.ServiceController),
' whose GetServices() Mono does not implement. It keeps the members GistCore's OServices calls.
' The services are the files of one folder, named by the environment variable GIST_SERVICES_DIR:
' the file name is the service name, its first line the status (Running, Stopped, Paused, ...).
' Start, Continue and Stop rewrite that line; no program stands behind a service, so a custom command
' (ExecuteCommand) changes nothing, and a status written by another process is seen on the next read.
Imports System.IO

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        Public Const k__FolderSetting As String = "GIST_SERVICES_DIR"
        Private ReadOnly m_path As String

        Private Sub New(ByVal p_path As String)
            m_path = p_path
        End Sub

        ''' <summary>One controller for each file of the services folder; none when the folder is not there.</summary>
        Public Shared Function GetServices() As ServiceController()
            Dim t_folder As String = Environment.GetEnvironmentVariable(k__FolderSetting)
            If String.IsNullOrEmpty(t_folder) OrElse Not Directory.Exists(t_folder) Then Return New ServiceController() {}
            Return Array.ConvertAll(Directory.GetFiles(t_folder), Function(p) New ServiceController(p))
        End Function

        Public ReadOnly Property ServiceName As String
            Get
                Return Path.GetFileName(m_path)
            End Get
        End Property

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), File.ReadAllLines(m_path)(0).Trim(), True), ServiceControllerStatus)
            End Get
        End Property

        ''' <summary>As the service manager does, a service that is not stopped is not started.</summary>
        Public Sub Start()
            If Status <> ServiceControllerStatus.Stopped Then Throw New InvalidOperationException("service " & ServiceName & " is " & Status.ToString())
            File.WriteAllText(m_path, ServiceControllerStatus.Running.ToString() & Environment.NewLine)
        End Sub

        Public Sub [Stop]()
            File.WriteAllText(m_path, ServiceControllerStatus.Stopped.ToString() & Environment.NewLine)
        End Sub

        Public Sub [Continue]()
            File.WriteAllText(m_path, ServiceControllerStatus.Running.ToString() & Environment.NewLine)
        End Sub

        Public Sub ExecuteCommand(ByVal p_command As Integer)
        End Sub

        Public Sub WaitForStatus(ByVal p_status As ServiceControllerStatus)
            WaitForStatus(p_status, TimeSpan.MaxValue)
        End Sub

        ''' <summary>Reads the status until it is p_status or the time is over.</summary>
        Public Sub WaitForStatus(ByVal p_status As ServiceControllerStatus, ByVal p_timeout As TimeSpan)
            Dim t_watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            Do Until Status = p_status
                If t_watch.Elapsed >= p_timeout Then Throw New TimeoutException("service " & ServiceName & " not " & p_status.ToString())
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        Public Sub Close()
        End Sub
    End Class

    ''' <summary>What WaitForStatus throws when the time is over.</summary>
    Public Class TimeoutException
        Inherits Runtime.InteropServices.ExternalException

        Public Sub New(ByVal p_message As String)
            MyBase.New(p_message)
        End Sub
    End Class
End Namespace
