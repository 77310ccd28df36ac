Imports System.IO
Imports GisTypeLib

''' <summary>
''' Installs an application module from its history tree
''' root\GiStorico\gProDir\gStoDir\gProDir\{ARKIVE, ini}, with the values of the product .def that
''' Storage.Get_GISPRODparmfile has read: the COBOL program before, each pack of ARKIVE as its
''' ini\pack.ini describes, the COBOL bitmaps, the COBOL program after.
''' </summary>
Module ApplInstaller

    Public Function Installa_Applicativo() As Boolean
        Try
            PushLog()
            Writelog("Installa_Applicativo: " & gProNome & " " & gProVer & " (" & gActionx & ")")

            Dim _moduledir As String = gv_GisRootPath + Konstants.k__dsp + "GiStorico" + Konstants.k__dsp + gProDir + _
                Konstants.k__dsp + gStoDir + Konstants.k__dsp + gProDir

            If Not RunInstallCobol(gPreInstallCobol) Then Return False

            Dim _arkivedir As String = Path.Combine(_moduledir, "ARKIVE")
            If Directory.Exists(_arkivedir) Then
                For Each _pack As String In Directory.GetFiles(_arkivedir, "*.zip")
                    If Not InstallOnePack(Path.Combine(_moduledir, "ini", Path.GetFileNameWithoutExtension(_pack) & ".ini"), _pack) Then
                        Writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
                Next
            End If

            If gCOBOLBMPnomi <> String.Empty Then
                Directory.CreateDirectory(gCOBOLBMPoutdir)
                For Each _bmp As String In gCOBOLBMPnomi.Split(","c)
                    Writelog("bitmap: " & _bmp)
                    File.Copy(Path.Combine(gCOBOLBMPindir, _bmp.Trim), Path.Combine(gCOBOLBMPoutdir, _bmp.Trim), True)
                Next
            End If

            If Not RunInstallCobol(gPostInstallCobol) Then Return False

            Writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function

    ''' <summary>"no" or empty: nothing to run; else the COBOL program through the runtime.</summary>
    Private Function RunInstallCobol(ByVal p_program As String) As Boolean
        If p_program = String.Empty OrElse p_program.ToLower = "no" Then Return True
        Writelog("COBOL: " & p_program)
        Return LocalCmd.ExecuteCobolFunction(p_program, ",", arg_sigla)
    End Function

    ''' <summary>
    ''' One pack: only for a Windows server site; skipped when the installed release is not older;
    ''' refused when the installed release is below the pack's minimum; unzipped, set up, and its
    ''' version file recorded.
    ''' </summary>
    Private Function InstallOnePack(ByVal p_packini As String, ByVal p_packzip As String) As Boolean
        Writelog("pack: " & p_packzip)
        gAddOnVersionFileName = String.Empty
        gVfileInstallPath = String.Empty
        gSetupLineCmd = "null"
        gSetupLineParms = "null"
        gSetupLineMode = "null"
        gClientSite = False
        gServerSiteWin = False
        gServerSiteUnx = False
        If Not Storage.AddOn_ReadINIpack_Common(p_packini) Then Return False
        If Not gServerSiteWin Then
            Writelog("non per il server Windows: " & gAddOnName)
            Return True
        End If
        If Not Storage.AddOn_ReadINIpack_ServerSiteWin(p_packini) Then Return False

        If File.Exists(gAddOnVersionFileName) Then
            Storage.Get_AddOnVersion(gAddOnVersionFileName)
            gv_AddOnInstalledVersion = Nothing
            If File.Exists(gVfileInstallPath) Then Storage.Get_AddOnInstalledVersion(gVfileInstallPath)
            If Not SupportFx.IsVersionXGTVersionY(gv_AddOnReleaseVersion, gv_AddOnInstalledVersion) Then
                Writelog("gia' installato: " & gAddOnName)
                Return True
            End If
            If File.Exists(gVfileInstallPath) AndAlso SupportFx.IsVersionXGTVersionY(gv_AddOnMinimalVersion, gv_AddOnInstalledVersion) Then
                Terminate.AbEnd(1, "versione installata inferiore alla minima: " & gAddOnName)
            End If
        End If

        If Not UnZipper.UnZipDirectory(gUnzipDir, p_packzip, GlobalData.LogWriter) Then Return False
        If Not GiServerStandardPatching.ArkivePatch_Setup() Then Return False

        If File.Exists(gAddOnVersionFileName) AndAlso gVfileInstallPath <> String.Empty Then
            Directory.CreateDirectory(Path.GetDirectoryName(gVfileInstallPath))
            File.Copy(gAddOnVersionFileName, gVfileInstallPath, True)
        End If
        Return True
    End Function
End Module
