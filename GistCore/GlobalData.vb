' Holds the installer's shared state as public structure fields and fills them with default and
' derived file-system paths. AssignDefaultGlobalValues runs first: it resets the product, patching
' and COBOL sets, then calls CommonInitializeVars, which resets paths, modes, UI state and the
' active installation before calling CommonConstAssign(True) to build paths from the TEMP
' environment variable. ReAssignGlobalVars runs later to rebuild the COBOL paths from each set's
' VersionFolder and then calls CommonConstAssign(False), which takes its roots from gv_GSYS and
' CoreSupportFx.Fx_ComposeBTdir. Many values are computed from members of Paths, so the state of
' Paths at the moment of each read decides the result. Any exception in these methods ends the
' process.
Imports GisTypeLib

Public Class GlobalData

    ''' <summary>
    ''' These are fields, not properties, so the With blocks below write straight into the stored
    ''' structures rather than into copies.
    ''' </summary>
    <CLSCompliant(False)> Public Product As Structures.s__Product
    <CLSCompliant(False)> Public Patching As Structures.s__Patching
    <CLSCompliant(False)> Public UpdatingCOBOL As Structures.s__GisCOBOL
    <CLSCompliant(False)> Public GistallerCOBOL As Structures.s__GistallerCOBOL
    <CLSCompliant(False)> Public Ini As Structures.s__Ini

    ''' <summary>
    ''' Paths is the source for most other values here: the COBOL sets and GistallerCOBOL read its
    ''' giserver and Gistaller members, so they take whatever Paths holds when they are built.
    ''' </summary>
    <CLSCompliant(False)> Public Paths As Structures.s__Paths
    <CLSCompliant(False)> Public Modes As Structures.s__Modes
    <CLSCompliant(False)> Public UIforms As Structures.s__UIforms
    <CLSCompliant(False)> Public ActiveGIS As Structures.s__ActiveGIS

    ''' <summary>
    ''' Assigning Nothing to a structure field gives its default value, with every member zeroed or
    ''' Nothing; no method in this class changes GistSettings or GistSettingsIsOn afterwards.
    ''' </summary>
    <CLSCompliant(False)> Public GistSettingsIsOn As Boolean = False
    <CLSCompliant(False)> Public GistSettings As Structures.s__GistSettings = Nothing
    <CLSCompliant(False)> Public SetupInfos As Structures.s__SetupInfos

    ''' <summary>
    ''' These start at the largest and the smallest Integer values; no method in this class reads or
    ''' changes them.
    ''' </summary>
    Public xBias As Integer = Integer.MaxValue
    Public yBias As Integer = Integer.MinValue

    Public bTMYenabled As Boolean = False

    ''' <summary>
    ''' Each GlobalData instance creates its own GSYS object. CommonConstAssign reads GISTEMP from
    ''' it only on the False path, which is the call made by ReAssignGlobalVars.
    ''' </summary>
    <CLSCompliant(False)> Public gv_GSYS As New GSysFile.GSYS

    '******************************************************
    Public Sub AssignDefaultGlobalValues()
        'Assegno i valori standard a tutto il contenuto della struttura
        Try
            ' The numbers passed to SortedList and Hashtable are starting capacities, not limits,
            ' so the collections can grow past 256 entries.
            With Product
                .GistallerProduct = Enums.e__GistallerProduct.Undef
                .ProductPacks = New SortedList(256)
                .InstallerPacks = New Hashtable(256)
                .ProductPfxKey = String.Empty
                .SubProdottoInstaller = String.Empty
                .ElencoProdotti = New Hashtable(256)

                .ProductPfxKey = String.Empty
                .SubProdottoInstaller = String.Empty
                .ElencoProdotti = New Hashtable(256)
                .SelectedName = String.Empty

            End With

            ' All patching flags start False and both patch tables start empty with a capacity of
            ' 64, so any earlier patch state is discarded.
            With Patching
                .ManuallyUpdateALL = False
                .ManuallyUpdatePREREQ = False
                .GiDeskPatchesStored = New Hashtable(64)
                .GiDeskPatchLine = String.Empty
                .GistallerNeedsToRestart = False
                .HasStoredGidesk = False
                .HasUpdatedGiserver = False
                .IsGiDeskPatchToStoreRequired = False
                .IsServerPatchRequired = False
                .PackContainsGiDeskPatches = False
                .PackContainsServerPatches = False
                .ServerPatchesApplied = New Hashtable(64)
                .ServerPatchLine = String.Empty
            End With

            With ActiveGIS.COBOL
                .AcuConnectDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acucon" & Konstants.k__dsp & "900"
                .AcuRunDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acurun" & Konstants.k__dsp & "900"
                ' Inside the With block, later lines read members set just above them, so
                ' AcuConnectDir and AcuRunDir must stay ahead of AcuRunBinDir, the exe paths, the
                ' log paths and the alias paths.
                .AcuRunBinDir = .AcuRunDir & Konstants.k__dsp & "bin"
                .AcuThinDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acuthin" & Konstants.k__dsp & "900"
                .acuconnectexepath = .AcuConnectDir & Konstants.k__dsp & "bin" & Konstants.k__dsp & "acurcl.exe"
                .AcuConnectConfigPath = .AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acurcl.ini"
                .AcuConnectLogDir = .AcuConnectDir & Konstants.k__dsp & "log"
                .AcuConnectLogPath = .AcuConnectDir & Konstants.k__dsp & "log" & Konstants.k__dsp & "acurcl.log"
                .AcuRunExePath = .AcuRunBinDir & Konstants.k__dsp & "wrun32.exe"
                .AliasPath = .AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias.ini"
                .AliasBasePath = .AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias_gist.ini"
                ' The literal "900" used in the folder names above matches VersionFolder.
                ' ReAssignGlobalVars builds from VersionFolder instead of the literal, so a
                ' different VersionFolder set before that call moves every path in this set.
                .Version = Enums.e__COBOL.COBOL_9032
                .VersionFolder = "900"
            End With

            ' Same layout and starting values as ActiveGIS.COBOL, but kept as a separate
            ' structure, so a different VersionFolder on either one changes only that set when
            ' ReAssignGlobalVars runs.
            With UpdatingCOBOL
                .AcuConnectDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acucon" & Konstants.k__dsp & "900"
                .AcuRunDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acurun" & Konstants.k__dsp & "900"
                .AcuRunBinDir = UpdatingCOBOL.AcuRunDir & Konstants.k__dsp & "bin"
                .AcuThinDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acuthin" & Konstants.k__dsp & "900"
                .acuconnectexepath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "bin" & Konstants.k__dsp & "acurcl.exe"
                .AcuConnectConfigPath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acurcl.ini"
                .AcuConnectLogDir = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "log"
                .AcuConnectLogPath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "log" & Konstants.k__dsp & "acurcl.log"
                .AcuRunExePath = UpdatingCOBOL.AcuRunBinDir & Konstants.k__dsp & "wrun32.exe"
                .AliasPath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias.ini"
                .AliasBasePath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias_gist.ini"
                .Version = Enums.e__COBOL.COBOL_9032
                .VersionFolder = "900"
            End With

            ' AutoGistudioDir, WinOSini and giserverIniDir are filled by CommonConstAssign, which
            ' has not yet run in this call, so these three paths use the values Paths held
            ' beforehand. ReAssignGlobalVars recomputes them.
            With GistallerCOBOL
                .AliasTempPath = Paths.Gistaller_P.AutoGistudioDir & Konstants.k__dsp & "BT" & Konstants.k__dsp & "AcuCorp" & Konstants.k__dsp & "WinOS" & Konstants.k__dsp & "acuconnect" & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias_gist.ini"
                .PackAcuRTempPath = Paths.Gistaller_P.WinOSini & Konstants.k__dsp & "ACURT.ini"
                .AcuRTgiserverPath = Paths.giserver_P.giserverIniDir & Konstants.k__dsp & "ACURT.ini"
                .Version = Enums.e__COBOL.COBOL_9032
                .VersionFolder = "900"
            End With

            ' Must come after the structures above: it resets Paths, Modes, UIforms and ActiveGIS
            ' and then builds the TEMP-based paths through CommonConstAssign(True).
            CommonInitializeVars()

        Catch ex As Exception
            ' Any exception shows a system-modal critical message and ends the process with exit
            ' code 1, so no caller continues with half-set values. The exception details are
            ' neither shown nor logged.
            MsgBox("Errore in AssignGlobalVars", Microsoft.VisualBasic.MsgBoxStyle.Critical + Microsoft.VisualBasic.MsgBoxStyle.SystemModal, "Gistaller")
            Environment.Exit(1)
        End Try

    End Sub

    '******************************************************
    Private Sub CommonInitializeVars()
        'opererebbe sui blocchi di variabili iniziabili (senza aggregazione dei possibili valori letti dal sistema)
        Try
            ' HomeDir is relative to the current directory; the other values are fixed marker
            ' strings that later code is expected to replace.
            With Paths
                .HomeDir = ".\"
                .FullpackDir = "NoFullpackDirDefined"
                .Gistaller_P.GiSrunningDir = "NoStartingDir"

                .gisrootLocalpath = "rootlocalpath"
                ' Writes the marker value of gisrootLocalpath to the log so the reset can be seen
                ' there.
                Logging.Writelog("[>>>MOD<<<].gisrootLocalpath: " & .gisrootLocalpath)

                .NewRootPath = String.Empty

            End With

            ' The debug level starts at 0, and the local-installer overrides start False until
            ' later code sets them.
            With Modes
                .GistDebugLevel = 0
                .UIWizardMode = Enums.e__UIWizardMode.NoWizardry
                .StartingMode = Enums.e__StartingMode.Undefined
                .UseLocalInstaller = False 'SR171114
                .MUIForceLocalInstaller = False 'SP22235
                .GistallerType = Enums.e__GistallerType.Undef
            End With

            ' Input validation starts enabled, while exiting and installing both start disallowed.
            ' The server name source defaults to InfoDbp, with a marker name until a real one is
            ' read.
            With UIforms
                .IsInfoDbpRead = False
                .IsNewInstallationSelected = False
                .GistPhase = Enums.e__GisPhaser.Initializing
                .InputState = Enums.e__InputState.Undef
                .IsListViewPro_ValidateEnabled = True
                .cbxServerProgramUpdateOn = False
                .GistallerCanExit = False
                .GistallerCanInstall = False
                .DependecyReport = String.Empty
                .TipoSelectNomeIPserver = Enums.e__TipoSelectNomeIPserver.FromInfoDbp
                .NomeIpServer = "NomeIPDelServer"
                ' New String(32) {} creates 33 slots, indexes 0 to 32. A count of 0 marks every
                ' slot as unused, and all slots start as Nothing.
                .ServerNameHistory = New String(32) {}
                .ServerNameHistoryCount = 0
                .SelectedGroups = New Hashtable(32)
            End With

            ' The layout and terminal-service type are reset to their undefined or none values,
            ' and every server and local collection is replaced with a new empty one.
            With ActiveGIS
                .GisLayout = Enums.e__GisLayout.Undef
                .TerminalServiceType = Enums.e__TerminalServices.NoService
                .SelectedServersCount = 0
                ' This creates 129 slots, indexes 0 to 128, tracked by SelectedServersCount, which
                ' starts at 0.
                .SelectedServersNames = New String(128) {}
                .LocalCount = 0
                .LocalNames = New SortedList(64)
                ' Only Nome is cleared, so the other members of these two structures keep whatever
                ' values they held before.
                .InfoSiglaToInstall.Nome = Nothing
                .InfoSiglaToInstallGisUpdates.Nome = Nothing
                .SigleDelServer = New SortedList(64)
                ' These two collections are created with default capacity, unlike the sized
                ' collections around them.
                .InstallazioniRiordinate = New SortedList()
                .Installazioni = New Hashtable()
            End With

            ' Passing True makes CommonConstAssign take the local roots from the TEMP variable and
            ' set the giserver, GiDesk and test roots to Nothing.
            CommonConstAssign(True)         ' Assegnamento delle costanti DA SISTEMA *********************

        Catch ex As Exception
            ' Same fatal handling as in AssignDefaultGlobalValues, with a message that names this
            ' method.
            MsgBox("Errore in CommonInitializeVars()", Microsoft.VisualBasic.MsgBoxStyle.Critical + Microsoft.VisualBasic.MsgBoxStyle.SystemModal, "Gistaller")
            Environment.Exit(1)
        End Try

    End Sub

    '******************************************************
    Public Sub ReAssignGlobalVars()
        'Riposiziona tutte le costanti secondo i valori specificati in InfoDbp
        Try
            With ActiveGIS.COBOL
                .AcuConnectDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acucon" & Konstants.k__dsp & .VersionFolder
                .AcuRunDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acurun" & Konstants.k__dsp & .VersionFolder
                ' As in the default block, AcuRunDir and AcuConnectDir must be set before the
                ' members that are built from them.
                .AcuRunBinDir = .AcuRunDir & Konstants.k__dsp & "bin"
                .AcuThinDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acuthin" & Konstants.k__dsp & .VersionFolder
                .acuconnectexepath = .AcuConnectDir & Konstants.k__dsp & "bin" & Konstants.k__dsp & "acurcl.exe"
                .AcuConnectConfigPath = .AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acurcl.ini"
                .AcuConnectLogDir = .AcuConnectDir & Konstants.k__dsp & "log"
                .AcuConnectLogPath = .AcuConnectDir & Konstants.k__dsp & "log" & Konstants.k__dsp & "acurcl.log"
                .AcuRunExePath = .AcuRunBinDir & Konstants.k__dsp & "wrun32.exe"
                .AliasPath = .AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias.ini"
                .AliasBasePath = .AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias_gist.ini"
            End With

            ' This rebuilds UpdatingCOBOL from its own VersionFolder, which may differ from the
            ' one used by ActiveGIS.COBOL.
            With UpdatingCOBOL
                .AcuConnectDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acucon" & Konstants.k__dsp & .VersionFolder
                .AcuRunDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acurun" & Konstants.k__dsp & .VersionFolder
                .AcuRunBinDir = UpdatingCOBOL.AcuRunDir & Konstants.k__dsp & "bin"
                .AcuThinDir = Paths.giserver_P.giserver & Konstants.k__dsp & "acuthin" & Konstants.k__dsp & .VersionFolder
                .acuconnectexepath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "bin" & Konstants.k__dsp & "acurcl.exe"
                .AcuConnectConfigPath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acurcl.ini"
                .AcuConnectLogDir = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "log"
                .AcuConnectLogPath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "log" & Konstants.k__dsp & "acurcl.log"
                .AcuRunExePath = UpdatingCOBOL.AcuRunBinDir & Konstants.k__dsp & "wrun32.exe"
                .AliasPath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias.ini"
                .AliasBasePath = UpdatingCOBOL.AcuConnectDir & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias_gist.ini"
            End With

            With GistallerCOBOL
                .AliasTempPath = Paths.Gistaller_P.AutoGistudioDir & Konstants.k__dsp & "BT" & Konstants.k__dsp & "AcuCorp" & Konstants.k__dsp & "WinOS" & Konstants.k__dsp & "acuconnect" & Konstants.k__dsp & "config" & Konstants.k__dsp & "acualias_gist.ini"
                .PackAcuRTempPath = Paths.Gistaller_P.WinOSini & Konstants.k__dsp & "ACURT.ini"
                .AcuRTgiserverPath = Paths.giserver_P.giserverIniDir & Konstants.k__dsp & "ACURT.ini"
            End With

            ' False switches the roots to GISTEMP from gv_GSYS and to the directory returned by
            ' Fx_ComposeBTdir.
            CommonConstAssign(False)

        Catch ex As Exception
            ' Same fatal handling, with a message that names this method.
            MsgBox("Errore in ReAssignGlobalVars", Microsoft.VisualBasic.MsgBoxStyle.Critical + Microsoft.VisualBasic.MsgBoxStyle.SystemModal, "Gistaller")
            Environment.Exit(1)
        End Try

    End Sub

    '**************************************************************************************************************************
    Private Sub CommonConstAssign(ByVal p_usesystemdefaults As Boolean)
        ' Works in two stages. The If picks the root directories, and the shared code after it
        ' derives every other path from those roots. The derived lines must stay after the If, and
        ' each line must follow the lines whose values it reads.
        Try
            With Paths
                'LOCAL STATION
                Dim TEMPpath As String
                If p_usesystemdefaults Then
                    ' If TEMP is not set, GetEnvironmentVariable returns Nothing, which
                    ' concatenates as an empty string, so the paths below start with
                    ' Konstants.k__dsp.
                    TEMPpath = System.Environment.GetEnvironmentVariable("TEMP")
                    .Gistaller_P.GistallerDir = TEMPpath & Konstants.k__dsp & "Gistaller"
                    ' The Tmp, Locks, Logs and Boot directories end with Konstants.k__dsp, so file
                    ' names further down are appended to them directly. GistallerDir,
                    ' GistallerDbgDir and ClientGisUpdatesDir have no trailing separator.
                    .Gistaller_P.GistallerTmpDir = TEMPpath & Konstants.k__dsp & "Gistaller.tmp" & Konstants.k__dsp
                    .Gistaller_P.GistallerLockDir = TEMPpath & Konstants.k__dsp & "Gistaller.locks" & Konstants.k__dsp
                    .Gistaller_P.GistallerLogDir = TEMPpath & Konstants.k__dsp & "Gistaller.logs" & Konstants.k__dsp
                    .Gistaller_P.GistallerBootDir = TEMPpath & Konstants.k__dsp & "Gistaller.boot" & Konstants.k__dsp
                    .Gistaller_P.GistallerDbgDir = TEMPpath & Konstants.k__dsp & "Gistaller.hdebug"
                    .ClientGisUpdatesDir = TEMPpath & Konstants.k__dsp & "GisUpdates" 'SP20657

                    ' The folder and file here are joined with a literal backslash inside the
                    ' string, not with Konstants.k__dsp.
                    .GaIsInProgress = TEMPpath & Konstants.k__dsp & "GisUpdates\GISLIVE.IsInProgress" 'SR180827
                    .GaBadTerminate = TEMPpath & Konstants.k__dsp & "GisUpdates\GISLIVE.BadTerminate" 'SR180827
                    'LOCAL GISINSTALL
                    .TestGisDir = Nothing 'riempito solo da noMFE
                    'SERVER STATION
                    .giserver_P.giserver = Nothing 'riempito solo da noMFE
                    'SERVER GIDESK
                    .GiDesk_P.GiDeskDir = Nothing 'riempito solo da noMFE
                    'LOCAL STATION
                    .Gistaller_P.GistallerBILATmpDir = TEMPpath & Konstants.k__dsp & "GistallerBILA.tmp"
                Else
                    ' GetGistallerSysData is called again for each of these lines. In this branch
                    ' GistallerBILATmpDir is not set, so it keeps its earlier value. The test,
                    ' giserver and GiDesk roots set below are appended directly to the result of
                    ' Fx_ComposeBTdir(Me), with no Konstants.k__dsp between them.
                    .Gistaller_P.GistallerDir = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "Gistaller"
                    .Gistaller_P.GistallerTmpDir = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "Gistaller.tmp" & Konstants.k__dsp
                    .Gistaller_P.GistallerLockDir = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "Gistaller.locks" & Konstants.k__dsp
                    .Gistaller_P.GistallerLogDir = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "Gistaller.logs" & Konstants.k__dsp
                    .Gistaller_P.GistallerBootDir = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "Gistaller.boot" & Konstants.k__dsp
                    .Gistaller_P.GistallerDbgDir = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "Gistaller.hdebug"
                    .ClientGisUpdatesDir = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "GisUpdates" 'SP20657

                    .GaIsInProgress = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "GisUpdates\GISLIVE.IsInProgress" 'SR180827
                    .GaBadTerminate = gv_GSYS.GetGistallerSysData.GISTEMP & Konstants.k__dsp & "GisUpdates\GISLIVE.BadTerminate" 'SR180827
                    'LOCAL GISINSTALL
                    .TestGisDir = CoreSupportFx.Fx_ComposeBTdir(Me) & "$testgisdir.tmp"
                    'SERVER STATION
                    .giserver_P.giserver = CoreSupportFx.Fx_ComposeBTdir(Me) & "giserver"
                    'SERVER GIDESK
                    .GiDesk_P.GiDeskDir = CoreSupportFx.Fx_ComposeBTdir(Me) & "GiDesk"
                End If

                ' Everything from here on is derived from GistallerDir and the roots chosen above,
                ' so it gives the same layout under either root.
                .Gistaller_P.AutoSetupDir = .Gistaller_P.GistallerDir & Konstants.k__dsp & "autosetup"
                .Gistaller_P.AutoGistudioDir = .Gistaller_P.AutoSetupDir & Konstants.k__dsp & "Gistudio"
                .Gistaller_P.AutoGistudioWinOS = .Gistaller_P.AutoSetupDir & Konstants.k__dsp & "Gistaller" & Konstants.k__dsp & "WinOS"
                .Gistaller_P.AutoGistudioUnxOS = .Gistaller_P.AutoSetupDir & Konstants.k__dsp & "Gistaller" & Konstants.k__dsp & "UnxOS"

                ' Each of the WinOS and UnxOS trees gets the same three folders: ini, bin and
                ' code.
                .Gistaller_P.WinOSini = .Gistaller_P.AutoGistudioWinOS & Konstants.k__dsp & "ini"
                .Gistaller_P.WinOSbin = .Gistaller_P.AutoGistudioWinOS & Konstants.k__dsp & "bin"
                .Gistaller_P.WinOScode = .Gistaller_P.AutoGistudioWinOS & Konstants.k__dsp & "code"

                .Gistaller_P.UnxOSini = .Gistaller_P.AutoGistudioUnxOS & Konstants.k__dsp & "ini"
                .Gistaller_P.UnxOSbin = .Gistaller_P.AutoGistudioUnxOS & Konstants.k__dsp & "bin"
                .Gistaller_P.UnxOScode = .Gistaller_P.AutoGistudioUnxOS & Konstants.k__dsp & "code"

                ' The patcher sources are copies of the bin and code folder strings just built,
                ' not separate folders.
                .Gistaller_P.UnxOS_BINpatcherSou = .Gistaller_P.UnxOSbin
                .Gistaller_P.WinOS_BINpatcherSou = .Gistaller_P.WinOSbin
                .Gistaller_P.UnxOS_CBLpatcherSou = .Gistaller_P.UnxOScode
                .Gistaller_P.WinOS_CBLpatcherSou = .Gistaller_P.WinOScode


                .Gistaller_P.GistAppDir = .Gistaller_P.AutoGistudioDir & Konstants.k__dsp & "AP"
                .Gistaller_P.GistBaseDir = .Gistaller_P.AutoGistudioDir & Konstants.k__dsp & "BT"
                ' This builds the same string as AutoGistudioDir, since both are AutoSetupDir &
                ' Konstants.k__dsp & "Gistudio".
                .Gistaller_P.GistGistudioDir = .Gistaller_P.AutoSetupDir & Konstants.k__dsp & "Gistudio"

                .Gistaller_P.GistEleProdIniPath = .Gistaller_P.GistGistudioDir & Konstants.k__dsp & "ElencoProdotti.ini"
                .Gistaller_P.GistBaseProLstPath = .Gistaller_P.GistBaseDir & Konstants.k__dsp & "Prodotti.lst"
                .Gistaller_P.GistAppliProLstPath = .Gistaller_P.GistAppDir & Konstants.k__dsp & "Prodotti.lst"

                .Gistaller_P.GistRemoveACcmd = .Gistaller_P.WinOSbin & Konstants.k__dsp & "RemoveAC.cmd"

                .Gistaller_P.GistIniPath = .Gistaller_P.AutoGistudioWinOS & Konstants.k__dsp & "gist.ini" ' usato per plafile

                .Gistaller_P.GistallerPrePathDef = .Gistaller_P.WinOSini & Konstants.k__dsp & "pre" & Konstants.k__dsp & "Gistaller.ini"

                ' Lock file names are appended straight to GistallerLockDir, which depends on the
                ' trailing Konstants.k__dsp added in the root branch.
                .Gistaller_P.gistlocker = .Gistaller_P.GistallerLockDir & "Gistaller.lock"
                .Gistaller_P.rarlocker = .Gistaller_P.GistallerLockDir & "gistaller_extract.lock"

                .Gistaller_P.GISTALLERSYSlogpath = .Gistaller_P.GistallerLogDir & "GISTALLERSYS.log"
                ' Client logs go in a "logclient" subfolder of the log directory, and server logs
                ' in the "logserver" folder set further down.
                .Gistaller_P.SetupLogPath = .Gistaller_P.GistallerLogDir & "logclient" & Konstants.k__dsp & "Setup.log"
                .Gistaller_P.gistdebuglogpath = .Gistaller_P.GistallerLogDir & "logclient" & Konstants.k__dsp & "GistDebug.log"

                .Gistaller_P.gistbootinipath = .Gistaller_P.GistallerBootDir & "gisboot.ini"
                ' The "rtnparms" folder is joined with a literal backslash, and the string is
                ' appended straight to GistallerTmpDir.
                .Gistaller_P.gistatus_rtnpath = .Gistaller_P.GistallerTmpDir & "rtnparms\gistatus.rtn"
                .Gistaller_P.GISTx_rtnpath = .Gistaller_P.GistallerTmpDir & "rtnparms\GISTx.rtn"

                .Gistaller_P.upd_rtnpath = .Gistaller_P.GistallerTmpDir & "rtnparms\gisupdate.rtn"
                ' These two are relative folder paths with no root; later code must join them to a
                ' base directory.
                .Gistaller_P.GistGideskupdRelDir = "Gistudio.auto" & Konstants.k__dsp & "GiDesk.upd"
                .Gistaller_P.StoGideskupdRelDir = "GiStorico" & Konstants.k__dsp & "GiDesk.upd"


                ' All of these depend on giserver. After the True branch it is Nothing, so each of
                ' them becomes Konstants.k__dsp followed by the folder name.
                .giserver_P.giserverPreDir = .giserver_P.giserver & Konstants.k__dsp & "pre"
                .giserver_P.giserverUserDir = .giserver_P.giserver & Konstants.k__dsp & "user"
                .giserver_P.giserverIniDir = .giserver_P.giserver & Konstants.k__dsp & "ini"
                .giserver_P.giserverIniLocDir = .giserver_P.giserver & Konstants.k__dsp & "ini" & Konstants.k__dsp & "loc"
                .giserver_P.giserverBinDir = .giserver_P.giserver & Konstants.k__dsp & "bin"
                .giserver_P.giserverTmpDir = .giserver_P.giserver & Konstants.k__dsp & "tmp"
                .giserver_P.giservercodeDir = .giserver_P.giserver & Konstants.k__dsp & "code"
                .giserver_P.giserverVerDir = .giserver_P.giserver & Konstants.k__dsp & "ver"
                .giserver_P.giserverDbpDir = .giserver_P.giserver & Konstants.k__dsp & "dbp"
                .giserver_P.giserverDbpSigDir = .giserver_P.giserver & Konstants.k__dsp & "dbp" & Konstants.k__dsp & "sigle"

                .giserver_P.giserverEleProdIniPath = .giserver_P.giserverIniDir & Konstants.k__dsp & "ElencoProdotti.ini"

                ' This belongs to Gistaller_P but points into the giserver ini folder, so it moves
                ' whenever the giserver root changes.
                .Gistaller_P.GistAcuthinIniPath = .giserver_P.giserverIniDir & Konstants.k__dsp & "ACURT.Gistaller.ini"
                .Gistaller_P.GistallerUserPath = .giserver_P.giserverUserDir & Konstants.k__dsp & "Gistaller.ini"

                ' The infoserver folder under the local temp directory holds the temporary copies
                ' of the server files listed below.
                .GisTmpInfoserverDir = .Gistaller_P.GistallerTmpDir & "infoserver"
                .GisTmpLogserverDir = .Gistaller_P.GistallerLogDir & "logserver"
                .GisTmpPregisIniPath = .Gistaller_P.GistallerBootDir & "PreGis.ini" 'modificato path per evitarlo as tmp

                .DeleteLockFilePath = .Gistaller_P.GistallerTmpDir & "DoNotDelete"

                .GistSettingsIniPath = .Gistaller_P.GistallerBootDir & "GistSettings.ini"

                .GisiniTmpPath = .GisTmpInfoserverDir & Konstants.k__dsp & "GIS.ini"
                .GisAcuiniTmpPath = .GisTmpInfoserverDir & Konstants.k__dsp & "GIS_acu.ini"
                .GISftpiniTmpPath = .GisTmpInfoserverDir & Konstants.k__dsp & "GIS_ftp.ini"
                .gisrootiniTmpPath = .GisTmpInfoserverDir & Konstants.k__dsp & "gisroot.ini"

                .gisTmenuappiniServerpath = .Gistaller_P.WinOSini & Konstants.k__dsp & "gismenu_app_server.ini"
                ' gisTmenubaseiniServerpath and gisTmenubaseiniLocalpath point to the same
                ' gismenu_base.ini file.
                .gisTmenubaseiniServerpath = .Gistaller_P.WinOSini & Konstants.k__dsp & "gismenu_base.ini"
                .gisTmenuadmininipath = .Gistaller_P.WinOSini & Konstants.k__dsp & "gismenu_admin.ini"
                .gisTmenuappiniLocalpath = .Gistaller_P.WinOSini & Konstants.k__dsp & "gismenu_app_locale.ini"
                .gisTmenubaseiniLocalpath = .Gistaller_P.WinOSini & Konstants.k__dsp & "gismenu_base.ini"

                .PackAcuthinIniPath = .Gistaller_P.WinOSini & Konstants.k__dsp & "ACURT.Gistaller.ini"

                ' The GIS ini names appear in four places: these pack defaults under WinOSini\pre,
                ' the temporary infoserver copies above, the giserver pre folder and the giserver
                ' ini folder below.
                .GisiniPrePathDef = .Gistaller_P.WinOSini & Konstants.k__dsp & "pre" & Konstants.k__dsp & "GIS.ini"
                .GisAcuiniPrePathDef = .Gistaller_P.WinOSini & Konstants.k__dsp & "pre" & Konstants.k__dsp & "GIS_acu.ini"
                .GISftpiniPrePathDef = .Gistaller_P.WinOSini & Konstants.k__dsp & "pre" & Konstants.k__dsp & "GIS_ftp.ini"
                .gisrootiniPrePathDef = .Gistaller_P.WinOSini & Konstants.k__dsp & "pre" & Konstants.k__dsp & "gisroot.ini"

                .GisTmpIniDir = .Gistaller_P.GistallerTmpDir & Konstants.k__dsp & "ini"

                .ServerSigListTempPath = .GisTmpInfoserverDir & Konstants.k__dsp & "listasigle.lst"
                .ServerProListTempPath = .GisTmpInfoserverDir & Konstants.k__dsp & "Prodotti.lst"
                .infogiserverTempPath = .GisTmpInfoserverDir & Konstants.k__dsp & "infogiserver.ini"
                .infogistudioTempPath = .GisTmpInfoserverDir & Konstants.k__dsp & "infogistudio.ini"

                .GisiniPrePath = .giserver_P.giserverPreDir & Konstants.k__dsp & "GIS.ini"
                .GisAcuiniPrePath = .giserver_P.giserverPreDir & Konstants.k__dsp & "GIS_acu.ini"
                .GISftpiniPrePath = .giserver_P.giserverPreDir & Konstants.k__dsp & "GIS_ftp.ini"
                .GisrootiniPrePath = .giserver_P.giserverPreDir & Konstants.k__dsp & "gisroot.ini"

                .GisiniPath = .giserver_P.giserverIniDir & Konstants.k__dsp & "GIS.ini"
                .GisAcuiniPath = .giserver_P.giserverIniDir & Konstants.k__dsp & "GIS_acu.ini"
                .GISftpiniPath = .giserver_P.giserverIniDir & Konstants.k__dsp & "GIS_ftp.ini"
                .GisrootiniPath = .giserver_P.giserverIniDir & Konstants.k__dsp & "gisroot.ini"

                ' The FileZilla Server exe, config and the .GiSave copy of the config all sit in
                ' one folder under the giserver root.
                .FZserverexe = .giserver_P.giserver & Konstants.k__dsp & "FileZillaServer" & Konstants.k__dsp & "FileZilla Server.exe"
                .FZserverxml = .giserver_P.giserver & Konstants.k__dsp & "FileZillaServer" & Konstants.k__dsp & "FileZilla Server.xml"
                .FZserverxmlSave = .giserver_P.giserver & Konstants.k__dsp & "FileZillaServer" & Konstants.k__dsp & "FileZilla Server.xml.GiSave"

                .ListaSigleServerGisPath = .giserver_P.giserverIniDir & Konstants.k__dsp & "listasigle.ini"
                .GISftpiniLocPath = .giserver_P.giserverIniLocDir & Konstants.k__dsp & "GIS_ftp.ini"
                .ListaSigleLocalPath = .giserver_P.giserverIniLocDir & Konstants.k__dsp & "listasigle.ini"

                'GIDESK VAR
                .GiDesk_P.GdkUiniPath = .Gistaller_P.GistBaseDir & Konstants.k__dsp & "GiDeskUpd.ini"
                ' ${sfx} and ${sigla} stay in these strings as literal tokens; nothing in this
                ' class replaces them.
                .GiDesk_P.GiDeskSfxDir = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "${sfx}" 'SR160916 spostamento in CommonConstAssign
                .GiDesk_P.GiDesksiglaDir = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "Gis"
                .GiDesk_P.GiDeskiniDir = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "${sigla}" & Konstants.k__dsp & "ini" '20131009-SR160916
                .GiDesk_P.gideskINSname = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "${sigla}" & Konstants.k__dsp & "sigla.ins" '20131009-SR160916

                ' The menu, start and LiveResolve executables, plus the GiDeskStart backup, all
                ' sit under Gis\System in the GiDesk root.
                .GiDesk_P.GideskGisSysDir = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "Gis" & Konstants.k__dsp & "System"
                .GiDesk_P.GideskMenuExe = .GiDesk_P.GideskGisSysDir & Konstants.k__dsp & "GiDeskMenu" & Konstants.k__dsp & "GiDeskMenu.exe"
                .GiDesk_P.GideskStartExe = .GiDesk_P.GideskGisSysDir & Konstants.k__dsp & "GiDeskStart" & Konstants.k__dsp & "GiDeskStart.exe"
                .GiDesk_P.GideskStartBak = .GiDesk_P.GideskGisSysDir & Konstants.k__dsp & "GiDeskStart" & Konstants.k__dsp & "GiDeskStart.exe.bak" '20111014-SP20152

                '20120412 - SP20657, SP21269
                .GiDesk_P.LiveResolveExe = .GiDesk_P.GideskGisSysDir & Konstants.k__dsp & "LiveResolve" & Konstants.k__dsp & "LiveResolve.exe"
                ' The GiDesk ini, log, icon and version folders below are fixed paths under the
                ' Gis folder, unlike GiDeskiniDir above, which carries the ${sigla} token.
                .GiDesk_P.GideskGisIniDir = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "Gis" & Konstants.k__dsp & "ini"
                .GiDesk_P.GideskGisLogDir = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "Gis" & Konstants.k__dsp & "log"
                .GiDesk_P.GideskMenuIco = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "Gis" & Konstants.k__dsp & "ico" & Konstants.k__dsp & "Rdesk.ico"
                .GiDesk_P.LiveResolveIco = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "Gis" & Konstants.k__dsp & "ico" & Konstants.k__dsp & "LiveResolve32x32.ico"

                .GiDesk_P.gismenuappinipath = .GiDesk_P.GideskGisIniDir & Konstants.k__dsp & "gismenu_app.ini"
                .GiDesk_P.gismenubaseinipath = .GiDesk_P.GideskGisIniDir & Konstants.k__dsp & "gismenu_base.ini"
                .GiDesk_P.gismenuadmininipath = .GiDesk_P.GideskGisIniDir & Konstants.k__dsp & "gismenu_admin.ini"

                .GiDesk_P.GideskServerIniPath = .GiDesk_P.GideskGisIniDir & Konstants.k__dsp & "server.ini"
                .GiDesk_P.GideskServerListIniPath = .GiDesk_P.GideskGisIniDir & Konstants.k__dsp & "serverlist.ini"

                '20111014-SP20152 - CR20096 In fase di creazione della shortcut viene modificata la riga di comando non più livello siga ma livello BT.
                .GiDesk_P.GdkMenuRunCmdLine = .GiDesk_P.GideskGisSysDir & Konstants.k__dsp & "GiDeskMenu" & Konstants.k__dsp & "GiDeskMenu.exe /modo:auto"

                .GiDesk_P.GiDeskVerDir = .GiDesk_P.GiDeskDir & Konstants.k__dsp & "Gis" & Konstants.k__dsp & "ver"
            End With

        Catch ex As Exception
            ' Same fatal handling: a system-modal message, then exit code 1.
            MsgBox("Errore in CommonConstAssign()", Microsoft.VisualBasic.MsgBoxStyle.Critical + Microsoft.VisualBasic.MsgBoxStyle.SystemModal, "Gistaller")
            Environment.Exit(1)
        End Try

    End Sub

End Class
