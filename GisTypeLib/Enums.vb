''' <summary>
''' Declares the named constants shared across the installer library: state-machine phases, OS and
''' transport identifiers, COBOL and product selectors, layout kinds, and wizard, update and menu
''' modes. Because Enums is a Module, its enums can be named without the Enums prefix anywhere in
''' the project, though Structures qualifies them. Several enums are Byte-based and put catch-all
''' members at 255, with 254 also used for OS products. Where a member sits at 0, it is also the
''' value that an unassigned field of that enum type holds.
''' </summary>
Public Module Enums

#Region " Gistaller "
#Region " Struttura enumerativa dei passi della macchina a stati "
    ''' <summary>
    ''' Initializing is 0, so a newly created s__UIforms already has GistPhase set to this step
    ''' before any assignment.
    ''' </summary>
    Public Enum e__GisPhaser
        Initializing
        Accepting_Config
    End Enum
#End Region
#Region " e__InputState "
    ''' <summary>
    ''' Undef is 0, and it is the value InputState holds in a fresh s__UIforms until the UI moves it
    ''' on.
    ''' </summary>
    Public Enum e__InputState
        Undef
        SelezionaOn
        SiglaOn
        RestartIsPending
    End Enum
#End Region
#End Region

#Region " e__UnzipThis "
    Enum e__UnzipThis
        GiDesk
        Product
    End Enum
#End Region

#Region " e__OSproduct "
    ''' <summary>
    ''' Byte-based, so members must fit 0 to 255; UNSUPPORTED and ALL sit at the top of that range,
    ''' which leaves 9 to 253 free for new products without renumbering.
    ''' </summary>
    Enum e__OSproduct As Byte
        eOSproduct_UNDEFINED = 0
        eOSproduct_W2000 = 1
        eOSproduct_WXP = 2
        eOSproduct_W2003 = 3
        eOSproduct_W2003R2 = 4
        eOSproduct_VISTA = 5
        eOSproduct_W2008 = 6
        eOSproduct_W2008R2 = 7
        eOSproduct_W7 = 8
        eOSproduct_UNSUPPORTED = 254
        eOSproduct_ALL = 255
    End Enum
#End Region

#Region " OS e trasporto "
    ''' <summary>
    ''' UnxOS is 0, so an unset OS field in s__GISini, s__GISftpini or s__infogistudioini reads as
    ''' UnxOS rather than Unknown; Unknown has to be assigned explicitly.
    ''' </summary>
    Enum e__eGisOSes As Byte
        UnxOS = 0
        WinOS = 1
        Unknown = 255
    End Enum
    ''' <summary>
    ''' ftp takes 0 and acucopy takes 1 implicitly; inserting a member before acucopy would shift
    ''' its value, while Unknown stays pinned at 255.
    ''' </summary>
    Enum e__GideskTransportLayer As Byte
        ftp
        acucopy
        Unknown = 255
    End Enum
    ''' <summary>
    ''' LA to RB take 0 to 3 implicitly, so an unset ConnectMode reads as LA, not Unknown.
    ''' </summary>
    Enum e__GideskConnectMode As Byte
        LA
        LB
        RA
        RB
        Unknown = 255
    End Enum
#End Region

#Region " e__GideskConfig "
    ''' <summary>
    ''' Unknown is 0, so it is the default of s__SiglaIni_GiDesk.ClientType and s__DBPIni.SiglaTipo.
    ''' </summary>
    Enum e__GideskConfig As Byte
        Unknown
        AcuThinClient
        AcuCVM
    End Enum
#End Region

#Region " e__UpdateMode "
    Public Enum e__UpdateMode As Byte
        Passive
        Active
    End Enum
#End Region
#Region " e__RemoteCommandMode "
    Public Enum e__RemoteCommandMode
        Undef = 0
        AcuThinRemoto = 1
        AcuThinLocale = 2
        CVM = 3
    End Enum
#End Region

#Region " e__SelCobolMode "
    Public Enum e__SelCobolMode
        eselcobmode_autobase                    ' verra' scelto automaticamente secondo regole
        eselcobmode_autostory                   ' verra' scelto automaticamente secondo regole
        eselcobmode_manual                      ' verra' scelto manualmente dall'utente
    End Enum
