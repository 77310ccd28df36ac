' Copies installer content from the local GistAppDir into a history tree under
' ${GISTUDIO}/GiStorico, resolved through Aliaser.SynResolver, and pushes updater binaries, ACU
' code files and ACURT ini files into the server's giserver directory. Each transfer uses either
' File.Copy or RemoteExecute.ExecServerSideCommand, chosen from Modes.UseLocalInstaller, the
' server OS in GISini and RemoteDataTransport.rdt_proto. CreaDirStorico resolves and recreates the
' history folders and stores them in the module fields, so it must run before CopiaListeSuStorico
' or the archive copy, which read them. Every function returns False on a checked failure and
' hands any exception to Terminate.AbEnd.
Imports System.IO
Imports GisTypeLib
Imports GisTypeLib.Structures
Imports GisTypeLib.Enums
Imports GisTypeLib.Konstants

Public Module RemoteDataTransport_COPY

#Region "Global copies"

    ''' <summary>
    ''' Highest index of the ACURT ini loop in CopyFile_ACURTx, so four names are tried. Indexes 0
    ''' to 2 give ACURT.0.ini to ACURT.2.ini, and index 3 gives ACURT.Gistaller.ini.
    ''' </summary>
    Private Const m_lastini As Integer = 3

    ''' <summary>
    ''' Module-wide destination folders, empty until CreaDirStorico succeeds and then holding
    ''' already-resolved paths for the product being packed. Of these, CopiaListeSuStorico reads
    ''' m_destpac_ini_dir and CopiaAutoUpdateGISSulServer reads m_destarkistor_dir. A later
    ''' CreaDirStorico call for another product overwrites all of them.
    ''' </summary>
    Private m_destprod_dir As String = String.Empty
    Private m_deststor_dir As String = String.Empty
    Private m_destarkistor_dir As String = String.Empty
    Private m_destaddonstor_dir As String = String.Empty
    Private m_destpac_dir As String = String.Empty
    Private m_destpac_ini_dir As String = String.Empty

#End Region

