' Loads installer settings from several files into module-level globals that the rest of the
' program reads. The key=value readers go line by line, split each line at '=', and dispatch on
' the key with Select Case. The other readers use gv_GSYS for the GISTALLER sys file and
' GisIniFile.GetPut for gisroot.ini and the add-on version files. Get_GISPRODparmfile builds its
' path from gv_GisRootPath, which Get_gisrootini assigns, so that value must be set before it
' runs. Most functions wrap their logging in PushLog/PopLog, and caught exceptions go to
' Terminate.AbEnd or, in Get_GISTALLERSYS, to Terminate.Dumper.
#Region " Imports "
Imports System.IO
Imports GisTypeLib.Enums
Imports GisHelperFx
#End Region


Module Storage

#Region "read IniPack"
    ''' <summary>
    ''' legge il file INIPack 
    ''' </summary>
    ''' <returns>False in caso di anomalie</returns>
    Public Function Arkive_ReadIniPack(ByVal p_path As String) As Boolean
        ' Returns False only when the file is missing. Any exception, including a failed read, is
        ' passed to Terminate.AbEnd in the Catch.
        Try
            Logging.PushLog()
            Logging.Writelog("Arkive_ReadIniPack")
            Logging.Writelog("fileini:" & p_path)

            ' The log level is popped before this early return, so the PushLog/PopLog pair stays
            ' balanced.
            If Not (System.IO.File.Exists(p_path)) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & p_path)
                Logging.Writelog("False")
                Logging.PopLog()
                Return False
            End If

            ' Both are reset before reading, so a pack without these keys leaves "no" rather than
            ' a value from an earlier call.
            gPreCobol = "no"
            gPostCobol = "no"

            Dim line As String
            Dim parms() As String
            Dim sr As New System.IO.StreamReader(p_path)

            Logging.Writelog("INI_gVars_______________________________________________________________________________________")
            Do
                line = sr.ReadLine
                If line Is Nothing Then Exit Do
                Logging.Writelog("line> " & line)

                ' The limit of 2 keeps any further '=' in the value. For example, "gOS=a=b" gives
                ' parms(1) = "a=b". A known key on a line with no '=' makes parms(1) throw, and
                ' the Catch handles it.
                parms = line.Split("=".ToCharArray, 2)
                Select Case parms(0)
                    Case "gUnzipDir"
                        gUnzipDir = SupportFx.SynResolver(parms(1))
                    Case "gOS"
                        gOS = parms(1)
                    Case "gPA"
                        gPA = parms(1)
                    Case "gImanager"
                        gImanager = parms(1)
                    Case "gPostActions"
                        gPostActions = parms(1)
                    Case "gPreCobol"
                        ' The value goes through SynResolver first, then every double-quote
                        ' character (Chr(34)) is removed from the result.
                        gPreCobol = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    Case "gPostCobol"
                        gPostCobol = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    Case "gSetupDeleteAfter"
                        gSetupDeleteAfter = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    Case "gSetupLineCmd"
                        gSetupLineCmd = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    Case "gSetupLineMode"
                        gSetupLineMode = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    Case "gSetupLineParms"
                        gSetupLineParms = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    ' Unknown keys are only logged, so extra lines in the pack do not stop the
                    ' read.
                    Case Else
                        Logging.Writelog("opzione non gestita: " & line)
                End Select
            Loop
            sr.Close()
            Logging.Writelog("END_gVars_______________________________________________________________________________________")
            Logging.Writelog("True")
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function

    Public Function AddOn_ReadINIpack_Common(ByVal p_path As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("AddOn_ReadINIpack_Common")
            Logging.Writelog("fileini:" & p_path)

            If Not (System.IO.File.Exists(p_path)) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & p_path)
                Logging.Writelog("False")
                Logging.PopLog()
                Return False
            End If

            Dim line As String
            Dim parms() As String
            Dim sr As New System.IO.StreamReader(p_path)

            Logging.Writelog("INI_gVars_______________________________________________________________________________________")
            Do
                line = sr.ReadLine
                If line Is Nothing Then Exit Do
                Logging.Writelog("line> " & line)

                ' Unlike Arkive_ReadIniPack, this split has no limit, so text after a second '='
                ' is dropped. For example, "gAddOnName=a=b" stores "a".
                parms = line.Split("=")
                Select Case parms(0)
                    Case "gAddOnName"
                        gAddOnName = parms(1)
                    ' The key is accepted but ignored, so it is not logged as unhandled.
                    Case "gAddOnZipFileName"
                        'Solo Informativo!
                    Case "gClientSite"
                        ' The flag becomes True only when the value equals the text "True". Any
                        ' other value sets it to False.
                        gClientSite = CBool(parms(1) = "True")
                    Case "gServerSiteWin"
                        gServerSiteWin = CBool(parms(1) = "True")
                    Case "gServerSiteUnx"
                        gServerSiteUnx = CBool(parms(1) = "True")
                    Case "gAddOnVersionFileName"
                        gAddOnVersionFileName = SupportFx.SynResolver(parms(1))
                    Case Else
                        Logging.Writelog("opzione non gestita: " & line)
                End Select

            Loop
            sr.Close()
            Logging.Writelog("END_gVars_______________________________________________________________________________________")

            '-Controllo esclusione logica
            If (gClientSite = False And gServerSiteWin = False And gServerSiteUnx = False) Then
                Logging.Writelog("[>>>ERROR<<<] Bad AddOn, Undefined Site, all False")
                Logging.Writelog("False")
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("True")
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the Windows server-site section of an add-on pack. Unlike Arkive_ReadIniPack, it does
    ''' not strip double quotes from resolved values.
    ''' </summary>
    Public Function AddOn_ReadINIpack_ServerSiteWin(ByVal p_path As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("AddOn_ReadINIpack_ServerSiteWin")
            Logging.Writelog("fileini:" & p_path)

            If Not (System.IO.File.Exists(p_path)) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & p_path)
                Logging.Writelog("False")
                Logging.PopLog()
                Return False
            End If

            Dim line As String
            Dim parms() As String
            Dim sr As New System.IO.StreamReader(p_path)

            Logging.Writelog("INI_gVars_______________________________________________________________________________________")
            Do
                line = sr.ReadLine
                If line Is Nothing Then Exit Do
                Logging.Writelog("line> " & line)

                ' The two-part split keeps '=' inside values, the same as Arkive_ReadIniPack.
                parms = line.Split("=".ToCharArray, 2)
                Select Case parms(0)
                    Case "gUnzipDir"
                        gUnzipDir = SupportFx.SynResolver(parms(1))
                    Case "gSetupLineCmd"
                        gSetupLineCmd = SupportFx.SynResolver(parms(1))
                    Case "gSetupLineParms"
                        gSetupLineParms = SupportFx.SynResolver(parms(1))
                    Case "gSetupLineMode"
                        gSetupLineMode = SupportFx.SynResolver(parms(1))
                    Case "gSetupDeleteAfter"
                        gSetupDeleteAfter = SupportFx.SynResolver(parms(1))
                    Case "gInteractive"
                        ' gInteractive is True only for the exact value "True".
                        gInteractive = CBool(parms(1) = "True")
                    Case "gVfileInstallPath"
                        gVfileInstallPath = SupportFx.SynResolver(parms(1))
                    Case Else
                        Logging.Writelog("opzione non gestita: " & line)
                End Select
            Loop
            sr.Close()
            Logging.Writelog("END_gVars_______________________________________________________________________________________")
            Logging.Writelog("True")
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function

