''' <summary>
''' Declares the value-type records the installer passes around: OS details, path sets for each
''' component, parsed system and ini settings, product packs and archives, patching flags and UI
''' state. Larger records are built by nesting. s__Paths embeds the three component path sets,
''' s__Ini and s__Installation_SiglaIni gather one sub-structure per ini source or section,
''' s__Product holds the active pack and product info, and s__ActiveGIS and s__GistSettings each
''' carry their own s__GisCOBOL. Because these are Structures, assigning one copies its value
''' fields, while SortedList, Hashtable and array fields stay shared references. Every reference
''' field starts as Nothing until code creates it.
''' </summary>
Public Module Structures

#Region " s__OsInfoses "
    ''' <summary>
    ''' Embedded by value in s__SetupInfos.OSinfo; the enum fields are typed here, while
    ''' s__gistallersys carries GISOSPRODUCT, GISOSSP and GISOSPA as strings, so moving OS data
    ''' between the two needs explicit conversion.
    ''' </summary>
    Public Structure s__OsInfoses
        Public ProcessorArchitecture As Enums.e__OSpa
        Public Product As Enums.e__OSproduct
        Public ServicePack As Enums.e__OSsp
        Public szOSlabel As String
    End Structure
#End Region

#Region " s__GiDeskPaths "
    ''' <summary>
    ''' Every member is a String and starts as Nothing, not as an empty string, so code that reads a
    ''' path before it is assigned has to cope with Nothing.
    ''' </summary>
    Public Structure s__GiDeskPaths
        Public GideskStartBak As String
        Public GdkUiniPath As String
        Public GiDeskDir As String
        Public GiDeskSfxDir As String
        Public GiDesksiglaDir As String
        Public GiDeskiniDir As String
        Public gideskINSname As String
        Public GideskMenuExe As String
        Public GideskStartExe As String
        Public GideskGisIniDir As String
        Public GideskGisLogDir As String
        Public GideskGisSysDir As String
        Public GideskMenuIco As String
        Public gismenuappinipath As String
        Public gismenubaseinipath As String
        Public gismenuadmininipath As String
        Public GideskServerIniPath As String
        Public GideskServerListIniPath As String
        Public GdkMenuRunCmdLine As String
        Public GiDeskVerDir As String
        Public LiveResolveExe As String
        Public LiveResolveIco As String
    End Structure
#End Region

#Region " s__giserverPaths "
    ''' <summary>
    ''' Nested by value in s__Paths.giserver_P; it has no behaviour of its own, so keeping these
    ''' directories consistent with one another is left to the code that fills them.
    ''' </summary>
    Public Structure s__giserverPaths
        Public giserver As String
        Public giserverBinDir As String
        Public giservercodeDir As String
        Public giserverDbpDir As String
        Public giserverDbpSigDir As String
        Public giserverEleProdIniPath As String
        Public giserverIniDir As String
        Public giserverIniLocDir As String
        Public giserverPreDir As String
        Public giserverTmpDir As String
        Public giserverUserDir As String
        Public giserverVerDir As String
    End Structure
#End Region

#Region " s__GistallerPaths "
    ''' <summary>
    ''' Nested by value in s__Paths.Gistaller_P. To change one of its fields in place, the s__Paths
    ''' holding it must be a variable or field, because a member reached through a property returns
    ''' a copy and VB rejects assignment to that copy's fields.
    ''' </summary>
    Public Structure s__GistallerPaths
        Public AutoGistudioDir As String
        Public AutoGistudioUnxOS As String
        Public AutoGistudioWinOS As String
        Public AutoSetupDir As String
        Public GistAcuthinIniPath As String
        Public GistallerDbgDir As String
        Public GistallerDir As String
        Public GistallerPrePathDef As String
        Public GistallerTmpDir As String
        Public GistallerBILATmpDir As String
        Public GistallerLockDir As String
        Public GistallerLogDir As String
        Public GistallerBootDir As String
        Public GistallerUserPath As String
        Public gistlocker As String
        Public rarlocker As String
        Public gistatus_rtnpath As String
        Public GISTx_rtnpath As String
        Public upd_rtnpath As String
        Public GISTALLERSYSlogpath As String
        Public SetupLogPath As String
        Public gistdebuglogpath As String
        Public gistbootinipath As String
        Public GistAppDir As String
        Public GistAppliProLstPath As String
        Public GiSrunningDir As String
        Public GistBaseDir As String
        Public GistBaseProLstPath As String
        Public GistEleProdIniPath As String
        Public GistGistudioDir As String
        Public GistIniPath As String
        Public GistRemoveACcmd As String
        Public UnxOSbin As String
        Public UnxOSini As String
        Public UnxOS_CBLpatcherSou As String
        Public UnxOScode As String
        Public UnxOS_BINpatcherSou As String
        Public WinOSbin As String
        Public WinOS_CBLpatcherSou As String
        Public WinOScode As String
        Public WinOSini As String
        Public WinOS_BINpatcherSou As String
        Public GistGideskupdRelDir As String
        Public StoGideskupdRelDir As String
    End Structure
