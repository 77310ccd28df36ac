Imports System.IO
Imports GisTypeLib

''' <summary>
''' The installer's system file GISTALLER_V7.SYS, kept in the Windows folder (%SystemRoot%):
''' a banner of ';' lines, then [SECTION_*] sections of @PROP::KEY=value lines.
''' </summary>
Public Class GSYS
    Public Const FileName As String = "GISTALLER_V7.SYS"

    ''' <summary>
    ''' Log writes only while Logging is True and a writer handed to GistallerSysRead or
    ''' GistallerSysWrite is in place; both calls clear that writer in Finally, so outside them
    ''' nothing is logged.
    ''' </summary>
    Public Logging As Boolean = False
    Private m_data As Structures.s__gistallersys
    ''' <summary>
    ''' In-memory copy of the file: GistallerSysModifyTag edits it and GistallerSysWrite saves it,
    ''' so GistallerSysRead must run first or no tag is found and only the banner gets written.
    ''' </summary>
    Private m_lines As New List(Of String)
    Private m_log As StreamWriter

    Public ReadOnly Property GetGistallerSysPath As String
        Get
            Dim t_windir As String = Environment.GetEnvironmentVariable("SystemRoot")
            ' SystemRoot is normally set; the special-folder lookup covers an environment where it
            ' is missing or empty.
            If String.IsNullOrEmpty(t_windir) Then t_windir = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            Return Path.Combine(t_windir, FileName)
        End Get
    End Property

    Public ReadOnly Property GetGistallerSysData As Structures.s__gistallersys
        Get
            Return m_data
        End Get
    End Property

    ''' <summary>The terminal-services session name, "Console" on a plain desktop.</summary>
    Public ReadOnly Property GetSessionName As String
        Get
            Dim t_session As String = Environment.GetEnvironmentVariable("SESSIONNAME")
            If String.IsNullOrEmpty(t_session) Then Return Konstants.K__defaultSession
            Return t_session
        End Get
    End Property

    Public Function Exist(ByVal p_kind As Enums.e__GSysFiles, ByVal p_sigla As String) As Boolean
        ' Only the GistallerSys kind is checked against disk; any other kind returns False.
        Return p_kind = Enums.e__GSysFiles.GistallerSys AndAlso File.Exists(GetGistallerSysPath)
    End Function

    Private Sub Log(ByVal p_msg As String)
        If Logging AndAlso m_log IsNot Nothing Then m_log.WriteLine("GSYS: " & p_msg)
    End Sub

    Private Function Fail(ByVal p_msg As String) As Boolean
        ' Fail returns False so callers can end with "Return Fail(...)", leaving IsValid False and
        ' the reason in ErrorMessage.
        m_data.IsValid = False
        m_data.ErrorMessage = p_msg
        Log(p_msg)
        Return False
    End Function

    Private Function TagValue(ByVal p_tag As String) As String
        Dim t_values As String() = TagValues(p_tag)
        ' The first matching line wins; a missing tag gives an empty string rather than Nothing.
        Return If(t_values.Length > 0, t_values(0), String.Empty)
    End Function

    Private Function TagValues(ByVal p_tag As String) As String()
        Dim t_values As New List(Of String)
        For Each t_line As String In m_lines
            ' The prefix match ignores case, and the rest of the line is trimmed, so for a tag
            ' "K=" the line "k= 12 " yields "12".
            If t_line.StartsWith(p_tag, StringComparison.OrdinalIgnoreCase) Then t_values.Add(t_line.Substring(p_tag.Length).Trim)
        Next
        Return t_values.ToArray
    End Function

    ''' <summary>Splits "host:port"; the port keeps p_port when absent or not a number.</summary>
    Private Shared Sub HostPort(ByVal p_value As String, ByRef p_host As String, ByRef p_port As Integer)
        ' "srv01:16005" gives host "srv01" and port 16005; "srv01" or "srv01:abc" sets the host
        ' and keeps the caller's port; an empty value gives an empty host.
        Dim t_parts As String() = p_value.Split(":"c)
        p_host = t_parts(0)
        If t_parts.Length > 1 AndAlso IsNumeric(t_parts(1)) Then p_port = CInt(t_parts(1))
    End Sub

    Private Shared Function WithSeparator(ByVal p_dir As String) As String
        ' "C:\BTECH" becomes "C:\BTECH\"; a path already ending in either slash is returned as is.
        If p_dir.EndsWith("\") OrElse p_dir.EndsWith("/") Then Return p_dir
        Return p_dir & Path.DirectorySeparatorChar
    End Function

    ''' <summary>Reads the file; p_log, when given, gets the steps of this call only.</summary>
    Public Function GistallerSysRead(Optional ByVal p_log As StreamWriter = Nothing) As Boolean
        m_log = p_log
        Try
            Log("read " & GetGistallerSysPath)
            m_lines = New List(Of String)(File.ReadAllLines(GetGistallerSysPath))
            Return Parse()
        Catch ex As Exception
            ' Resetting the structure drops values from an earlier successful read before Fail
            ' marks it invalid.
            m_data = Nothing
            Return Fail(ex.Message)
        Finally
            m_log = Nothing
        End Try
    End Function

    ''' <summary>Fills the system data from the lines in memory.</summary>
    Private Function Parse() As Boolean
        ' A new structure each time keeps fields from a previous parse from surviving a reread.
        m_data = New Structures.s__gistallersys
        With m_data
            .GISTALLERSYSLines = m_lines.ToArray
            .LineCount = m_lines.Count
            .GSYSMINIMAL = TagValue(Konstants.k__GSYSMINIMAL)
            .GISDVDLEVEL = TagValue(Konstants.k__GISDVDLEVEL)
            .GISOSDESC = TagValue(Konstants.k__GISOSDESC)
            .GISOSLABEL = TagValue(Konstants.k__GISOSLABEL)
            .GISOSPRODUCT = TagValue(Konstants.k__GISOSPRODUCT)
            .GISOSSP = TagValue(Konstants.k__GISOSSP)
            .GISOSPA = TagValue(Konstants.k__GISOSPA)
            .GISOSLANGID = TagValue(Konstants.k__GISOSLANGID)
            .GISTEMP = TagValue(Konstants.k__GISTEMP)
            .GISYSTEMDRIVE = TagValue(Konstants.k__GISYSTEMDRIVE)
            .GISYSTEMDIR = TagValue(Konstants.k__GISYSTEMDIR)
            .GISAPPLIDRIVE = TagValue(Konstants.k__GISAPPLIDRIVE)
            .GISAPPLIDIR = TagValue(Konstants.k__GISAPPLIDIR)
            .GIDESKCOBOL = TagValue(Konstants.k__GIDESKCOBOL)
            .GIDESKCOBOL_LASTRUN = TagValue(Konstants.k__GIDESKCOBOL_LASTRUN)
            .GISERVERCOBOL = TagValue(Konstants.k__GISERVERCOBOL)
            .GISERVERCOBOL_LASTRUN = TagValue(Konstants.k__GISERVERCOBOL_LASTRUN)
            ' Val reads the leading number and gives 0 for empty or non-numeric text, so a missing
            ' mode becomes enum value 0.
            .GISELCOBOLMODE = CType(Val(TagValue(Konstants.k__GISELCOBOLMODE)), Enums.e__SelCobolMode)
            .GISACUCONNECTION = TagValue(Konstants.k__GISACUCONNECTION)
            .GISFZSERVER = TagValue(Konstants.k__GISFZSERVER)
            .GISPREREQ = TagValue(Konstants.k__GISPREREQ)
            .GISTERMSRV = TagValue(Konstants.k__GISTERMSRV)
            .GISRESPRO = TagValue(Konstants.k__GISRESPRO)
            .GISDEBUGLEVEL = TagValue(Konstants.k__GISDEBUGLEVEL)
            .GISPRODUCT = TagValues(Konstants.k__GISPRODUCT)
            .ProductCount = .GISPRODUCT.Length
            .GISAPPLISTART = TagValues(Konstants.k__GISAPPLISTART)
            .AppliSTARTCount = .GISAPPLISTART.Length

            .GistDebugLevel = CInt(Val(.GISDEBUGLEVEL))
            .DebugLevel = CType(.GistDebugLevel, Enums.e__DebugLevel)
            .TerminalServiceType = CType(Val(.GISTERMSRV), Enums.e__TerminalServices)
            ' Only the exact text "64" counts; "x64" or " 64" would not, though TagValue has
            ' already trimmed spaces.
            .IsWinOSx64 = (.GISOSPA = "64")
            ' Defaults are set before HostPort because it keeps them when no numeric port follows
            ' the colon, e.g. "host" keeps 16001.
            .AthinDefaultPort = 16001
            HostPort(.GISACUCONNECTION, .AcuHostIPName, .AthinDefaultPort)
            .FZserverDefaultPort = 16021
            HostPort(.GISFZSERVER, .FZserverHostIP, .FZserverDefaultPort)
            ' The two roots follow opposite rules: "C:" & "\BTECH" gives "C:\BTECH\", while "D:" &
            ' "\APPL\" gives "D:\APPL".
            .BTechRootDir = WithSeparator(.GISYSTEMDRIVE & .GISYSTEMDIR)
            .AppliRootDir = (.GISAPPLIDRIVE & .GISAPPLIDIR).TrimEnd("\"c, "/"c)

            ' This check runs after every field is filled, so on failure m_data still holds the
            ' parsed values but IsValid is False.
            If .GISTEMP = String.Empty OrElse .GISYSTEMDIR = String.Empty Then
                Return Fail("TEMP o SYSTEMDIR mancante in " & GetGistallerSysPath)
            End If
            .IsValid = True
            .ErrorMessage = String.Empty
        End With
        Log("GISTEMP=" & m_data.GISTEMP & " BTechRootDir=" & m_data.BTechRootDir & " AppliRootDir=" & m_data.AppliRootDir)
        Return True
    End Function

    ''' <summary>Replaces, in memory, the value after the tag (e.g. "GIDESKCOBOL=") on its line.</summary>
    Public Function GistallerSysModifyTag(ByVal p_tag As String, ByVal p_value As String) As Boolean
        ' p_tag must end with the separator because the value is appended straight after it:
        ' "GIDESKCOBOL=" with "1" gives "@PROP::GIDESKCOBOL=1".
        Dim t_tag As String = If(p_tag.StartsWith("@PROP::"), p_tag, "@PROP::" & p_tag)
        For i As Integer = 0 To m_lines.Count - 1
            If m_lines(i).StartsWith(t_tag, StringComparison.OrdinalIgnoreCase) Then
                ' Only the first matching line changes, and its key takes the caller's casing;
                ' later lines with the same tag are left alone.
                m_lines(i) = t_tag & p_value
                Log("modify " & m_lines(i))
                Return True
            End If
        Next
        ' The lines are unchanged, yet the whole data is marked invalid until the next successful
        ' parse.
        Return Fail("tag non trovato: " & p_tag)
    End Function

    ''' <summary>Rewrites the file from the lines in memory under a fresh banner.</summary>
    Public Function GistallerSysWrite(ByVal p_log As StreamWriter) As Boolean
        m_log = p_log
        Try
            ' The banner is rebuilt on every write, with the current time appended to its eighth
            ' line.
            Dim t_out As New List(Of String) From {
                Konstants.k__gsyswarn01, Konstants.k__gsyswarn02, Konstants.k__gsyswarn03,
                Konstants.k__gsyswarn04, Konstants.k__gsyswarn05, Konstants.k__gsyswarn06,
                Konstants.k__gsyswarn07, Konstants.k__gsyswarn08 & Now.ToString("yyyy-MM-dd HH:mm:ss"),
                Konstants.k__gsyswarn09}
            For Each t_line As String In m_lines
                ' Every line starting with ';' is dropped, so the old banner does not pile up
                ' under the new one.
                If Not t_line.StartsWith(";") Then t_out.Add(t_line)
            Next
            File.WriteAllLines(GetGistallerSysPath, t_out)
            Log("write " & GetGistallerSysPath)
            ' Memory now matches disk, and reparsing makes m_data reflect any tags changed by
            ' GistallerSysModifyTag.
            m_lines = t_out
            Return Parse()
        Catch ex As Exception
            Return Fail(ex.Message)
        Finally
            m_log = Nothing
        End Try
    End Function
End Class