#Region "Tool (backup...)"

    'autoupdate ONLY!!!
    Public Function CopiaAutoUpdateGISSulServer(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        ' Builds a full history copy of one product in three steps: recreate the folders, copy the
        ' ini lists, then copy every archive zip. The steps run in that order because the latter
        ' two write into the folders held in the module fields that CreaDirStorico sets. The first
        ' False stops the chain and is returned as is.
        Try

            Logging.PushLog()
            Logging.Writelog("(COPY).CopiaAutoUpdateGISSulServer")

            If (Not CreaDirStorico(p_GlobalData, p_propack)) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If (Not CopiaListeSuStorico(p_GlobalData, p_propack)) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' Archive zips are read from GistAppDir\<DirProdotto>\ARKIVE. For DirProdotto "P" the
            ' source folder is GistAppDir\P\ARKIVE, and each zip lands under the same file name in
            ' the resolved ARKIVE history folder.
            Dim dd_locarkifrom As String = Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_propack.DirProdotto)
            dd_locarkifrom = Path.Combine(dd_locarkifrom, "ARKIVE")

            ' m_destarkistor_dir was already resolved by CreaDirStorico and passes through
            ' SynResolver once more here.
            Dim dd_remoarkidest As String = Aliaser.SynResolver(m_destarkistor_dir, p_GlobalData, Nothing)

            Logging.Writelog("Copia arkives...")

            ' ListaArchivi is walked as a dictionary and each value is cast to s__Archivio. An
            ' empty list copies nothing and the method still returns True. The loop stops at the
            ' first archive that fails, and zips copied before it stay in place.
            Dim t_enum As IDictionaryEnumerator = p_propack.ListaArchivi.GetEnumerator()
            While t_enum.MoveNext()
                Dim t_archivio As s__Archivio = CType(t_enum.Value, s__Archivio)
                Logging.Writelog("copia: " & t_archivio.Desc)
                If (Not CopiaZipSuStorico_Archivio(p_GlobalData, dd_locarkifrom, dd_remoarkidest, t_archivio)) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If
            End While

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            ' Any exception goes to Terminate.AbEnd. If that call returns, the function ends
            ' without a Return statement and so yields False, the Boolean default; the same holds
            ' for every function in this module.
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies every file found directly in GistAppDir\&lt;DirProdotto&gt;\ini, without subfolders,
    ''' into the resolved history ini folder, overwriting files of the same name. The destination
    ''' comes from m_destpac_ini_dir, so CreaDirStorico for the same packing has to run first.
    ''' </summary>
    Public Function CopiaListeSuStorico(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("(COPY).CopiaListeSuStorico")

            ' ==============================
            ' ### COPY FILES ON MAIN SIDE ###
            ' ==============================
            Dim ini_locfiles() As String = Directory.GetFiles(Path.Combine(Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_propack.DirProdotto), "ini"))

            Logging.Writelog("Copia lista su storico ")
            For filenum As Integer = 0 To ini_locfiles.GetUpperBound(0)
                ' The destination folder is resolved again on every pass, and only the file name
                ' of the source is kept: a.ini in the local ini folder becomes <history ini
                ' folder>\a.ini.
                Dim ini_remofilpath As String = Path.Combine(Aliaser.SynResolver(m_destpac_ini_dir, p_GlobalData, Nothing), Path.GetFileName(ini_locfiles(filenum)))
                Logging.Writelog("copia: " & ini_locfiles(filenum))
                Logging.Writelog("su: " & ini_remofilpath)
                File.Copy(ini_locfiles(filenum), ini_remofilpath, True)
            Next

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Builds five history paths from the product packing, resolves the ${GISTUDIO} alias in each,
    ''' wipes the storico folder, recreates the tree and then publishes the resolved paths in the
    ''' module fields. For DirProdotto "P" and DirStorico "S" the unresolved paths are
    ''' ${GISTUDIO}/GiStorico/P, then .../P/S, .../P/S/P, .../P/S/P/ARKIVE and .../P/S/P/ini, with
    ''' the product folder repeated inside the storico.
    ''' </summary>
    Public Function CreaDirStorico(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("(COPY).CreaDirStorico")

            ' Path.Combine appends the platform separator, so each template mixes the "/" of the
            ' literal with the separators added here until it is resolved.
            Dim destprod_dir As String = Path.Combine("${GISTUDIO}/GiStorico", p_propack.DirProdotto)
            Dim deststor_dir As String = Path.Combine(destprod_dir, p_propack.DirStorico)
            Dim destpac_dir As String = Path.Combine(deststor_dir, p_propack.DirProdotto)
            Dim destarkistor_dir As String = Path.Combine(destpac_dir, "ARKIVE")
            Dim destpac_ini_dir As String = Path.Combine(destpac_dir, "ini")

            ' Each path is logged before and after alias resolution, so the log shows both the
            ' template and the real folder.
            Logging.Writelog("${destprod_dir}................: " & destprod_dir)
            Logging.Writelog("${deststor_dir}................: " & deststor_dir)
            Logging.Writelog("${destarkistor_dir}............: " & destarkistor_dir)
            Logging.Writelog("${deststpac_dir}...............: " & destpac_dir)
            Logging.Writelog("${deststpac_ini_dir}...........: " & destpac_ini_dir)

            destprod_dir = Aliaser.SynResolver(destprod_dir, p_GlobalData, Nothing)
            deststor_dir = Aliaser.SynResolver(deststor_dir, p_GlobalData, Nothing)
            destarkistor_dir = Aliaser.SynResolver(destarkistor_dir, p_GlobalData, Nothing)
            destpac_dir = Aliaser.SynResolver(destpac_dir, p_GlobalData, Nothing)
            destpac_ini_dir = Aliaser.SynResolver(destpac_ini_dir, p_GlobalData, Nothing)

            Logging.Writelog("${destprod_dir}................: " & destprod_dir)
            Logging.Writelog("${deststor_dir}................: " & deststor_dir)
            Logging.Writelog("${destarkistor_dir}............: " & destarkistor_dir)
            Logging.Writelog("${deststpac_dir}...............: " & destpac_dir)
            Logging.Writelog("${deststpac_ini_dir}...........: " & destpac_ini_dir)

            'cancella dir remota x garantire integrità 
            Logging.Writelog("delete remotedir: " & deststor_dir)
            ' Deleting the storico folder recursively removes every file left by an earlier run
            ' for the same DirProdotto and DirStorico, so the copies that follow start from an
            ' empty tree. The product folder above it is kept, together with any other storico
            ' folders it holds.
            If (Directory.Exists(deststor_dir)) Then
                Directory.Delete(deststor_dir, True)
            End If

            'disk!
            Logging.Writelog("makeremotedir ...")
            ' ARKIVE is created before its parent destpac_dir. Directory.CreateDirectory builds
            ' any missing parents, so the order of these calls does not change the result, and the
            ' later existence checks simply find the folders already there.
            If Not Directory.Exists(destprod_dir) Then
                Directory.CreateDirectory(destprod_dir)
            End If
            If Not Directory.Exists(deststor_dir) Then
                Directory.CreateDirectory(deststor_dir)
            End If
            If Not Directory.Exists(destarkistor_dir) Then
                Directory.CreateDirectory(destarkistor_dir)
            End If
            If Not Directory.Exists(destpac_dir) Then
                Directory.CreateDirectory(destpac_dir)
            End If
            If Not Directory.Exists(destpac_ini_dir) Then
                Directory.CreateDirectory(destpac_ini_dir)
            End If

            ' =================
            ' ### VARIABLES ###
            ' =================
            m_destprod_dir = destprod_dir
            ' The fields are assigned only after the delete and all the creates have succeeded. If
            ' an exception occurs first, they keep the values from the previous call.
            m_deststor_dir = deststor_dir
            m_destarkistor_dir = destarkistor_dir
            m_destpac_dir = destpac_dir
            m_destpac_ini_dir = destpac_ini_dir

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Thin wrapper around CopiaPreGidesk_ALLhelper. It adds its own log level and passes the
    ''' result through unchanged.
    ''' </summary>
    Public Function CopiaPreGideskSuStorico(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("(COPY).CopiaPreGideskSuStorico")

            If Not CopiaPreGidesk_ALLhelper(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    Private Function CopiaPreGidesk_ALLhelper(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("(COPY).CopiaPreGidesk_ALLhelper")

#Region "minipatch and gisteskfix"


            Dim gideskfixes() As String
            Dim t_exename As String
            Dim t_gideskstorico_dir As String

            Dim t_UPDlocalinifilepath As String = ""

            Dim t_MPlocalzipfilepath As String
            Dim t_MPremoteexefilepath As String
            Dim t_MPremotedir As String
            Dim t_MPlocaldir As String

            Dim t_UPDremoteexefilepath As String
            Dim t_UPDremoteinifilepath As String = ""
            Dim t_UPDremotedir As String
            Dim t_UPDlocaldir As String
            Dim t_UPDlocalexefilepath As String

            t_UPDlocaldir = p_GlobalData.Paths.Gistaller_P.GistAppDir
            ' The local product folder here is named by InfoProdottoAttivo.NomeInterno, not by the
            ' DirProdotto of a packing as in the history-tree methods.
            t_UPDlocaldir = System.IO.Path.Combine(t_UPDlocaldir, p_GlobalData.Product.InfoProdottoAttivo.NomeInterno)
            t_UPDlocaldir = System.IO.Path.Combine(t_UPDlocaldir, "pre")
            t_UPDlocaldir = System.IO.Path.Combine(t_UPDlocaldir, "GiDesk.upd")
            Logging.Writelog("t_UPDlocaldir: " & t_UPDlocaldir)

            ' Only the folder's existence is checked at this point. GiDeskUpd.ini is not checked,
            ' so if it is missing, File.Copy throws further down and control ends in the Catch.
            If Not System.IO.Directory.Exists(t_UPDlocaldir) Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, impossibile accedere a: " & t_UPDlocaldir)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' GetFiles matches *.exe in this folder only, without subfolders, and returns full
            ' paths.
            gideskfixes = System.IO.Directory.GetFiles(t_UPDlocaldir, "*.exe")
            ' Zero, one or two .exe files pass this check, and three or more fail it. Two matches
            ' the case named in the log line below: two executables with one ini.
            If gideskfixes.Length > 2 Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, trovati n. " & gideskfixes.Length.ToString & " .exe")
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            Else
                Logging.Writelog("SUPPORTO EVENTUALE RILASCIO GLOBALE GISWEBCLIENT -> 2 file .exe 1 file .ini")
            End If

            'pulizia
            If (p_GlobalData.Patching.IsTECNO) Then
                t_gideskstorico_dir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "GiDesk_TECNO")
            Else
                t_gideskstorico_dir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "GiDesk")
            End If
            t_gideskstorico_dir = Aliaser.SynResolver(t_gideskstorico_dir, p_GlobalData, Nothing)
            ' The whole remote GiDesk root is wiped recursively before anything is copied. The upd
            ' and mp folders are therefore rebuilt from scratch, and files no longer shipped do
            ' not survive.
            If System.IO.Directory.Exists(t_gideskstorico_dir) Then
                Logging.Writelog("delete remote dir: " & t_gideskstorico_dir)
                System.IO.Directory.Delete(t_gideskstorico_dir, True)
            End If

#Region "fix GIDESK issue"


#Region "install gide"

            ' This is the same root as the one cleaned above, rebuilt from the literal and
            ' extended with "upd" before alias resolution.
            If (p_GlobalData.Patching.IsTECNO) Then
                t_UPDremotedir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "GiDesk_TECNO")
            Else
                t_UPDremotedir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "GiDesk")
            End If
            t_UPDremotedir = System.IO.Path.Combine(t_UPDremotedir, "upd")
            Logging.Writelog("t_UPDremotedir: " & t_UPDremotedir)
            t_UPDremotedir = Aliaser.SynResolver(t_UPDremotedir, p_GlobalData, Nothing)

            Logging.Writelog("mkdir dir su remoto per update: " & t_UPDremotedir)
            ' CreateDirectory also recreates the GiDesk root that was deleted a moment ago.
            Directory.CreateDirectory(t_UPDremotedir)

            ' Each .exe keeps its file name on the remote side. t_UPDlocalexefilepath is rebuilt
            ' from the folder and the name, which gives the same path that GetFiles returned.
            For m As Integer = 0 To gideskfixes.Length - 1
                t_exename = System.IO.Path.GetFileName(gideskfixes(m))
                Logging.Writelog("t_exename: " & t_exename)

                'destinazione GiDeskFix.exe su locale
                t_UPDlocalexefilepath = System.IO.Path.Combine(t_UPDlocaldir, t_exename)
                Logging.Writelog("t_UPDlocalexefilepath: " & t_UPDlocalexefilepath)

                'Destizazione GiDeskFix.exe su remote
                t_UPDremoteexefilepath = System.IO.Path.Combine(t_UPDremotedir, t_exename)
                Logging.Writelog("t_UPDremoteexefilepath: " & t_UPDremoteexefilepath)

                'copia gidesk.exe
                Logging.Writelog("Copia gideskfix exe")
                Logging.Writelog("source: " & t_UPDlocalexefilepath)
                Logging.Writelog("dest..: " & t_UPDremoteexefilepath)
                System.IO.File.Copy(t_UPDlocalexefilepath, t_UPDremoteexefilepath, True)
            Next
            'origine GiDeskUpd.ini su locale
            t_UPDlocalinifilepath = System.IO.Path.Combine(t_UPDlocaldir, "GiDeskUpd.ini")
            Logging.Writelog("t_UPDlocalinifilepath: " & t_UPDlocalinifilepath)

            'destinazione GiDeskUpd.ini su remote
            t_UPDremoteinifilepath = System.IO.Path.Combine(t_UPDremotedir, "GiDeskUpd.ini")
            Logging.Writelog("t_UPDremoteinifilepath: " & t_UPDremoteinifilepath)

            'copia gidesk.ini
            Logging.Writelog("Copia gideskfix ini")
            Logging.Writelog("source: " & t_UPDlocalinifilepath)
            Logging.Writelog("dest..: " & t_UPDremoteinifilepath)
            ' GiDeskUpd.ini is copied once after the loop, whatever the number of executables,
            ' including none, and it overwrites any existing copy.
            System.IO.File.Copy(t_UPDlocalinifilepath, t_UPDremoteinifilepath, True)

