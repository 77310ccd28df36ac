' STAND-IN for the Windows Script Host Object Model (COM library IWshRuntimeLibrary), which can't
' be had off Windows. It keeps the members GistCore's DesktopMenu calls: WshShell.SpecialFolders,
' WshShell.CreateShortcut and IWshShortcut. A shortcut is saved as a text file of Key=Value lines
' (target, arguments, icon, ...) at the .lnk path; an existing one is loaded first.

Public Interface IWshShortcut
    Property TargetPath As String
    Property WindowStyle As Integer
    Property Description As String
    Property WorkingDirectory As String
    Property IconLocation As String
    Property Arguments As String
    Sub Save()
End Interface

Public Class IWshCollection
    ''' <summary>The folder behind a special-folder name; one under the user's data folder where the system has none.</summary>
    Public Function Item(ByRef p_index As Object) As Object
        Dim t_name As String = CStr(p_index)
        Dim t_folder As Environment.SpecialFolder
        Dim t_path As String = String.Empty
        If [Enum].TryParse(t_name.Replace("AllUsers", "Common").Replace("Desktop", "DesktopDirectory"), True, t_folder) Then t_path = Environment.GetFolderPath(t_folder)
        If t_path = String.Empty Then t_path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WshSpecialFolders", t_name)
        ' This stub creates the folder on every lookup; Windows Script Host only returns the path
        ' and creates nothing.
        IO.Directory.CreateDirectory(t_path)
        Return t_path
    End Function
End Class

Public Class WshShell
    Public ReadOnly SpecialFolders As New IWshCollection

    Public Function CreateShortcut(ByVal p_path As String) As Object
        Return New WshShortcut(p_path)
    End Function
End Class

Friend Class WshShortcut
    Implements IWshShortcut
    Private ReadOnly m_path As String
    Private ReadOnly m_values As New Dictionary(Of String, String)

    Public Sub New(ByVal p_path As String)
        m_path = p_path
        If IO.File.Exists(p_path) Then
            For Each t_line As String In IO.File.ReadAllLines(p_path)
                Dim t_eq As Integer = t_line.IndexOf("="c)
                If t_eq > 0 Then m_values(t_line.Substring(0, t_eq)) = t_line.Substring(t_eq + 1)
            Next
        End If
    End Sub

    Private Property Value(ByVal p_key As String) As String
        Get
            Dim t_value As String = String.Empty
            m_values.TryGetValue(p_key, t_value)
            Return t_value
        End Get
        Set(ByVal value As String)
            m_values(p_key) = value
        End Set
    End Property

    Public Property TargetPath As String Implements IWshShortcut.TargetPath
        Get
            Return Value("TargetPath")
        End Get
        Set(ByVal value As String)
            Me.Value("TargetPath") = value
        End Set
    End Property
    Public Property WindowStyle As Integer Implements IWshShortcut.WindowStyle
        Get
            ' An unset or non-numeric WindowStyle reads as 0 here, while a new WSH shortcut starts
            ' at 1 (normal window).
            Return CInt(Val(Value("WindowStyle")))
        End Get
        Set(ByVal value As Integer)
            Me.Value("WindowStyle") = value.ToString
        End Set
    End Property
    Public Property Description As String Implements IWshShortcut.Description
        Get
            Return Value("Description")
        End Get
        Set(ByVal value As String)
            Me.Value("Description") = value
        End Set
    End Property
    Public Property WorkingDirectory As String Implements IWshShortcut.WorkingDirectory
        Get
            Return Value("WorkingDirectory")
        End Get
        Set(ByVal value As String)
            Me.Value("WorkingDirectory") = value
        End Set
    End Property
    Public Property IconLocation As String Implements IWshShortcut.IconLocation
        Get
            Return Value("IconLocation")
        End Get
        Set(ByVal value As String)
            Me.Value("IconLocation") = value
        End Set
    End Property
    Public Property Arguments As String Implements IWshShortcut.Arguments
        Get
            Return Value("Arguments")
        End Get
        Set(ByVal value As String)
            Me.Value("Arguments") = value
        End Set
    End Property

    Public Sub Save() Implements IWshShortcut.Save
        Dim t_lines As New List(Of String)
        For Each t_pair As KeyValuePair(Of String, String) In m_values
            t_lines.Add(t_pair.Key & "=" & t_pair.Value)
        Next
        IO.File.WriteAllLines(m_path, t_lines)
    End Sub
End Class
