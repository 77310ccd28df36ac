Imports System.IO

''' <summary>Size of the application tree, as ini text in the style of WinOSinfo.</summary>
Public Module AppInfo
    ''' <summary>
    ''' This prefix is separate from WinOSinfo.EntryPrefix, so set each one to get matching section
    ''' names.
    ''' </summary>
    Public EntryPrefix As String = String.Empty

    Public Function Query_AppliSize(ByVal p_root As String) As String
        Dim t_files As Long = 0
        Dim t_bytes As Long = 0
        ' A missing root still yields a section, with Files=0 and Bytes=0.
        If Directory.Exists(p_root) Then
            For Each t_file As String In Directory.GetFiles(p_root, "*", SearchOption.AllDirectories)
                t_files += 1
                t_bytes += New FileInfo(t_file).Length
            Next
        End If
        Return WinOSinfo.Section(EntryPrefix, "APPLISIZE", "Root", p_root, "Files", t_files.ToString, "Bytes", t_bytes.ToString)
    End Function
End Module