#End Region

#Region "read from GSysFile"
    ''' <summary>
    ''' Checks that the GISTALLER sys file exists and reads it through gv_GSYS. It then maps the
    ''' recorded COBOL run type to COBOL.Version and the folder name in COBOL.VersionFolder.
    ''' </summary>
    Public Function Get_GISTALLERSYS() As Boolean
        Try
            ' A missing sys file is reported with code 3001 and the path from GetGistallerSysPath.
            If Not (gv_GSYS.Exist(GisTypeLib.Enums.e__GSysFiles.GistallerSys, "UndefSigla")) Then Terminate.AbEnd(3001, "GISTALLER sys file not found: " & gv_GSYS.GetGistallerSysPath)

            ' The read log goes to GSysFile.log under gv_GISTEMP. AutoFlush makes each write reach
            ' the file right away rather than only when the writer is closed.
            Dim data As New StreamWriter(Path.Combine(gv_GISTEMP, "GSysFile.log"))
            data.AutoFlush = True
            gv_GSYS.Logging = True

            ' A failed read reports the library's ErrorMessage with code 3002.
            If Not (gv_GSYS.GistallerSysRead(data)) Then Terminate.AbEnd(3002, "GISTALLER sys file not read: " & gv_GSYS.GetGistallerSysData.ErrorMessage)
            data.Close()

            ' GISERVERCOBOL_LASTRUN is converted to Int32 so it can be compared with the e__COBOL
            ' members.
            Dim t_cobolLastrun As Integer = Convert.ToInt32(gv_GSYS.GetGistallerSysData.GISERVERCOBOL_LASTRUN)
            ' Each known member sets both the version and its folder. For example, COBOL_9232
            ' gives VersionFolder "920". An unknown value goes to AbEnd and sets neither field.
            Select Case t_cobolLastrun
                Case e__COBOL.COBOL_0000
                    COBOL.Version = e__COBOL.COBOL_0000
                    COBOL.VersionFolder = "UnDefined"
                Case e__COBOL.COBOL_7032
                    COBOL.Version = e__COBOL.COBOL_7032
                    COBOL.VersionFolder = "700"
                Case e__COBOL.COBOL_8032
                    COBOL.Version = e__COBOL.COBOL_8032
                    COBOL.VersionFolder = "800"
                Case e__COBOL.COBOL_9032
                    COBOL.Version = e__COBOL.COBOL_9032
                    COBOL.VersionFolder = "900"
                Case e__COBOL.COBOL_9232
                    COBOL.Version = e__COBOL.COBOL_9232
                    COBOL.VersionFolder = "920"
                Case e__COBOL.COBOL_10032
                    COBOL.Version = e__COBOL.COBOL_10032
                    COBOL.VersionFolder = "1000"
                Case Else
                    Terminate.AbEnd(1, "Tipo COBOL non gestito: " & t_cobolLastrun.ToString)
            End Select

            Return True
        Catch ex As Exception
            ' Unlike the other functions, exceptions here go to Terminate.Dumper with code 7001.
            Terminate.Dumper(7001, "[>>>Function Get_GISTALLERSYS()<<<]" & vbCrLf & ex.Message)
        End Try
    End Function
