' Stops and restarts a per-user client launched through gnclientrw.cmd under the base directory,
' showing a wait form while it works. StopGNClient asks for a stop by creating a flag file in the
' svcsignal folder, waits a fixed time, then removes the flag. RestartGNClient launches the
' command script and polls for a started-flag file. StopGNClient must run first, because it fills
' the module fields with the base directory and the gnode path that RestartGNClient reads. Both
' methods return True early when the gnode folder or the script is missing, and send any exception
' to Terminate.AbEnd.
Imports System.IO
Imports System.Text
Imports GistCore
Imports GisTypeLib.Konstants
Imports GisTypeLib.Structures
Imports GistHelperSharp
Imports System.Text.RegularExpressions

Public Module RWORLDHelper

    ''' <summary>
    ''' Set by StopGNClient and read by RestartGNClient; while it is still Nothing, Directory.Exists
    ''' returns False and RestartGNClient returns True without starting anything.
    ''' </summary>
    Dim GNclientPath As String = Nothing
    Dim svcsignalPath As String = Nothing

    ''' <summary>
    ''' Base directory returned by Fx_ComposeBTdir, shared by both methods; every path in this
    ''' module is built by appending to it.
    ''' </summary>
    Dim SYSPATHslash As String = Nothing

    Public Function StopGNClient(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("StopGNClient")

            SYSPATHslash = CoreSupportFx.Fx_ComposeBTdir(p_GlobalData)

            GNclientPath = SYSPATHslash & "giserver\gnode"
            Logging.Writelog("GNclientPath:" & GNclientPath)
            If Not Directory.Exists(GNclientPath) Then
                Logging.Writelog("Client RWORLD NOT FOUND, return true")

                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            ' A missing script is read as an upgraded installation with nothing to stop, so the
            ' method still reports success.
            Dim t_gnclientrwcmd As String = SYSPATHslash & "giserver\gnode\last\ini\gnclientrw.cmd"
            If Not File.Exists(t_gnclientrwcmd) Then
                Logging.Writelog("gnclientrw.cmd NOT FOUND, assume Upgraded return true")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Dim l_frmWait As New frm_Wait
            l_frmWait.txt_InfoRem.Text = "Chiusura client RWORLD ..."

            l_frmWait.Show()
            l_frmWait.Activate()
            l_frmWait.Refresh()

            svcsignalPath = SYSPATHslash & "giserver\tecno\svcsignal"
            Logging.Writelog("svcsignalPath:" & svcsignalPath)

            ' Without the svcsignal folder no stop request is sent, and the method only opens and
            ' closes the wait form.
            If Directory.Exists(svcsignalPath) Then

                Dim watchPath As String = svcsignalPath & "\gnode.client.stop.all"
                ' Any leftover flag is removed so the file is created fresh; only its existence
                ' acts as the request, so the stream is closed empty.
                If File.Exists(watchPath) Then
                    File.Delete(watchPath)
                End If

                Dim watchStream As FileStream = File.Create(watchPath)
                Logging.Writelog("watchPath:" & watchPath)
                watchStream.Close()

                Dim waitturns As Integer = 0
                Dim waitmaxturns As Integer = 60

                ' No completion check is made: the loop always runs 61 sleeps of 256 ms (about
                ' 15.6 s), since it exits only once waitturns passes 60, and it keeps the form
                ' repainted meanwhile.
                Do

                    l_frmWait.Activate()
                    l_frmWait.Refresh()
                    Threading.Thread.Sleep(256)

                    waitturns += 1
                    If waitturns > waitmaxturns Then
                        Exit Do
                    End If

                Loop

                ' The flag is removed after the wait whether or not the client has actually
                ' stopped.
                File.Delete(watchPath)
            End If
            l_frmWait.Close()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()

            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    Public Function RestartGNClient(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("RestartGNClient")

            If Not Directory.Exists(GNclientPath) Then
                Logging.Writelog("Client RWORLD NOT FOUND, return true")

                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Dim t_gnclientrwcmd As String = SYSPATHslash & "giserver\gnode\last\ini\gnclientrw.cmd"
            If Not File.Exists(t_gnclientrwcmd) Then
                Logging.Writelog("gnclientrw.cmd NOT FOUND, assume Upgraded return true")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Dim l_frmWait As New frm_Wait
            l_frmWait.txt_InfoRem.Text = "Riavvio client RWORLD ..."

            l_frmWait.Show()
            l_frmWait.Activate()
            l_frmWait.Refresh()

            ' Set on this process; with UseShellExecute False the started script inherits this
            ' process's environment, including this variable.
            System.Environment.SetEnvironmentVariable("GNC_USERDPRANGE", "1")

            ' The architecture is read from the machine-wide environment in the registry, not from
            ' the process, so a 32-bit process on a 64-bit system still sees AMD64 and picks the
            ' 64-bit JRE folder; any other value selects the 32-bit one.
            Dim key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Environment")
            Dim t_OSPA As String = key.GetValue("PROCESSOR_ARCHITECTURE").ToString()
            key.Close()
            Logging.Writelog("ospa: " & t_OSPA)

            Dim t_gisystemjrepath As String
            If t_OSPA = "AMD64" Then
                t_gisystemjrepath = SYSPATHslash & "GiDesk\Gis\System\jre\64\8"
            Else
                t_gisystemjrepath = SYSPATHslash & "GiDesk\Gis\System\jre\32\8"
            End If

            ' Drops every character outside A-Z, a-z and 0-9 and lowercases the rest, e.g. "Dev
            ' User_1" becomes "devuser1"; this name keys the per-user temp and work folders and is
            ' passed to the script.
            Dim t_GUserName As String = System.Text.RegularExpressions.Regex.Replace(System.Environment.UserName, "[^A-Za-z0-9]", String.Empty).ToLower()

            Dim t_usrtempPath As String = SYSPATHslash & "giserver\usrtemp\" & t_GUserName
            Dim t_gnwkdir As String = SYSPATHslash & "giserver\logs\client\" & t_GUserName & "\gnwkdir"
            If Not Directory.Exists(t_gnwkdir) Then
                Directory.CreateDirectory(t_gnwkdir)
            End If
            ' The script gets the work folder with forward slashes, e.g. C:\base\...\gnwkdir
            ' becomes C:/base/.../gnwkdir, while the backslash form stays the working directory.
            Dim t_gnclientrwcmd_args As String = t_gnwkdir.Replace("\", "/")
            Dim startedpath As String = t_gnwkdir & "\gnclient.started"


            Logging.Writelog("gnoderwcmdPath = " & t_gnclientrwcmd)
            Logging.Writelog("gnwkdir = " & t_gnwkdir)
            Logging.Writelog("jgnwkdir = " & t_gnclientrwcmd_args)
            Logging.Writelog("startedpath = " & startedpath)

            Dim t_process As New Process
            ' Arguments are joined with spaces in the order base directory, JRE folder, user name,
            ' slash-form work folder.
            t_process.StartInfo.Arguments = SYSPATHslash & " " & t_gisystemjrepath & " " & t_GUserName & " " & t_gnclientrwcmd_args
            t_process.StartInfo.FileName = t_gnclientrwcmd
            t_process.StartInfo.CreateNoWindow = True
            t_process.StartInfo.UseShellExecute = False
            t_process.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            t_process.StartInfo.WorkingDirectory = t_gnwkdir
            t_process.Start()
            Logging.Writelog("t_process.StartInfo.Arguments: " & t_process.StartInfo.Arguments)
            Logging.Writelog("t_process.StartInfo.FileName: " & t_process.StartInfo.FileName)
            Logging.Writelog("t_process.StartInfo.WorkingDirectory: " & t_process.StartInfo.WorkingDirectory)
            Logging.Writelog("process started...")

            Dim waitturns As Integer = 0
            Dim waitmaxturns As Integer = 60
            ' Polls every 256 ms. On each turn the exit check comes first, and an exited script
            ' aborts through AbEnd. The started flag in the work folder ends the wait. More than
            ' 60 turns (about 15.6 s) aborts as a startup timeout.
            Do
                If t_process.HasExited Then
                    Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, "Il 'client RWORLD' non si è avviato.", "Il 'client RWORLD' non si è avviato.")
                End If
                If File.Exists(startedpath) Then
                    Exit Do
                End If
                Threading.Thread.Sleep(256)
                l_frmWait.Activate()
                l_frmWait.Refresh()
                waitturns += 1
                If waitturns > waitmaxturns Then
                    Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, "Il 'client RWORLD' non si è avviato correttamente.", "Il 'client RWORLD' non si è avviato correttamente.")
                End If
            Loop

            ' After startup the client is expected to have written an id file in the per-user temp
            ' folder.
            Dim t_gnodeclientidfilepath As String = t_usrtempPath & "\gnodeclientid.ini"

            If Not File.Exists(t_gnodeclientidfilepath) Then
                Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, "Il 'client RWORLD' non è riuscito a scrivere il file: " & t_gnodeclientidfilepath, "Il 'client RWORLD' non è riuscito a scrivere il file: " & t_gnodeclientidfilepath)
            End If
            ' The content must split on "=" into exactly two parts, e.g. "id= abc " gives the
            ' trimmed value "abc". A missing file, a missing "=" or a second "=" aborts. The value
            ' is only logged.
            Dim t_gnodeclientidcontent() As String = File.ReadAllText(t_gnodeclientidfilepath).Split("=".ToCharArray)
            If t_gnodeclientidcontent.Length <> 2 Then
                Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, "Il 'client RWORLD' non è riuscito a scrivere il file: " & t_gnodeclientidfilepath, "Il 'client RWORLD' non è riuscito a scrivere il file: " & t_gnodeclientidfilepath)
            End If
            Dim t_gnclientid As String = t_gnodeclientidcontent(1).Trim
            Logging.Writelog("gnclientid: " & t_gnclientid)

            l_frmWait.Close()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()

            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

End Module
