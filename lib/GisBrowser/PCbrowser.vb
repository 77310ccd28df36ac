Imports System.IO

''' <summary>
''' The computers the network browse finds. Windows' browse service can't be had here: the list is
''' this machine's name and the host names of the hosts file.
''' </summary>
Public Class PCbrowser
    Private Const HostsFile As String = "/etc/hosts"

    Public Function ListAll() As ArrayList
        Dim t_list As New ArrayList From {Environment.MachineName}
        If File.Exists(HostsFile) Then
            For Each t_line As String In File.ReadAllLines(HostsFile)
                Dim t_fields As String() = t_line.Split("#"c)(0).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 1 To t_fields.Length - 1
                    If Not t_list.Contains(t_fields(i)) Then t_list.Add(t_fields(i))
                Next
            Next
        End If
        Return t_list
    End Function
End Class
