' Holds the process-wide state of gisupdate: command-line values (arg_*), product settings (g*),
' log counters and the file and folder paths the other modules read. Every field is public, so any
' module may set or read them, and correctness rests on call order. Main first stores the temp
' root in gv_GISTEMP and loads Gistaller.sys, then calls AssignVar. AssignVar derives the
' remaining paths from gv_GISTEMP, Fx_ComposeBTdir, Fx_ComposeAPdir and COBOL.VersionFolder as
' they stand at that moment. Values assigned to those inputs afterwards do not reach paths already
' built.
Imports System.IO
Imports System.Environment
Imports GisTypeLib
Module GlobalData

    'funzione startup
    Public gv_UpdateFunction As Enums.e__UpdateFunction = Enums.e__UpdateFunction.Unknown

    'legge e accumula informazioni su Gistaller.sys
    Public gv_GSYS As New GSysFile.GSYS()
    'legge e accumula informazioni sul giserver in esecuzione
    Public gv_GisRootPath As String = "nogisRootPath"
    Public gv_IsLocal As Boolean = False
    Public gv_IsTECNO As Boolean = False

    'var set un po' a caso, per ottimizzare certe operazioni
    Public gv_NoMoreModuleToInstall As Boolean = False
    Public gv_IsLastGISModuleToInstall As Boolean = False
    Public gv_IsLastADDONModuleToInstall As Boolean = False

    'LOG
    Public gv_pushlevel As Integer = 0
    Public gv_logcheckcount As Integer = 0
    ''' <summary>
    ''' 8388608 is 8 × 1024 × 1024 bytes.
    ''' </summary>
    Public gv_logsizelimit As Integer = 8388608 '8megabyte
    Public gv_IsLogReady As Boolean = False

    'file fisici Critici:
    Public gv_GISTEMP As String

    Public gv_giserverdir As String
    Public gv_gistlockpath As String
    Public gv_LogFilePath As String
    Public gv_AliasFilePath As String
    Public gv_AliastmpFilePath As String
    Public gv_dbpappdir As String
    Public gv_gistparmspath As String
    Public gv_AcuthinIniPath As String
    Public gv_patchtmpdir As String

    Public gv_VserverDir As String
    Public gv_VserverFilepath As String
    Public gv_VgideskFilepath As String

    Public gv_GisrootiniPath As String
    Public gv_GisrootDbpLocalPath As String

    Public gv_GistallerTmpDir As String
    Public gv_GistallerDbgDir As String

    Public gv_GisTmpInfoserverDir As String
    Public gv_GisTmpPregisIniPath As String

    Public gv_GISTx_rtnpath As String
    Public gv_UPD_rtnpath As String

    ''' <summary>
    ''' Its VersionFolder goes into the acualias paths when AssignVar runs, so it must be filled
    ''' before then.
    ''' </summary>
    Public COBOL As Structures.s__GisCOBOL ' info sulla versione in uso

    Public LogWriter As IO.StreamWriter
    Public gv_AddOnMinimalVersion As Structures.s__Version
    Public gv_AddOnReleaseVersion As Structures.s__Version
    Public gv_AddOnInstalledVersion As Structures.s__Version
    Public gv_PatchVer As String
    Public gv_BaseUdir As String

    ''' <summary>
    ''' When True at the end of Main, 2048 is added to the value signalled back to the caller.
    ''' </summary>
    Public gv_MustUpdateServerManually_PREREQ As Boolean = False

    ' PARAMETRI da COMMAND-LINE
    Public arg_SiglaNuova As Boolean = False

    Public arg_Mode As String = String.Empty
    ''' <summary>
    ''' Main accepts only N or S here, mapping them to arg_SiglaNuova False and True; anything else,
    ''' empty included, aborts with code 1.
    ''' </summary>
    Public arg_IsNew As String = String.Empty
    Public arg_function As String = String.Empty
    Public arg_sigla As String = String.Empty
    Public arg_prod As String = String.Empty
    Public arg_setup As String = String.Empty
    ''' <summary>
    ''' Keeps the text rootlocalpath until assigned.
    ''' </summary>
    Public arg_LocalRootPath As String = "rootlocalpath"
    Public arg_NewRootPath As String = String.Empty
    Public arg_PackToInstall As String = String.Empty
    Public arg_giserverVersionLine As String = String.Empty
    Public arg_GideskVersionLine As String = String.Empty
    Public arg_NoMoreModuleToInstall As String = String.Empty

    Public arg_UpdateDbpDisabled As Boolean = False
    Public arg_ForceUpdateGiDesk As Boolean = False
    ' - - - - -

    Public gProNome As String = String.Empty
    ''' <summary>
    ''' Product folder name under GiStorico; it also names the product ini that SaveInstalIni
    ''' copies.
    ''' </summary>
    Public gProDir As String = String.Empty
    ''' <summary>
    ''' Names the staging folder DeleteTempFiles removes and the history file &lt;gStoDir&gt;.ini
    ''' written by SaveInstalIni.
    ''' </summary>
    Public gStoDir As String = String.Empty
    Public gProVer As String = "0.0.0.0"
    Public gDeskMin As String = String.Empty
    Public gServerMin As String = String.Empty
    Public gAcuMin As String = String.Empty
    Public gACURTiniId As String = String.Empty
    Public gACURTiniPath As String = String.Empty

    Public gCOBOLBMPnomi As String = String.Empty
    Public gCOBOLBMPindir As String = String.Empty
    Public gCOBOLBMPoutdir As String = String.Empty
    Public gCOBOLLOADnome As String = String.Empty
    Public gAppTmpDir As String = String.Empty
    Public gPreInstallCobol As String = "no" 'x controlli
    Public gPostInstallCobol As String = "no" 'x controlli
    Public gActionx As String = String.Empty
    Public gUnzipDir As String = String.Empty

    Public gOS As String = String.Empty 'lettura x controlli
    Public gPA As String = String.Empty 'lettura x controlli

    '------------------------------------
    'x backup
    '------------------------------------
    Public gImanager As String = String.Empty
    Public gPostActions As String = String.Empty
    ' - - - - -
    Public gPreCobol As String = String.Empty
    Public gPostCobol As String = String.Empty
    'x aggiornamenti
    Public gSetupLineCmd As String = "null"
    ''' <summary>
    ''' Like gSetupLineCmd, these hold the four-letter text null, not Nothing, until assigned.
    ''' </summary>
    Public gSetupLineParms As String = "null"
    Public gSetupLineMode As String = "null"
    Public gSetupDeleteAfter As String = "null"
    Public gInteractive As Boolean = False
    Public gClientSite As Boolean = False

    Public gServerSiteWin As Boolean = False
    Public gServerSiteUnx As Boolean = False

    Public gAddOnVersionFileName As String = String.Empty
    Public gAddOnName As String = String.Empty

    Public gVfileInstallPath As String = String.Empty

    ''' <summary>
    ''' Builds path strings only and checks no file or folder for existence; any exception is handed
    ''' to Terminate.Dumper with code 6001.
    ''' </summary>
    Public Sub AssignVar()
        Try

            ' Every Gistaller.* path hangs off gv_GISTEMP, so it must already hold the temp root
            ' from the command line.
            gv_GistallerTmpDir = gv_GISTEMP + Konstants.k__dsp + _
                "Gistaller.tmp"
            gv_GistallerDbgDir = gv_GISTEMP + Konstants.k__dsp + _
                "Gistaller.hdebug"
            gv_GisTmpInfoserverDir = gv_GISTEMP + Konstants.k__dsp + _
                "Gistaller.tmp" + Konstants.k__dsp + "infoserver"
            gv_GisTmpPregisIniPath = gv_GISTEMP + Konstants.k__dsp + _
                "Gistaller.tmp" + Konstants.k__dsp + _
                "Gistaller.boot" + Konstants.k__dsp + "PreGis.ini"
            gv_gistlockpath = gv_GISTEMP + Konstants.k__dsp + _
                "Gistaller.locks" + Konstants.k__dsp + "Gistaller.lock"
            ' The timestamp is taken once, when this runs. Its separators become dots, since a
            ' file name holds no colon. Milliseconds are padded to three digits, so 7 becomes "007".
            gv_LogFilePath = gv_GISTEMP + Konstants.k__dsp + _
                "Gistaller.logs" + Konstants.k__dsp + _
                "logserver" + Konstants.k__dsp + _
                "gisupdate_" + Now.ToLongTimeString().Replace(":", ".") + "." + Now.Millisecond.ToString().PadLeft(3, "0"c) + ".log"

            ' The Fx_ComposeBTdir result is joined straight to giserver, with no separator added
            ' here.
            gv_giserverdir = _
                Fx_ComposeBTdir() & _
                "giserver"
            gv_AliasFilePath = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "acucon" + Konstants.k__dsp + _
                COBOL.VersionFolder + Konstants.k__dsp + _
                "config" + Konstants.k__dsp + _
                "acualias.ini"
            gv_AliastmpFilePath = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "acucon" + Konstants.k__dsp + _
                COBOL.VersionFolder + Konstants.k__dsp + _
                "config" + Konstants.k__dsp + _
                "acualias.ini.tmp"
            ' The ${sigla} token stays in the text as written; this method does not substitute it.
            gv_dbpappdir = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "dbp" + Konstants.k__dsp + _
                "sigle" + Konstants.k__dsp + _
                "${sigla}"
            gv_AcuthinIniPath = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "ini" + Konstants.k__dsp + _
                "ACURT.Gistaller.ini"
            gv_VserverDir = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "ver"
            gv_VserverFilepath = _
                   gv_VserverDir + Konstants.k__dsp + _
                   "v_server.ini"
            ' The only path here rooted at Fx_ComposeAPdir, and a separator is added after it,
            ' unlike the Fx_ComposeBTdir paths.
            gv_VgideskFilepath = _
                   Fx_ComposeAPdir() + Konstants.k__dsp + _
                   "GiStorico" + Konstants.k__dsp + _
                   "GiDesk" + Konstants.k__dsp + _
                   "upd" + Konstants.k__dsp + _
                   "GiDeskUpd.ini"
            gv_patchtmpdir = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "tmp" + Konstants.k__dsp + _
                "patch"
            'gisroot.ini
            gv_GisrootiniPath = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "ini" + Konstants.k__dsp + _
                "gisroot.ini"
            gv_GisrootDbpLocalPath = _
                Fx_ComposeBTdir() & _
                "giserver" + Konstants.k__dsp + _
                "dbp" + Konstants.k__dsp + _
                "sigle" + Konstants.k__dsp + _
                "${sigla}" + Konstants.k__dsp + _
                "gisroot.ini"
            ' Both return-parameter files lie in gv_GistallerTmpDir, which is why that field is
            ' assigned first, at the top of this method.
            gv_GISTx_rtnpath = gv_GistallerTmpDir + Konstants.k__dsp + _
                "rtnparms\GISTx.rtn"
            gv_UPD_rtnpath = gv_GistallerTmpDir + Konstants.k__dsp + _
                "rtnparms\gisupdate.rtn"

            gv_gistparmspath = gv_GistallerTmpDir + Konstants.k__dsp + _
                    "ini" + Konstants.k__dsp + _
                    "gist0000_parms.ini"

        Catch ex As Exception
            Terminate.Dumper(6001, "[>>>Sub AssignVar()<<<]" & Chr(13) & Chr(10) & ex.Message)
        End Try
    End Sub
End Module
