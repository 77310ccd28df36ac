' Holds the shared names the rest of the program builds paths, INI content, marker files and
' command lines from: file and folder names, relative paths with ${...} placeholders, %...% and
' <...> tags, INI section headers with @PROP:: keys, exit codes and log prefixes. Most members are
' Const, so their string concatenations are folded at compile time and copied into every assembly
' that references them, and changing one means rebuilding those callers too. The non-Const fields
' are arrays or values computed at run time, and they are initialized when the module is first
' used. Many constants are built from others, some declared further down or spelled in another
' case, and VB resolves these references regardless of order or letter case as long as they form
' no cycle. System.IO is imported only for Path.
Imports System.IO

Public Module Konstants
    Public Const signOn_0 As String = ""
    Public Const signOn_1 As String = "(C) 2005 - 2017 Valdetia Lab srl"
#Region " KONSTANTS ... "
    ''' <summary>
    ''' Typed String but filled from a Char, which relies on VB's widening conversion from Char to
    ''' String. At run time it holds the platform separator: a backslash on Windows and a slash on
    ''' Unix-like systems. The Const paths below hard-code a backslash and do not follow this field.
    ''' </summary>
    Public k__dsp As String = Path.DirectorySeparatorChar
    ''' <summary>
    ''' Lowercase folder names. Both the old "mpcache" cache name and the current "$minipatch$" name
    ''' appear here, matching the last segments of k__OLDgideskmpcache and k__gideskmpcache. Arrays
    ''' cannot be Const in VB, so these lists are ordinary shared fields, and any code can overwrite
    ''' their elements.
    ''' </summary>
    Public k__specialdirs() As String = {"gis", "mpcache", "$minipatch$", "gisarchivia"}
    ''' <summary>
    ''' Four lowercase spellings of the same two words: with and without a space, and in both word
    ''' orders.
    ''' </summary>
    Public k__oldbadirs() As String = {"nuova sigla", "nuovasigla", "sigla nuova", "siglanuova"}
    ''' <summary>
    ''' Unlike k__specialdirs, each entry starts with a backslash, so it can be appended to a root
    ''' that has no trailing separator. For example, "D:\GIS" &amp; "\gisbil" gives "D:\GIS\gisbil".
    ''' </summary>
    Public k__PermanentGisDirs() As String = {"\gisbil", "\gisfile"}
    ''' <summary>
    ''' Uppercase product codes. Every entry also appears in k__IllegalDirs, and k__appbase repeats
    ''' the first entry as a separate Const.
    ''' </summary>
    Public k__ProductList() As String = {"GISBASE", _
                                         "GISPAGHE", _
                                         "GISCONTA", _
                                         "GISAZIENDA", _
                                         "GIS770", _
                                         "GIS730", _
                                         "GISPARCE", _
                                         "GISANTIR", _
                                         "GISREDDITI"}
    ''' <summary>
    ''' Names are stored in uppercase, so a match is case-insensitive only if the caller compares
    ''' that way. The line starting with LABOURSYSTEM ends in a comma without an underscore and
    ''' still compiles, because VB allows implicit line continuation after a comma.
    ''' </summary>
    Public k__IllegalDirs() As String = {"SIGLA", "TEMP", "TMP", _
                                         "LOG", "LOGS", "INI", _
                                         "WINDOWS", "SYSTEM", "SYSTEM32", "SYSTEM64", _
                                         "WWW", "LINUX", _
                                         "LABOURSYSTEM",
                                         "ASTREA", "VERTICE", _
                                         "VALDETIA", "VALDETIALAB", "VALDETIACOM", _
                                         "RCOM", "RLAB", _
                                         "NETHESIS", _
                                         "GISTECNO", _
                                         "GISBASE", "GISPAGHE", "GISCONTA", "GISAZIENDA", "GIS770", "GIS730", "GISPARCE", "GISANTIR", "GISREDDITI", _
                                         "GISAGGIORNA", "GISTORICO", "GISUPDATE", _
                                         "GIS", "GIDESK", "GISERVER", _
                                         "GISTALLER", "GISINSTALLER", "GISPACKER", _
                                         "GISWEB", "WEBGIS", _
                                         "GISFILE", "GISARCHIVIA", "GISBIL", "GISBILA", "GISBILANCI", "GISBILASERVER", "GISBILACLIENT", _
                                         "INAZ", "IPSOA", "OSRA", "ZUCHETTI", "GIOTTO", _
                                         "TEAMSYSTEM", "TEAMSY", _
                                         "PAGHE", "CED", "CEDV", "MULTI", _
                                         "EPAGHE", "E-PAGHE", "LS-PAGHE", "LS-FILE", "LSPAGHE", "LSFILE", _
                                         "ASCONTA", "ASREDDI", _
                                         "ISCOBOL", "JAVA", "JRE", "JVM", "JDK", "CTREE", _
                                         "VERYANT"}
    ''' <summary>
    ''' A single comma-separated String rather than an array, all lowercase with no spaces.
    ''' Splitting it on k__parmdelimc therefore yields the individual words with nothing to trim.
    ''' </summary>
    Public k__IllegalWords As String = "java,jre,jvm,jdfk,ctree,system,window,boot,tmp,temp,www,linux,ini,fine,nodo,app,sigla,parent,id,net,desk,exe,menu,cmd,xml,version,encoding,standalone,no,si,alias,xmlns,rcl,name,program,cobol,iscobol,configuration,acurt,show,warning,working,directoryinfo,nome,radice,path,config,instal,gidesk,giserver,acu,min,max,tipo,time,fug,ftp,file,code,gistudio,gis"
    '//  xxxxxxxxxxxxxxxxxxxxxxxx
    '//  x                      x
    '//  x   FILES CONSTANTS    x
    '//  x                      x
    '//  xxxxxxxxxxxxxxxxxxxxxxxx
    Public Const k__acualiasTmpName As String = "acualias.ini" & ".tmp"
    Public Const k__acualiasgistini As String = "acualias_gist.ini"
    Public Const k__acualiasini As String = "acualias.ini"
    ''' <summary>
    ''' The ${aver} placeholder stands for the version folder, and the file name is written
    ''' literally rather than taken from k__acualiasini. With the k__defaultacufolder value
    ''' substituted, the path reads giserver\acucon\900\config\acualias.ini.
    ''' </summary>
    Public Const k__acualiasrelpath As String = "giserver\acucon\${aver}\config\acualias.ini"
    Public Const k__acucon As String = "acucon"
    Public Const k__acuconnect As String = "acuconnect"
    ''' <summary>
    ''' The "900" folder is a literal, the same text as k__defaultacufolder. This path and the next
    ''' two differ only in their second segment: acucon, acurun or acuthin.
    ''' </summary>
    Public Const k__acuconv9reldir As String = "giserver" & "\" & "acucon" & "\" & "900" & "\" & "bin"
    Public Const k__acurunv9reldir As String = "giserver" & "\" & "acurun" & "\" & "900" & "\" & "bin"
    Public Const k__acuthinv9reldir As String = "giserver" & "\" & "acuthin" & "\" & "900" & "\" & "bin"
    Public Const k__AcuCorp As String = "AcuCorp"
    Public Const k__acurclexe As String = "acurcl.exe"
    Public Const k__acurclini As String = "acurcl.ini"
    Public Const k__acurcllog As String = "acurcl.log"
    Public Const k__ACURTGistallerini As String = "ACURT.Gistaller.ini"
    Public Const k__ACURTini As String = "ACURT.ini"
    Public Const k__ACURTiniRelPath As String = "LS_FILE" & "\" & "ini" & "\" & "ACURT.ini"
    Public Const k__acurun As String = "acurun"
    Public Const k__acuthin As String = "acuthin"
    Public Const k__acucvm As String = "acucvm"
    Public Const k__RemoveACcmd As String = "RemoveAC.cmd"
    Public Const k__defaultacufolder As String = "900"
    ''' <summary>
    ''' The port is kept as text, not an Integer, so code that needs a number has to parse it; for
    ''' example, Integer.Parse gives 16001.
    ''' </summary>
    Public Const k__DefaultAcuPort As String = "16001"
    Public Const k__localhost As String = "LOCALHOST"
    Public Const k__gisacuini As String = "GIS_acu.ini"
    Public Const k__config As String = "config"
    ''' <summary>
    ''' Two file names joined by the same comma as k__parmdelim, so splitting on k__parmdelimc
    ''' yields "GIST0006.acu" and "GIST0007.acu".
    ''' </summary>
    Public Const k__CblMasterUpdater As String = "GIST0006.acu,GIST0007.acu"
    Public Const k__UMstandard As String = "STANDARD"
    '//  GISTUDIO2
    Public Const k__Applicativi As String = "AP"
    Public Const k__ARKIVEZIPfoldername As String = "ARKIVE"
    Public Const k__autosetup As String = "autosetup"
    Public Const k__BaseTech As String = "BT"
    Public Const k__DefaultSubprod As String = "Applicativo"
    Public Const k__Desktop_shortname As String = "GIS"
    Public Const k__DOCZIPfoldername As String = "DOC"
    Public Const k__configbk As String = "configbk"
    Public Const k__dbp As String = "dbp"
    ''' <summary>
    ''' Condition keywords stored as plain text in the exact casing shown. This module does no
    ''' parsing or matching of them.
    ''' </summary>
    Public Const k__cond_rpn As String = "RPN"
    Public Const k__cond_or As String = "OR"
    Public Const k__cond_and As String = "AND"
    Public Const k__cond_not As String = "NOT"
    Public Const k__cond_IfGroupSel As String = "IfGroupSelected"
    Public Const k__cond_IsLocal As String = "IsLocal"
    Public Const k__cond_IsGiDeskFull As String = "IsGiDeskFull"
    Public Const k__cond_IsGiDeskUpdate As String = "IsGiDeskUpdate"
    Public Const k__cond_IsPreReqServer As String = "IsPreReqServer"
    '//  GISFILEZILLA
    Public Const k__filezillaserver As String = "FileZillaServer"
    Public Const k__filezillaserverexe As String = "FileZilla Server.exe"
    Public Const k__filezillaserverxml As String = "FileZilla Server.xml"
    ''' <summary>
    ''' Built from k__filezillaserverxml with ".GiSave" appended, so it follows that name if it
    ''' changes.
    ''' </summary>
    Public Const k__filezillaserverxmlsave As String = k__filezillaserverxml & ".GiSave"
    Public Const k__FZserviceName As String = "FileZilla Server"
    Public Const k__filezillexe As String = "FileZilla.exe"
    Public Const k__GISftpini As String = "GIS_ftp.ini"
    Public Const k__ftp As String = "ftp"
    '//  IM PRESET ... idem gistaller!
    Public Const k__IM_PREREQ As String = "IM_PreReq"
    Public Const k__IM_SYSPRE As String = "IM_SYSPRE"
    Public Const k__IM_JDKSYS As String = "IM_JDKSYS"
    Public Const k__IM_JRESYS As String = "IM_JRESYS"
    '//  GROUPS ... idem gistaller!
    Public Const k__GRP_FZserver As String = "GRP_filezillaserver"
    Public Const k__GRP_ACUconnect As String = "GRP_acuconnect"
    Public Const k__GRP_giscommon As String = "GRP_giscommon"
    Public Const k__GRP_lsolve As String = "GRP_lsolve"
    '//  GISLIVE exe
    Public Const k__lsolveproc As String = "LiveLet"
    Public Const k__lsolvename As String = "LiveResolve"
    ''' <summary>
    ''' Built from k__lsolvename, giving "LiveResolve.exe". k__lsolveproc above holds a different
    ''' name.
    ''' </summary>
    Public Const k__lsolvexe As String = k__lsolvename & ".exe"
    Public Const k__lsolvedeskname As String = "Assistenza GIS"
    '//  GISLIVE files
    Public Const k__GAbadterminate As String = k__gisupdates & "\" & "GISLIVE.BadTerminate"
    ''' <summary>
    ''' Result is "GisUpdates\GISLIVE.IsInProgress", the relative form of k__gisliveisinprogres.
    ''' </summary>
    Public Const k__GAinprogress As String = k__gisupdates & "\" & "GISLIVE.IsInProgress"
    '//  GIDESK sections
    Public Const k__GiDesk_UiniName As String = "GiDeskUpd.ini"
    Public Const k__GiDesk_UlstName As String = "GiDeskUpd.lst"
    Public Const k__GiDesk_OnUpdateFlag As String = "GiDeskOnUpdate.flag"
    Public Const k__GideskName As String = "GiDesk"
    Public Const k__Gidesktecnoname As String = k__GideskName & "_TECNO"
    ''' <summary>
    ''' The ${sigla} placeholder is the same text as k__Ssigla, written out literally. Substituting
    ''' a code such as ABC gives "GiDesk\ABC", and gives "GiDesk\ABC\ini\sigla.ini" on the next
    ''' line.
    ''' </summary>
    Public Const k__gidesksigla As String = "GiDesk" & "\" & "${sigla}"
    Public Const k__gidesksiglaini As String = "GiDesk" & "\" & "${sigla}" & "\" & "ini" & "\" & "sigla.ini"
    ''' <summary>
    ''' Starts with a ${btroot} placeholder and ends in the same file name as k__SiglaIniName. It
    ''' points at the fixed Gis folder instead of a ${sigla} one.
    ''' </summary>
    Public Const k__gideskGISiglaini As String = "${btroot}" & "\" & "GiDesk" & "\" & "Gis" & "\" & "ini" & "\" & "sigla.ini"
    Public Const k__gideskgis As String = k__GideskName & "\" & "Gis"
    ''' <summary>
    ''' Old and current cache folders: "GiDesk\MPcache" and "GiDesk\$minipatch$". The lowercase
    ''' forms of both last segments are listed in k__specialdirs.
    ''' </summary>
    Public Const k__OLDgideskmpcache As String = k__GideskName & "\" & "MPcache"
    Public Const k__gideskmpcache As String = k__GideskName & "\" & "$minipatch$"
    Public Const k__gideskmpini As String = k__GideskName & "\" & "$minipatch$" & "\" & "GiDeskMP.ini"
    ''' <summary>
    ''' Uses k__gideskmenuname from the next line, giving "GiDeskMenu.exe". k__gideskstartexe uses
    ''' k__gideskstartname in the same forward way.
    ''' </summary>
    Public Const k__gideskmenuexe As String = k__gideskmenuname & ".exe"
    Public Const k__gideskmenuname As String = "GiDeskMenu"
    Public Const k__gideskstartexe As String = k__gideskstartname & ".exe"
    ''' <summary>
    ''' Chains two constants: "GiDeskStart" &amp; ".exe" &amp; ".bak" gives "GiDeskStart.exe.bak",
    ''' so the backup keeps the full executable name as its stem.
    ''' </summary>
    Public Const k__gideskstartbak As String = k__gideskstartexe & ".bak"
    Public Const k__gideskstartname As String = "GiDeskStart"
    ''' <summary>
    ''' Gives "GiDesk.upd". k__GiDeskMP_dir below follows the same pattern and gives "GiDesk.mp".
    ''' </summary>
    Public Const k__GiDeskUpd_dir As String = k__GideskName & ".upd"
    ''' <summary>
    ''' Holds the same text as k__GiDesk_UiniName but is a separate literal, so the two can drift
    ''' apart if only one is edited.
    ''' </summary>
    Public Const k__DVDgdkUiniName As String = "GiDeskUpd.ini"
    Public Const k__GiDeskMP_dir As String = k__GideskName & ".mp"
    ''' <summary>
    ''' Resolves to "${GIDESKgis}\System\GiDeskStart\GiDeskStart.exe". The literal "System" matches
    ''' k__System, and the next line differs only by the .bak suffix.
    ''' </summary>
    Public Const k__GDstartexeAliasPath As String = "${GIDESKgis}" & "\" & "System" & "\" & k__gideskstartname & "\" & k__gideskstartexe
    Public Const k__GDstartbakAliasPath As String = "${GIDESKgis}" & "\" & "System" & "\" & k__gideskstartname & "\" & k__gideskstartbak
    '//  GISAGGIORNA
    Public Const k__GisAggiorna As String = "GiSaggiorna"
    '//  GISASSIST
    Public Const k__GisAssistName As String = "GisAssist"
    ''' <summary>
    ''' Evaluates to "GisAssist\GisAssist.exe", a folder and an executable with the same name.
    ''' </summary>
    Public Const k__GisAssistAsyncRun As String = k__GisAssistName & "\" & k__GisAssistName & ".exe"
    Public Const k__WASinprogress As String = k__GisAssistName & "\" & "WAS.IsInProgress"
    '//  GISEA lock
    Public Const k__GISealock As String = "GISea.lock"
    '//  GISDUMPER
    Public Const k__GISDUMPERpath As String = "C:" & "\" & "GISDUMPER.TXT"
    '//  GISEXPAND (patch dir temporaneo)
    Public Const k__GISEXPAND As String = "$GISEXPAND$"
    '//  GISALLDIAG
    Public Const k__GISalldiag As String = "HSWDIAG*.flag"
    '//  GISERVER
    Public Const k__giserver_UiniName As String = "giserverUpd.ini"
    Public Const k__giserverMPini As String = "giserverMP.ini"
    Public Const k__giservername As String = "giserver"
    Public Const k__giservertecnoname As String = k__giservername & "_TECNO"
    Public Const k__giservertmp As String = k__giservername & "\" & "tmp"
    ''' <summary>
    ''' Gives "giserver\dbp\sigle". The last segment is the same text as k__sigle but written
    ''' literally.
    ''' </summary>
    Public Const k__giserverdbpsig As String = k__giservername & "\" & k__dbp & "\" & "sigle"
    ''' <summary>
    ''' Uses k__ModeRemote from further down: "giserver\tmp" &amp; "." &amp; "Remote" gives
    ''' "giserver\tmp.Remote". That is a sibling of the tmp folder, not a subfolder.
    ''' </summary>
    Public Const k__giservertmprem As String = k__giservertmp & "." & k__ModeRemote
    Public Const k__giserverupd_dir As String = k__giservername & ".upd"
    ''' <summary>
    ''' The two listasigle.ini paths differ only by the extra loc folder. Both repeat the
    ''' k__listasigleini file name literally.
    ''' </summary>
    Public Const k__giserveriloclspath As String = "giserver" & "\" & "ini" & "\" & "loc" & "\" & "listasigle.ini"
    Public Const k__giserverilspath As String = "giserver" & "\" & "ini" & "\" & "listasigle.ini"
    Public Const k__giserverootinipath As String = "giserver" & "\" & "ini" & "\" & "gisroot.ini"
    '//  GIS LIVE
    Public Const k__gislibebadterm As String = "GISLIVE.BadTerminate"
    Public Const k__gisliveexe As String = "GisLive.exe"
    Public Const k__gisliveisinprogres As String = "GISLIVE.IsInProgress"
    Public Const k__gislivelock As String = "GISLIVE.lock"
    Public Const k__gisliveokrtn As String = "GISLIVE.ok.rtn"
    Public Const k__gisliveini As String = "GisLive.ini"
    Public Const k__gislivename As String = "GisLive"
    Public Const k__webclientupexe As String = "WebClientUpdate.exe"
    Public Const k__webclientupparmname As String = "webclientupdateParms.txt"
    '//  GISMENU
    Public Const k__gismenu_app As String = "gismenu_app.ini"
    Public Const k__gismenu_appl As String = "gismenu_app_locale.ini"
    Public Const k__gismenu_apps As String = "gismenu_app_server.ini"
    Public Const k__gismenu_base As String = "gismenu_base.ini"
    Public Const k__gismenu_admin As String = "gismenu_admin.ini"
    '//   G I S   root
    Public Const k__gisparmfilepath As String = "${WorkingDir}\p_${now}.ini"
    Public Const k__gisrootini As String = "gisroot.ini"
    Public Const k__listasigleini As String = "listasigle.ini"
    '//   G I S . I N I
    Public Const k__gisini As String = k__GIS & ".ini"
    '//   S E R V E R
    Public Const k__serverini As String = "server" & ".ini"
    Public Const k__srvlistini As String = "server" & "list.ini"
    ''' <summary>
    ''' The two system-info names differ only in the X or W letter that follows "server".
    ''' </summary>
    Public Const k__sysinfoX As String = "server" & "X" & "" & "_systeminfo.dat"
    Public Const k__sysinfoW As String = "server" & "W" & "" & "_systeminfo.dat"
    Public Const k__srvdat As String = "server_gistudio.dat"
    Public Const k__sysinstdat As String = "SYSINFOINST.dat"
    Public Const k__servergpidat As String = "server_gpi.dat"
    Public Const k__satdat As String = "SAT.dat"
    '//  VERSION
    Public Const k__versioni As String = "version" & ".ini"
    Public Const k__ServerVersionIniName As String = "v_server.ini"
    Public Const k__SiglaIniName As String = "sigla.ini"
    Public Const k__infogiserverini As String = "infogiserver" & ".ini"
    Public Const k__infogistudioini As String = "infogistudio.ini"
    Public Const k__dvdininame As String = "dvd.ini"
    Public Const k__EleProdIniName As String = "ElencoProdotti.ini"
    '//  GISTALLER
    Public Const k__StoInstallIni As String = "Install.ini"
    Public Const k__gistini As String = "gist" & ".ini"
    Public Const k__pregisini As String = "Pre" & "Gis" & ".ini"
    Public Const k__gisbootini As String = "gisboot" & ".ini"
    Public Const k__GistSettingsini As String = "Gist" & "Settings" & ".ini"
    ''' <summary>
    ''' k__gistallername is spelled in lowercase here but declared as k__Gistallername further down.
    ''' VB identifiers ignore case, so every Gistaller* constant in this group resolves to that one
    ''' declaration; for example, k__Gistallerlock gives "Gistaller.lock".
    ''' </summary>
    Public Const k__gistallerini As String = k__gistallername & ".ini"
    Public Const k__Gistallerboot As String = k__gistallername & ".boot"
    Public Const k__gistallerextractlock As String = "gistaller_extract.lock"
    Public Const k__GistallerHdebug As String = k__gistallername & ".hdebug"
    Public Const k__Gistallerlock As String = k__gistallername & ".lock"
    Public Const k__Gistallerlocks As String = k__gistallername & ".locks"
    Public Const k__Gistallerlogs As String = k__gistallername & ".logs"
    Public Const k__Gistallername As String = "Gistaller"
    Public Const k__GISTALLERSYSlog As String = "GISTALLER" & "SYS" & ".log"
    Public Const k__Gistallertmp As String = k__gistallername & ".tmp"
    Public Const k__GistallerBILAtmp As String = k__gistallername & "BILA" & ".tmp"
    '//  GISTUDIO
    Public Const k__GistAuto As String = k__Gistudio & ".auto"
    Public Const k__GistDebuglog As String = "GistDebug" & ".log"
    Public Const k__donotdelete As String = "DoNotDelete"
    Public Const k__setuplog As String = "Setup" & ".log"
    '//  GISTALLER 
    Public Const k__GistallerBinRelDir As String = k__gistallername & "\" & "autosetup" & "\" & k__gistallername & "\" & "WinOS" & "\" & "bin"
    '//  GISTEMP[INST] (usato in gistaller DEVE essere lo stesso)
    Public Const k__TEMPINST As String = k__GISEXPAND
    Public Const k__Gistmp As String = k__GIS & ".tmp"
    '//  GISTORICO 
    Public Const k__Gistorico As String = "GiStorico"
    Public Const k__gistprenoreboot As String = "gisetuppre_noreboot" & ".flag"
    Public Const k__Gistudio As String = "Gistudio"
    Public Const k__APPFOLDER As String = "GISTUDIO"
    '//  GISTUDIO [ G I S U P D A T E ]
    Public Const k__gisupdatename As String = "GisUpdates"
    ''' <summary>
    ''' Has the same value as k__gisupdatename, "GisUpdates". k__GAbadterminate, k__GAinprogress and
    ''' k__RelativeGisUpdates are built from these two.
    ''' </summary>
    Public Const k__gisupdates As String = k__gisupdatename
    Public Const k__SETUPCMD As String = "SETUP.cmd"
    '//  GiDesk -- Java
    Public Const k__GiDeskJavaBase As String = k__gideskgis & "\" & k__System & "\" & "java"
    Public Const k__GiDeskJre7Rel As String = "jre" & "\" & "32" & "\" & "7"
    Public Const k__GiDeskJre8Rel As String = "jre" & "\" & "32" & "\" & "8"
    Public Const k__GiDeskJre8x64Rel As String = "jre" & "\" & "64" & "\" & "8"
    Public Const k__GideskJre7ENV As String = "GISJREC732"
    Public Const k__GideskJre8ENV As String = "GISJREC832"
    Public Const k__GideskJre8x64ENV As String = "GISJREC864"
    '//  Gistaller.INI ...
    Public Const k__igm_Continue As String = "A"
    Public Const k__igm_IsLastGisNextIsNull As String = "C"
    '//   ROOTMODE 
    Public Const k__modo_LocalComputer As String = "(LOCALE: solo per questo pc)"
    Public Const k__modo_Server As String = "(IN RETE: questo pc ha il ruolo di server)"
    Public Const k__NewInstall As String = "Crea Nuova Sigla"
    Public Const k__NewPacKey As String = "$AA_installatore_"
    Public Const k__InstalledSigKey As String = "$zz_storico_"
    Public Const k__infoserver As String = "infoserver"
    Public Const k__logserver As String = "logserver"
    Public Const k__logclient As String = "logclient"
    Public Const k__ProLstName As String = "Prodotti.lst"
    Public Const k__listasiglelst As String = "listasigle.lst"
    ''' <summary>
    ''' Evaluates to "Gistaller.logs\logclient\Gistaller.log". It repeats the text of
    ''' k__Gistallerlogs, k__logclient and the Gistaller name as literals.
    ''' </summary>
    Public Const k__LogRelativePath As String = "Gistaller.logs" & "\" & "logclient" & "\" & "Gistaller.log"
    Public Const k__NOT_A_LocalRootPath As String = "rootlocalpath"
    Public Const k__NOT_A_NewRootPath As String = "NoNewRootPath"
    Public Const k__sourcefixisfile As String = "FILE"
    Public Const k__sourcefixisdir As String = "DIR"
    '//  AGGIORNAMENTISW
    Public Const k__mp As String = "mp"
    ''' <summary>
    ''' Gives "mp.zip" from k__mp.
    ''' </summary>
    Public Const k__mpzip As String = k__mp & ".zip"
    Public Const k__fileszip As String = "files" & ".zip"
    Public Const k__NoReplace As String = "<NoReplace>"
    '//   DIZIONARIO
    Public Const k__sysinfoini As String = "systeminfo" & ".ini"
    Public Const k__cliupini As String = "ClientUpdate" & "s" & ".ini"
    Public Const k__pshell As String = "%shell"
    Public Const k__pwait As String = "%wait"
    Public Const k__pyesno As String = "%yesno"
    Public Const k__pok As String = "%ok"
    Public Const k__pnewwin As String = "%newwin"
    Public Const k__perrdlg As String = "%errdlg"
    ''' <summary>
    ''' Resolves to "%wait,%newwin,%shell": the three flags above joined by the same comma as
    ''' k__parmdelim.
    ''' </summary>
    Public Const k__def_setuplinemode As String = k__pwait & "," & k__pnewwin & "," & k__pshell
    Public Const k__aoum_indipendent As String = "%indipendent"
    Public Const k__aoum_dipendent As String = "%dipendent"
    Public Const k__aoum_shared As String = "%shared"
    ''' <summary>
    ''' Starts with a backslash so it can be appended to a root that has no trailing separator; for
    ''' example, "D:\GIS" &amp; this gives "D:\GIS\GisUpdates". A root that already ends in a
    ''' backslash would produce a doubled one.
    ''' </summary>
    Public Const k__RelativeGisUpdates As String = "\" & k__gisupdatename
    Public Const k__rtnparms As String = "rtnparms"
    ''' <summary>
    ''' Each return-file path sits under the rtnparms folder; for example, this one gives
    ''' "rtnparms\gistatus.rtn".
    ''' </summary>
    Public Const k__rtnpgistatus As String = k__rtnparms & "\" & "gistatus.rtn"
    Public Const k__rtnpGISTx As String = k__rtnparms & "\" & "GISTx.rtn"
    Public Const k__rtnpgisupdate As String = k__rtnparms & "\" & "gisupdate.rtn"
    '//  GISTALLER ....
    Public Const k__GISTparmfile As String = "gist" & "0000" & "_parms" & "." & "ini"
    '//  GisStart
    Public Const k__StartMenu_Admin_shortname As String = "GIS - Amministrazione"
    Public Const k__StartMenu_App_shortname As String = "GIS"
    Public Const k__StartMenu_Autostart_shortname As String = "Valdetia - Avvio Automatico GIS"
    ''' <summary>
    ''' Begins with a space so it can follow an executable path directly; for example, "app.exe"
    ''' &amp; this gives "app.exe /modo:auto".
    ''' </summary>
    Public Const k__StartMenu_ModeAuto As String = " /modo:auto"
    ''' <summary>
    ''' Declared without an As clause. A Const takes its type from its initializer, so this and the
    ''' next icon name are still Strings.
    ''' </summary>
    Public Const k__DesktopIcon_STANDARD = "Rdesk.ico"
    Public Const k__DesktopIcon_LSOLVE = "LiveResolve32x32.ico"
    '//  STORICO ROOT (mai)
    Public Const k__StoricoRoot As String = "${" & "GISTUDIO" & "}/GiStorico"
    Public Const k__SYSgislivedir As String = k__System & "\" & "GisLive"
    Public Const k__SYSgisassistdir As String = k__System & "\" & "GisAssist"
    Public Const k__gisadminexeRelDir As String = "System32" & "\" & "gisadmin.exe"
    '//   S I G L E
    Public Const k__Ssigla As String = "${" & "sigla" & "}"
    Public Const k__SiglaGis As String = "Gis"
    Public Const k__siglains As String = "sigla" & ".ins"
    Public Const k__siglaoffline As String = " - (non accessibile)"
    Public Const k__SiglaRoot As String = "Elenco sigle"
    ''' <summary>
    ''' Tags built as "$" &amp; word: "$root", "$sigla", "$all", and "$new" further down.
    ''' </summary>
    Public Const k__SiglaRootTag As String = "$" & "root"
    Public Const k__SiglaTag As String = "$" & "sigla"
    Public Const k__SiglaTutte As String = "Tutte le Sigle"
    Public Const k__SiglaTutteTag As String = "$" & "all"
    Public Const k__sigle As String = "sigle"
    Public Const k__tag_NewInstall As String = "$" & "new"
    Public Const k__tag_afolder As String = "%afolder%"
    Public Const k__tag_gistemp As String = "%gistemp%"
    Public Const k__tag_gsd As String = "%gsd%"
    Public Const k__tag_serverip As String = "%serverip%"
    Public Const k__tag_servername As String = "%servername%"
    Public Const k__tag_acurclport As String = "%acurclport%"
    Public Const k__tag_Pcaller As String = "<caller>"
    Public Const k__tag_Pdelim As String = "<delim>"
    Public Const k__tag_Pfx As String = "<fx>"
    Public Const k__tag_Pparms As String = "<parms>"
    Public Const k__tag_Pporta As String = "<porta>"
    Public Const k__tag_Pserver As String = "<server>"

    Public Const k__tag_AutoListViewItem As String = "@utoitem"
    '//  prodotto
    Public Const k__POSTACT_osrebootandcont As String = "OSrebootAndContinue"
    Public Const k__POSTACT_gistallerestart As String = "GISTrestart"
    Public Const k__POSTACT_clientrebootAtEnd As String = "CLIrebootAtEnd"
    ''' <summary>
    ''' Integer exit codes. &amp;H7FFFFFFF is 2147483647 (Integer.MaxValue), &amp;H7FFFFFDF is 32
    ''' less (2147483615) and &amp;H7FFFFFBF is 64 less (2147483583). All three are positive and
    ''' distinct from the 0 and 1 codes.
    ''' </summary>
    Public Const k__TERMINATE_AutoRestartGistaller As Integer = &H7FFFFFFF
    Public Const k__TERMINATE_CriticalError As Integer = &H7FFFFFDF
    Public Const k__TERMINATE_GenericError As Integer = 1
    Public Const k__TERMINATE_NOerror As Integer = 0
    Public Const k__TERMINATE_UserExit As Integer = &H7FFFFFBF
    Public Const k__ModeInteractive As String = "Interactive"
    Public Const k__ModeRemote As String = "Remote"
    Public Const k__Shared As String = "Shared"
    '//  UMprefix
    Public Const k__patch As String = "patch"
    Public Const k__pre As String = "pre"
    Public Const k__ver As String = "ver"
    Public Const k__null As String = "null"
    Public Const k__no As String = "no"
    '//  [gisdirs]
    Public Const k__ini As String = "ini"
    ''' <summary>
    ''' ".ini" with the leading dot, unlike k__ini, which has none.
    ''' </summary>
    Public Const k__pini As String = "." & "ini"
    Public Const k__bin As String = "bin"
    Public Const k__code As String = "code"
    Public Const k__loc As String = "loc"
    Public Const k__tmp As String = "tmp"
    ''' <summary>
    ''' Dot-prefixed names ".tly" and ".tmy". k__tlyfile is the separate "tly.zip" name.
    ''' </summary>
    Public Const k__tlydir As String = "." & "tly"
    Public Const k__tmydir As String = "." & "tmy"
    Public Const k__tlyfile As String = "tly" & ".zip"
    Public Const k__guidfile As String = "gis" & ".guid"
    ''' <summary>
    ''' No As clause, so the Const is a String taken from its initializer, ".GPIACU".
    ''' </summary>
    Public Const k__gpiacudir = "." & "GPI" & "ACU"
    Public Const k__upd As String = "upd"
    Public Const k__user As String = "user"
    Public Const k__log As String = "log"
    Public Const k__ico As String = "ico"
    Public Const k__sfx As String = "${" & "sfx" & "}"
    Public Const k__starzip As String = "*.zip"
    Public Const k__System As String = "System"
    ''' <summary>
    ''' Gives "$testgisdir.tmp" through k__tmp.
    ''' </summary>
    Public Const k__testpath As String = "$testgis" & "dir" & "." & k__tmp
    Public Const k__TempVar As String = "TEMP"
    ''' <summary>
    ''' Gives "%TEMP%", the cmd-style reference to the TEMP variable.
    ''' Environment.ExpandEnvironmentVariables turns it into the actual folder path.
    ''' </summary>
    Public Const k__TempVarCmd As String = "%" & k__TempVar & "%"
    Public Const K__defaultSession As String = "Console"
    Public Const k__GIS As String = "GIS"
    ''' <summary>
    ''' k__timeoutsecs is 7200 seconds, two hours, which equals 1440 intervals of
    ''' k__PollingIntervalsecs at 5 s each. k__srvsleep has the same number, but its name gives no
    ''' unit.
    ''' </summary>
    Public Const k__srvsleep As Integer = 7200
    Public Const k__timeoutsecs As Integer = 7200
    Public Const k__SuspendIntervalsecs As Integer = 1
    Public Const k__PollingIntervalsecs As Integer = 5
    Public Const k__versionzero As String = "0" & "." & "0" & "." & "0" & "." & "0"
    Public Const k__versionmax As String = "9999" & "." & "0" & "." & "0" & "." & "0"
    '//   GIS [VERSION INFO]
    Public Const k__versioninfosection As String = "[" & k__VERSIONINFO & "]"
    ''' <summary>
    ''' Each initag is a key name plus "=", for example "V_PATH=", so a value can follow it on the
    ''' same line. k__initag_usemode writes its key literally instead of using a constant.
    ''' </summary>
    Public Const k__initag_vpath As String = k__vpath & "="
    Public Const k__initag_vmin As String = k__vminima & "="
    Public Const k__initag_vrel As String = k__vrelease & "="
    Public Const k__initag_usemode As String = "UsingMode" & "="
    Public Const k__initag_SERVERversion As String = k__vgiserver & "="
    Public Const k__versioninfo As String = "VERSIONINFO"
    Public Const k__versionname As String = "PROGRAMNAME"
    Public Const k__vminima As String = "V_MINIMA"
    Public Const k__vrelease As String = "V_RELEASE"
    Public Const k__vgiserver As String = "V_GISERVER"
    Public Const k__vpath As String = "V_PATH"
    Public Const k__pregiserver As String = "PREGISERVER"
    Public Const k__pregidesk As String = "PREGIDESK"
    '//  UNIX/BIN ...
    Public Const k__unxbinMasterUpdater As String = "xbin4upd.zip,setupxbin.shell"
    Public Const k__UnxOS As String = "UnxOS"
    Public Const k__winbinMasterUpdater As String = "@a-GisWindows.exe,@b-gisupdate.exe,@b-GisHelperFx.dll,@b-GisIniFile.dll,@b-GisTypeLib.dll,@b-GSysFile.dll,@b-ICSharpCode.SharpZipLib.dll,@b-GiSystemInfo.dll"
    Public Const k__WinOS As String = "WinOS"
    Public Const k__WinOSx32 As String = "WinOSx32"
    Public Const k__WinOSx64 As String = "WinOSx64"
    Public Const k__wrun32exe As String = "wrun32" & "." & "exe"
    '//  TABELLA SERVER ...
    Public Const k__YESrebootOSserver As String = "888"
    Public Const k__YESrestartgistaller As String = "777"
    Public Const k__YESstoregidesk As String = "401"
    Public Const k__YESupandstore As String = "411"
    Public Const k__YESupdategiserver As String = "410"
    Public Const k__NOupdate As String = "400"
    Public Const k__manuallyUpdatePRE As String = "2048"
    Public Const k__manuallyUpdateALL As String = "3072"
    Public Const k__swapstr As String = "<" & "swap" & ">"
    ''' <summary>
    ''' ChrW(124) is '|', ChrW(44) is ',' and ChrW(34) is the double quote. k__parmdelimc is the
    ''' Char form of k__parmdelim for Char-based calls such as String.Split, while k__QUOTES is a
    ''' String so it concatenates directly.
    ''' </summary>
    Public Const k__concat As Char = ChrW(124)
    Public Const k__parmdelim As String = ","
    Public Const k__parmdelimc As Char = ChrW(44)
    Public Const k__QUOTES As String = ChrW(34)
    Public Const k__appbase As String = "GISBASE"
    ''' <summary>
    ''' Bracketed log prefixes. The three sepline constants below differ in their first five
    ''' characters: underscores, "&gt;&gt;&gt;&gt;&gt;" or "&lt;&lt;&lt;&lt;&lt;".
    ''' </summary>
    Public Const k__msg_ERROR As String = "[>>>ERROR<<<]"
    Public Const k__msg_WARNING As String = "[>>>WARNING<<<]"
    Public Const k__msg_ASSUME As String = "[>>>ASSUME<<<]"
    Public Const k__msg_SIGNAL As String = "[>>>SIGNAL<<<]"
    Public Const k__msg_MOD As String = "[>>>MOD<<<]"
    Public Const k__msg_EXCEPTION As String = "[>>>EXCEPTION<<<]"
    Public Const k__msg_CONTINUE As String = "[>>>CONTINUE<<<]"
    Public Const k__msg_UNCOMMITED As String = "[>>>UNCOMMITTED<<<]"
    Public Const k__msg_CRITICAL As String = "[>>>CRITICAL ERROR<<<]"
    Public Const k__msg_INNEREX As String = "[>>>INNER EXCEPTION<<<]_____________________________________________________________________________________"
    Public Const k__GIEmsg As String = "[>>> Gistaller Internal Error <<<] "
    Public Const k__sepline As String = "________________________________________________________________________________________________________"
    Public Const k__sepline_entry As String = ">>>>>___________________________________________________________________________________________________"
    Public Const k__sepline_exit As String = "<<<<<___________________________________________________________________________________________________"
    '//   C O M A N D I
    Public Const k__RemoteCmd_F6XEXCLUDEYN As String = "f6X(excludeyn)"
    '//  OS
    Public Const k__SW_HIDE As Integer = &H0
    Public Const k__SW_SHOWMINIMIZED As Integer = &H2
    Public Const k__SW_SHOWNOACTIVATE As Integer = &H4
    Public Const k__SW_MINIMIZE As Integer = &H6
    Public Const k__SW_SHOWMINNOACTIVE As Integer = &H7
    Public Const k__SW_FORCEMINIMIZE As Integer = &HB
    Public Const k__oslabel_winXP As String = "WXP"
    Public Const k__oslabel_win2003 As String = "W2003"
    Public Const k__oslabel_win2003R2 As String = "W2003R2"
    ''' <summary>
    ''' Each banner line starts with ";", the INI comment marker, so written in order from 01 to 09
    ''' they form one comment block. k__gsyswarn08 ends after "Last GSYSupdate: " and needs its
    ''' value appended.
    ''' </summary>
    Public Const k__gsyswarn01 As String = ";------------------------------------------------------------------------------------;"
    Public Const k__gsyswarn02 As String = ";               NON MODIFICARE / COPIARE / CANCELLARE  QUESTO FILE !!                ;"
    Public Const k__gsyswarn03 As String = ";                                                                                    ;"
    Public Const k__gsyswarn04 As String = ";Le modifiche manuali impediranno il corretto funzionamento di GIS                   ;"
    Public Const k__gsyswarn05 As String = ";                                                                                    ;"
    Public Const k__gsyswarn06 As String = ";Copyright (C) 2005-2016 Valdetia Lab srl                                            ;"
    Public Const k__gsyswarn07 As String = ";------------------------------------------------------------------------------------;"
    Public Const k__gsyswarn08 As String = ";" & "Last GSYSupdate: "
    Public Const k__gsyswarn09 As String = ";------------------------------------------------------------------------------------;"
    Public Const k__SECTION_VERSION As String = "[SECTION_VERSION]"
    Public Const k__GSYSMINIMAL As String = "@PROP::GSYSMINIMAL="
    Public Const k__GISDVDLEVEL As String = "@PROP::DVDLEVEL="
    Public Const k__SECTION_OS As String = "[SECTION_OS]"
    Public Const k__GISOSDESC As String = "@PROP::OSDESC="
    Public Const k__GISOSLABEL As String = "@PROP::OSLABEL="
    Public Const k__GISOSPRODUCT As String = "@PROP::OSPRODUCT="
    Public Const k__GISOSSP As String = "@PROP::OSSP="
    Public Const k__GISOSPA As String = "@PROP::OSPA="
    Public Const k__GISOSLANGID As String = "@PROP::OSLANGID="
    Public Const k__SECTION_DIRECTORY As String = "[SECTION_DIRECTORY]"
    Public Const k__GISTEMP As String = "@PROP::TEMP="
    Public Const k__GISYSTEMDRIVE As String = "@PROP::SYSTEMDRIVE="
    Public Const k__GISYSTEMDIR As String = "@PROP::SYSTEMDIR="
    Public Const k__GISAPPLIDRIVE As String = "@PROP::APPLIDRIVE="
    Public Const k__GISAPPLIDIR As String = "@PROP::APPLIDIR="
    Public Const k__SECTION_COBOL As String = "[SECTION_COBOL]"
    Public Const k__GIDESKCOBOL As String = "@PROP::GIDESKCOBOL="
    Public Const k__GIDESKCOBOL_LASTRUN As String = "@PROP::GIDESKCOBOL_LASTRUN="
    Public Const k__GISERVERCOBOL As String = "@PROP::SERVERCOBOL="
    Public Const k__GISERVERCOBOL_LASTRUN As String = "@PROP::SERVERCOBOL_LASTRUN="
    Public Const k__GISELCOBOLMODE As String = "@PROP::SELCOBOLMODE="
    Public Const k__GISACUCONNECTION As String = "@PROP::ACUCONNECTION="
    Public Const k__SECTION_FTP As String = "[SECTION_FTP]"
    Public Const k__GISFZSERVER As String = "@PROP::FZSERVER="
    Public Const k__SECTION_OPTIONS As String = "[SECTION_OPTIONS]"
    Public Const k__GISPREREQ As String = "@PROP::PREREQ="
    Public Const k__GISTERMSRV As String = "@PROP::TERMSRV="
    Public Const k__GISRESPRO As String = "@PROP::RESPRO="
    Public Const k__GISDEBUGLEVEL As String = "@PROP::DEBUGLEVEL="
    Public Const k__SECTION_INSPRODUCT As String = "[SECTION_INSPRODUCT]"
    Public Const k__GISPRODUCT As String = "@PROP::PRODUCT="
    Public Const k__SECTION_INSAPPLISTART As String = "[SECTION_INSAPPLISTART]"
    Public Const k__GISAPPLISTART As String = "@PROP::APPLISTART="
#End Region
End Module
