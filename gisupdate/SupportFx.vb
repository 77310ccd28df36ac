''' <summary>
''' Turns path templates into concrete paths and answers the update run's yes/no questions about
''' versions, services and the client. SynResolver replaces the fixed ${...} placeholders with
''' values from GlobalData and the system data, then hands the text to SubstEnvVars for $[NAME]
''' environment variables, and normalises separators before and after. The version checks pack
''' four-part versions into one Int64 and compare the numbers; the patch check reads the installed
''' version from an ini file chosen by the file's name. GlobalData must be filled before any call,
''' and every function sends any exception to AbEnd with code 1 and the exception message.
''' </summary>
Module SupportFx
    ''' <summary>
    ''' Filled again with a fresh snapshot of all services on each IsServiceRunning call; no other
    ''' function here reads it.
    ''' </summary>
    Private OSservice() As ServiceProcess.ServiceController

    ''' <summary>
    ''' String.Replace is case-sensitive, so only the exact spellings listed are recognised, which
    ''' is why some names appear in both upper and lower case; an unknown ${...} stays in the result
    ''' as literal text. For example, "${GISERVERbin}\x.exe" with gv_giserverdir "C:\gs" becomes
    ''' "C:\gs\bin\x.exe".
    ''' </summary>
    Public Function SynResolver(ByVal p_path As String) As String
        Try
            Logging.PushLog()
            Logging.Writelog("SynResolver")

            Dim _path As String = p_path

            Logging.Writelog("in: " & _path)

            ' Replace("\\", "\") makes a single pass: it halves runs of backslashes. A leading UNC
            ' "\\" stays.
            _path = _path.Replace("/", "\")
            _path = If(_path.StartsWith("\\"), "\", "") & _path.Replace("\\", "\")

            ' No placeholder here is a prefix of another, because each includes its closing brace;
            ' "${GISERVER}" cannot match inside "${GISERVERbin}", so the order of these Replace
            ' calls does not change the result.
            _path = _path.Replace("${GISTUDIO}", GlobalData.gv_GisRootPath)

            _path = _path.Replace("${GISPROD}", GlobalData.arg_prod)
            _path = _path.Replace("${GDsigla}", GlobalData.arg_sigla)
            _path = _path.Replace("${GISERVER}", GlobalData.gv_giserverdir)
            _path = _path.Replace("${giserver}", GlobalData.gv_giserverdir)
            ' Path.Combine adds a separator only when the first part lacks one; a Nothing
            ' directory value makes it throw, and the Catch passes that to AbEnd.
            _path = _path.Replace("${GISERVERbin}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "bin"))
            _path = _path.Replace("${giserverbin}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "bin"))
            _path = _path.Replace("${giservertmp}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "tmp"))
            _path = _path.Replace("${giserverini}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "ini"))

            _path = _path.Replace("${gsd}", GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDRIVE)
            _path = _path.Replace("${gProVer}", GlobalData.gProVer)

            ' The second part of Combine holds its own backslashes and is appended as given; with
            ' BTechRootDir "D:\BT" this gives "D:\BT\giserver\acucon\900\bin".
            _path = _path.Replace("${ACUCONNECTv9}", System.IO.Path.Combine(GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir, "giserver\acucon\900\bin"))
            _path = _path.Replace("${ACURUNTIMEv9}", System.IO.Path.Combine(GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir, "giserver\acurun\900\bin"))
            _path = _path.Replace("${ACUTHINv9}", System.IO.Path.Combine(GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir, "giserver\acuthin\900\bin"))

            ' This mixes Combine with a literal "\" joined on; any doubled separator this produces
            ' is collapsed by the final pass.
            _path = _path.Replace("${_mid}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "ini") & "\mid.dat")

            _path = _path.Replace("${_GPIold}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, ".GPI"))
            _path = _path.Replace("${_GPI}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.GPIACU"))
            _path = _path.Replace("${_tly}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.tly"))

            _path = _path.Replace("${_fres_s}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.GPIACU") & "\fres")
            _path = _path.Replace("${_finx}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.GPIACU") & "\finx")
            _path = _path.Replace("${_fvix}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.GPIACU") & "\finx.vix")
            _path = _path.Replace("${_fres_d}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.tly") & "\fres")

            ' The _s and _d placeholders in each pair name the same file, one under the giserver
            ' ini folder and one under GiStorico\.tly; for example, _guid_d with root "C:\Gis"
            ' gives "C:\Gis\GiStorico\.tly\gis.guid".
            _path = _path.Replace("${_guid_s}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "ini") & "\gis.guid")
            _path = _path.Replace("${_guid_d}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.tly") & "\gis.guid")

            _path = _path.Replace("${_sysini_s}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "ini") & "\systeminfo.ini")
            _path = _path.Replace("${_sysini_d}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.tly") & "\systeminfo.ini")

            ' The trailing backslash in the Combine part lets "tly.zip" be joined without a
            ' separator, which gives "C:\Gis\GiStorico\.GPIACU\tly.zip" for root "C:\Gis".
            _path = _path.Replace("${_tlyzip_d}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.GPIACU\") & "tly.zip")

            _path = _path.Replace("${_acuconbase}", System.IO.Path.Combine(GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir, "giserver\acucon"))
            _path = _path.Replace("${_acurunbase}", System.IO.Path.Combine(GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir, "giserver\acurun"))

            ' arg_sigla becomes a folder name: root "D:\Gis" and sigla "AB" give
            ' "D:\Gis\AB\LS_FILE\file_gen\FGLICMAN". An empty sigla leaves "\\", which the final
            ' pass reduces to one backslash.
            _path = _path.Replace("${_lman}", GlobalData.gv_GisRootPath & "\" & GlobalData.arg_sigla & "\LS_FILE\file_gen\FGLICMAN")
            _path = _path.Replace("${_lmanseq}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.tly") & "\fglicman.dat")

            _path = _path.Replace("${_lsigle_s}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "ini") & "\listasigle.ini")
            _path = _path.Replace("${_lsigle_d}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.tly") & "\listasigle.ini")

            _path = _path.Replace("${_lsigleloc_s}", System.IO.Path.Combine(GlobalData.gv_giserverdir, "ini") & "\loc\listasigle.ini")
            ' Only the destination name differs from its source here: listasigle.ini under ini\loc
            ' is mapped to listasigle_loc.ini.
            _path = _path.Replace("${_lsigleloc_d}", System.IO.Path.Combine(GlobalData.gv_GisRootPath, "GiStorico\.tly") & "\listasigle_loc.ini")

            ' Environment variables are expanded after the fixed placeholders, so a $[NAME]
            ' carried in by a substituted value is expanded as well.
            _path = SubstEnvVars(_path)

            ' Separators are normalised again because inserted values can end in a backslash, or
            ' contain "/". For example, "C:\Gis\" & "\LS_FILE" gives a doubled separator that this
            ' pass collapses. A network share's leading pair stays.
            _path = _path.Replace("/", "\")
            _path = If(_path.StartsWith("\\"), "\", "") & _path.Replace("\\", "\")

            Logging.Writelog("out: " & _path)
            Logging.PopLog()
            Return _path
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Copies p_path one character at a time; each $[NAME] is replaced with the value of that
    ''' process environment variable. For example, "C:\$[TD]\x" with TD set to "T" gives "C:\T\x".
    ''' </summary>
    Private Function SubstEnvVars(ByVal p_path As String) As String
        Try
            Logging.PushLog()
            Logging.Writelog("SubstEnvVars")

            Logging.Writelog("p_path: " & p_path)

            ' A path without "$[" is returned unchanged, so there is no scan.
            If (p_path.IndexOf("$[") < 0) Then
                Logging.Writelog("no Env to subst")
                Logging.PopLog()
                Return p_path
            End If

            Dim _path As String = String.Empty
            Dim _pos As Integer = 0
            Dim _name As String
            Dim _value As String
            Dim _tail As String

            ' The loop stops 3 characters before the end because a marker needs at least 4
            ' ("$[X]"); those last characters are left for the tail copy. Any "$[" starting in
            ' them, such as an empty "$[]" at the end, stays literal.
            Do While (_pos <= p_path.Length - 4)
                ' Substring(_pos, 2) cannot run past the end, because the loop condition keeps
                ' _pos at or below Length - 4.
                If (p_path.Substring(_pos, 2) = "$[") Then
                    Dim _inpos As Integer = _pos + 2
                    _name = String.Empty
                    _value = String.Empty
                    Do
                        ' A "$[" with no closing "]" runs the inner scan past the last character
                        ' and ends the run with an error.
                        If (_inpos > p_path.Length - 1) Then
                            Terminate.AbEnd(1, "Pathname errato (env): " & p_path, "")
                        End If

                        ' Every character up to the first "]" goes into the name unchanged, spaces
                        ' and any nested "$[" included.
                        If (p_path.Substring(_inpos, 1) <> "]") Then
                            _name = _name + p_path.Substring(_inpos, 1)
                        Else
                            Logging.Writelog("envvar: " & _name & " - value: " & Environment.GetEnvironmentVariable(_name))
                            _value = Environment.GetEnvironmentVariable(_name)
                            ' An undefined variable and one holding only whitespace are both
                            ' fatal; a value that passes is appended untrimmed.
                            If (_value Is Nothing) Then
                                Terminate.AbEnd(1, "SysVar errata: " & _name, "")
                            End If
                            If (_value.Trim() = String.Empty) Then
                                Terminate.AbEnd(1, "SysVar vuota: " & _name, "")
                            End If
                            _path = _path + _value
                            Exit Do
                        End If

                        _inpos = _inpos + 1
                    Loop
                    ' _pos now points at the "]", and the increment below resumes the scan just
                    ' after it.
                    _pos = _inpos
                Else
                    _path = _path + p_path.Substring(_pos, 1)
                End If

                _pos = _pos + 1
            Loop

            ' Copies whatever the loop did not examine. For "$[A]bc" the "]" is at 3, _pos ends at
            ' 4 and the tail is "bc"; when the "]" is the last character, the tail is empty.
            _tail = p_path.Substring(_pos, p_path.Length - _pos)
            Logging.Writelog("tail: " & _tail)

            _path = _path + _tail

            Logging.Writelog("after resolving sysvars: " & _path)
            Logging.PopLog()

            Return _path
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns BTechRootDir from the system data as stored, with no normalisation.
    ''' </summary>
    Public Function Fx_ComposeBTdir() As String
        Try
            Return GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' The result is built from GISYSTEMDIR alone, and only its first character is compared with
    ''' k__dsp.
    ''' </summary>
    Public Function Fx_ComposeBTdir4COBOL() As String
        Try
            Dim _btech_dir4cobol As String

            ' When GISYSTEMDIR already starts with k__dsp, it is taken as it is; otherwise k__dsp is
            ' put in front of GISYSTEMDIR. An empty GISYSTEMDIR makes Substring throw and ends in
            ' AbEnd.
            If (GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDIR.Substring(0, 1) = GisTypeLib.Konstants.k__dsp) Then
                _btech_dir4cobol = GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDIR
            Else
                _btech_dir4cobol = GisTypeLib.Konstants.k__dsp & GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDIR
            End If

            Return _btech_dir4cobol
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns AppliRootDir from the system data as stored.
    ''' </summary>
    Public Function Fx_ComposeAPdir() As String
        Try
            Return GlobalData.gv_GSYS.GetGistallerSysData.AppliRootDir
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Packs each version as Major*10^12 + Minor*10^8 + Build*10^4 + Revision and returns True only
    ''' when X is strictly greater, so equal versions give False. For example, 3.5.7111.0 packs to
    ''' 3000571110000 and 3.5.7110.9 to 3000571100009. The ordering holds only while Minor, Build
    ''' and Revision stay below 10000: 1.0.10000.0 packs the same as 1.1.0.0.
    ''' </summary>
    Public Function IsVersionXGTVersionY(ByVal p_VersionX As GisTypeLib.Structures.s__Version, ByVal p_VersionY As GisTypeLib.Structures.s__Version) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("IsVersionXGTVersionY")

            Dim _vx As Int64 = 0
            Dim _vy As Int64 = 0
            ' The product is computed as a Double because the multiplier is a Double literal; CLng
            ' converts it back and throws on overflow, which ends in AbEnd.
            _vx = _vx + CLng(Convert.ToInt64(p_VersionX.Major) * 1000000000000.0)
            _vx = _vx + CLng(Convert.ToInt64(p_VersionX.Minor) * 100000000.0)
            _vx = _vx + CLng(Convert.ToInt64(p_VersionX.BuildNumber) * 10000.0)
            _vx = _vx + CLng(Convert.ToInt64(p_VersionX.Revision) * 1.0)
            _vy = _vy + CLng(Convert.ToInt64(p_VersionY.Major) * 1000000000000.0)
            _vy = _vy + CLng(Convert.ToInt64(p_VersionY.Minor) * 100000000.0)
            _vy = _vy + CLng(Convert.ToInt64(p_VersionY.BuildNumber) * 10000.0)
            _vy = _vy + CLng(Convert.ToInt64(p_VersionY.Revision) * 1.0)

            Logging.Writelog("Comparing: " + _vx.ToString() + ">" + _vy.ToString())

            If _vx > _vy Then
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Logging.Writelog(Boolean.FalseString)
            Logging.PopLog()
            Return False
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try

    End Function

    ''' <summary>
    ''' Returns True when a patch is needed: the installed value comes from the ini file given by
    ''' p_versionfilepath, and gv_UpdateFunction chooses whether the dotted versions or the
    ''' FileTimeVersion numbers are compared. True means the installed value is lower than
    ''' p_patchversion, or the installed dotted version packs to zero.
    ''' </summary>
    Public Function IsPatchVersionXGEPatchVersionY(ByVal p_versionfilepath As String, _
                                                  ByVal p_patchversion As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("IsPatchVersionXGEPatchVersionY")

            Logging.Writelog("p_versionfilepath: " & p_versionfilepath)
            Logging.Writelog("p_patchver.......: " & p_patchversion)

            Dim l_versionfilepath As String = p_versionfilepath
            Dim l_patchversion As String = p_patchversion

            ' IndexOf is case-sensitive, and "> 0" requires the name after position 0, so a bare
            ' "giserverUpd.ini" with no directory matches nothing and reaches Case Else.
            Dim _isversionfileserver As Boolean = (p_versionfilepath.IndexOf("giserverUpd.ini") > 0)
            Dim _isversionfiledesk As Boolean = (p_versionfilepath.IndexOf("GiDeskUpd.ini") > 0)
            Dim _isversionfilevserver As Boolean = (p_versionfilepath.IndexOf("v_server.ini") > 0)
            ' For v_server.ini only V_GISERVER is read, so the installed FileTimeVersion stays "0"
            ' there.
            Dim _installedversion As String = "0.0.0.0"
            Dim _installedversionft As String = "0"
            Dim _gpgetput As New GisIniFile.GetPut

            ' Select Case True takes the first flag that is set, checking the desk, server and
            ' v_server files in that order.
            Select Case True
                Case _isversionfiledesk
                    With _gpgetput
                        .FileName = l_versionfilepath
                        .SectionName = "PREGIDESK"
                        .EntryName = "Version"
                        .DefaultValue = "0.0.0.0"
                        _installedversion = .GetValue()
                        .SectionName = "PREGIDESK"
                        .EntryName = "MinimalVersion"
                        .DefaultValue = "0.0.0.0"
                        .GetValue()
                        .SectionName = "PREGIDESK"
                        .EntryName = "FileTimeVersion"
                        .DefaultValue = "0"
                        _installedversionft = .GetValue()
                    End With
                Case _isversionfileserver
                    With _gpgetput
                        .FileName = l_versionfilepath
                        .SectionName = "PREGISERVER"
                        .EntryName = "Version"
                        .DefaultValue = "0.0.0.0"
                        _installedversion = .GetValue()
                        .SectionName = "PREGISERVER"
                        .EntryName = "MinimalVersion"
                        .DefaultValue = "0.0.0.0"
                        .GetValue()
                        .SectionName = "PREGISERVER"
                        .EntryName = "FileTimeVersion"
                        .DefaultValue = "0"
                        _installedversionft = .GetValue()
                    End With
                Case _isversionfilevserver
                    With _gpgetput
                        .FileName = l_versionfilepath
                        .SectionName = "VERSIONINFO"
                        .EntryName = "V_GISERVER"
                        .DefaultValue = "0.0.0.0"
                        _installedversion = .GetValue()
                    End With
                Case Else
                    ' A version file matching none of the three names stops the run as a critical
                    ' error.
                    AbEnd(GisTypeLib.Konstants.k__TERMINATE_CriticalError, "[>>> gisupdate Internal Error <<<]:  #B", "")
            End Select

            Logging.Writelog("Versione attuale.....: " & _installedversion)
            Logging.Writelog("Versione attuale (ft): " & _installedversionft)
            Logging.Writelog("Versione patch.......: " & l_patchversion)

            Select Case GlobalData.gv_UpdateFunction
                Case GisTypeLib.Enums.e__UpdateFunction.CheckServerPatch, GisTypeLib.Enums.e__UpdateFunction.CheckServerTecnoPatch
                    Dim t_versionX As GisTypeLib.Structures.s__Version
                    Dim t_versionY As GisTypeLib.Structures.s__Version
                    Dim t_vinstallata As Int64 = 0
                    Dim t_vpatch As Int64 = 0

                    t_versionX = GisHelperFx.CommonFX.CFX_String2Ver(_installedversion)
                    t_versionY = GisHelperFx.CommonFX.CFX_String2Ver(l_patchversion)

                    ' This uses the same packing as IsVersionXGTVersionY, with the same limit of
                    ' 10000 for each part below Major; each part is widened before it is multiplied.
                    t_vinstallata = CType((t_versionX.Major * 1000000000000), Int64)
                    t_vinstallata = t_vinstallata + CType(t_versionX.Minor, Int64) * 100000000
                    t_vinstallata = t_vinstallata + CType(t_versionX.BuildNumber, Int64) * 10000
                    t_vinstallata = t_vinstallata + CType((t_versionX.Revision * 1), Int64)

                    t_vpatch = CType((t_versionY.Major * 1000000000000), Int64)
                    t_vpatch = t_vpatch + CType(t_versionY.Minor, Int64) * 100000000
                    t_vpatch = t_vpatch + CType(t_versionY.BuildNumber, Int64) * 10000
                    t_vpatch = t_vpatch + CType((t_versionY.Revision * 1), Int64)

                    If (t_vinstallata = 0) Then
                        Logging.Writelog("installata=0, true")
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If

                    Logging.Writelog("Confronta installata <> patch: " & t_vinstallata.ToString() & "," & t_vpatch.ToString())

                    If (t_vinstallata >= t_vpatch) Then
                        Logging.Writelog("NO patch to apply: t_vinstallata >= t_vpatch")
                        Logging.Writelog(Boolean.FalseString)
                        Logging.PopLog()
                        Return False
                    End If

                    Logging.Writelog("Need to patch")
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return True

                Case GisTypeLib.Enums.e__UpdateFunction.CheckServerPatchUseFT
                    ' In this mode p_patchversion must be a plain integer; non-numeric text makes
                    ' CType throw, which ends in AbEnd. For example, an installed "132000" against
                    ' a patch "132500" returns True.
                    Dim t_vinstallata As Int64 = CType(_installedversionft, Int64)
                    Dim t_vpatch As Int64 = CType(l_patchversion, Int64)

                    Logging.Writelog("Confronta installata <> patch: " & t_vinstallata.ToString() & "," & t_vpatch.ToString())
                    If (t_vinstallata >= t_vpatch) Then
                        Logging.Writelog("NO patch to apply: t_vinstallata >= t_vpatch")
                        Logging.Writelog(Boolean.FalseString)
                        Logging.PopLog()
                        Return False
                    End If
                    Logging.Writelog("Need to patch")
                    Logging.Writelog(Boolean.TrueString)
                    Logging.PopLog()
                    Return True

                ' Any update function other than the two checks and CheckServerPatchUseFT ends the run.
                Case Else
                    Terminate.AbEnd(1, "Ufunction non gestita: " & GlobalData.gv_UpdateFunction.ToString(), "")
                    AbEnd(GisTypeLib.Konstants.k__TERMINATE_CriticalError, "[>>> gisupdate Internal Error <<<]:  #A", "")
            End Select

        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Matches on ServiceName with a case-sensitive comparison, not on DisplayName. Paused and
    ''' Stopped count as not running; every other status, pending states included, counts as
    ''' running, and a service that is not found gives False.
    ''' </summary>
    Public Function IsServiceRunning(ByVal p_nome As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("IsServiceRunning")

            OSservice = ServiceProcess.ServiceController.GetServices()
            For i As Integer = 0 To OSservice.GetUpperBound(0)
                If OSservice(i).ServiceName = p_nome Then
                    If (OSservice(i).Status.Equals(ServiceProcess.ServiceControllerStatus.Paused) Or _
                        OSservice(i).Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped)) Then
                        Logging.Writelog("Service Not running: " & p_nome)
                        Logging.Writelog(Boolean.FalseString)
                        Logging.PopLog()
                        Return False
                    Else
                        Logging.Writelog("Service running: " & p_nome)
                        Logging.Writelog(Boolean.TrueString)
                        Logging.PopLog()
                        Return True
                    End If
                End If
            Next

            Logging.Writelog("Service Not Found: " & p_nome)
            Logging.Writelog(Boolean.FalseString)
            Logging.PopLog()
            Return False

        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' The mode comparison is exact and case-sensitive; in any other mode the answer comes from the
    ''' GiDesk version in sigla.ini.
    ''' </summary>
    Public Function IsActiveClient() As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("IsActiveClient -> INTERACTIVE or [GIDESK] Versione >= 3.5.7111.0")
            '------------------------------------------------------------------------------------------------
            If (GlobalData.arg_Mode = "Interactive") Then
                Logging.Writelog("IsInteractive -> assume ActiveClient")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If
            '------------------------------------------------------------------------------------------------
            If IsActiveClient_GIDESK() Then
                Logging.Writelog("HasValidRalritra -> assume ActiveClient")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If
            '------------------------------------------------------------------------------------------------
            Logging.Writelog(Boolean.FalseString)
            Logging.PopLog()
            Return False
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when BTechRootDir\GiDesk\Gis\ini\sigla.ini exists and its [GIDESK]
    ''' Versione parses to at least 3.5.7111.0.
    ''' </summary>
    Private Function IsActiveClient_GIDESK() As Boolean
        Try
            Logging.PushLog()

            Dim t_siglainipath As String
            Dim t_string As String
            Dim t_version As Version = Nothing

            t_siglainipath = "${btroot}\GiDesk\Gis\ini\sigla.ini"
            t_siglainipath = t_siglainipath.Replace("${btroot}", GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir)

            Logging.Writelog("t_siglainipath: " & t_siglainipath)

            If Not IO.File.Exists(t_siglainipath) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            With New GisIniFile.GetPut
                .FileName = t_siglainipath
                .SectionName = "GIDESK"
                .EntryName = "Versione"
                .DefaultValue = "0.0.0.0"
                t_string = .GetValue()
            End With
            Logging.Writelog("t_string:" & t_string)
            If Not Version.TryParse(t_string, t_version) OrElse t_version < New Version(3, 5, 7111, 0) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("HasValidRalritra")
            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            AbEnd(1, ex.Message, "")
        End Try
    End Function

End Module
