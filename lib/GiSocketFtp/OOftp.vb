Imports System.IO
Imports System.Net

''' <summary>
''' FTP client for the installer's transfers (passive, binary). The connection comes from the [FTP]
''' section of IniFilePath. Remote paths may use '\' and the literal ${GISTUDIO}, which stands for
''' RootPath on the server: with gftp_PathCompleto=NO the FTP root is that folder, with SI paths
''' go whole from the server's root.
''' </summary>
Public Class OOftp
    ''' <summary>
    ''' InitFtp reads this path only once. Each later request uses the host, port, timeout and
    ''' credentials it loaded then.
    ''' </summary>
    Public IniFilePath As String
    Public IsLocal As Boolean
    Public Sigla As String
    Public ModoPassivo As Boolean = True
    Public UsaLog As Boolean
    Public Visualizza As Boolean
    Public RootPath As String
    Public Titolo As String
    Public DirRemota As String
    Public FileLocale As String
    Public FileRemoto As String
    ''' <summary>
    ''' Only Fail sets this, and a success never clears it. Check the Boolean result first; the
    ''' message can be left over from an earlier step.
    ''' </summary>
    Public LastErrorMsg As String = String.Empty

    ''' <summary>
    ''' This is Nothing until InitFtp sets it, and Nothing again after CloseFtp. CloseFtp treats
    ''' Nothing as "nothing to close".
    ''' </summary>
    Private m_host As String
    Private m_port As Integer = 21
    Private m_credentials As NetworkCredential
    ''' <summary>
    ''' This value is in milliseconds, because InitFtp multiplies the ini's seconds by 1000.
    ''' </summary>
    Private m_timeout As Integer = 30000
    ''' <summary>
    ''' When set, RemotePath keeps RootPath in the path and Request puts %2F before it.
    ''' </summary>
    Private m_fullpath As Boolean

    Public Function InitFtp() As Boolean
        Try
            If Not File.Exists(IniFilePath) Then Return Fail("File non trovato: " & IniFilePath)
            Dim t_ini As New GisIniFile.GetPut With {.FileName = IniFilePath, .SectionName = "FTP"}
            t_ini.EntryName = "gftp_IpServer" : t_ini.DefaultValue = String.Empty
            m_host = t_ini.GetValue
            ' The name key is read only when the IP key is missing or empty.
            If m_host = String.Empty Then
                t_ini.EntryName = "gftp_NomeServer"
                m_host = t_ini.GetValue
            End If
            If m_host = String.Empty Then Return Fail("Server ftp non indicato in " & IniFilePath)
            t_ini.EntryName = "gftp_PortaRemota" : t_ini.DefaultValue = "21"
            ' Val reads the leading digits only, so "2121" gives 2121 and "21x" gives 21.
            m_port = CInt(Val(t_ini.GetValue))
            t_ini.EntryName = "gftp_Timeout" : t_ini.DefaultValue = "30"
            ' The setting is in seconds: "30" becomes 30000 ms.
            m_timeout = CInt(Val(t_ini.GetValue)) * 1000
            t_ini.EntryName = "gftp_PathCompleto" : t_ini.DefaultValue = "NO"
            ' Only "SI", in any case, turns full paths on. Any other text leaves them off.
            m_fullpath = (t_ini.GetValue.ToUpper = "SI")
            Dim t_login As String, t_pwd As String
            t_ini.EntryName = "gftp_Login" : t_ini.DefaultValue = "anonymous"
            t_login = t_ini.GetValue
            t_ini.EntryName = "gftp_Pwd" : t_ini.DefaultValue = String.Empty
            t_pwd = t_ini.GetValue
            ' With neither key present, the login is anonymous with an empty password.
            m_credentials = New NetworkCredential(t_login, t_pwd)
            Return True
        Catch ex As Exception
            Return Fail(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fail returns False so that callers can write Return Fail(...) and keep the message.
    ''' </summary>
    Private Function Fail(ByVal p_msg As String) As Boolean
        LastErrorMsg = p_msg
        Return False
    End Function

    ''' <summary>The remote path as the server sees it, in '/' form.</summary>
    Private Function RemotePath(ByVal p_path As String) As String
        ' With RootPath "D:\GIS" and full paths off, "${GISTUDIO}\ini\a.ini" becomes "\ini\a.ini".
        ' With them on, it becomes "D:\GIS\ini\a.ini".
        Dim t_path As String = p_path.Replace("${GISTUDIO}", If(m_fullpath, RootPath, String.Empty))
        ' Full paths off: a path already spelled out with RootPath loses that prefix, so
        ' "D:\GIS\ini\a.ini" and "${GISTUDIO}\ini\a.ini" reach the same remote name. The test is
        ' case-sensitive.
        If Not m_fullpath AndAlso Not String.IsNullOrEmpty(RootPath) AndAlso t_path.StartsWith(RootPath) Then t_path = t_path.Substring(RootPath.Length)
        ' The leading slashes go because Request adds exactly one "/" after the port.
        Return t_path.Replace("\"c, "/"c).TrimStart("/"c)
    End Function

    Private Function Request(ByVal p_path As String, ByVal p_method As String) As FtpWebRequest
        Dim t_uri As String = "ftp://" & m_host & ":" & m_port.ToString & "/" & If(m_fullpath, "%2F", String.Empty) & RemotePath(p_path)
        Dim t_req As FtpWebRequest = CType(WebRequest.Create(t_uri), FtpWebRequest)
        t_req.Method = p_method
        t_req.Credentials = m_credentials
        t_req.UsePassive = ModoPassivo
        t_req.UseBinary = True
        ' KeepAlive lets the framework reuse the logged-in control connection across requests.
        ' CloseFtp sends one with KeepAlive off to end it.
        t_req.KeepAlive = True
        t_req.Timeout = m_timeout
        Return t_req
    End Function

    Private Function Execute(ByVal p_req As FtpWebRequest) As Boolean
        Try
            ' GetResponse sends the command and throws WebException on an FTP error reply. Closing
            ' the response frees the connection for the next request. Other exception types reach
            ' the caller.
            p_req.GetResponse().Close()
            Return True
        Catch ex As WebException
            Return Fail(p_req.RequestUri.ToString & ": " & ex.Message)
        End Try
    End Function

    ''' <summary>Connects and logs in.</summary>
    Public Function LoginAsincrono() As Boolean
        ' PWD on the root is a light command that still forces the connection and login, so its
        ' success is the login's success.
        Return Execute(Request(String.Empty, WebRequestMethods.Ftp.PrintWorkingDirectory))
    End Function

    ''' <summary>Creates each folder of the '|' list, and its parents; an existing folder is no error.</summary>
    Public Function CreaDirRemota() As Boolean
        ' The list names parents first, so each folder is asked for once.
        Dim t_done As New HashSet(Of String)
        For Each t_dir As String In DirRemota.Split("|"c)
            Dim t_path As String = String.Empty
            ' "${GISTUDIO}\a\b|${GISTUDIO}\a\c" with full paths off asks for /a, /a/b and /a/c.
            ' The second /a is skipped by the set.
            For Each t_part As String In RemotePath(t_dir).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                ' RemotePath trims this leading "/" again inside Request. The URI then stays
                ' relative, or %2F-rooted, as configured.
                t_path &= "/" & t_part
                If Not t_done.Add(t_path) Then Continue For
                Dim t_req As FtpWebRequest = Request(t_path, WebRequestMethods.Ftp.MakeDirectory)
                ' MKD fails on a folder that exists, so NLST on the folder decides. Only a folder
                ' that can be neither made nor listed stops the loop. After a successful listing,
                ' LastErrorMsg still holds the MKD error.
                If Not Execute(t_req) AndAlso Not Execute(Request(t_path & "/", WebRequestMethods.Ftp.ListDirectory)) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>Uploads FileLocale to FileRemoto, overwriting it.</summary>
    Public Function CopiaFileSulServer() As Boolean
        Try
            Dim t_req As FtpWebRequest = Request(FileRemoto, WebRequestMethods.Ftp.UploadFile)
            ' The whole file is read into memory. A missing local file throws here and is reported
            ' with FileLocale.
            Dim t_bytes As Byte() = File.ReadAllBytes(FileLocale)
            Using t_out As Stream = t_req.GetRequestStream()
                t_out.Write(t_bytes, 0, t_bytes.Length)
            End Using
            ' Writing the request stream first and then taking the response completes the STOR and
            ' gives its reply.
            Return Execute(t_req)
        Catch ex As Exception
            Return Fail(FileLocale & ": " & ex.Message)
        End Try
    End Function

    ''' <summary>Downloads FileRemoto to FileLocale.</summary>
    Public Function CopiaFileDalServer() As Boolean
        Try
            Dim t_req As FtpWebRequest = Request(FileRemoto, WebRequestMethods.Ftp.DownloadFile)
            ' The response is taken before File.Create. A server error therefore leaves an
            ' existing local file untouched, and only a successful reply truncates it.
            Using t_resp As WebResponse = t_req.GetResponse(), t_in As Stream = t_resp.GetResponseStream(), t_out As FileStream = File.Create(FileLocale)
                t_in.CopyTo(t_out)
            End Using
            Return True
        Catch ex As Exception
            Return Fail(FileRemoto & ": " & ex.Message)
        End Try
    End Function

    ''' <summary>Ends the session; harmless when called again.</summary>
    Public Sub CloseFtp()
        ' A session never opened, or already closed, returns here. This is what makes repeated
        ' calls harmless.
        If m_host Is Nothing Then Return
        Try
            Dim t_req As FtpWebRequest = Request(String.Empty, WebRequestMethods.Ftp.PrintWorkingDirectory)
            ' With KeepAlive off, the framework closes the control connection after this PWD's
            ' reply. Errors are ignored because the session ends either way.
            t_req.KeepAlive = False
            Execute(t_req)
        Catch ex As Exception
        End Try
        ' The host is cleared even when closing failed, so any further transfer needs InitFtp
        ' again.
        m_host = Nothing
    End Sub
End Class