#End Region
#Region " e__COBOL "
    ''' <summary>
    ''' Each member's value matches the digits in its name; a number outside these still converts
    ''' with CType but matches no member, and COBOL_0000 is the default of every Version field typed
    ''' with this enum.
    ''' </summary>
    Enum e__COBOL
        COBOL_0000 = 0
        COBOL_7032 = 7032
        COBOL_8032 = 8032
        COBOL_9032 = 9032
        COBOL_9232 = 9232
        COBOL_10032 = 10032
    End Enum
#End Region

#Region " ACU "
#Region " e__AcuProducts "
    Enum e__AcuProducts
        ACURUNTIME_WIN = 0
        ACUCONNECT_WIN = 1
        ACUSERVER_WIN = 2
    End Enum
#End Region
#Region " e__AcuProductLicType "
    Enum e__AcuProductLicType
        Undef
        AcuConnectCVM
        CVMonly
    End Enum
#End Region
#End Region

#Region " e__GisLayout "
    ''' <summary>
    ''' Members count up implicitly from Undef = 0, so Is_A_FullSite is 9 and e__GISLAYOUT_3V5V7 is
    ''' 23; inserting a member anywhere shifts every later value.
    ''' </summary>
    Public Enum e__GisLayout
        Undef
        Is_A_EmptySite
        Is_A_LocalSite
        Is_A_ClientSite
        Is_A_ServerSite
        Is_A_ClientLocalSite
        Is_A_ClientServerSite
        Is_A_ServerLocalSite
        Is_A_ClientServerLocalSite
        Is_A_FullSite
        Is_A_CitrixLayout
        Is_A_RemoteUnx
        Is_A_WSlike
        Is_A_TermServOnFS
        GisOffline
        GisExternal
        GisDebug
        Gis
        GisCloud
        e__GISLAYOUT_2V0V0
        e__GISLAYOUT_3V0V0
        e__GISLAYOUT_3V5V0
        e__GISLAYOUT_3V5V5
        e__GISLAYOUT_3V5V7
    End Enum
#End Region
#Region " Enumerativi per Info Tipi Clent Server "
    Public Enum e__TipoClent
        AcuThin
        CVM
    End Enum
    Public Enum e__TipoCVM
        Acuconnect
        Locale
    End Enum
#End Region

#Region " e__TipoSelectNomeIPserver "
    ''' <summary>
    ''' Numbering starts at 1, so an unset TipoSelectNomeIPserver field in s__UIforms holds 0, which
    ''' matches no member.
    ''' </summary>
    Public Enum e__TipoSelectNomeIPserver
        AutoSelected = 1
        UserSelected = 2
        ProgramSelected = 3
        FromInfoDbp = 4
    End Enum
#End Region
#Region " Gestione Servizi Terminale "
    Public Enum e__TerminalServices
        NoService
        WindowsTerminalServer
        UnDefined
    End Enum
#End Region

#Region " e__RDTprotocol "
    Public Enum e__RDTprotocol
        undefinded
        COPY
        FTP
        SSH
        FILESYS
    End Enum
#End Region

#Region " e__TipoSubst "
    Public Enum e__TipoSubst
        Sistema
        Ftp
    End Enum
#End Region

#Region " GiSTALLER "
    Public Enum e__AutoManual As Byte
        Automatico
        Manuale
    End Enum

    Public Enum e__GisUserAddType
        egisuser_NoAdd
        egisuser_StandardAdd
        egisuser_AdminAdd
    End Enum

    ''' <summary>
    ''' Values are explicit from 0 to 9, so adding or reordering members does not shift the existing
    ''' ones.
    ''' </summary>
    Public Enum e__UIWizardMode
        Undef = 0
        NoWizardry = 1
        LocalOnly = 2
        ServerOnly = 3
        MultInstallerFirst = 4
        MultInstallerNext = 5
        BynaryUpdate = 6
        GEstaller = 7
        Install_Autoselect = 8
        Install_Manualselect = 9
    End Enum

#Region " e__StartingMode "
    Public Enum e__StartingMode
        Undefined = 0
        NewInstaller = 1
        Update = 2
    End Enum
#End Region

#Region " e__OSsp Struttura enumerativa degli OS "
    ''' <summary>
    ''' Values follow the digits up to eOSsp_6, but eOSsp_6a takes 7, so past 6 the value is not the
    ''' number in the name.
    ''' </summary>
    Public Enum e__OSsp As Byte
        eOSsp_0 = 0
        eOSsp_1 = 1
        eOSsp_2 = 2
        eOSsp_3 = 3
        eOSsp_4 = 4
        eOSsp_5 = 5
        eOSsp_6 = 6
        eOSsp_6a = 7
    End Enum
#End Region

#Region " e__OSpa Struttura enumerativa del processor architecture "
    ''' <summary>
    ''' No member is 0, so ProcessorArchitecture in a newly created s__OsInfoses matches none of
    ''' them until it is assigned; the two supported values equal the digits at the end of their
    ''' names.
    ''' </summary>
    Public Enum e__OSpa As Byte
        eOSpa_x86x32 = 32
        eOSpa_x86x64 = 64
        eOSpa_UNSUPPORTED = 255
    End Enum