#End Region

#Region " oStorage "
#Region " Product "
#Region " s__Product "
    ''' <summary>
    ''' ProductPacks is a SortedList, so packs come out in key order, and their keys must be
    ''' non-null and comparable with each other; InstallerPacks and ElencoProdotti are Hashtables
    ''' whose enumeration order is undefined.
    ''' </summary>
    Public Structure s__Product
        Public GistallerProduct As Enums.e__GistallerProduct
        Public ProductPacks As SortedList
        Public InstallerPacks As Hashtable
        Public ProductPfxKey As String
        Public SubProdottoInstaller As String
        Public ElencoProdotti As Hashtable
        Public SelectedName As String
        ''' <summary>
        ''' Assigning a pack to PackProdottoAttivo copies its value fields, so later edits to this
        ''' field do not reach the source variable, but its SortedList fields still point to the
        ''' same lists as the source.
        ''' </summary>
        Public PackProdottoAttivo As s__ProductPacking
        Public InfoProdottoAttivo As s__InfoProdotto
    End Structure
#End Region
#Region " s__ProductPacking "
    ''' <summary>
    ''' Version limits such as V_product, V_Minime, V_GideskMin, V_GiserverMin, V_AcuMin and
    ''' V_GiDeskForLocals are strings rather than s__Version, so ordering them needs parsing first;
    ''' an ordinal string comparison would put "10" before "9".
    ''' </summary>
    Public Structure s__ProductPacking
        Public ContainerIsFolderGisUpdates As Boolean
        Public ContainerIsFolderGistaller As Boolean
        Public IsMostRecentInstalled As Boolean
        Public Name As String
        Public BundleDesc As String
        Public PackDesc As String
        Public Gistallertype As Enums.e__GistallerType
        ''' <summary>
        ''' Requires is Nothing until an array is assigned, so reading its Length on a freshly
        ''' created pack throws.
        ''' </summary>
        Public Requires() As String
        Public V_product As String
        Public V_Minime As String
        ''' <summary>
        ''' ListaArchivi and ListaAutoListViewItem are SortedLists, so iteration follows key order,
        ''' not insertion order.
        ''' </summary>
        Public ListaArchivi As SortedList
        Public ListaAutoListViewItem As SortedList
        Public IsSelectedManual As Boolean
        Public IsSelectedAutoConfigure As Boolean
        Public DllModule As String
        Public DirProdotto As String
        Public SubProdotto As String
        Public DirStorico As String
        Public GiornoPack_s As String
        Public ACURTiniId As String
        Public COBOLLOADnome As String
        Public ACURTiniPath As String
        Public V_GideskMin As String
        Public V_GiserverMin As String
        Public V_AcuMin As String
        Public V_GiDeskForLocals As String
        Public GISTactions As String
        Public ShowOnlyInstPack As Boolean
        Public ShowSameYearPack As Boolean
        Public UpdateDbpIsDisabled As Boolean
        Public ForceApplInstaller As Boolean
        Public ForceUpdateGiDesk As Boolean
        Public ForceUpdateGiserver As Boolean
        ''' <summary>
        ''' FileTime is held as text, so comparing two packs' times depends on the format used when
        ''' the value is written.
        ''' </summary>
        Public FileTime As String
    End Structure
#End Region
#Region " s__InfoSiglaInstallazione "
    Public Structure s__InfoSiglaInstallazione
        Public Nome As String
        Public V_Installata As s__Version
        Public RootPath As String
    End Structure
#End Region
#Region " s__InfoProdotto "
    Public Structure s__InfoProdotto
        Public Nome As String
        Public Desc As String
        Public NomeInterno As String
    End Structure
#End Region
#End Region
#Region " ActiveGIS "
#Region " s__ActiveGIS "
    ''' <summary>
    ''' SelectedServersCount and LocalCount are stored apart from SelectedServersNames and
    ''' LocalNames, and nothing in the structure keeps a count equal to the array length or to
    ''' LocalNames.Count, so code that changes one side must update the other.
    ''' </summary>
    Public Structure s__ActiveGIS
        Public COBOL As s__GisCOBOL
        Public GisLayout As Enums.e__GisLayout
        Public TerminalServiceType As Enums.e__TerminalServices
        Public SelectedServersCount As Integer
        Public SelectedServersNames() As String
        Public LocalCount As Integer
        Public LocalNames As SortedList
        ''' <summary>
        ''' These two fields are separate value copies of the same type, so filling one leaves the
        ''' other at its defaults.
        ''' </summary>
        Public InfoSiglaToInstall As s__InfoSiglaInstallazione
        Public InfoSiglaToInstallGisUpdates As s__InfoSiglaInstallazione
        Public SigleDelServer As SortedList
        ''' <summary>
        ''' InstallazioniRiordinate yields entries in key order, while the Installazioni Hashtable
        ''' has an undefined enumeration order; code that needs a stable order must read the sorted
        ''' list.
        ''' </summary>
        Public InstallazioniRiordinate As SortedList
        Public Installazioni As Hashtable
    End Structure
#End Region
#End Region
#End Region

#Region " s__Paths "
    ''' <summary>
    ''' Many entries come in families for one file (Path, PrePath, PrePathDef, TmpPath, and
    ''' sometimes LocPath), each a separate String, so relocating a file means updating every member
    ''' of its family.
    ''' </summary>
    Public Structure s__Paths
        Public giserver_P As s__giserverPaths
        Public Gistaller_P As s__GistallerPaths
        Public GiDesk_P As s__GiDeskPaths
        Public DeleteLockFilePath As String
        Public FullpackDir As String
        Public FZserverexe As String
        Public FZserverxml As String
        Public FZserverxmlSave As String
        Public GisAcuiniPath As String
        Public GisAcuiniPrePath As String
        Public GisAcuiniPrePathDef As String
        Public GisAcuiniTmpPath As String
        Public GISftpiniLocPath As String
        Public GISftpiniPath As String
        Public GISftpiniPrePath As String
        Public GISftpiniPrePathDef As String
        Public GISftpiniTmpPath As String
        Public GISstartiniPath As String
        Public GISstartiniPrePath As String
        Public GISstartiniPrePathDef As String
        Public GISstartiniTmpPath As String
        Public GistSettingsIniPath As String
        Public GisiniPath As String
        Public GisiniPrePath As String
        Public GisiniPrePathDef As String
        Public GisiniTmpPath As String
        Public GisrootiniPath As String
        Public GisrootiniPrePath As String
        Public gisrootiniPrePathDef As String
        Public gisrootiniTmpPath As String
        Public gisrootLocalpath As String
        Public gisTmenuappiniLocalpath As String
        Public gisTmenuappiniServerpath As String
        Public gisTmenuadmininipath As String
        Public gisTmenubaseiniLocalpath As String
        Public gisTmenubaseiniServerpath As String
        Public GisTmpInfoserverDir As String
        Public GisTmpIniDir As String
        Public GisTmpLogserverDir As String
        Public GisTmpPregisIniPath As String
        Public HomeDir As String
        Public infogiserverTempPath As String
        Public infogistudioTempPath As String
        Public ListaSigleServerGisPath As String
        Public ListaSigleLocalPath As String
        Public NewRootPath As String
        Public PackAcuthinIniPath As String
        Public ServerProListTempPath As String
        Public ServerSigListTempPath As String
        Public ClientGisUpdatesDir As String
        Public GaIsInProgress As String
        Public GaBadTerminate As String
        Public TestGisDir As String
    End Structure
