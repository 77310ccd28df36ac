' Gathers machine information, packs it with an IP lookup and an identifier file into a
' transformed archive, and posts it over HTTP. SetWindowsInfo4Client first ensures the per-machine
' GUID file through MID_setLocal, then writes systeminfo.ini under giserver\ini. RepackTly copies
' that file and gis.guid into the folder resolved from ${_tly_clidir}, zips it, transforms the
' bytes into a randomly named file and records its path in m_tmyfilepath, which PostTMY then
' sends. RepackTly therefore has to run after SetWindowsInfo4Client and before PostTMY. Errors go
' to Terminate.AbEnd, except in GetMyIP, which falls back to a fixed address.
Imports System.IO
Imports System.Text
Imports GistCore
Imports GisTypeLib.Konstants
Imports GisTypeLib.Structures
Imports GiSystemInfo
Imports System.Net

Module SysinfoHelper

    ''' <summary>
    ''' Path of the packed file made by RepackTly and sent and deleted by PostTMY; it stays Nothing
    ''' until RepackTly has run.
    ''' </summary>
    Dim m_tmyfilepath As String = Nothing

    Public Function SetWindowsInfo4Client(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("SetWindowsInfo4Client()")

            MID_setLocal(p_GlobalData)

            '-- cancella eventuale version.ini
            Dim t_versionfilepath As String = CoreSupportFx.Fx_ComposeBTdir(p_GlobalData) & "giserver" & k__dsp & "ini" & k__dsp & "version.ini"
            ' version.ini is removed on every run before the new systeminfo.ini is written.
            If File.Exists(t_versionfilepath) Then
                File.Delete(t_versionfilepath)
            End If

            Dim t_sysinfofilepath As String = CoreSupportFx.Fx_ComposeBTdir(p_GlobalData) & "giserver" & k__dsp & "ini" & k__dsp & "systeminfo.ini"
            ' StreamWriter overwrites any earlier systeminfo.ini; #D and #T use the current
            ' culture's short date and time formats.
            Dim sw As New StreamWriter(t_sysinfofilepath)
            With sw
                .WriteLine("#D=" & Now.ToShortDateString())
                .WriteLine("#T=" & Now.ToShortTimeString())
                ' Write, not WriteLine, is used for the version and the query results, so the
                ' layout between entries depends on what each Query_ call returns.
                .Write("#V=" & WinOSinfo.GetProductVersion())

                ' Set after GetProductVersion and before the Query_ calls, so only those calls run
                ' with the WINOS_ prefix in place.
                WinOSinfo.EntryPrefix = "WINOS_"

                .Write(WinOSinfo.Query_OSMODEL())
                .Write(WinOSinfo.Query_OSINFO())
                .Write(WinOSinfo.Query_BIOS())
                .Write(WinOSinfo.Query_Processor())
                .Write(WinOSinfo.Query_Memory())
                .Write(WinOSinfo.Query_DiskDrive())
                .Write(WinOSinfo.Query_LogicalDisk())
                .Write(WinOSinfo.Query_VideoController())
                .Write(WinOSinfo.Query_NetworkAdapter())

            End With
            sw.Close()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()

            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    Private Sub MID_setLocal(ByVal p_GlobalData As GlobalData)
        Try
            Logging.PushLog()
            Logging.Writelog("MID_setLocal()")

            ' The file resolved from ${_mid} is deleted on each call and not recreated here.
            Dim t_Laliaspath As String = Aliaser.StatSolver(p_GlobalData, "${_mid}")
            If File.Exists(t_Laliaspath) Then File.Delete(t_Laliaspath)

            Dim t_guid As String
            ' The default GUID format is 32 hex digits with four hyphens, 36 characters and so 36
            ' bytes in ASCII; that size is what the check below treats as valid.
            t_guid = System.Guid.NewGuid.ToString
            t_guid = t_guid.Replace("{", String.Empty).Replace("}", String.Empty)

            Dim t_guipath As String = Aliaser.StatSolver(p_GlobalData, "${_guid_s}")
            Logging.Writelog("MID_setLocal() -t_guipath:" & t_guipath)
            ' A missing GUID file gets the new value. An existing file is kept if it is exactly 36
            ' bytes, so the id lasts across later runs; any other size, e.g. 38 bytes, is deleted
            ' and rewritten. CreateNew throws if the file appears in between.
            If Not File.Exists(t_guipath) Then
                Logging.Writelog("MID_setLocal() -new:" & t_guid)
                Dim t_guidstream As FileStream = File.Open(t_guipath, FileMode.CreateNew, FileAccess.Write)
                Dim t_guidbytes As Byte() = New System.Text.ASCIIEncoding().GetBytes(t_guid)
                t_guidstream.Write(t_guidbytes, 0, t_guidbytes.Length)
                t_guidstream.Flush()
                t_guidstream.Close()
            Else
                Dim t_finfo As New FileInfo(t_guipath)
                If t_finfo.Length <> 36 Then
                    Logging.Writelog("MID_setLocal() -t_finfo.Length:" & t_finfo.Length.ToString)
                    Logging.Writelog("MID_setLocal() -upd:" & t_guid)
                    File.Delete(t_guipath)
                    Dim t_guidstream As FileStream = File.Open(t_guipath, FileMode.CreateNew, FileAccess.Write)
                    Dim t_guidbytes As Byte() = New System.Text.ASCIIEncoding().GetBytes(t_guid)
                    t_guidstream.Write(t_guidbytes, 0, t_guidbytes.Length)
                    t_guidstream.Flush()
                    t_guidstream.Close()
                End If
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Sub

    Public Function GetSysinfoFromServer(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetSysinfoFromServer()")

            ' The result of the FTP copy is passed straight through; False is returned without
            ' aborting.
            If Not RemoteDataTransport_FTP.CopiaTlyFromServer(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    Public Function RepackTly(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("RepackTly()")

            Dim t_tly_clidirpath As String = Aliaser.StatSolver(p_GlobalData, "${_tly_clidir}")


            '-- myip.ini
            Dim t_myipfilepath As String = t_tly_clidirpath & k__dsp & "myip.ini"
            ' GetMyIP does not throw, so on failure myip.ini holds 0.0.0.0.
            Dim t_myIP As String = GetMyIP()
            Dim sw1 As New StreamWriter(t_myipfilepath)
            sw1.WriteLine(t_myIP)
            sw1.Close()

            '-- systeminfo.ini
            Dim t_sourfilepath As String = CoreSupportFx.Fx_ComposeBTdir(p_GlobalData) & "giserver" & k__dsp & "ini" & k__dsp & "systeminfo.ini"
            Dim t_destfilepath As String = t_tly_clidirpath & k__dsp & "systeminfo.ini"
            Logging.Writelog("t_sourfilepath:" & t_sourfilepath)
            Logging.Writelog("t_destfilepath:" & t_destfilepath)
            ' File.Copy without overwrite throws if the destination already exists or the source
            ' is missing, and that ends in AbEnd.
            File.Copy(t_sourfilepath, t_destfilepath)

            '-- gis.guid
            t_sourfilepath = CoreSupportFx.Fx_ComposeBTdir(p_GlobalData) & "giserver" & k__dsp & "ini" & k__dsp & "gis.guid"
            t_destfilepath = t_tly_clidirpath & k__dsp & "gis.guid"
            Logging.Writelog("t_sourfilepath:" & t_sourfilepath)
            Logging.Writelog("t_destfilepath:" & t_destfilepath)

            File.Copy(t_sourfilepath, t_destfilepath)

            '-- venc
            Dim t_tmy_clidir As String = Aliaser.StatSolver(p_GlobalData, "${_tmy_clidir}")
            ' The tmy folder is recreated empty on each call, with short pauses around the
            ' recursive delete and the create before the zip is written into it.
            If Directory.Exists(t_tmy_clidir) Then Directory.Delete(t_tmy_clidir, True)
            Threading.Thread.Sleep(256)
            Directory.CreateDirectory(t_tmy_clidir)
            Threading.Thread.Sleep(256)
            Dim t_tmpzippath As String = t_tmy_clidir & "\zip.zip"
            Logging.Writelog("fx10tely().zip ...")

            Zipper.ZipDir(t_tly_clidirpath, t_tmpzippath)

            ' The output file name is a new GUID without hyphens, 32 hex characters, placed in the
            ' tmy folder.
            Dim t_tmypath As String = System.Guid.NewGuid.ToString.Replace("-", String.Empty)
            m_tmyfilepath = t_tmy_clidir & "\" & t_tmypath
            Dim t_sourstream As Stream = File.Open(t_tmpzippath, FileMode.Open, FileAccess.Read)
            ' CInt throws for archives over Integer.MaxValue bytes. t_sourblocks is the length
            ' modulo 1024 plus one, e.g. a 2050-byte zip gives 3.
            Dim t_sourLen As Integer = CInt(t_sourstream.Length)
            Dim t_sourblocks As Integer = (t_sourLen Mod 1024) + 1
            Dim t_buffer(t_sourLen) As Byte
            ' Each byte is changed twice. First it is XORed with a mask from its 1-based position
            ' and t_sourblocks, and from the second byte on also with the previous output byte, so
            ' outputs chain. Then the result is XORed with a second mask from the position wrapped
            ' into 1..255. For the 2050-byte example the first byte gets mask 1 + (1*3 mod 255) =
            ' 4, then key2 = 2, val2 = (6 mod 512) + 1 = 7, and the mask is 1 + (14 mod 255) = 15.
            For idx As Integer = 0 To t_sourLen - 1 Step 1
                Dim t_key1 As Integer = idx + 1
                ' Both masks have the form 1 + (n Mod 255), so they stay within 1..255 and CByte
                ' cannot overflow.
                Dim t_mask1 As Byte = CByte(1 + ((t_key1 * t_sourblocks) Mod 255))
                Dim t_tempbyte As Byte = CByte(t_sourstream.ReadByte())
                If t_key1 = 1 Then
                    t_buffer(idx) = (t_tempbyte Xor t_mask1)
                Else
                    t_buffer(idx) = (t_tempbyte Xor t_mask1 Xor t_buffer(t_key1 - 2))
                End If

                Dim t_key2 As Integer = (t_key1 Mod 255) + 1
                Dim t_val1 As Integer = t_key2 * t_sourblocks
                Dim t_val2 As Integer = (t_val1 Mod 512) + 1

                t_mask1 = CByte(1 + ((t_key2 * t_val2) Mod 255))
                t_buffer(idx) = (t_buffer(t_key1 - 1) Xor t_mask1)
            Next
            t_sourstream.Close()
            ' Two fixed bytes go before the transformed data in the output file, and only
            ' t_sourLen bytes of the buffer are written.
            Dim t_t1 As Byte() = New Byte() {22, 1}
            Dim t_dest As FileStream = File.Open(m_tmyfilepath, FileMode.CreateNew, FileAccess.Write)
            t_dest.Write(t_t1, 0, 2)
            t_dest.Write(t_buffer, 0, t_sourLen)
            t_dest.Flush()
            t_dest.Close()
            ' The temp zip and the whole tly folder, including myip.ini and the copied files, are
            ' removed once the packed file is written.
            File.Delete(t_tmpzippath)

            Directory.Delete(t_tly_clidirpath, True)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    Public Function PostTMY(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("PostTMY()")


            Dim t_oOhttp As New GiSocketHttp.OOhttp
            ' The third argument is the directory of the installer log file.
            Dim t_result As Boolean = t_oOhttp.PostFile("TMY", m_tmyfilepath, IO.Path.GetDirectoryName(Logging.GistallerLogFilePath))
            Logging.Writelog("PostTMY().t_result:" & t_result.ToString)
            ' Only a successful post deletes the packed file and its folder. Directory.Delete is
            ' non-recursive, so any other file left there makes it throw and end in AbEnd. The
            ' method returns True whether or not the post succeeded.
            If t_result Then
                '-- CLEANING
                Logging.Writelog("PostTMY().CLEANING:" & m_tmyfilepath)
                IO.File.Delete(m_tmyfilepath)
                IO.Directory.Delete(IO.Path.GetDirectoryName(m_tmyfilepath))
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    Public Function GetMyIP() As String
        Try
            Logging.Writelog("GetMyIP()")

            Dim t_client As New WebClient()
            ' The URL comes from the appSettings key SysinfoHelper.CheckIPUrl, with a built-in
            ' default when the key is absent.
            Dim t_url As String = If(System.Configuration.ConfigurationManager.AppSettings("SysinfoHelper.CheckIPUrl"), "http://checkip.dyndns.org")
            Dim t_data As String = t_client.DownloadString(t_url)
            Dim t_reg As String = "Address:(.+)/body"
            ' Takes the first match from "Address:" to "/body" within one line, then strips the
            ' "Address:" and "</body" markers and trims, e.g. "Address: x</body>" yields "x". With
            ' no match, indexing throws and the catch returns 0.0.0.0.
            Dim t_str = Text.RegularExpressions.Regex.Matches(t_data, t_reg)(0).ToString
            t_str = t_str.Replace("Address:", String.Empty).Replace("</body", String.Empty).Trim()

            Logging.Writelog("myIP:" & t_str)

            Return t_str

        Catch ex As Exception
            Logging.Writelog(ex.Message)
            Return "0.0.0.0"
        End Try
    End Function

End Module
