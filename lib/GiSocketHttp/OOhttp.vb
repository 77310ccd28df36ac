Imports System.IO
Imports System.Net

''' <summary>Sends files to the collection server over HTTP.</summary>
Public Class OOhttp

    ''' <summary>The appSettings key of the program's .config that holds the server address.</summary>
    Public Const k__PostUrlSetting As String = "GiSocketHttp.PostUrl"

    ''' <summary>
    ''' POSTs the bytes of p_file to the address of the setting, naming the kind and the file in the
    ''' query, and appends the outcome to GiSocketHttp.log in p_logdir. True when the server answers
    ''' with success.
    ''' </summary>
    Public Function PostFile(ByVal p_kind As String, ByVal p_file As String, ByVal p_logdir As String) As Boolean
        Dim t_result As Boolean = False
        Dim t_msg As String
        Try
            Dim t_url As String = System.Configuration.ConfigurationManager.AppSettings(k__PostUrlSetting)
            If String.IsNullOrEmpty(t_url) Then Throw New InvalidOperationException("setting " & k__PostUrlSetting & " missing")
            Using t_client As New WebClient()
                t_client.UploadData(t_url & "?kind=" & Uri.EscapeDataString(p_kind) & "&name=" & Uri.EscapeDataString(Path.GetFileName(p_file)),
                                    "POST", File.ReadAllBytes(p_file))
            End Using
            t_result = True
            t_msg = "posted to " & t_url
        Catch ex As Exception
            t_msg = ex.Message
        End Try
        Try
            File.AppendAllText(Path.Combine(p_logdir, "GiSocketHttp.log"), Date.Now.ToString("s") & " " & p_kind & " " & p_file & ": " & t_msg & Environment.NewLine)
        Catch ex As Exception
        End Try
        Return t_result
    End Function
End Class
