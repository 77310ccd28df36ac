' Collects the settings of each installation folder found under the desktop root into a table
' keyed by folder name, then derives a deduplicated server list, a most-recently-used server
' history and a sorted list of local installations from that table. GetInstallationInfo runs the
' stages in a fixed order, and each stage reads the ActiveGIS collections the earlier stages
' filled. A folder whose own sigla.ini is missing is deleted from disk instead of loaded. Every
' function pushes a log level on entry and pops it before each normal return. A False result stops
' the chain, and an exception goes to Terminate.AbEnd, after which the function returns its
' default False.
Imports GisTypeLib.Konstants
Imports GisTypeLib.Enums
Imports GisTypeLib.Structures

Public Module InstalledInfos

#Region " SiglaInfos "

    ''' <summary>
    ''' Runs the four stages in order and stops at the first one that returns False. The collections
    ''' are recreated here, so a second call starts from empty tables.
    ''' </summary>
    Public Function GetInstallationInfo(ByRef p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetInstallationInfo")

            ' Fresh tables are needed because the per-folder step uses Hashtable.Add, which throws
            ' on a key already present; leftovers from an earlier run would therefore abort the
            ' scan. The capacities are only starting sizes, and the tables still grow past them.
            p_GlobalData.ActiveGIS.Installazioni = New Hashtable(128)
            p_GlobalData.ActiveGIS.InstallazioniRiordinate = New SortedList(128)
            p_GlobalData.ActiveGIS.LocalNames = New SortedList(64)

            If Not GetInstallationInfo_SiglaIni(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' The server list and the local list both enumerate Installazioni, so they must come
            ' after the ini scan.
            If Not InstalledInfos.BuildServerNameList(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not BuildLocalSigList(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' Reached only when the three stages above have succeeded.
            If Not ReBuilder.ReBuild_IniLocDir(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            ' After AbEnd returns, the function falls through and yields False.
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Treats each subdirectory of GiDeskDir as one installation unless its name is reserved. A
    ''' missing root directory counts as success with an empty table, so the later stages then see
    ''' zero installations.
    ''' </summary>
    Public Function GetInstallationInfo_SiglaIni(ByRef p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetInstallationInfo_SiglaIni")

            If Not IO.Directory.Exists(p_GlobalData.Paths.GiDesk_P.GiDeskDir) Then
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Logging.Writelog("getdir: " + p_GlobalData.Paths.GiDesk_P.GiDeskDir)
            Dim _GiDeskDirList() As String
            _GiDeskDirList = IO.Directory.GetDirectories(p_GlobalData.Paths.GiDesk_P.GiDeskDir)

            For Each _SiglaDir As String In _GiDeskDirList
                Dim _DirName As String = System.IO.Path.GetFileName(_SiglaDir)
                ' The folder name is lowercased before the lookup, and IndexOf uses exact
                ' equality, so the reserved names in k__specialdirs only match if they are stored
                ' in lowercase.
                If Array.IndexOf(k__specialdirs, _DirName.ToLower) < 0 Then
                    Logging.Writelog("GetInstallationInfo_SiglaIni, dir sigla: " + _SiglaDir)
                    ' The first folder that fails ends the scan with False; folders already
                    ' processed stay in Installazioni.
                    If Not InstalledInfos.GetInstallationInfo_SiglaIni_Entry(p_GlobalData, _DirName) Then
                        Logging.Writelog(Boolean.FalseString)
                        Logging.PopLog()
                        Return False
                    End If
                Else
                    Logging.Writelog("dir sigla esclusa, nome riservato: " + _SiglaDir)
                End If
            Next

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Handles one folder: reads its own sigla.ini, deletes the folder if that file is absent,
    ''' otherwise adds the shared GIDESK values and stores the record under its Sigla.
    ''' </summary>
    Private Function GetInstallationInfo_SiglaIni_Entry(ByRef p_GlobalData As GlobalData, ByVal p_sigla As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetInstallationInfo_SiglaIni_Sigla")

            Dim _xinstall As New s__Installation_SiglaIni
            Dim _siglaDirPath As String = p_GlobalData.Paths.GiDesk_P.GiDeskDir + k__dsp + p_sigla
            ' For folder ABC the path is GiDeskDir, k__dsp, ABC, k__dsp, "ini", k__dsp and
            ' "sigla.ini" concatenated in that order.
            Dim _siglainiPath As String = p_GlobalData.Paths.GiDesk_P.GiDeskDir + k__dsp + p_sigla + k__dsp + "ini" + k__dsp + "sigla.ini"
            Dim _mustDeleteThis As Boolean = False

            If Not GetInstallationInfo_SiglaIni_Sigla(p_GlobalData, p_sigla, _xinstall, _siglainiPath, _mustDeleteThis) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' The delete is recursive. Returning True here skips the Add, so the folder never
            ' appears in any table. If the delete throws, the whole scan fails instead of going to
            ' AbEnd.
            If _mustDeleteThis Then
                Try
                    Logging.Writelog("Force delete: " + _siglaDirPath)
                    IO.Directory.Delete(_siglaDirPath, True)
                Catch Exp As Exception
                    Logging.Writelog("Exception deleting: " + Exp.Message)
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End Try
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            ' This reads one file under GideskGisIniDir that is the same for every folder, so all
            ' installations receive the same GiDesk version values.
            If Not GetInstallationInfo_SiglaIni_Gis(p_GlobalData, p_sigla, _xinstall) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("Trovata sigla, aggiunge: " + _xinstall.Sigla)
            ' Sigla was set to the folder name by the reader above and is the table key.
            p_GlobalData.ActiveGIS.Installazioni.Add(_xinstall.Sigla, _xinstall)

            ' After each Add, the whole table is enumerated and logged. Any entry whose ClientType
            ' equals 0 makes the scan return False. Because earlier entries already passed this
            ' check, in practice it tests the entry just added.
            Dim _readdict As IDictionaryEnumerator = p_GlobalData.ActiveGIS.Installazioni.GetEnumerator
            Logging.Writelog("Lista globale contiene... ")
            While _readdict.MoveNext
                Dim xread As s__Installation_SiglaIni = CType(_readdict.Value, s__Installation_SiglaIni)
                Logging.Writelog("xinstall.Sigla: " + xread.Sigla)
                Logging.Writelog("tipo..........: " + xread.GiDesk.ClientType.ToString)
                If xread.GiDesk.ClientType = 0 Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If
            End While

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Fills the record from the folder's own sigla.ini. If the file is missing, it sets the delete
    ''' flag and returns True with the record untouched, including Sigla. Each entry is read after
    ''' setting its own DefaultValue as the fallback. Several values are normalised as they are
    ''' read.
    ''' </summary>
    Private Function GetInstallationInfo_SiglaIni_Sigla(ByRef p_GlobalData As GlobalData, ByVal p_sigla As String, ByRef p_siglaini As s__Installation_SiglaIni, ByVal p_siglainipath As String, ByRef p_returnDeleteThis As Boolean) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetInstallationInfo_SiglaIni_Sigla")

            If Not IO.File.Exists(p_siglainipath) Then
                Logging.Writelog("Non trovo il file: " + p_siglainipath)
                p_returnDeleteThis = True
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            p_siglaini.Sigla = p_sigla
            Logging.Writelog("GetInfos: " + p_siglainipath)

            Dim _getput As New GisIniFile.GetPut
            _getput.FileName = p_siglainipath
            _getput.SectionName = "GISTALLER"

            'VERSIONE
            _getput.EntryName = "Versione"
            _getput.DefaultValue = "0.0.0.0"
            p_siglaini.Gistaller.Version = CoreSupportFx.Fx_String2VGist(p_GlobalData, _getput.GetValue)

            _getput.EntryName = "DataAggiornamento"
            _getput.DefaultValue = "sabato 1 gennaio 2000"
            p_siglaini.Gistaller.LastUp_Date = _getput.GetValue

            _getput.EntryName = "OraAggiornamento"
            _getput.DefaultValue = "00.00.00"
            p_siglaini.Gistaller.LastUp_Time = _getput.GetValue

            _getput.SectionName = "GIDESK"

            _getput.EntryName = "TipoClient"
            _getput.DefaultValue = "Unknown"
            ' The match ignores case, so "AcuThin" and "acuthin" both give AcuThinClient. Any
            ' other value, including the "Unknown" fallback, gives e__GideskConfig.Unknown.
            Select Case _getput.GetValue.ToLower
                Case "acuthin"
                    p_siglaini.GiDesk.ClientType = e__GideskConfig.AcuThinClient
                Case "acucvm"
                    p_siglaini.GiDesk.ClientType = e__GideskConfig.AcuCVM
                Case Else
                    p_siglaini.GiDesk.ClientType = e__GideskConfig.Unknown
            End Select

            _getput.EntryName = "Connessione"
            _getput.DefaultValue = "RA"
            ' Read from the GIDESK section but stored under GiStudio. The value is uppercased
            ' before matching, and unrecognised values fall back to RA, the same as an absent
            ' entry.
            Select Case _getput.GetValue.ToUpper
                Case "RA"
                    p_siglaini.GiStudio.ConnectMode = e__GideskConnectMode.RA
                Case "RB"
                    p_siglaini.GiStudio.ConnectMode = e__GideskConnectMode.RB
                Case "LA"
                    p_siglaini.GiStudio.ConnectMode = e__GideskConnectMode.LA
                Case "LB"
                    p_siglaini.GiStudio.ConnectMode = e__GideskConnectMode.LB
                Case Else
                    p_siglaini.GiStudio.ConnectMode = e__GideskConnectMode.RA
            End Select

            _getput.SectionName = "giserver"

            _getput.EntryName = "NomeServer"
            _getput.DefaultValue = String.Empty
            p_siglaini.GiServer.ServerName = _getput.GetValue

            _getput.EntryName = "IPServer"
            _getput.DefaultValue = String.Empty
            p_siglaini.GiServer.ServerIP = _getput.GetValue

            _getput.SectionName = "GISTUDIO"

            _getput.EntryName = "DiscoLavoro"
            _getput.DefaultValue = String.Empty
            p_siglaini.GiStudio.AppliWorkingDrive = _getput.GetValue
            ' The placeholder is replaced by the first two characters of TEMP; for example, a TEMP
            ' of C:\Temp gives "C:". If TEMP is unset or shorter than two characters, the call
            ' throws and ends in AbEnd.
            If p_siglaini.GiStudio.AppliWorkingDrive = "${GISTEMPDISK}" Then
                p_siglaini.GiStudio.AppliWorkingDrive = Environment.GetEnvironmentVariable("TEMP").Substring(0, 2)
            End If

            _getput.EntryName = "DirLavoro"
            _getput.DefaultValue = String.Empty
            p_siglaini.GiStudio.AppliWorkingDir = _getput.GetValue

            _getput.EntryName = "PCLViewCmd"
            _getput.DefaultValue = String.Empty
            p_siglaini.GiStudio.PCLViewCmd = _getput.GetValue

            _getput.EntryName = "PCLViewParms"
            _getput.DefaultValue = String.Empty
            p_siglaini.GiStudio.PCLViewParms = _getput.GetValue

            _getput.SectionName = "ACUCORP"

            _getput.EntryName = "Versione"
            _getput.DefaultValue = "7.0.0.0"
            p_siglaini.AcuCorp.Versione = _getput.GetValue

            _getput.EntryName = "ComandoThin"
            _getput.DefaultValue = String.Empty
            p_siglaini.AcuCorp.AcuThinCmd = _getput.GetValue

            _getput.EntryName = "OpzioniThin"
            _getput.DefaultValue = String.Empty
            p_siglaini.AcuCorp.AcuThinParms = _getput.GetValue

            _getput.EntryName = "PortaThin"
            _getput.DefaultValue = "16001"
            ' Convert.ToInt32 throws on non-numeric or empty text, so a bad PortaThin value ends
            ' in AbEnd rather than falling back to 16001.
            p_siglaini.AcuCorp.AcuThinPortNo = Convert.ToInt32(_getput.GetValue)

            _getput.EntryName = "ComandoCVM"
            _getput.DefaultValue = String.Empty
            p_siglaini.AcuCorp.CVMCmd = _getput.GetValue

            _getput.EntryName = "OpzioniCVM"
            _getput.DefaultValue = String.Empty
            p_siglaini.AcuCorp.CVMParms = _getput.GetValue

            _getput.SectionName = "GISlocal"

            _getput.EntryName = "GisRoot"
            _getput.DefaultValue = "noLocalPath"
            p_siglaini.GiSLocal.GisRootPath = _getput.GetValue

            _getput.SectionName = "GISTERMINAL"

            _getput.EntryName = "ServiceType"
            ' Kept as text; the fallback is the enum member's name, not its number.
            _getput.DefaultValue = e__TerminalServices.UnDefined.ToString
            p_siglaini.GisTerminal.ServiceType = _getput.GetValue

            _getput = Nothing

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Adds the GiDesk version and file time from the shared sigla.ini under GideskGisIniDir. If
    ''' that file is absent, those fields keep whatever the record already holds and the function
    ''' still returns True.
    ''' </summary>
    Private Function GetInstallationInfo_SiglaIni_Gis(ByRef p_GlobalData As GlobalData, ByVal p_sigla As String, ByRef p_siglaini As s__Installation_SiglaIni) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetInstallationInfo_SiglaIni_Gis")

            Dim _gissiglainiPath As String = p_GlobalData.Paths.GiDesk_P.GideskGisIniDir + k__dsp + "sigla.ini"
            If Not IO.File.Exists(_gissiglainiPath) Then
                Logging.Writelog("Non trovo il file: " + _gissiglainiPath)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            p_siglaini.Sigla = p_sigla
            Logging.Writelog("GetInfos: " + _gissiglainiPath)

            Dim _getput As New GisIniFile.GetPut
            _getput.FileName = _gissiglainiPath

            _getput.SectionName = "GIDESK"

            _getput.EntryName = "Versione"
            _getput.DefaultValue = "3.2.9107.0"
            p_siglaini.GiDesk.Version = CoreSupportFx.Fx_String2VGist(p_GlobalData, _getput.GetValue)

            _getput.SectionName = "GIDESK"

            _getput.EntryName = "VersionFileTime"
            _getput.DefaultValue = "0"
            ' Kept as text, with "0" as the fallback.
            p_siglaini.GiDesk.VersionFileTime = _getput.GetValue()

            _getput = Nothing

            Logging.Writelog("p_siglaini.GiDesk.Version........: " + CoreSupportFx.Fx_Ver2String(p_GlobalData, p_siglaini.GiDesk.Version))
            Logging.Writelog("p_siglaini.GiDesk.VersionFileTime: " + p_siglaini.GiDesk.VersionFileTime)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Builds SelectedServersNames from the installations: the server name when usable, otherwise
    ''' the IP, with duplicates dropped. It then merges the result into the history.
    ''' </summary>
    Public Function BuildServerNameList(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("BuildServerNameList")

            Dim _List As IDictionaryEnumerator = p_GlobalData.ActiveGIS.Installazioni.GetEnumerator
            p_GlobalData.ActiveGIS.SelectedServersCount = 0
            ' New String(128) {} has 129 slots (indexes 0 to 128), all Nothing.
            ' SelectedServersCount is the next free index, so a 130th distinct server would index
            ' past the end and end in AbEnd.
            p_GlobalData.ActiveGIS.SelectedServersNames = New String(128) {}
            While _List.MoveNext
                Dim xinstall As s__Installation_SiglaIni = CType(_List.Value, s__Installation_SiglaIni)

                If xinstall.Equals(Nothing) Then
                    Logging.Writelog("Bad Gis directory structure || Internal error. (#1#)")
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If

                If xinstall.Sigla Is Nothing Then
                    Logging.Writelog("Bad Gis directory structure || Internal error. (#2#)")
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If

                Logging.Writelog("Sigla: " + xinstall.Sigla)
                ' A name that is blank or starts with "$" falls through to the IP branch. Names
                ' are stored uppercased, so "gis01" and "GIS01" collapse into one entry. For
                ' example, installations named gis01 and GIS01, plus one with no name but an IP,
                ' give two entries and a count of 2.
                If xinstall.GiServer.ServerName.Trim <> String.Empty And Not xinstall.GiServer.ServerName.StartsWith("$") Then
                    Logging.Writelog("Server found (nome): " + xinstall.GiServer.ServerName)
                    If Array.IndexOf(p_GlobalData.ActiveGIS.SelectedServersNames, xinstall.GiServer.ServerName.ToUpper) < 0 Then
                        Logging.Writelog("adding: " + xinstall.GiServer.ServerName.ToUpper)
                        p_GlobalData.ActiveGIS.SelectedServersNames(p_GlobalData.ActiveGIS.SelectedServersCount) = xinstall.GiServer.ServerName.ToUpper
                        p_GlobalData.ActiveGIS.SelectedServersCount += 1
                    Else
                        Logging.Writelog("Name already exist.")
                    End If
                ElseIf xinstall.GiServer.ServerIP <> String.Empty Then
                    Logging.Writelog("Server found (ip): " + xinstall.GiServer.ServerIP)
                    ' IPs are stored and compared exactly as read, without case folding.
                    If Array.IndexOf(p_GlobalData.ActiveGIS.SelectedServersNames, xinstall.GiServer.ServerIP) < 0 Then
                        Logging.Writelog("adding: " + xinstall.GiServer.ServerIP)
                        p_GlobalData.ActiveGIS.SelectedServersNames(p_GlobalData.ActiveGIS.SelectedServersCount) = xinstall.GiServer.ServerIP
                        p_GlobalData.ActiveGIS.SelectedServersCount += 1
                    Else
                        Logging.Writelog("IP already exist.")
                    End If
                Else
                    Logging.Writelog("Invalid name/ip, skip !!")
                End If
            End While


            ' Must run after the loop because it copies SelectedServersNames into the history.
            If Not GetServerNameHistory(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' This runs after the history merge and leaves SelectedServersCount at 0. As a result,
            ' the machine name is not copied into ServerNameHistory, and loops bounded by the
            ' count skip it.
            If p_GlobalData.ActiveGIS.SelectedServersCount = 0 Then
                p_GlobalData.ActiveGIS.SelectedServersNames(0) = Environment.MachineName
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds ServerNameHistory from the [LRU] section of the server list ini, then appends
    ''' selected servers that are not yet present. If that ini's directory is missing, it falls back
    ''' to GetServerNameHistory_Defaults.
    ''' </summary>
    Public Function GetServerNameHistory(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetServerNameHistory")

            Dim _ix As Integer
            For _ix = 0 To p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0)
                p_GlobalData.UIforms.ServerNameHistory(_ix) = String.Empty
            Next

            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath)) Then
                Logging.Writelog("non trovo la dir: " + IO.Path.GetDirectoryName(p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath))
                Logging.Writelog("assume defaults")
                ' The log level is popped before the call because the defaults function pushes and
                ' pops its own level.
                Logging.PopLog()
                Return GetServerNameHistory_Defaults(p_GlobalData)
            End If

            If IO.File.Exists(p_GlobalData.Paths.GiDesk_P.GideskServerIniPath) Then
                Logging.Writelog("delete old server.ini: " + p_GlobalData.Paths.GiDesk_P.GideskServerIniPath)
                IO.File.Delete(p_GlobalData.Paths.GiDesk_P.GideskServerIniPath)
            End If

            Dim _sr As IO.StreamWriter
            If Not IO.File.Exists(p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath) Then
                Logging.Writelog("no ini file, crea: " + p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath)
                ' The new file holds one empty key per history slot. With an upper bound of 9, the
                ' keys run S00= through S09=; indexes from 10 upward get no padding, for example
                ' S10 or S100.
                _sr = New IO.StreamWriter(p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath)
                _sr.WriteLine("[LRU]")
                Dim _j As Integer
                For _j = 0 To p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0)
                    Dim _skey As String = "S" + _j.ToString.PadLeft(2, "0"c) + "="
                    _sr.WriteLine(_skey)
                Next
                _sr.Close()
            End If

            Dim _GetPut As New GisIniFile.GetPut
            _GetPut.FileName = p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath
            _GetPut.SectionName = "LRU"
            Dim _k As Integer = 0
            ' Valid names are compacted to the front: _k trails _j, so a valid S03 after three
            ' invalid keys lands in slot 0. Slot _j has been blank since the initial clear and is
            ' only written when _k reaches it, so every slot from _k onward ends up empty.
            For _j As Integer = 0 To p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0)
                Dim _sName As String = "S" + _j.ToString.PadLeft(2, "0"c)
                _GetPut.EntryName = _sName
                _GetPut.DefaultValue = String.Empty
                Dim _sigla As String = _GetPut.GetValue
                If IsValidServerName(p_GlobalData, _sigla) Then
                    p_GlobalData.UIforms.ServerNameHistory(_k) = _sigla
                    Logging.Writelog("ini.sxname: " + p_GlobalData.UIforms.ServerNameHistory(_k))
                    _k += 1
                Else
                    p_GlobalData.UIforms.ServerNameHistory(_j) = String.Empty
                    Logging.Writelog("skip: " + _sigla)
                End If
            Next
            _GetPut = Nothing

            'inserisce/sovrascrive sigle da INSTALLED.INI
            Dim _wx As Integer
            ' Because of the compaction, the first empty slot equals _k. When every slot holds a
            ' valid name, the function returns False, which also stops GetInstallationInfo.
            _wx = Array.IndexOf(p_GlobalData.UIforms.ServerNameHistory, String.Empty)
            If _wx < 0 Then
                Logging.Writelog("HISTORY FULL !!")
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            For _ksx As Integer = 0 To p_GlobalData.ActiveGIS.SelectedServersCount - 1
                ' IndexOf is case-sensitive, so "srv1" in the history and "SRV1" from the selected
                ' list are both kept.
                If Array.IndexOf(p_GlobalData.UIforms.ServerNameHistory, p_GlobalData.ActiveGIS.SelectedServersNames(_ksx)) < 0 Then
                    p_GlobalData.UIforms.ServerNameHistory(_wx) = p_GlobalData.ActiveGIS.SelectedServersNames(_ksx)
                    Logging.Writelog("add instserv: " + p_GlobalData.UIforms.ServerNameHistory(_wx))
                    _wx += 1
                    ' The loop stops once _wx reaches the upper bound, so this loop never fills
                    ' the last slot. GetServerNameHistory_Defaults uses > and fills up to and
                    ' including that slot.
                    If _wx >= p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0) Then
                        Exit For
                    End If
                End If
            Next

            ' The count equals the index just past the last filled slot. For example, with 3 valid
            ' history names and 2 new servers, _wx goes from 3 to 5 and the count is 5.
            p_GlobalData.UIforms.ServerNameHistoryCount = _wx

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Rejects names of two characters or fewer, the literal placeholder name, localhost and
    ''' 127.0.0.1. Otherwise it accepts only names whose first character falls in A–Z, a–z or 0–9.
    ''' For example, "ab" fails on length, "-srv" fails on its first character and "9srv" passes. A
    ''' Nothing name throws and ends in AbEnd.
    ''' </summary>
    Public Function IsValidServerName(ByVal p_globaldata As GlobalData, ByVal p_name As String) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("IsValidServerName")

            If p_name.Length <= 2 Then
                Logging.PopLog()
                Return False
            End If

            If p_name.ToLower = "nomeipservergis" Then
                Logging.PopLog()
                Return False
            End If

            If p_name.ToLower = "localhost" Then
                Logging.PopLog()
                Return False
            End If

            If p_name = "127.0.0.1" Then
                Logging.PopLog()
                Return False
            End If

            ' These compare one-character strings; under VB's default binary comparison they are
            ' code-point ranges.
            If p_name.Substring(0, 1) >= "A" And p_name.Substring(0, 1) <= "Z" Then
                Logging.PopLog()
                Return True
            End If

            If p_name.Substring(0, 1) >= "a" And p_name.Substring(0, 1) <= "z" Then
                Logging.PopLog()
                Return True
            End If

            If p_name.Substring(0, 1) >= "0" And p_name.Substring(0, 1) <= "9" Then
                Logging.PopLog()
                Return True
            End If

            Logging.PopLog()
            Return False
        Catch Exp As Exception
            Terminate.AbEnd(p_globaldata, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Fills the history only from the selected servers, skipping duplicates in order, up to upper
    ''' bound + 1 entries, and sets the count to the number placed.
    ''' </summary>
    Public Function GetServerNameHistory_Defaults(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetServerNameHistory_Defaults")
            Dim _ix As Integer
            For _ix = 0 To p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0)
                p_GlobalData.UIforms.ServerNameHistory(_ix) = String.Empty
            Next

            Dim _k As Integer
            _k = 0
            For _ksx As Integer = 0 To p_GlobalData.ActiveGIS.SelectedServersCount - 1
                If Array.IndexOf(p_GlobalData.UIforms.ServerNameHistory, p_GlobalData.ActiveGIS.SelectedServersNames(_ksx)) < 0 Then
                    p_GlobalData.UIforms.ServerNameHistory(_k) = p_GlobalData.ActiveGIS.SelectedServersNames(_ksx)
                    Logging.Writelog("add instserv: " + p_GlobalData.UIforms.ServerNameHistory(_k))
                    _k += 1
                    ' Uses >, so the loop can fill through the last slot before stopping.
                    If _k > p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0) Then
                        Exit For
                    End If
                End If
            Next

            p_GlobalData.UIforms.ServerNameHistoryCount = _k

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Adds each installation whose ClientType is AcuCVM to LocalNames, keyed by Sigla, and counts
    ''' them. Other client types are ignored.
    ''' </summary>
    Public Function BuildLocalSigList(ByVal p_GlobalData As GlobalData) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("BuildLocalSigList")

            Dim _List As IDictionaryEnumerator = p_GlobalData.ActiveGIS.Installazioni.GetEnumerator
            ' Only the counter is reset here. LocalNames is cleared only by GetInstallationInfo,
            ' so calling this twice on the same table repeats keys, and SortedList.Add then
            ' throws, ending in AbEnd.
            p_GlobalData.ActiveGIS.LocalCount = 0
            While _List.MoveNext
                Dim xinstall As s__Installation_SiglaIni = CType(_List.Value, s__Installation_SiglaIni)
                Logging.Writelog("controllo sigla: " + xinstall.Sigla)
                Logging.Writelog("tipo client....: " + xinstall.GiDesk.ClientType.ToString)
                If xinstall.GiDesk.ClientType = e__GideskConfig.AcuCVM Then
                    Logging.Writelog("trovata sigla locale: " + xinstall.Sigla)
                    p_GlobalData.ActiveGIS.LocalNames.Add(xinstall.Sigla, xinstall)
                    p_GlobalData.ActiveGIS.LocalCount += 1
                End If
            End While

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch Exp As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(Exp), Exp.Message, Nothing)
        End Try
    End Function

#End Region

End Module