#End Region

#Region " e__DebugLevel "
    ''' <summary>
    ''' Disabled is 0 and the others follow implicitly as 1 to 4, with ActivatePause ending up as 4.
    ''' </summary>
    Public Enum e__DebugLevel As Byte
        Disabled = 0
        NoTempFilesRemove
        BackupTempFiles
        GenerateException
        ActivatePause
    End Enum
#End Region
#End Region

#Region " GA "
    Enum e__DotnetVersion As Byte
        Unknown
        DotNet11
        DotNet20
        DotNet30
        DotNet35
        DotNet40
    End Enum

    Public Enum e__OfficeVersion As Byte
        Unknown = 0
        Office2000 = 1
        OfficeXP = 2
        Office2003 = 3
        Office2007 = 4
        Office2010 = 5
        Office2013 = 6
    End Enum

    ''' <summary>
    ''' The enum is Integer-based, so Undefined = 255 is not a Byte limit; an unset
    ''' s__SetupInfos.PreReqMode holds 0, which is eprereq_APPLIStandard, not eprereq_Undefined.
    ''' </summary>
    Public Enum e__PreReqMode
        eprereq_APPLIStandard = 0
        eprereq_APPLIStandard_Server = 1
        eprereq_Server = 2
        eprereq_AssumeInstalled = 3
        eprereq_ShowOnlyReport = 4
        eprereq_Undefined = 255
    End Enum

    Enum e__GistallerProduct
        Undef = 0
        GiDesk = 1
        GiServer = 2
        Applicativo = 3
        AcuGT = 4
        GisArt = 5
        GISTOOLS = 6
        GistallerSTARTS = 7
    End Enum

    Enum e__GistallerType
        Undef = 0
        BaseCompleta = 1
        BaseAggiornamento = 2
        ProdottoCompleto = 3
        ProdottoAggiornamento = 4
        NET_FULL_CLIENT = 5
        NET_FULL_CLIENT_WITH_LOCALS = 6
        NET_THIN_CLIENT = 7
        NET_LOCALS_ONLY = 8
        GisSVR = 9
        UpdGistaller = 10
    End Enum

    Public Enum e__ArkiveInstallMode
        earkinst_Undefined = 0
        earkinst_NoInstall = 1
        earkinst_ManagedInstall = 2
        earkinst_StandardInstall = 3
    End Enum

    ''' <summary>
    ''' hiddenstart is 2 and updateclientfromserver jumps to 4, so 3 has no name; runGIST0000 and
    ''' continueupdaftertecno then follow as 6 and 7.
    ''' </summary>
    Public Enum e__MenuMode As Byte
        automatic
        adminonly
        hiddenstart
        updateclientfromserver = 4
        updateclientfromweb = 5
        runGIST0000
        continueupdaftertecno
    End Enum
#End Region

#Region " e__UpdateFunction "
    ''' <summary>
    ''' Value 2 has no member, and the three implicit members after CheckServerPatchUseFT become 7,
    ''' 8 and 9; a member added after UnZipGiDeskTECNOMP would take 10 and duplicate giserverTely,
    ''' which VB accepts without error.
    ''' </summary>
    Public Enum e__UpdateFunction
        Unknown = 0
        InstallGisModule = 1
        giserverPatching = 3
        CheckServerPatch = 4
        UnZipGiDeskMP = 5
        CheckServerPatchUseFT = 6
        giservertecnoPatching
        CheckServerTecnoPatch
        UnZipGiDeskTECNOMP
        giserverTely = 10
    End Enum
#End Region

#Region " UserSettings "
    Public Enum e__UserSettings
        OnlyThisUser
        AllUsers
    End Enum
#End Region

#Region " e__GSysFiles "
    Public Enum e__GSysFiles
        Undefined = 0
        GistallerSys = 1
        SiglaIni = 2
    End Enum
#End Region

End Module