#End Region

#End Region

#Region "analyze contenuto installer"

            ' The minipatch source folder is the same GiDesk.upd folder used for the update files.
            t_MPlocaldir = p_GlobalData.Paths.Gistaller_P.GistAppDir
            t_MPlocaldir = System.IO.Path.Combine(t_MPlocaldir, p_GlobalData.Product.InfoProdottoAttivo.NomeInterno)
            t_MPlocaldir = System.IO.Path.Combine(t_MPlocaldir, "pre")
            t_MPlocaldir = System.IO.Path.Combine(t_MPlocaldir, "GiDesk.upd")
            Logging.Writelog("t_MPlocaldir: " & t_MPlocaldir)

            t_MPlocalzipfilepath = System.IO.Path.Combine(t_MPlocaldir, "mp.zip")
            Logging.Writelog("t_MPlocalzipfilepath: " & t_MPlocalzipfilepath)

            ' mp.zip is checked only here, after the remote root has been deleted and upd has been
            ' filled. A False return at this point therefore leaves the remote tree with upd but
            ' no mp folder.
            If Not System.IO.File.Exists(t_MPlocalzipfilepath) Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, impossibile accedere a: " & t_MPlocalzipfilepath)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

#End Region

#Region "install gide"

            If (p_GlobalData.Patching.IsTECNO) Then
                t_MPremotedir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "GiDesk_TECNO")
            Else
                t_MPremotedir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "GiDesk")
            End If

            t_MPremotedir = System.IO.Path.Combine(t_MPremotedir, "mp")
            Logging.Writelog("t_MPremotedir: " & t_MPremotedir)

            t_MPremotedir = Aliaser.SynResolver(t_MPremotedir, p_GlobalData, Nothing)
            ' The zip keeps the name mp.zip on the remote side, in its own mp subfolder.
            t_MPremoteexefilepath = System.IO.Path.Combine(t_MPremotedir, "mp.zip")
            Logging.Writelog("t_MPremoteexefilepath: " & t_MPremoteexefilepath)

            Logging.Writelog("mkdir su remoto per minipatch: " & t_MPremotedir)
            Directory.CreateDirectory(t_MPremotedir)

            Logging.Writelog("Copia minipatch zipped")
            Logging.Writelog("source: " & t_MPlocalzipfilepath)
            Logging.Writelog("dest..: " & t_MPremoteexefilepath)
            System.IO.File.Copy(t_MPlocalzipfilepath, t_MPremoteexefilepath, True)

#End Region