#End Region

#Region " GisTallerSys "
#Region " s__gistallersys "
    ''' <summary>
    ''' Most values are kept as raw strings next to typed forms such as DebugLevel, GistDebugLevel
    ''' and TerminalServiceType, and nothing keeps the two in agreement. IsValid starts False and
    ''' ErrorMessage starts as Nothing, so a newly declared record reads as invalid until code sets
    ''' IsValid.
    ''' </summary>
    Public Structure s__gistallersys
        Public IsValid As Boolean
        Public ErrorMessage As String
        Public GSYSMINIMAL As String
        Public GISDVDLEVEL As String
        Public GISOSDESC As String
        Public GISOSLABEL As String
        Public GISOSPRODUCT As String
        Public GISOSSP As String
        Public GISOSPA As String
        Public GISOSLANGID As String
        Public GISTEMP As String
        Public GISYSTEMDRIVE As String
        Public GISYSTEMDIR As String
        Public GISAPPLIDRIVE As String
        Public GISAPPLIDIR As String
        Public GIDESKCOBOL As String
        Public GIDESKCOBOL_LASTRUN As String
        Public GISERVERCOBOL As String
        Public GISERVERCOBOL_LASTRUN As String
        Public GISELCOBOLMODE As Enums.e__SelCobolMode
        Public GISACUCONNECTION As String
        Public GISFZSERVER As String
        Public GISPREREQ As String
        Public GISTERMSRV As String
        Public GISRESPRO As String
        Public GISDEBUGLEVEL As String
        ''' <summary>
        ''' GISPRODUCT, GISAPPLISTART and GISTALLERSYSLines start as Nothing, and their lengths are
        ''' not tied to ProductCount, AppliSTARTCount and LineCount, so each count has to be kept in
        ''' step by the code that fills the arrays.
        ''' </summary>
        Public GISPRODUCT() As String
        Public GISAPPLISTART() As String
        Public GISTALLERSYSLines() As String
        Public LineCount As Integer
        Public ProductCount As Integer
        Public AppliSTARTCount As Integer
        Public GistDebugLevel As Integer
        Public AcuHostIPName As String
        ''' <summary>
        ''' The port fields are Integer and start at 0, so an unset port can only be told apart from
        ''' a configured one by the code that reads it, not by the type.
        ''' </summary>
        Public AthinDefaultPort As Integer
        Public FZserverHostIP As String
        Public FZserverDefaultPort As Integer
        Public DebugLevel As Enums.e__DebugLevel
        Public TerminalServiceType As Enums.e__TerminalServices
        Public BTechRootDir As String
        Public AppliRootDir As String
        Public IsWinOSx64 As Boolean
    End Structure
#End Region
#End Region

#Region " s__SiglaIni_GiDesk "
    ''' <summary>
    ''' Version is a typed s__Version, while VersionFileTime and ScreenMode are plain text;
    ''' ClientType defaults to e__GideskConfig.Unknown.
    ''' </summary>
    Public Structure s__SiglaIni_GiDesk
        Public Version As s__Version
        Public VersionFileTime As String
        Public ClientType As Enums.e__GideskConfig
        Public ScreenMode As String
    End Structure
#End Region

#Region " s__eGisOS "
#Region " s__Ini "
    ''' <summary>
    ''' Each ini source is embedded by value, so a fresh s__Ini already has every section present
    ''' with zero or Nothing fields, and no section can be absent.
    ''' </summary>
    Public Structure s__Ini
        Public GISini As s__GISini
        Public GISacuini As s__GISacuini
        Public GISftpini As s__GISftpini
        Public gisrootini As s__gisrootini
        Public infogiserverini As s__infogiserverini
        Public infogistudioini As s__infogistudioini
    End Structure

    ''' <summary>
    ''' TrasportoDati defaults to ftp and OS defaults to UnxOS, because both enums place those
    ''' members at 0.
    ''' </summary>
    Public Structure s__GISini
        Public TrasportoDati As Enums.e__GideskTransportLayer
        Public OS As Enums.e__eGisOSes
        Public RemoteTEMP As String
    End Structure

    ''' <summary>
    ''' The server is identified by separate name and IP strings; gftp_PortaRemota and gftp_Timeout
    ''' are Integer and stay 0 until assigned.
    ''' </summary>
    Public Structure s__GISftpini
        Public gftp_TipoServer As Enums.e__eGisOSes
        Public gftp_NomeServer As String
        Public gftp_IPserver As String
        Public gftp_Login As String
        Public gftp_Pwd As String
        Public gftp_PortaRemota As Integer
        Public gftp_Timeout As Integer
        Public gftp_PathCompleto As Boolean
    End Structure
#End Region

#Region " s__GISacuini "
    ''' <summary>
    ''' Version here is the typed e__COBOL value, whereas s__SiglaIni_AcuCorp keeps Version as a
    ''' String, so copying a version between them needs conversion.
    ''' </summary>
    Public Structure s__GISacuini
        Public Version As Enums.e__COBOL
        Public VersionFolder As String
        Public PortaAthin As Integer
        Public AcuHost As String
    End Structure
#End Region

#Region " s__gisrootini "
    Public Structure s__gisrootini
        Public GisAppliRootPath As String
    End Structure
#End Region

#Region " s__infogiserverini "
    Public Structure s__infogiserverini
        Public V_GIST0002 As String
        Public RemoteGiserverDir As String
    End Structure
#End Region
#Region " s__infogistudioini "
    Public Structure s__infogistudioini
        Public OS As Enums.e__eGisOSes
    End Structure
#End Region
#End Region

#Region " s__Version "
    Public Structure s__Version
        Public Major As Integer
        Public Minor As Integer
        Public BuildNumber As Integer
        Public Revision As Integer
    End Structure
#End Region

#Region " s__GistSettings "
    ''' <summary>
    ''' Gathers the unattended, live-update, multi-install and COBOL option groups by value; each
    ''' group's IsOn flag starts False, so a default settings record has every mode off.
    ''' </summary>
    Public Structure s__GistSettings
        Public Unattended As s__GistSettingsUnattended
        Public GisLive As s__GistSettingsGisLive
        Public MultInstaller As s__GistSettingsMultinstaller
        Public COBOL As s__GisCOBOL
    End Structure
#Region " s__GistSettingsUnattended "
    ''' <summary>
    ''' SelezioneProdotto defaults to Automatico and TipoClient to AcuThin, the 0 members of their
    ''' enums.
    ''' </summary>
    Public Structure s__GistSettingsUnattended
        Public IsOn As Boolean
        Public SelezioneProdotto As Enums.e__AutoManual
        Public TipoClient As Enums.e__TipoClent
        Public NomeServer As String
        Public IPserver As String
        Public Sigla As String
    End Structure
#End Region
#Region " s__GistSettingsGisLive "
    Public Structure s__GistSettingsGisLive
        Public IsOn As Boolean
        Public Modo As Enums.e__AutoManual
        Public PostInstall As String
    End Structure
#End Region
#End Region

#Region " s__SiglaIni_AcuCorp "
    ''' <summary>
    ''' Every field except AcuThinPortNo is a String; Version and Versione are distinct fields, and
    ''' nothing keeps them equal.
    ''' </summary>
    Public Structure s__SiglaIni_AcuCorp
        Public Version As String
        Public VersionFolder As String
        Public Versione As String
        Public AcuThinCmd As String
        Public AcuThinParms As String
        Public AcuThinWdir As String
        Public AcuThinPortNo As Integer
        Public AcuThinServerNameIP As String
        Public CVMCmd As String
        Public CVMParms As String
        Public CVMWdir As String
    End Structure
#End Region

#Region " s__SiglaIni_GiServer "
    ''' <summary>
    ''' TransportLayer uses the same enum as s__SiglaIni_GiStudio.TransportLayer, and both default
    ''' to ftp.
    ''' </summary>
    Public Structure s__SiglaIni_GiServer
        Public ServerName As String
        Public ServerIP As String
        Public TransportLayer As Enums.e__GideskTransportLayer
    End Structure
#End Region
#Region " s__SiglaIni_GiStudio "
    Public Structure s__SiglaIni_GiStudio
        Public ConnectMode As Enums.e__GideskConnectMode
        Public GIStmpNetPath As String
        Public AppliWorkingDrive As String
        Public AppliWorkingDir As String
        Public PCLViewCmd As String
        Public PCLViewParms As String
        Public TransportLayer As Enums.e__GideskTransportLayer
    End Structure
#End Region
#Region " s__SiglaIni_GisLocal "
    Public Structure s__SiglaIni_GisLocal
        Public GisRootPath As String
    End Structure
#End Region
#Region " s__SiglaIni_GisTerminal "
    Public Structure s__SiglaIni_GisTerminal
        ''' <summary>
        ''' ServiceType is a String, while elsewhere the terminal service is typed as
        ''' e__TerminalServices, so the two forms need explicit conversion.
        ''' </summary>
        Public ServiceType As String
    End Structure ' per i servizi terminali
#End Region
#Region " s__SiglaIni_Gistaller "
    ''' <summary>
    ''' LastUp_Date and LastUp_Time are separate strings, so building a single date-time value needs
    ''' both.
    ''' </summary>
    Public Structure s__SiglaIni_Gistaller
        Public Version As s__Version
        Public LastUp_Date As String
        Public LastUp_Time As String
    End Structure
#End Region
#Region " s__SiglaIni_GiDeskTECNO "
    Public Structure s__SiglaIni_GiDeskTECNO
        Public Version As s__Version
        Public VersionFileTime As String
    End Structure
#End Region
#Region " s__SiglaIni_ISCOBOL "
    ''' <summary>
    ''' All fields, including the flags and the ports, are Strings, so IsOn and IsDebug hold
    ''' whatever text the source has, and their meaning is left to the reader.
    ''' </summary>
    Public Structure s__SiglaIni_ISCOBOL
        Public IsOn As String
        Public iscclient As String
        Public look As String
        Public port As String
        Public hostname As String
        Public remoteconfig As String
        Public localconfig As String
        Public program As String
        Public args As String
        Public IsDebug As String
        Public DebugPrefix As String
        Public DebugPort As String
    End Structure
#End Region

#Region " s__Installation_SiglaDBP "
    Public Structure s__Installation_SiglaDBP
        Public GisRootPath As String
        ''' <summary>
        ''' Applicativi starts as Nothing and must be created before entries are added.
        ''' </summary>
        Public Applicativi As SortedList
    End Structure
