Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports GisTypeLib.Structures

''' <summary>Helpers shared by GistCore, GistClient and gisupdate.</summary>
Public Module CommonFX

    ''' <summary>"a.b.c.d" to an s__Version; text without a dot gives 0.0.0.0.</summary>
    Public Function CFX_String2Ver(ByVal p_string As String) As s__Version
        Dim t_var As s__Version
        If p_string.IndexOf(".") < 0 Then Return t_var
        Dim t_tks() As String = p_string.Split("."c)
        t_var.Major = Convert.ToInt32(t_tks(0))
        t_var.Minor = Convert.ToInt32(t_tks(1))
        t_var.BuildNumber = Convert.ToInt32(t_tks(2))
        t_var.Revision = Convert.ToInt32(t_tks(3))
        Return t_var
    End Function

    ''' <summary>Clears the read-only flag of the files under p_dirpath; a missing folder is no error.</summary>
    Public Function CFX_RemoveReadOnlyFlag(ByVal p_dirpath As String, ByVal p_recursive As Boolean) As Boolean
        If Not Directory.Exists(p_dirpath) Then Return True
        For Each t_file As String In Directory.GetFiles(p_dirpath, "*", If(p_recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
            File.SetAttributes(t_file, File.GetAttributes(t_file) And Not FileAttributes.ReadOnly)
        Next
        Return True
    End Function

    ''' <summary>Copies p_sourcedir into p_destdir, creating it and overwriting files.</summary>
    Public Function CFX_CopyDir(ByVal p_sourcedir As String, ByVal p_destdir As String) As Boolean
        Try
            Directory.CreateDirectory(p_destdir)
            For Each t_item As String In Directory.GetFileSystemEntries(p_sourcedir)
                Dim t_dest As String = Path.Combine(p_destdir, Path.GetFileName(t_item))
                If Directory.Exists(t_item) Then
                    If Not CFX_CopyDir(t_item, t_dest) Then Return False
                Else
                    File.Copy(t_item, t_dest, True)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Gives the Administrators group Full Control of p_dirpath (with p_recursive, inherited below it).</summary>
    Public Sub CFX_SetAdminGroupRights(ByVal p_dirpath As String, ByVal p_recursive As Boolean)
        SetGroupFullControl(p_dirpath, WellKnownSidType.BuiltinAdministratorsSid, p_recursive)
    End Sub

    ''' <summary>Gives the Users group Full Control of p_dirpath (with p_recursive, inherited below it).</summary>
    Public Sub CFX_SetUserGroupRights(ByVal p_dirpath As String, ByVal p_recursive As Boolean)
        SetGroupFullControl(p_dirpath, WellKnownSidType.BuiltinUsersSid, p_recursive)
    End Sub

    Private Sub SetGroupFullControl(ByVal p_dirpath As String, ByVal p_group As WellKnownSidType, ByVal p_recursive As Boolean)
        Dim t_inherit As InheritanceFlags = If(p_recursive, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, InheritanceFlags.None)
        Try
            Dim t_acl As DirectorySecurity = Directory.GetAccessControl(p_dirpath)
            t_acl.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(p_group, Nothing), FileSystemRights.FullControl,
                                                         t_inherit, PropagationFlags.None, AccessControlType.Allow))
            Directory.SetAccessControl(p_dirpath, t_acl)
        Catch ex As PlatformNotSupportedException
            ' No Windows access lists here (Mono on Unix): the folder keeps its own permissions.
        End Try
    End Sub
End Module