#End Region

#Region "read from gisroot.ini"
    ''' <summary>
    ''' Apre una data entry con il file gisroot.ini, legge il valore della chiave  GIS.GisRoot con GetPut di GisIniFile
    ''' </summary>
    Public Function Get_gisrootini() As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("Get_gisrootini")

            ' Both conditions are evaluated because And does not short-circuit. A non-blank value
            ' other than the literal "rootlocalpath" is taken as the root, and gisroot.ini is not
            ' read at all.
            If arg_LocalRootPath.Trim.Length > 0 And
               arg_LocalRootPath <> "rootlocalpath" Then
                Logging.Writelog("assume installazione locale: " & arg_LocalRootPath)
                ' The trimmed path is stored, and gv_IsLocal is set so later steps follow the
                ' local branch.
                gv_GisRootPath = arg_LocalRootPath.Trim
                gv_IsLocal = True

                Logging.Writelog("True")
                Logging.PopLog()
                Return True
            End If

            Dim iniFilePath As String = String.Empty
            ' gv_IsLocal can already be True from elsewhere even when no local root argument was
            ' given. In that case the ini path comes from a template.
            If gv_IsLocal = True Then
                Logging.Writelog("continue as local installer")
                ' ${sigla} is replaced with arg_sigla and ${nomeprod} with gProDir, so gProDir
                ' must already hold a value. In this module, only Get_GISPRODparmfile assigns it.
                iniFilePath = gv_GisrootDbpLocalPath.Replace("${sigla}", arg_sigla).Replace("${nomeprod}", gProDir)
            Else
                Logging.Writelog("continue as remote installer")
                iniFilePath = gv_GisrootiniPath
            End If

            Logging.Writelog("gisroot.ini: " & iniFilePath)
            ' A missing gisroot.ini goes to AbEnd instead of returning False.
            If Not (System.IO.File.Exists(iniFilePath)) Then
                Terminate.AbEnd(1, "Impossibile accedere al file gisroot.ini")
            End If

            ' The reader targets entry GisRoot in section GIS, with arg_NewRootPath set as
            ' DefaultValue.
            Dim gisini As New GisIniFile.GetPut With {
                .FileName = iniFilePath,
                .SectionName = "GIS",
                .EntryName = "GisRoot",
                .DefaultValue = arg_NewRootPath
            }

            gv_GisRootPath = gisini.GetValue

            Logging.Writelog("True")
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function
#End Region

#Region "read from prod.def"
    ''' <summary>
    ''' legge il file .def del PA-Prodotto corrispondente alla root-versione indicata
    ''' </summary>
    Public Function Get_GISPRODparmfile() As Boolean
        ' Reads the product's .def file. Unlike the pack readers, any unknown key is passed to
        ' AbEnd.
        Try
            Logging.PushLog()
            Logging.Writelog("Get_GISPRODparmfile")

            ' The platform's separator is used, so the path fits whichever OS runs the installer.
            Dim slash As String = Path.DirectorySeparatorChar
            Dim parmfilepath As String
            ' The path is root/GiStorico/prod/setup/prod/ini/prod.def. For example, root "R", prod
            ' "P" and setup "S" on Windows give R\GiStorico\P\S\P\ini\P.def.
            parmfilepath = gv_GisRootPath & slash &
                               "GiStorico" & slash &
                                   arg_prod & slash &
                                       arg_setup & slash &
                                           arg_prod & slash &
                                                "ini" & slash &
                                                    arg_prod & ".def"
            Logging.Writelog("parmfilepath: " & parmfilepath)

            If Not (System.IO.File.Exists(parmfilepath)) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & parmfilepath)
                Logging.Writelog("False")
                Logging.PopLog()
                Return False
            End If

            Dim line As String
            Dim parms() As String
            Dim sr As New System.IO.StreamReader(parmfilepath)

            Logging.Writelog("INI_gVars_______________________________________________________________________________________")
            Do
                line = sr.ReadLine
                If line Is Nothing Then Exit Do
                Logging.Writelog("line> " & line)

                ' This split has no limit, so a value containing '=' is cut at its first '='.
                parms = line.Split("=")
                Select Case parms(0)
                    Case "gProNome"
                        gProNome = parms(1)
                    Case "gProDir"
                        gProDir = parms(1)
                    Case "gStoDir"
                        gStoDir = parms(1)
                    Case "gProVer"
                        gProVer = parms(1)
                    Case "gDeskMin"
                        gDeskMin = parms(1)
                    Case "gServerMin"
                        gServerMin = parms(1)
                    Case "gAcuMin"
                        gAcuMin = parms(1)
                    Case "gACURTiniId"
                        gACURTiniId = parms(1)
                    Case "gACURTiniPath"
                        gACURTiniPath = SupportFx.SynResolver(parms(1))
                    Case "gCOBOLBMPnome"
                        gCOBOLBMPnomi = parms(1)
                    Case "gCOBOLBMPindir"
                        gCOBOLBMPindir = SupportFx.SynResolver(parms(1))
                    Case "gCOBOLBMPoutdir"
                        gCOBOLBMPoutdir = SupportFx.SynResolver(parms(1))
                    Case "gCOBOLLOADnome"
                        gCOBOLLOADnome = parms(1)
                    Case "gAppTmpDir"
                        gAppTmpDir = SupportFx.SynResolver(parms(1))
                    Case "gPreInstallCobol"
                        gPreInstallCobol = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    Case "gPostInstallCobol"
                        gPostInstallCobol = SupportFx.SynResolver(parms(1)).Replace(Chr(34), String.Empty)
                    ' Each gActionx line adds its value followed by a comma. gActionx is not
                    ' cleared first, so values from an earlier call stay in front.
                    Case "gActionx"
                        gActionx += parms(1) & ","
                    Case Else
                        ' Any unrecognised key is passed to AbEnd, which makes this file stricter
                        ' than the pack files.
                        Terminate.AbEnd(1, "file parametri errato, parm: " & parms(0))
                End Select

            Loop
            sr.Close()
            ' The trailing comma is removed. For example, lines "gActionx=A" and "gActionx=B" give
            ' "A,B," and then "A,B".
            gActionx = gActionx.TrimEnd(",")
            Logging.Writelog("END_gVars_______________________________________________________________________________________")

            Logging.Writelog("True")
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function
#End Region