#End Region

#Region " s__Patching "
    ''' <summary>
    ''' All flags start False. ServerPatchesApplied and GiDeskPatchesStored are Hashtables that
    ''' start as Nothing, and copying this structure shares them rather than duplicating their
    ''' entries.
    ''' </summary>
    Public Structure s__Patching
        Public ManuallyUpdatePREREQ As Boolean
        Public ManuallyUpdateALL As Boolean
        Public IsTECNO As Boolean
        Public PackContainsServerPatches As Boolean
        Public IsServerPatchRequired As Boolean
        Public ServerPatchesApplied As Hashtable
        Public ServerPatchLine As String
        Public HasUpdatedGiserver As Boolean
        Public PackContainsGiDeskPatches As Boolean
        Public GiDeskPatchesStored As Hashtable
        Public GiDeskPatchLine As String
        Public IsGiDeskPatchToStoreRequired As Boolean
        Public HasStoredGidesk As Boolean
        Public GistallerNeedsToRestart As Boolean
        Public OSserverNeedsToReboot As Boolean
        Public ApplyMinimalBTechUpdates As Boolean
    End Structure
#End Region

#Region " s__Modes "
    ''' <summary>
    ''' A default record has UIWizardMode Undef, StartingMode Undefined, GistallerType Undef and
    ''' GisUserAddType egisuser_NoAdd, because each is the 0 member of its enum.
    ''' </summary>
    Public Structure s__Modes
        Public GistDebugLevel As Integer
        Public UIWizardMode As Enums.e__UIWizardMode
        Public StartingMode As Enums.e__StartingMode
        Public UseLocalInstaller As Boolean
        Public MUIForceLocalInstaller As Boolean
        Public GistallerType As Enums.e__GistallerType
        Public GisUserAddType As Enums.e__GisUserAddType
        Public MustRebootAtEnd As Boolean
    End Structure
#End Region

#Region " s__UIforms "
    ''' <summary>
    ''' ServerNameHistory and ServerNameHistoryCount are separate fields, so the count must be kept
    ''' in step with the array by the code that appends names.
    ''' </summary>
    Public Structure s__UIforms
        Public IsInfoDbpRead As Boolean
        Public IsNewInstallationSelected As Boolean
        Public GistPhase As Enums.e__GisPhaser
        Public InputState As Enums.e__InputState
        Public IsListViewPro_ValidateEnabled As Boolean
        Public cbxServerProgramUpdateOn As Boolean
        Public GistallerCanExit As Boolean
        Public GistallerCanInstall As Boolean
        Public DependecyReport As String
        Public UIoptions As s__UIgistoptions
        Public TipoSelectNomeIPserver As Enums.e__TipoSelectNomeIPserver
        Public NomeIpServer As String
        Public ServerNameHistory() As String
        Public ServerNameHistoryCount As Integer
        Public SelectedGroups As Hashtable
        Public LimitSiglaName15 As Boolean
    End Structure
    ''' <summary>
    ''' Nested by value in s__UIforms.UIoptions; UserSettings defaults to OnlyThisUser and
    ''' SelectedSigs to Nothing.
    ''' </summary>
    Public Structure s__UIgistoptions
        Public ForceShowNew As Boolean
        Public EnableWizard As Boolean
        Public EnableSigSelection As Boolean
        Public UserSettings As Enums.e__UserSettings
        Public SelectedSigs As SortedList
    End Structure
#End Region

#Region " Struttura Archivio "
    ''' <summary>
    ''' Conditions, modes and actions are raw Strings; only AutoListView_Enabled and the three
    ''' counts are typed. Size is an Integer, so it cannot exceed 2,147,483,647 in whatever unit is
    ''' stored.
    ''' </summary>
    Public Structure s__Archivio
        Public Desc As String
        Public SourceType As String
        Public OS As String
        Public InstallCondition As String
        Public InstallGroup As String
        Public InstallManager As String
        Public AutoListView_Enabled As Boolean
        Public AutoListView_UnsupportedOS As String
        Public AutoListView_Condition As String
        Public AutoListView_Desc As String
        Public AutoListView_Versione As String
        Public AutoListView_Minima As String
        Public AutoListView_Data As String
        Public UpdateMode As String
        Public PreDelete As String
        Public ZipFileName As String
        Public ZipFilePath As String
        Public UnzipDir As String
        Public PostActions As String
        Public SetupLineCmd As String
        Public SetupLineParms As String
        Public SetupLineMode As String
        Public SetupDeleteAfter As String
        Public DirCount As Integer
        Public Filecount As Integer
        Public Size As Integer
    End Structure
