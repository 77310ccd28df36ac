Imports System.IO
Imports GisHelperFx.CommonFX

''' <summary>
''' Stages the TECNO prerequisites. Where the client is not active, it hands them over for a manual
''' server update.
''' </summary>
Module IMGR_SYSPRE

    ''' <summary>
    ''' Unzips p_arkivepath into gv_giserverdir\tmp\TECNO. On an active client the files stay in tmp
    ''' and True is returned. Otherwise they are moved to pre\TECNO.PREREQ and a global flag marks
    ''' that the prerequisites must be updated by hand.
    ''' </summary>
    Public Function ApplyUpdates(ByVal p_inidir As String, ByVal p_arkivepath As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("ApplyUpdates")

            Dim PRE_arkivepath As String = p_arkivepath
            Dim l_tecno_pre_dir As String = Path.Combine(gv_giserverdir, "tmp")
            l_tecno_pre_dir = Path.Combine(l_tecno_pre_dir, "TECNO")

            Logging.Writelog("Unzip all PreReq in: " & l_tecno_pre_dir)

            ' A False from the unzipper returns here, before any folder under pre is touched.
            If Not gisupdate.UnZipper.UnZipDirectory(l_tecno_pre_dir, PRE_arkivepath, gisupdate.GlobalData.LogWriter) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If gisupdate.SupportFx.IsActiveClient Then
                Logging.Writelog("ActiveClient -> assume wil be updated by standard GisLive")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Logging.Writelog("NOT ActiveClient -> always force Prereq !!!")
            Logging.Writelog("I'm gis, not an admin -> if not ActiveClient copy & signal")
            Dim l_pre_dir As String = Path.Combine(gv_giserverdir, "pre")
            l_pre_dir = Path.Combine(l_pre_dir, "TECNO.PREREQ")

            ' The target folder is deleted and recreated so no file from an earlier package
            ' remains beside the new ones.
            If Directory.Exists(l_pre_dir) Then
                Directory.Delete(l_pre_dir, True)
            End If
            Directory.CreateDirectory(l_pre_dir)

            CFX_CopyDir(l_tecno_pre_dir, l_pre_dir)

            ' The tmp\TECNO folder is removed only after the copy has finished.
            Directory.Delete(l_tecno_pre_dir, True)

            Logging.Writelog("gv_MustUpdateServerManually_PREREQ = True")
            ' This flag is set only on the non-active-client path; the active-client branch leaves
            ' it unchanged.
            gisupdate.GlobalData.gv_MustUpdateServerManually_PREREQ = True

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try
    End Function

End Module