#End Region

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Publishes the giserver pre-install content for the active product in four steps: check the
    ''' local giserver.upd folder, recreate the history tree, copy the ini lists, then copy the
    ''' update zip and its ini. The check here builds the folder from
    ''' PackProdottoAttivo.DirProdotto, while CopiaPreGiserver_Helper rebuilds it from
    ''' InfoProdottoAttivo.NomeInterno and checks it again.
    ''' </summary>
    Public Function CopiaPreGiserverSuStorico(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("(COPY).CopiaPreGiserver")

            Dim t_locpreupd As String

            t_locpreupd = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_GlobalData.Product.PackProdottoAttivo.DirProdotto)
            t_locpreupd = System.IO.Path.Combine(t_locpreupd, "pre")
            t_locpreupd = System.IO.Path.Combine(t_locpreupd, "giserver.upd")

            If Not System.IO.Directory.Exists(t_locpreupd) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & t_locpreupd)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' Passing PackProdottoAttivo makes the module fields point at that product's history
            ' tree, which CopiaListeSuStorico reads next.
            If (Not CreaDirStorico(p_GlobalData, p_GlobalData.Product.PackProdottoAttivo)) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If (Not CopiaListeSuStorico(p_GlobalData, p_GlobalData.Product.PackProdottoAttivo)) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not CopiaPreGiserver_Helper(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies the single .zip found in GistAppDir\&lt;NomeInterno&gt;\pre\giserver.upd, under its
    ''' own name, together with giserverUpd.ini into &lt;GiStorico&gt;\giserver, or giserver_TECNO
    ''' when Patching.IsTECNO is set. Unlike the GiDesk copy, both files land directly in that root,
    ''' with no upd subfolder.
    ''' </summary>
    Private Function CopiaPreGiserver_Helper(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("(COPY).CopiaPreGiserver_Helper")

            'alias attuali uguali per trasporto vers. classico
            Dim t_locprod_dir As String
            Dim t_locpreupd As String
            Dim t_NfoZip As String
            Dim t_locupdiniini As String
            Dim t_locupdiniz As String
            Dim t_remoupdir As String
            Dim t_remoupddir As String


            t_locprod_dir = p_GlobalData.Paths.Gistaller_P.GistAppDir
            t_locprod_dir = System.IO.Path.Combine(t_locprod_dir, p_GlobalData.Product.InfoProdottoAttivo.NomeInterno)
            t_locpreupd = System.IO.Path.Combine(t_locprod_dir, "pre")
            t_locpreupd = System.IO.Path.Combine(t_locpreupd, "giserver.upd")
            Logging.Writelog("t_UPDlocaldir: " & t_locpreupd)

            If Not System.IO.Directory.Exists(t_locpreupd) Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, impossibile accedere a: " & t_locpreupd)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' Exactly one zip must be present. None, or two or more, fail before anything remote
            ' is touched, because the remote cleanup comes later.
            Dim t_giserverzipful() As String = System.IO.Directory.GetFiles(t_locpreupd, "*.zip")

            'CONTROLLA inifile
            If t_giserverzipful.Length <> 1 Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, trovati n. " & t_giserverzipful.Length.ToString & " .zip")
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            'da questo momento elaborazione topic
            t_NfoZip = System.IO.Path.GetFileName(t_giserverzipful(0))
            Logging.Writelog("t_giserverdir: " & t_NfoZip)

            'fullpath:remote source file : nome file principale da copiare  : da << locpreupd >>
            t_locupdiniz = System.IO.Path.Combine(t_locpreupd, t_NfoZip)

            'fullpath:remote source file : nome ini    file principale da copiare  : da << locpreupd >>
            t_locupdiniini = System.IO.Path.Combine(t_locpreupd, "giserverUpd.ini")

            Logging.Writelog("t_UPDlocalzipfilepath: " & t_locupdiniz)
            Logging.Writelog("t_UPDlocalinifilepath: " & t_locupdiniini)

            'remotedir: destinazione caricamento nel server  << remotegidir  >>
            ' directory dove viene caricato lo .zip e il suo Ini
            '
            'pulizia pre-esistente ..stepNb(65)
            If (p_GlobalData.Patching.IsTECNO) Then
                t_remoupddir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "giserver_TECNO")
            Else
                t_remoupddir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "giserver")
            End If

            Logging.Writelog("t_UPDremotedir: " & t_remoupddir)

            Dim t_remo_upd_zip As String
            Dim t_remo_upd_ini As String

            ' t_remoupdir and t_remoupddir are built from the same literal pieces, so both resolve
            ' to the same folder. The first is deleted recursively, and the second is then
            ' recreated and receives the files.
            If (p_GlobalData.Patching.IsTECNO) Then
                t_remoupdir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "giserver_TECNO")
            Else
                t_remoupdir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "giserver")
            End If

            t_remoupdir = Aliaser.SynResolver(t_remoupdir, p_GlobalData, Nothing)
            If System.IO.Directory.Exists(t_remoupdir) Then
                Logging.Writelog("delete remote dir: " & t_remoupdir)
                System.IO.Directory.Delete(t_remoupdir, True)
            End If

            t_remoupddir = Aliaser.SynResolver(t_remoupddir, p_GlobalData, Nothing)

            'fullpath:remotefile: nome file principale da copiare  : su << remotegidir  >>
            t_remo_upd_zip = System.IO.Path.Combine(t_remoupddir, t_NfoZip)

            'fullpath:remotefile:    nome ini file principale da copiare  : su << remotegidir  >>
            t_remo_upd_ini = System.IO.Path.Combine(t_remoupddir, "giserverUpd.ini")

            Logging.Writelog("t_UPDremotezipfilepath: " & t_remo_upd_zip)
            Logging.Writelog("t_UPDremoteinifilepath: " & t_remo_upd_ini)

            'mkdir << remotegidir
            Logging.Writelog("mkdir dir su remoto per update: " & t_remoupddir)
            ' CreateDirectory recreates the root that was just deleted.
            Directory.CreateDirectory(t_remoupddir)

            'copia file principale << locpreupd -> remotegidir    
            Logging.Writelog("Copia zip")
            Logging.Writelog("source: " & t_locupdiniz)
            Logging.Writelog("dest..: " & t_remo_upd_zip)
            System.IO.File.Copy(t_locupdiniz, t_remo_upd_zip, True)

            'copia file principale << locpreupd -> remotegidir | nome ini   fil    principale da copiare  
            Logging.Writelog("Copia ini")
            Logging.Writelog("source: " & t_locupdiniini)
            Logging.Writelog("dest..: " & t_remo_upd_ini)
            ' giserverUpd.ini is not checked beforehand. If it is missing, File.Copy throws here
            ' after the zip has already been copied, and control ends in the Catch.
            System.IO.File.Copy(t_locupdiniini, t_remo_upd_ini, True)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies one archive zip between two folders under the same file name, overwriting any
    ''' existing file. For ZipFileName "a.zip", p_gistappdir\a.zip is copied to p_stoappdir\a.zip.
    ''' </summary>
    Public Function CopiaZipSuStorico_Archivio(ByVal p_globaldata As GlobalData, ByVal p_gistappdir As String, ByVal p_stoappdir As String, ByVal p_arch As s__Archivio) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("(COPY).CopiaZipSuStorico_Archivio")

            Logging.Writelog("Local.: " & System.IO.Path.Combine(p_gistappdir, p_arch.ZipFileName))
            Logging.Writelog("Remote: " & System.IO.Path.Combine(p_stoappdir, p_arch.ZipFileName))
            System.IO.File.Copy(System.IO.Path.Combine(p_gistappdir, p_arch.ZipFileName), System.IO.Path.Combine(p_stoappdir, p_arch.ZipFileName), True)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_globaldata, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

#End Region

#Region "Gistaller coders"

    ''' <summary>
    ''' Deploys the master updater to the server in sequence: gather installed-directory info,
    ''' detect the transport protocol, fetch infogiserver.ini and gis.ini to their temp paths, then
    ''' copy the updater binaries and the ACU code files. Any step that returns False stops the
    ''' chain.
    ''' </summary>
    Public Function CopyFile_MasterUpdater(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("CopyFile_MasterUpdater")

            'reperimento informazioni ambiente server remoto dove si intende eseguire l'update
            If Not RemoteExecute.Get_ExistDirInstalledSigInfo(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            'rilevamento protocollo di trasporto
            If Not RemoteDataTransport.DetectProtocol(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            'copia infogiserver.ini
            If Not Storage.Get_infogiserverini(p_GlobalData, p_GlobalData.Paths.infogiserverTempPath) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            'copia gis.ini
            If Not Storage.Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniTmpPath) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' By this point DetectProtocol and both ini fetches have run. The BIN and CBL steps
            ' rely on them, branching on RemoteDataTransport.rdt_proto and reading Ini.GISini.OS
            ' and Ini.infogiserverini.RemoteGiserverDir.
            If (Not CopyFile_MasterUpdater_BIN(p_GlobalData)) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If (Not CopyFile_MasterUpdater_CBL(p_GlobalData)) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies the updater binaries to &lt;RemoteGiserverDir&gt;/bin along three paths. For a remote
    ''' Unix server, two files are sent through the f6X(Xupdater) command. For a remote Windows
    ''' server, eight files are written directly with File.Copy under FILESYS, or sent through
    ''' f6X(Wupdater) otherwise. For a local installer, File.Copy is always used. The first failing
    ''' command returns False.
    ''' </summary>
    Public Function CopyFile_MasterUpdater_BIN(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("CopyFile_MasterUpdater_BIN")

            Dim t_remotexebinupdaterfrom As String = String.Empty
            Dim t_remotexebinupdaterdest As String = String.Empty

            Dim t_locxebinupdaterfrom As String = String.Empty
            Dim t_locxebinupdaterdest As String = String.Empty

            Dim t_cmdcopy As String = String.Empty

            Logging.Writelog("If Not Local Assume serverOS: " & p_GlobalData.Ini.GISini.OS.ToString)
            ' With UseLocalInstaller True, every file goes through File.Copy, whatever the OS or
            ' protocol. The OS logged above is then not consulted.
            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case False

                    Logging.Writelog("Is a remote installer")
                    Select Case p_GlobalData.Ini.GISini.OS
                        Case e__eGisOSes.UnxOS

                            Logging.Writelog("Remote is UnxOS")

                            Logging.Writelog("Using proto: " & RemoteDataTransport.rdt_proto.ToString)

                            ' On Unix, both files come from UnxOS_BINpatcherSou.
                            Dim t_files() As String = "xbin4upd.zip,setupxbin.shell".Split(","c)
                            Dim t_ifile As Integer
                            For t_ifile = 0 To t_files.Length - 1
                                Logging.Writelog("t_files(f): " & t_files(t_ifile))
                                'risolvo per il caso locale
                                t_locxebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.UnxOS_BINpatcherSou, t_files(t_ifile))
                                ' Despite its name, t_remotexebinupdaterfrom holds the
                                ' destination: RemoteGiserverDir, "bin" and the file name joined
                                ' with Path.Combine. Every k__dsp in it is then replaced by "/" to
                                ' give a Unix-style path.
                                t_remotexebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Ini.infogiserverini.RemoteGiserverDir, "bin")
                                t_remotexebinupdaterfrom = System.IO.Path.Combine(t_remotexebinupdaterfrom, t_files(t_ifile))
                                t_remotexebinupdaterfrom = t_remotexebinupdaterfrom.Replace(k__dsp, "/")

                                Logging.Writelog("Copy: " & t_locxebinupdaterfrom)
                                Logging.Writelog("  To: " & t_remotexebinupdaterfrom)

                                ' The first field of the command is "S" only for the last file and
                                ' "N" for the others. With the two files listed, xbin4upd.zip is
                                ' sent with N and setupxbin.shell with S.
                                If t_ifile = t_files.Length - 1 Then
                                    'ultimo giro
                                    t_cmdcopy = "S," & t_locxebinupdaterfrom & "," & t_remotexebinupdaterfrom
                                Else
                                    t_cmdcopy = "N," & t_locxebinupdaterfrom & "," & t_remotexebinupdaterfrom
                                End If

                                If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(Xupdater)", ",", t_cmdcopy, Nothing) Then
                                    Logging.Writelog(Boolean.FalseString)
                                    Logging.PopLog()
                                    Return False
                                End If
                            Next
                        Case Else

                            Logging.Writelog("Remote is WinOS")

                            Logging.Writelog("Using proto: " & RemoteDataTransport.rdt_proto.ToString)

                            ' Each entry carries a three-character prefix that picks its source
                            ' folder: "@a-" for AutoSetupDir and "@b-" for WinOS_BINpatcherSou.
                            ' Substring(3) strips the prefix, so "@a-GisWindows.exe" is read from
                            ' AutoSetupDir\GisWindows.exe and written to bin\GisWindows.exe.
                            Dim t_files() As String = "@a-GisWindows.exe,@b-gisupdate.exe,@b-GisHelperFx.dll,@b-GisIniFile.dll,@b-GisTypeLib.dll,@b-GSysFile.dll,@b-ICSharpCode.SharpZipLib.dll,@b-GiSystemInfo.dll".Split(","c)
                            Dim t_ifile As Integer
                            For t_ifile = 0 To t_files.Length - 1
                                Logging.Writelog("t_files(f): " & t_files(t_ifile))
                                'risolvo per il caso locale
                                Select Case True
                                    Case t_files(t_ifile).StartsWith("@a-")
                                        t_locxebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.AutoSetupDir, t_files(t_ifile).Substring(3))
                                    Case t_files(t_ifile).StartsWith("@b-")
                                        t_locxebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.WinOS_BINpatcherSou, t_files(t_ifile).Substring(3))
                                    ' An entry with neither prefix fails the whole method. Every
                                    ' entry in the list above carries one of the two prefixes.
                                    Case Else
                                        Logging.Writelog("Unknows Prefix")
                                        Logging.Writelog(Boolean.FalseString)
                                        Logging.PopLog()
                                        Return False
                                End Select
                                t_remotexebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Ini.infogiserverini.RemoteGiserverDir, "bin")
                                t_remotexebinupdaterfrom = System.IO.Path.Combine(t_remotexebinupdaterfrom, t_files(t_ifile).Substring(3))

                                Logging.Writelog("Copy: " & t_locxebinupdaterfrom)

                                ' Under FILESYS the remote bin folder is written directly as a
                                ' file path. Any other protocol sends "n,<local>,<remote>" to the
                                ' server-side f6X(Wupdater) command, with no "/" conversion.
                                Select Case RemoteDataTransport.rdt_proto
                                    Case e__RDTprotocol.FILESYS
                                        System.IO.File.Copy(t_locxebinupdaterfrom, t_remotexebinupdaterfrom, True)
                                    Case Else
                                        t_cmdcopy = "n," & t_locxebinupdaterfrom & "," & t_remotexebinupdaterfrom
                                        If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(Wupdater)", ",", t_cmdcopy, Nothing) Then
                                            Logging.Writelog(Boolean.FalseString)
                                            Logging.PopLog()
                                            Return False
                                        End If
                                End Select
                            Next
                    End Select
                Case True

                    Logging.Writelog("Is a local (winos)")

                    ' The local case uses the same eight-entry list and prefix rules, always with
                    ' File.Copy and without Unix path conversion.
                    Dim t_files() As String = "@a-GisWindows.exe,@b-gisupdate.exe,@b-GisHelperFx.dll,@b-GisIniFile.dll,@b-GisTypeLib.dll,@b-GSysFile.dll,@b-ICSharpCode.SharpZipLib.dll,@b-GiSystemInfo.dll".Split(","c)
                    Dim t_ifile As Integer
                    For t_ifile = 0 To t_files.Length - 1
                        Logging.Writelog("t_files(f): " & t_files(t_ifile))
                        'risolvo per il caso locale
                        Select Case True
                            Case t_files(t_ifile).StartsWith("@a-")
                                t_locxebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.AutoSetupDir, t_files(t_ifile).Substring(3))
                            Case t_files(t_ifile).StartsWith("@b-")
                                t_locxebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.WinOS_BINpatcherSou, t_files(t_ifile).Substring(3))
                            Case Else
                                Logging.Writelog("Unknows Prefix")
                                Logging.Writelog(Boolean.FalseString)
                                Logging.PopLog()
                                Return False
                        End Select
                        t_remotexebinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Ini.infogiserverini.RemoteGiserverDir, "bin")
                        t_remotexebinupdaterfrom = System.IO.Path.Combine(t_remotexebinupdaterfrom, t_files(t_ifile).Substring(3))

                        Logging.Writelog("Copy: " & t_locxebinupdaterfrom)

                        System.IO.File.Copy(t_locxebinupdaterfrom, t_remotexebinupdaterfrom, True)
                    Next

            End Select
            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies GIST0006.acu and GIST0007.acu to &lt;RemoteGiserverDir&gt;/code, using the same
    ''' three-way choice as CopyFile_MasterUpdater_BIN. Unix sends them through f6X(CopiaCS) from
    ''' UnxOS_CBLpatcherSou. Windows uses File.Copy under FILESYS or f6X(CopiaCS) otherwise, and the
    ''' local case uses File.Copy; both of these read from WinOS_CBLpatcherSou.
    ''' </summary>
    Public Function CopyFile_MasterUpdater_CBL(ByVal p_GlobalData As GlobalData) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("CopyFile_MasterUpdater_CBL")

            Dim t_remotexbinupdaterfrom As String = String.Empty
            Dim t_remotexbinupdaterdest As String = String.Empty

            Dim t_locxbinupdaterfrom As String = String.Empty
            Dim t_locxbinupdaterdest As String = String.Empty

            Dim t_cmdcopy As String = String.Empty

            Logging.Writelog("If Not Local Assume serverOS: " & p_GlobalData.Ini.GISini.OS.ToString)
            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case False

                    Logging.Writelog("Is a remote installer")
                    Select Case p_GlobalData.Ini.GISini.OS
                        Case e__eGisOSes.UnxOS

                            Logging.Writelog("Remote is UnxOS")

                            Logging.Writelog("Using proto: " & RemoteDataTransport.rdt_proto.ToString)

                            Dim t_files() As String = "GIST0006.acu,GIST0007.acu".Split(","c)
                            Dim t_ifile As Integer
                            For t_ifile = 0 To t_files.Length - 1
                                'risolvo per il caso locale
                                t_locxbinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.UnxOS_CBLpatcherSou, t_files(t_ifile))
                                t_remotexbinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Ini.infogiserverini.RemoteGiserverDir, "code")
                                t_remotexbinupdaterfrom = System.IO.Path.Combine(t_remotexbinupdaterfrom, t_files(t_ifile))
                                ' As in the BIN step, k__dsp becomes "/" so the server receives a
                                ' Unix path.
                                t_remotexbinupdaterfrom = t_remotexbinupdaterfrom.Replace(k__dsp, "/")

                                Logging.Writelog("Copy: " & t_locxbinupdaterfrom)
                                Logging.Writelog("  To: " & t_remotexbinupdaterfrom)

                                ' Every file here is sent with the "n" flag. No file gets the "S"
                                ' used for the last binary in the BIN step.
                                t_cmdcopy = "n," & t_locxbinupdaterfrom & "," & t_remotexbinupdaterfrom

                                If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(CopiaCS)", ",", t_cmdcopy, Nothing) Then
                                    Logging.Writelog(Boolean.FalseString)
                                    Logging.PopLog()
                                    Return False
                                End If
                            Next
                        Case Else

                            Logging.Writelog("Remote is WinOS")

                            Logging.Writelog("Using proto: " & RemoteDataTransport.rdt_proto.ToString)

                            Dim t_files() As String = "GIST0006.acu,GIST0007.acu".Split(","c)
                            Dim t_ifile As Integer
                            For t_ifile = 0 To t_files.Length - 1
                                'risolvo per il caso locale
                                t_locxbinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.WinOS_CBLpatcherSou, t_files(t_ifile))
                                t_remotexbinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Ini.infogiserverini.RemoteGiserverDir, "code")
                                t_remotexbinupdaterfrom = System.IO.Path.Combine(t_remotexbinupdaterfrom, t_files(t_ifile))

                                Logging.Writelog("Copy: " & t_locxbinupdaterfrom)
                                Logging.Writelog("  To: " & t_remotexbinupdaterfrom)

                                Select Case RemoteDataTransport.rdt_proto
                                    Case e__RDTprotocol.FILESYS
                                        System.IO.File.Copy(t_locxbinupdaterfrom, t_remotexbinupdaterfrom, True)
                                    Case Else
                                        t_cmdcopy = "n," & t_locxbinupdaterfrom & "," & t_remotexbinupdaterfrom
                                        If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(CopiaCS)", ",", t_cmdcopy, Nothing) Then
                                            Logging.Writelog(Boolean.FalseString)
                                            Logging.PopLog()
                                            Return False
                                        End If
                                End Select
                            Next
                    End Select
                Case True

                    Logging.Writelog("local (winos)")

                    Dim t_files() As String = "GIST0006.acu,GIST0007.acu".Split(","c)
                    Dim t_ifile As Integer
                    For t_ifile = 0 To t_files.Length - 1
                        'risolvo per il caso locale
                        t_locxbinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.WinOS_CBLpatcherSou, t_files(t_ifile))
                        t_remotexbinupdaterfrom = System.IO.Path.Combine(p_GlobalData.Ini.infogiserverini.RemoteGiserverDir, "code")
                        t_remotexbinupdaterfrom = System.IO.Path.Combine(t_remotexbinupdaterfrom, t_files(t_ifile))

                        Logging.Writelog("Copy: " & t_locxbinupdaterfrom)

                        System.IO.File.Copy(t_locxbinupdaterfrom, t_remotexbinupdaterfrom, True)
                    Next
            End Select
            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies the ACURT ini files that exist in the local WinOSini folder into the server's
    ''' giserver ini folder, while a small frm_Infos window shows progress. Server info and
    ''' infogiserver.ini are fetched first, and a failure in either stops the method. gis.ini is
    ''' fetched next, and its result is not checked. Absent ini files are skipped, with only a log
    ''' line.
    ''' </summary>
    Public Function CopyFile_ACURTx(ByVal p_GlobalData As GlobalData, ByVal p_propack As GisTypeLib.Structures.s__ProductPacking) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("CopyFile_ACURTx")

            Dim t_locinifile, t_remoteinifile, t_acurtini As String

            ' The form is closed on each checked-failure return and at the normal end.
            Dim myform As New frm_Infos
            myform.txt_Info.Text = "Copia files ..."
            myform.Show()
            myform.Activate()
            myform.Refresh()

            'provvedo alle info di ambiente server prima di lavorare
            Logging.Writelog("getinfos...")

            'reperimento informazioni ambiente server remoto dove si intende eseguire l'update
            If Not RemoteExecute.Get_ExistDirInstalledSigInfo(p_GlobalData) Then
                myform.Close()
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            '##########################################################################
            '##### NB:copia infogiserver.ini durante prelevamento informazioni di ambiente #####
            '##########################################################################
            If Not Storage.Get_infogiserverini(p_GlobalData, p_GlobalData.Paths.infogiserverTempPath) Then
                myform.Close()
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' These are two forms of the same folder. t_remotiniserverini is joined with "/" and
            ' feeds the Unix branch. t_locremoserverini uses Path.Combine and is the target of the
            ' Windows and local copies.
            Dim t_remotiniserverini As String = p_GlobalData.Ini.infogiserverini.RemoteGiserverDir & "/ini"
            Dim t_locremoserverini As String = System.IO.Path.Combine(p_GlobalData.Ini.infogiserverini.RemoteGiserverDir, "ini")

            Storage.Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniTmpPath)

            Logging.Writelog("If Not Local Assume server OS: " & p_GlobalData.Ini.GISini.OS.ToString)

            Dim nini As Integer
            ' The fourth name is tied to the literal 3 below, not to m_lastini, so changing
            ' m_lastini alone does not move ACURT.Gistaller.ini.
            For nini = 0 To m_lastini
                myform.Refresh()

                If nini = 3 Then
                    t_acurtini = Konstants.k__ACURTGistallerini
                Else
                    t_acurtini = "ACURT." & nini.ToString & ".ini"
                End If

                ' Existence is always tested in the Windows ini folder. The Unix branch then sends
                ' the file of the same name from UnxOSini instead.
                t_locinifile = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.WinOSini, t_acurtini)

                Logging.Writelog("controllo: " & t_locinifile)

                If System.IO.File.Exists(t_locinifile) Then
                    Logging.Writelog("esiste, trasferisce: " & t_locinifile)
                    Select Case p_GlobalData.Modes.UseLocalInstaller
                        Case False

                            Logging.Writelog("Is a remote installer")
                            Select Case p_GlobalData.Ini.GISini.OS
                                Case e__eGisOSes.UnxOS
                                    Logging.Writelog("Remote is UnxOS")
                                    '### patch unix ###
                                    t_locinifile = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.UnxOSini, t_acurtini)
                                    ' The command is "n,<UnxOSini file>,<server ini>/<name>". The
                                    ' Replace covers the whole string, so backslashes in the local
                                    ' source path also become "/".
                                    t_remoteinifile = "n," & t_locinifile & "," & System.IO.Path.Combine(t_remotiniserverini, t_acurtini)
                                    t_remoteinifile = t_remoteinifile.Replace("\", "/")
                                    If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(CopiaCS)", ",", t_remoteinifile, Nothing) Then
                                        Logging.Writelog(Boolean.FalseString)
                                        Logging.PopLog()
                                        myform.Close()
                                        Return False
                                    End If
                                Case Else
                                    '### patch win ###
                                    Logging.Writelog("Copy: " & t_locinifile)
                                    ' Under FILESYS the file is written straight into the server
                                    ' ini folder. Other protocols send the copy as an f6X(CopiaCS)
                                    ' command.
                                    Select Case RemoteDataTransport.rdt_proto
                                        Case e__RDTprotocol.FILESYS
                                            System.IO.File.Copy(t_locinifile, System.IO.Path.Combine(t_locremoserverini, t_acurtini), True)
                                        Case Else
                                            t_remoteinifile = "n," & t_locinifile & "," & System.IO.Path.Combine(t_locremoserverini, t_acurtini)
                                            If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(CopiaCS)", ",", t_remoteinifile, Nothing) Then
                                                Logging.Writelog(Boolean.FalseString)
                                                Logging.PopLog()
                                                myform.Close()
                                                Return False
                                            End If
                                    End Select
                            End Select
                        Case True

                            Logging.Writelog("local (winos)")
                            Logging.Writelog("Copy: " & t_locinifile)

                            System.IO.File.Copy(t_locinifile, System.IO.Path.Combine(t_locremoserverini, t_acurtini), True)

                    End Select
                    ' Refreshing after each copied file keeps the progress window painted during
                    ' the loop.
                    myform.Activate()
                    myform.Refresh()
                End If
            Next
            myform.Close()
            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies ACU code files chosen by a string of single characters: each character c names
    ''' GIST000c.acu in the local WinOScode folder, and each such file that exists goes to
    ''' &lt;RemoteGiserverDir&gt;\code. For p_list "67" the files are GIST0006.acu and GIST0007.acu.
    ''' An empty p_list copies nothing and returns True.
    ''' </summary>
    Private Function CopyFile_CobolCode(ByVal p_GlobalData As GlobalData, ByVal p_list As String) As Boolean
        Try

            Logging.PushLog()
            Logging.Writelog("CopyFile_CobolCode")

            ' Both variables hold RemoteGiserverDir. The Unix branch joins it with "/", and the
            ' Windows and local branches join it with "\".
            Dim t_remotegiserver_dir As String = p_GlobalData.Ini.infogiserverini.RemoteGiserverDir
            Dim t_nfoACU_full As String = p_GlobalData.Ini.infogiserverini.RemoteGiserverDir

            Storage.Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniTmpPath)
            Logging.Writelog("if unxos, remotedir: " & t_remotegiserver_dir)
            Logging.Writelog("if winos, remotedir: " & t_nfoACU_full)

            Logging.Writelog("If Not Local Assume serverOS: " & p_GlobalData.Ini.GISini.OS.ToString)
            Dim t_nfoACU_loc As String
            Dim t_nfoACU_locfull As String
            Dim t_cmdcopy As String

            Dim cbllist As String = p_list
            For j As Integer = 0 To cbllist.Length - 1
                ' Substring(j, 1) takes one character per pass, so each name has exactly one
                ' character after "GIST000". A list "12" means GIST0001.acu and GIST0002.acu,
                ' never GIST00012.acu.
                t_nfoACU_loc = "GIST" & "000" & cbllist.Substring(j, 1) & ".acu"

                t_nfoACU_locfull = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.WinOScode, t_nfoACU_loc)

                Logging.Writelog("controllo: " & t_nfoACU_locfull)

                ' Missing files are logged and skipped. Only a failed server command stops the
                ' loop early.
                If File.Exists(t_nfoACU_locfull) Then
                    Logging.Writelog("esiste, trasferisce: " & t_nfoACU_locfull)
                    Select Case p_GlobalData.Modes.UseLocalInstaller
                        Case False

                            Logging.Writelog("Is a remote installer")
                            Select Case p_GlobalData.Ini.GISini.OS
                                Case e__eGisOSes.UnxOS
                                    Logging.Writelog("Remote is UnxOS")
                                    ' For Unix the source is still the WinOScode file.
                                    ' CopyFile_ACURTx, by contrast, switches to the UnxOSini
                                    ' folder for its Unix branch.
                                    t_cmdcopy = "n," & t_nfoACU_locfull & "," & t_remotegiserver_dir & "/" & "code" & "/" & t_nfoACU_loc
                                    If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(CopiaCS)", ",", t_cmdcopy, Nothing) Then
                                        Logging.Writelog(Boolean.FalseString)
                                        Logging.PopLog()
                                        Return False
                                    End If
                                Case Else
                                    Logging.Writelog("Copy: " & t_nfoACU_locfull)
                                    Select Case RemoteDataTransport.rdt_proto
                                        Case e__RDTprotocol.FILESYS
                                            System.IO.File.Copy(t_nfoACU_locfull, t_nfoACU_full & "\" & "code" & "\" & t_nfoACU_loc, True)
                                        Case Else
                                            t_cmdcopy = "n," & t_nfoACU_locfull & "," & t_nfoACU_full & "\" & "code" & "\" & t_nfoACU_loc
                                            If Not RemoteExecute.ExecServerSideCommand(p_GlobalData, "f6X(CopiaCS)", ",", t_cmdcopy, Nothing) Then
                                                Logging.Writelog(Boolean.FalseString)
                                                Logging.PopLog()
                                                Return False
                                            End If
                                    End Select
                            End Select
                        Case True

                            Logging.Writelog("local (winos)")
                            Logging.Writelog("Copy: " & t_nfoACU_locfull)

                            System.IO.File.Copy(t_nfoACU_locfull, t_nfoACU_full & "\" & "code" & "\" & t_nfoACU_loc, True)

                    End Select
                Else
                    Logging.Writelog("non esiste, non trasferisce: " & t_nfoACU_locfull)
                End If
            Next
            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function


#End Region

End Module