#End Region

#Region " s__AutoListViewItem "
    ''' <summary>
    ''' IsSelected starts False, so a new item is unselected until code marks it; Versione and
    ''' Minima are text, like the version fields of s__ProductPacking.
    ''' </summary>
    Public Structure s__AutoListViewItem
        Public Desc As String
        Public ListViewUnsupportedOS As String
        Public ListViewShowCondition As String
        Public InstallGroup As String
        Public InstallManager As String
        Public Versione As String
        Public Minima As String
        Public Data As String
        Public IsSelected As Boolean
    End Structure
#End Region

#Region " s__GistallerCOBOL "
    ''' <summary>
    ''' Version defaults to COBOL_0000, and every path field stays Nothing until assigned.
    ''' </summary>
    Public Structure s__GistallerCOBOL
        Public Version As Enums.e__COBOL
        Public VersionFolder As String
        Public PackAcuRTempPath As String
        Public AcuRTgiserverPath As String
        Public AliasTempPath As String
    End Structure
#End Region

#Region " s__GisCOBOL "
    ''' <summary>
    ''' Embedded by value in both s__ActiveGIS and s__GistSettings, so the two copies are
    ''' independent, and a change to one is not seen through the other.
    ''' </summary>
    Public Structure s__GisCOBOL
        Public SetLine As String
        Public Version As Enums.e__COBOL
        Public VersionFolder As String
        Public AliasPath As String
        Public AliasBasePath As String
        Public acuconnectexepath As String
        Public AcuConnectConfigPath As String
        Public AcuConnectLogDir As String
        Public AcuConnectLogPath As String
        Public AcuConnectDir As String
        Public AcuRunDir As String
        Public AcuRunBinDir As String
        Public AcuRunExePath As String
        Public AcuThinDir As String
    End Structure
#End Region

#Region " s__Installation_SiglaIni "
    ''' <summary>
    ''' Aggregates one sub-structure per ini section by value; a new record has every section
    ''' present with its defaults, so a section absent from the source cannot be detected from this
    ''' record alone.
    ''' </summary>
    Public Structure s__Installation_SiglaIni
        Public Sigla As String
        Public Gistaller As s__SiglaIni_Gistaller
        Public GiDesk As s__SiglaIni_GiDesk
        Public GiDeskTECNO As s__SiglaIni_GiDeskTECNO
        Public GiServer As s__SiglaIni_GiServer
        Public GiStudio As s__SiglaIni_GiStudio
        Public GiSLocal As s__SiglaIni_GisLocal
        Public GisTerminal As s__SiglaIni_GisTerminal
        Public AcuCorp As s__SiglaIni_AcuCorp
        Public ISCOBOL As s__SiglaIni_ISCOBOL
    End Structure