#Region "read vInfo from unziped file"
    ''' <summary>
    ''' Controlla la versione di un AddOn da file di versionamento
    ''' </summary>
    Public Function Get_AddOnVersion(ByVal p_versionfilepath As String) As Boolean
        ' Reads the minimum and release versions of an unpacked add-on from the VERSIONINFO
        ' section. Each is converted with CFX_String2Ver into its own global.
        Try
            Logging.PushLog()
            Logging.Writelog("Get_AddOnVersion")
            Logging.Writelog("p_versionfilepath " & p_versionfilepath)

            ' The log level is popped before AbEnd, so the log stack stays balanced even though
            ' this path does not return False.
            If Not (System.IO.File.Exists(p_versionfilepath)) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere al file: " & p_versionfilepath)
                Logging.Writelog("False")
                Logging.PopLog()
                Terminate.AbEnd(1, "Impossibile accedere al file: " & p_versionfilepath)
            End If

            Dim v_section As New GisIniFile.GetPut _
                With {.FileName = p_versionfilepath,
                      .SectionName = "VERSIONINFO",
                      .EntryName = "V_MINIMA",
                      .DefaultValue = "0.0.0.0"}

            gv_AddOnMinimalVersion = GisHelperFx.CommonFX.CFX_String2Ver(v_section.GetValue)

            ' The same GetPut object is reused, and only the entry and default change before the
            ' second read.
            v_section.EntryName = "V_RELEASE"
            v_section.DefaultValue = "0.0.0.0"
            gv_AddOnReleaseVersion = GisHelperFx.CommonFX.CFX_String2Ver(v_section.GetValue)

            Logging.Writelog("True")
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Controlla la versione installata  da file di versionamento
    ''' </summary>
    Public Function Get_AddOnInstalledVersion(ByVal p_versionfilepath As String) As Boolean
        ' Reads only V_RELEASE from the installed add-on's version file into
        ' gv_AddOnInstalledVersion, with the same default as Get_AddOnVersion.
        Try
            Logging.PushLog()
            Logging.Writelog("Get_AddOnInstalledVersion")
            Logging.Writelog("p_versionfilepath " & p_versionfilepath)

            ' A missing file goes to AbEnd after popping the log level, the same as in
            ' Get_AddOnVersion.
            If Not (System.IO.File.Exists(p_versionfilepath)) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere al file: " & p_versionfilepath)
                Logging.Writelog("False")
                Logging.PopLog()
                Terminate.AbEnd(1, "Impossibile accedere al file: " & p_versionfilepath)
            End If

            Dim v_section As New GisIniFile.GetPut _
                With {.FileName = p_versionfilepath,
                      .SectionName = "VERSIONINFO",
                      .EntryName = "V_RELEASE",
                      .DefaultValue = "0.0.0.0"}

            ' The same CFX_String2Ver conversion is used as for the packaged versions, so the
            ' installed version is stored in the same form as gv_AddOnMinimalVersion and
            ' gv_AddOnReleaseVersion.
            gv_AddOnInstalledVersion = GisHelperFx.CommonFX.CFX_String2Ver(v_section.GetValue)

            Logging.Writelog("True")
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function
#End Region


End Module
