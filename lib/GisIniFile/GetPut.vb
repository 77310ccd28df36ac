Imports System.IO

''' <summary>
''' Reads and writes one key of an ini file as Windows profile files do: [Section] headers and
''' Key=Value lines, names matched without regard to case. PutValue stages a write in memory, which
''' GetValue on the same object already sees; Commit writes the file, creating it when missing.
''' </summary>
Public Class GetPut
    Public Property FileName As String
    Public Property SectionName As String
    Public Property EntryName As String
    Public Property DefaultValue As String
    ''' <summary>
    ''' PutValue alone reads SetValue, and GetValue alone uses DefaultValue. FileName, SectionName
    ''' and EntryName must be set before either.
    ''' </summary>
    Public Property SetValue As String
    Public ReadOnly Property IsLastOpOk As Boolean
        Get
            ' After GetValue, this is True only when the key was found. A returned default leaves
            ' it False.
            Return m_ok
        End Get
    End Property

    Private m_ok As Boolean
    ''' <summary>
    ''' Nothing means no write is pending. Once set, every read uses these lines instead of the file
    ''' until Commit clears them.
    ''' </summary>
    Private m_staged As List(Of String)

    Private Function Lines() As List(Of String)
        If m_staged IsNot Nothing Then Return m_staged
        ' A missing file reads as empty. GetValue then returns the default, and PutValue starts a
        ' new file.
        If File.Exists(FileName) Then Return New List(Of String)(File.ReadAllLines(FileName))
        Return New List(Of String)
    End Function

    Private Shared Function IsSection(ByVal p_line As String) As Boolean
        ' Any line whose first non-blank character is "[" ends the previous section.
        Return p_line.TrimStart.StartsWith("[")
    End Function

    ''' <summary>Index of the section header, or -1.</summary>
    Private Function FindSection(ByVal p_lines As List(Of String)) As Integer
        ' SectionName " ftp " becomes "[ftp]", which matches "  [FTP]  ". The first match wins.
        Dim t_header As String = "[" & SectionName.Trim & "]"
        For i As Integer = 0 To p_lines.Count - 1
            If String.Equals(p_lines(i).Trim, t_header, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Index of the key line inside the section starting at p_section, or -1.</summary>
    Private Function FindEntry(ByVal p_lines As List(Of String), ByVal p_section As Integer) As Integer
        For i As Integer = p_section + 1 To p_lines.Count - 1
            If IsSection(p_lines(i)) Then Exit For
            Dim t_eq As Integer = p_lines(i).IndexOf("="c)
            ' Lines without "=", or starting with it, are skipped. "gftp_Login = user" matches
            ' EntryName "GFTP_LOGIN".
            If t_eq > 0 AndAlso String.Equals(p_lines(i).Substring(0, t_eq).Trim, EntryName.Trim, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Public Function GetValue() As String
        Try
            Dim t_lines As List(Of String) = Lines()
            Dim t_section As Integer = FindSection(t_lines)
            Dim t_entry As Integer = If(t_section < 0, -1, FindEntry(t_lines, t_section))
            m_ok = t_entry >= 0
            If Not m_ok Then Return DefaultValue
            Dim t_line As String = t_lines(t_entry)
            Dim t_value As String = t_line.Substring(t_line.IndexOf("="c) + 1).Trim
            ' One pair of enclosing double quotes is removed: "\"a b\"" gives "a b". A lone quote
            ' stays, because Length must exceed 1.
            If t_value.Length > 1 AndAlso t_value.StartsWith("""") AndAlso t_value.EndsWith("""") Then t_value = t_value.Substring(1, t_value.Length - 2)
            Return t_value
        Catch ex As Exception
            m_ok = False
            Return DefaultValue
        End Try
    End Function

    Public Sub PutValue()
        Try
            ' Starting from staged lines lets several PutValue calls build up before one Commit.
            m_staged = Lines()
            ' The line is written as given, with no quotes or trimming, and replaces the old line
            ' whole.
            Dim t_line As String = EntryName & "=" & SetValue
            Dim t_section As Integer = FindSection(m_staged)
            If t_section < 0 Then
                ' A missing section is appended at the end, with the key under it.
                m_staged.Add("[" & SectionName & "]")
                m_staged.Add(t_line)
            Else
                Dim t_entry As Integer = FindEntry(m_staged, t_section)
                If t_entry >= 0 Then
                    m_staged(t_entry) = t_line
                Else
                    ' after the section's last non-blank line
                    Dim t_at As Integer = t_section + 1
                    Do While t_at < m_staged.Count AndAlso Not IsSection(m_staged(t_at))
                        t_at += 1
                    Loop
                    ' For "[A]","x=1","","[B]" the first loop stops at 3 and this loop backs up to
                    ' 2. The key then goes after x=1, and the blank line before [B] stays.
                    Do While t_at > t_section + 1 AndAlso m_staged(t_at - 1).Trim = String.Empty
                        t_at -= 1
                    Loop
                    m_staged.Insert(t_at, t_line)
                End If
            End If
            m_ok = True
        Catch ex As Exception
            m_ok = False
        End Try
    End Sub

    Public Function Commit() As Boolean
        Try
            ' With nothing staged, Commit writes nothing and returns True. If the write throws,
            ' the staged lines survive for a retry.
            If m_staged IsNot Nothing Then File.WriteAllLines(FileName, m_staged)
            m_staged = Nothing
            m_ok = True
        Catch ex As Exception
            m_ok = False
        End Try
        Return m_ok
    End Function
End Class