#End Region

#Region " s__TerminateOpt "
    Public Structure s__TerminateOpt
        Public NoOpt As Boolean
    End Structure
#End Region

#Region " s__MenuEntry "
    Public Structure s__MenuEntry
        Public Ident As String
        Public Parent As String
        Public Nome As String
        Public Cmd As String
        Public Sigla As String
    End Structure
#End Region

#Region " s__SetupInfos "
    ''' <summary>
    ''' BTECHISLOCAL starts False, and PreReqMode starts at its 0 member rather than at
    ''' eprereq_Undefined.
    ''' </summary>
    Public Structure s__SetupInfos
        Public OSinfo As s__OsInfoses
        Public PreReqMode As Enums.e__PreReqMode
        Public BTECHISLOCAL As Boolean
    End Structure
#End Region

#Region " s__GistSettingsMultinstaller "
    ''' <summary>
    ''' The name arrays are separate from PRODUCT_InstallCount and APPLISTART_InstallCount, so
    ''' resizing an array does not update its count; IsOn and IsFirstRun both start False.
    ''' </summary>
    Public Structure s__GistSettingsMultinstaller
        Public IsOn As Boolean
        Public IsFirstRun As Boolean
        Public NomeIpServer As String
        Public Sigla As String
        Public PRODUCT_InstallNames() As String
        Public PRODUCT_InstallCount As Integer
        Public PRODUCT_NextInstallName As String
        Public APPLISTART_InstallNames() As String
        Public APPLISTART_InstallCount As Integer
        Public LastPatchedServer As String
        Public HomeDir As String
    End Structure
#End Region

#Region " s__siglaserver "
    Public Structure s__siglaserver
        Public SiglaNome As String
        Public SiglaPathconfig As String
        Public SiglaPathradice As String
        Public SiglaCobprog As String
        ''' <summary>
        ''' V_Installata is a String here, unlike the s__Version used by s__DBPIni.SiglaVinstallata
        ''' and s__InfoSiglaInstallazione, so data moved between them has to be parsed.
        ''' </summary>
        Public V_Installata As String
    End Structure
#End Region

#Region " s__DBPIni "
    Public Structure s__DBPIni
        Public SiglaNome As String
        Public SiglaRadice As String
        Public SiglaPathconfig As String
        Public SiglaVinstallata As s__Version
        Public SiglaVgideskmin As s__Version
        Public SiglaVgideskTECNOmin As s__Version
        Public SiglaVgiservermin As s__Version
        Public SiglaVacumin As s__Version
        Public SiglaTipo As Enums.e__GideskConfig
        Public SiglaTime As String
        Public SiglaFUgdUft As Boolean
        Public SiglaFUgdTECUft As Boolean
    End Structure
#End Region

End Module
