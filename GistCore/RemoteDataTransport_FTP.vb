' Pushes installer content to a remote storage area ("GiStorico") over FTP, and pulls one packed
' file back to a client either from the file system or over FTP. Every public entry point follows
' the same order: FTPserver_Connect creates the module-wide m_FTPhandle, one or more helpers set
' the title and local/remote paths on that handle and run a copy or mkdir, and
' FTPserver_Disconnect closes it. CreaDirStorico must run before CopiaListeSuStorico and the
' archive loop, because it fills the m_dest* fields those steps read. Each method pairs
' Logging.PushLog with PopLog and writes "True" or "False" on every normal exit; an exception goes
' to Terminate.AbEnd.
Imports System.IO
Imports GiSocketFtp
Imports GisTypeLib.Enums
Imports GisTypeLib.Structures

Public Module RemoteDataTransport_FTP

    ''' <summary>
    ''' Shared FTP session used by every copy and mkdir in this module. Only FTPserver_Connect
    ''' creates it, and it is set back to Nothing when init or login fails. It must be connected
    ''' before any helper that reads Titolo, FileLocale, FileRemoto or DirRemota.
    ''' </summary>
    Private m_FTPhandle As OOftp

    ''' <summary>
    ''' m_destprod_dir, m_deststor_dir, m_destarkistor_dir, m_destpac_dir and m_destpac_ini_dir are
    ''' filled only at the end of a successful CreaDirStorico, with paths already passed through
    ''' Aliaser.SynResolver. Until then they hold String.Empty, so later steps would build remote
    ''' paths from an empty base.
    ''' </summary>
    Private m_destprod_dir As String = String.Empty
    Private m_deststor_dir As String = String.Empty
    Private m_destarkistor_dir As String = String.Empty
    Private m_destaddonstor_dir As String = String.Empty
    Private m_destpac_dir As String = String.Empty
    Private m_destpac_ini_dir As String = String.Empty

    ''' <summary>
    ''' copia con ftp tlyaddons. viene chiamato da createStaffInfo
    ''' original: AutoUpdate
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <CLSCompliant(False)> Public Function CopiaAutoUpdateGISSulServer(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        ' Runs five steps in a fixed order: connect, create the remote tree, copy the ini list,
        ' upload each archive zip, and disconnect. A step can only use the remote directories that
        ' the step before it created and stored in the module fields. The first failure closes the
        ' session when one is open and returns False.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CopiaAutoUpdateGISSulServer")

            '1) avvio ftp
            If Not FTPserver_Connect(p_GlobalData, _
                p_GlobalData.Paths.GisTmpInfoserverDir, _
                False) Then '>>>>>>>>>>>>>>>>>>>>> NON USO UPDATE

                ' No disconnect here, because a failed FTPserver_Connect has already dropped the
                ' handle.
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            '2) creazione directories
            If Not CreaDirStorico(p_GlobalData, p_propack) Then

                ' The session is open from here on, so every early exit closes it before returning
                ' False.
                FTPserver_Disconnect(p_GlobalData)

                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False

            End If

            '3) copia liste su storico
            If Not CopiaListeSuStorico(p_GlobalData, p_propack) Then

                FTPserver_Disconnect(p_GlobalData)

                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False

            End If

            '4) copia archivi su storico
            Dim pc_productdir As String

            ' Local archive folder is GistAppDir\DirProdotto\ARKIVE. For example, GistAppDir
            ' "C:\G" and DirProdotto "P" give "C:\G\P\ARKIVE".
            pc_productdir = Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_propack.DirProdotto)
            pc_productdir = Path.Combine(pc_productdir, "ARKIVE")
            Dim pr_archistordir As String
            ' m_destarkistor_dir was stored by CreaDirStorico in step 2 and is run through
            ' SynResolver once more in Ftp mode here. It must not be read before step 2 succeeds.
            pr_archistordir = Aliaser.SynResolver(m_destarkistor_dir, p_GlobalData, e__TipoSubst.Ftp)

            Logging.Writelog("Copia arkives...")
            Dim pc_arkup As s__Archivio
            ' ListaArchivi is walked as a dictionary, so upload order follows the dictionary's
            ' enumeration order, not any sort. An empty list skips the loop and the method still
            ' returns True.
            Dim pc_enum As IDictionaryEnumerator = p_propack.ListaArchivi.GetEnumerator
            Dim ix As Integer = 0
            Dim pc_titolo As String
            While pc_enum.MoveNext
                pc_arkup = CType(pc_enum.Value, s__Archivio)
                ix += 1
                ' The progress title counts from 1. With three archives, the second pass shows
                ' "Trasferimento modulo applicativo 2 di 3".
                pc_titolo = "Trasferimento modulo applicativo " & ix.ToString & " di " & p_propack.ListaArchivi.Count.ToString
                If Not CopiaZipSuStorico_Archivio( _
                   p_GlobalData, _
                   pc_productdir, _
                   pr_archistordir, _
                   pc_arkup, _
                   pc_titolo) Then


                    ' The first archive that fails stops the loop, so the remaining archives are
                    ' not uploaded.
                    FTPserver_Disconnect(p_GlobalData)

                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False

                End If
            End While

            '5) chiudo ftp
            FTPserver_Disconnect(p_GlobalData)

            ' Success is reached only after the session is closed.
            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            ' If AbEnd returns, control falls off the end of the function and the Boolean result
            ' is False.
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' answers methods "CopiaZipSuStorico" and "ClearStorico"
    ''' pre AutoUpdate, runs the ini´s copy to the stoarge
    ''' the only one running on the user side
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks>FTP mode</remarks>
    <CLSCompliant(False)> Public Function CopiaListeSuStorico(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean

        ' Uploads every file found in the local ini folder into the remote ini directory set by
        ' CreaDirStorico. Needs an open session and a prior CreaDirStorico, because the remote
        ' folder comes from m_destpac_ini_dir.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CopiaListeSuStorico")

            'copia modulistica lista
            Dim pc_pathIniDir As String
            pc_pathIniDir = Path.Combine( _
                Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_propack.DirProdotto), _
                "ini")

            Dim pc_iniList() As String
            ' The local source is GistAppDir\DirProdotto\ini. Directory.GetFiles throws if the
            ' folder is missing, which ends in AbEnd rather than a False return. Only top-level
            ' files are listed.
            pc_iniList = Directory.GetFiles(pc_pathIniDir)

            Dim pr_remote_path_ini As String
            Logging.Writelog("Copia lista su storico ")

            ' GetUpperBound(0) is the file count minus one, so an empty folder runs no pass and
            ' the method returns True.
            For i As Int32 = 0 To pc_iniList.GetUpperBound(0)

                ' With four ini files, the first pass shows "Copia dei files per l'installazione 1
                ' di 4".
                m_FTPhandle.Titolo = "Copia dei files per l'installazione " _
                & (i + 1).ToString & " di " & (pc_iniList.GetUpperBound(0) + 1).ToString
                m_FTPhandle.FileLocale = pc_iniList(i)

                ' The remote name keeps the local file name. For example, "C:\G\P\ini\a.ini"
                ' becomes the resolved m_destpac_ini_dir plus "\a.ini".
                pr_remote_path_ini = Path.Combine( _
                    Aliaser.SynResolver( _
                    m_destpac_ini_dir, _
                    p_GlobalData, _
                    e__TipoSubst.Ftp), _
                    Path.GetFileName(pc_iniList(i)))

                m_FTPhandle.FileRemoto = pr_remote_path_ini

                Logging.Writelog("copia: " & pc_iniList(i))
                Logging.Writelog("su...: " & pr_remote_path_ini)

                ' On failure this method closes the session itself and shows two critical message
                ' boxes, the generic one and then the handle's LastErrorMsg.
                If Not m_FTPhandle.CopiaFileSulServer Then
                    FTPserver_Disconnect(p_GlobalData)
                    MsgBox("Errore durante la copia di un file da client a server (ftp)", _
                           MsgBoxStyle.Critical)
                    MsgBox(m_FTPhandle.LastErrorMsg, _
                        MsgBoxStyle.Critical)

                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If

            Next

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Builds the remote tree GiStorico\DirProdotto\DirStorico, with DirProdotto\ini and
    ''' DirProdotto\ARKIVE below it. It empties the DirStorico level first, creates all five levels
    ''' in one call, and only then saves the resolved paths into the module fields. Needs an open
    ''' session.
    ''' </summary>
    <CLSCompliant(False)> Public Function CreaDirStorico(ByVal p_GlobalData As GlobalData, ByVal p_propack As s__ProductPacking) As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CreaDirStorico")

            Dim pc_destprod_dir As String
            ' Path.Combine uses the Windows separator after the "${GISTUDIO}/GiStorico" prefix.
            ' With DirProdotto "P" and DirStorico "S", the storico path is
            ' "${GISTUDIO}/GiStorico\P\S".
            pc_destprod_dir = Path.Combine("${GISTUDIO}/GiStorico", p_propack.DirProdotto)

            Dim pc_deststor_dir As String
            pc_deststor_dir = Path.Combine(pc_destprod_dir, p_propack.DirStorico)

            Dim pc_destarkistor_dir As String
            ' The ARKIVE path is deststor\DirProdotto\ARKIVE, which is the package directory plus
            ' "ARKIVE". In the example above it is "${GISTUDIO}/GiStorico\P\S\P\ARKIVE".
            pc_destarkistor_dir = Path.Combine(Path.Combine(pc_deststor_dir, p_propack.DirProdotto), "ARKIVE") '201106

            Dim pc_deststpac_dir As String
            pc_deststpac_dir = Path.Combine(pc_deststor_dir, p_propack.DirProdotto)

            Dim pc_deststpac_ini_dir As String
            pc_deststpac_ini_dir = Path.Combine(pc_deststpac_dir, "ini")

            ' Each path is logged twice, once with its ${...} symbols and once after SynResolver
            ' in Ftp mode, so the log shows the mapping.
            Logging.Writelog("${destprod_dir}................: " & pc_destprod_dir)
            Logging.Writelog("${deststor_dir}................: " & pc_deststor_dir)
            Logging.Writelog("${destarkistor_dir}............: " & pc_destarkistor_dir)
            Logging.Writelog("${deststpac_dir}...............: " & pc_deststpac_dir)
            Logging.Writelog("${deststpac_ini_dir}...........: " & pc_deststpac_ini_dir)

            'sostituzione di symul 
            pc_destprod_dir = Aliaser.SynResolver(pc_destprod_dir, p_GlobalData, e__TipoSubst.Ftp)
            pc_deststor_dir = Aliaser.SynResolver(pc_deststor_dir, p_GlobalData, e__TipoSubst.Ftp)
            pc_destarkistor_dir = Aliaser.SynResolver(pc_destarkistor_dir, p_GlobalData, e__TipoSubst.Ftp)
            pc_deststpac_dir = Aliaser.SynResolver(pc_deststpac_dir, p_GlobalData, e__TipoSubst.Ftp)
            pc_deststpac_ini_dir = Aliaser.SynResolver(pc_deststpac_ini_dir, p_GlobalData, e__TipoSubst.Ftp)

            Logging.Writelog("${destprod_dir}................: " & pc_destprod_dir)
            Logging.Writelog("${deststor_dir}................: " & pc_deststor_dir)
            Logging.Writelog("${destarkistor_dir}............: " & pc_destarkistor_dir)
            Logging.Writelog("${deststpac_dir}...............: " & pc_deststpac_dir)
            Logging.Writelog("${deststpac_ini_dir}...........: " & pc_deststpac_ini_dir)

            'svuotamento directory se esiste
            If Not RemoteExecute.ClearRemoteDirectory(p_GlobalData, pc_deststor_dir) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            'costruisco la nuova lista di dirs
            Dim pc_remotedirs_list As String
            ' The five resolved paths are joined with "|" and handed to the handle in one call.
            ' The list names each parent before its children: product, storico, package, ARKIVE,
            ' ini.
            pc_remotedirs_list = pc_destprod_dir & "|" & _
                    pc_deststor_dir & "|" & _
                    pc_deststpac_dir & "|" & _
                    pc_destarkistor_dir & "|" & _
                    pc_deststpac_ini_dir

            Logging.Writelog("makeremotedir using pipelist...")
            Logging.Writelog("pList: " & pc_remotedirs_list)

            ' CreaDirRemota reads the pipe list from DirRemota. A failure returns False without
            ' storing any field, so the m_dest* fields keep their previous values.
            m_FTPhandle.DirRemota = pc_remotedirs_list

            If Not m_FTPhandle.CreaDirRemota Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' These stores happen only after every directory was created. The later list and
            ' archive uploads depend on them.
            m_destprod_dir = pc_destprod_dir
            m_deststor_dir = pc_deststor_dir
            m_destarkistor_dir = pc_destarkistor_dir
            m_destpac_dir = pc_deststpac_dir
            m_destpac_ini_dir = pc_deststpac_ini_dir

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' original AutoUpdate
    ''' es: ext_copyGiDesk_ALLhelper
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopiaPreGiDeskSuStorico(ByVal p_GlobalData As GlobalData) As Boolean
        ' Fetches four ini files into their temp paths, then opens a session and delegates the
        ' GiDesk upload to CopiaPreGidesk_ALLhelper. The session is closed on both the helper's
        ' failure and its success.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CopiaPreGiDeskSuStorico")
            Logging.Writelog("get ini...")

            ' The Storage.Get_* results are not checked, so the method goes on to connect even if
            ' a fetch reports failure.
            Storage.Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniTmpPath)
            Storage.Get_GisAcuini(p_GlobalData, p_GlobalData.Paths.GisAcuiniTmpPath)
            Storage.Get_GISftpini(p_GlobalData, p_GlobalData.Paths.GISftpiniTmpPath)
            Storage.Get_gisrootini(p_GlobalData, p_GlobalData.Paths.gisrootiniTmpPath)

            Logging.Writelog("start copy...")

            ' The connection ini is read from GisTmpInfoserverDir, and the
            ' "<NomeIpServer>_ftp.ini" name is used because the last argument is False.
            If Not FTPserver_Connect(p_GlobalData, p_GlobalData.Paths.GisTmpInfoserverDir, False) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' The helper never closes the session itself, so this caller does it.
            If Not CopiaPreGidesk_ALLhelper(p_GlobalData) Then
                FTPserver_Disconnect(p_GlobalData)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            FTPserver_Disconnect(p_GlobalData)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' original AutoUpdate
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CopiaPreGidesk_ALLhelper(ByVal p_GlobalData As GlobalData) As Boolean
        ' Uploads the GiDesk update set from GistAppDir\NomeInterno\pre\GiDesk.upd. The set is
        ' zero to two .exe files plus GiDeskUpd.ini into the remote "upd" folder, and mp.zip into
        ' the remote "mp" folder. Both folders sit under GiStorico\GiDesk, or
        ' GiStorico\GiDesk_TECNO when Patching.IsTECNO is set. Needs an open session.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CopiaPreGidesk_ALLhelper")

            Dim pc_UPDlocaldir As String
            Dim pc_exename, pc_UPDlocalexefilepath, pc_UPDlocalinifilepath As String
            Dim pc_MPlocaldir, pc_MPlocalzipfilepath As String

            'contenuto directory
            '-> GiDeskUpd.ini
            '-> GiDeskfix.exe
            '-> GiDeskw.exe
            pc_UPDlocaldir = Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_GlobalData.Product.InfoProdottoAttivo.NomeInterno)
            ' The local folder is built in three steps. For example, GistAppDir "C:\G" and
            ' NomeInterno "N" give "C:\G\N\pre\GiDesk.upd".
            pc_UPDlocaldir = Path.Combine(pc_UPDlocaldir, "pre")
            pc_UPDlocaldir = Path.Combine(pc_UPDlocaldir, "GiDesk.upd")
            Logging.Writelog("t_UPDlocaldir: " & pc_UPDlocaldir)

            If Not Directory.Exists(pc_UPDlocaldir) Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, impossibile accedere a: " & pc_UPDlocaldir)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                ' Return Nothing in a Boolean function yields False, so a missing local folder
                ' reads as a plain failure to the caller.
                Return Nothing
            End If

            Dim pc_gideskupd_lf() As String
            pc_gideskupd_lf = Directory.GetFiles(pc_UPDlocaldir, "*.exe")

            ' Only more than two executables is rejected. Zero, one or two are accepted; with
            ' zero, the exe loop is skipped and only mp.zip and the ini are sent.
            If pc_gideskupd_lf.Length > 2 Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, trovati n. " & pc_gideskupd_lf.Length.ToString & " .exe")
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If

            'x SUPPORTO EVENTUALE RILASCIO GLOBALE GISWEBCLIENT -> 2 file .exe 1 file .ini
            Logging.Writelog("SUPPORTO EVENTUALE RILASCIO GLOBALE GISWEBCLIENT -> 2 file .exe 1 file .ini")

            '-> in remoto i files andranno e in Path.Combine(${GISTUDIO}/GiStorico, GiDesk)
            '"upd"
            Dim pc_UPDremotedir As String
            Dim pr_UPDdestdir As String

            ' IsTECNO picks a separate remote branch, so TECNO and normal uploads never overwrite
            ' each other's "upd" and "mp" folders.
            If p_GlobalData.Patching.IsTECNO _
                Then pc_UPDremotedir = Path.Combine("${GISTUDIO}/GiStorico", "GiDesk_TECNO") _
                Else pc_UPDremotedir = Path.Combine("${GISTUDIO}/GiStorico", "GiDesk")

            pc_UPDremotedir = Path.Combine(pc_UPDremotedir, "upd")
            Logging.Writelog("t_UPDremotedir: " & pc_UPDremotedir)
            ' The remote "upd" folder is resolved once and is then emptied, filled with the
            ' executables, and reused for the ini target.
            pr_UPDdestdir = Aliaser.SynResolver(pc_UPDremotedir, p_GlobalData, e__TipoSubst.Ftp)

            'svuotamento directory se esiste
            If Not RemoteExecute.ClearRemoteDirectory(p_GlobalData, pr_UPDdestdir) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Dim pc_gideskupdremote_lf As String
            ' Each executable keeps its local file name on the server. Any upload failure stops
            ' the loop and returns False, and some files may already have been copied.
            For ix As Int32 = 0 To (pc_gideskupd_lf.Length - 1)
                pc_exename = Path.GetFileName(pc_gideskupd_lf(ix))
                Logging.Writelog("t_exename: " & pc_exename)
                pc_UPDlocalexefilepath = Path.Combine(pc_UPDlocaldir, pc_exename)
                Logging.Writelog("t_UPDlocalexefilepath: " & pc_UPDlocalexefilepath)
                pc_gideskupdremote_lf = Path.Combine(pr_UPDdestdir, pc_exename)
                Logging.Writelog("t_UPDremoteexefilepath: " & pc_gideskupdremote_lf)
                Logging.Writelog("Copia gideskfix exe")
                Logging.Writelog("source: " & pc_UPDlocalexefilepath)
                Logging.Writelog("dest..: " & pc_gideskupdremote_lf)

                m_FTPhandle.Titolo = "Copia aggiornamento"
                m_FTPhandle.FileLocale = pc_UPDlocalexefilepath
                m_FTPhandle.FileRemoto = pc_gideskupdremote_lf

                If Not m_FTPhandle.CopiaFileSulServer Then
                    MsgBox("Errore durante la copia di un file da client a server (ftp)", MsgBoxStyle.Critical)
                    MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If
            Next

            ' GiDeskUpd.ini is taken from the same local folder without an existence check, so a
            ' missing file shows up only when its upload is attempted.
            pc_UPDlocalinifilepath = Path.Combine(pc_UPDlocaldir, "GiDeskUpd.ini")
            Logging.Writelog("t_UPDlocalinifilepath: " & pc_UPDlocalinifilepath)

            pc_MPlocaldir = Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_GlobalData.Product.InfoProdottoAttivo.NomeInterno)
            pc_MPlocaldir = Path.Combine(pc_MPlocaldir, "pre")
            pc_MPlocaldir = Path.Combine(pc_MPlocaldir, "GiDesk.upd")
            Logging.Writelog("t_MPlocaldir: " & pc_MPlocaldir)

            ' mp.zip is read from the same GiDesk.upd folder as the executables, because the local
            ' path is rebuilt from identical parts.
            pc_MPlocalzipfilepath = Path.Combine(pc_MPlocaldir, "mp.zip")
            Logging.Writelog("t_MPlocalzipfilepath: " & pc_MPlocalzipfilepath)

            If Not File.Exists(pc_MPlocalzipfilepath) Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, impossibile accedere a: " & pc_MPlocalzipfilepath)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If

            '-> in remoto i files andranno e in Path.Combine(${GISTUDIO}/GiStorico, GiDesk)
            '"mp"
            Dim pc_MPremotedir As String
            Dim pr_MPdestdir As String

            ' Uses the same IsTECNO branch choice as the "upd" folder, so both land under the same
            ' GiDesk root.
            If p_GlobalData.Patching.IsTECNO _
                Then pc_MPremotedir = Path.Combine("${GISTUDIO}/GiStorico", "GiDesk_TECNO") _
                Else pc_MPremotedir = Path.Combine("${GISTUDIO}/GiStorico", "GiDesk")

            pc_MPremotedir = Path.Combine(pc_MPremotedir, "mp")
            Logging.Writelog("t_MPremotedir: " & pc_MPremotedir)
            pr_MPdestdir = Aliaser.SynResolver(pc_MPremotedir, p_GlobalData, e__TipoSubst.Ftp)

            'in remoto exe e ini dovranno poi andare su: GiDesk/upd
            Dim pc_MPremoteexefilepath, pc_UPDremoteinifilepath As String
            ' The remote zip keeps the name "mp.zip" inside the resolved "mp" folder.
            pc_MPremoteexefilepath = Path.Combine(pr_MPdestdir, "mp.zip")
            Logging.Writelog("t_MPremoteexefilepath: " & pc_MPremoteexefilepath)

            'ATT facciamo un giro a valle a monte prima x la mp
            Logging.Writelog("mkdir su remoto per minipatch: " & pr_MPdestdir)

            ' The "mp" folder and then the "upd" folder are created one at a time by setting
            ' DirRemota to a single path, unlike the pipe list in CreaDirStorico.
            m_FTPhandle.Titolo = "Creazione directory"
            m_FTPhandle.DirRemota = pr_MPdestdir

            If Not m_FTPhandle.CreaDirRemota Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            ' The ini goes into the "upd" folder that was emptied earlier, next to the
            ' executables.
            pc_UPDremoteinifilepath = Path.Combine(pr_UPDdestdir, "GiDeskUpd.ini")

            Logging.Writelog("mkdir dir su remoto per update: " & pr_UPDdestdir)

            m_FTPhandle.Titolo = "Creazione directory"
            m_FTPhandle.DirRemota = pr_UPDdestdir

            If Not m_FTPhandle.CreaDirRemota Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("Copia minipatch zipped")
            Logging.Writelog("source: " & pc_MPlocalzipfilepath)
            Logging.Writelog("dest..: " & pc_MPremoteexefilepath)

            ' mp.zip is uploaded before the ini. A failure here returns False before the ini is
            ' attempted.
            m_FTPhandle.Titolo = "Copia aggiornamento"
            m_FTPhandle.FileLocale = pc_MPlocalzipfilepath
            m_FTPhandle.FileRemoto = pc_MPremoteexefilepath

            If Not m_FTPhandle.CopiaFileSulServer Then
                MsgBox("Errore durante la copia di un file da client a server (ftp)", MsgBoxStyle.Critical)
                MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("Copia gideskfix ini")
            Logging.Writelog("source: " & pc_UPDlocalinifilepath)
            Logging.Writelog("dest..: " & pc_UPDremoteinifilepath)

            ' The ini is the last upload, so True means every file in the set was sent.
            m_FTPhandle.Titolo = "Copia aggiornamento"
            m_FTPhandle.FileLocale = pc_UPDlocalinifilepath
            m_FTPhandle.FileRemoto = pc_UPDremoteinifilepath

            If Not m_FTPhandle.CopiaFileSulServer Then
                MsgBox("Errore durante la copia di un file da client a server (ftp)", MsgBoxStyle.Critical)
                MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            ' If AbEnd returns, the function ends without a Return, which gives False.
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' prepara solo la CARTELLA REMOTA dove verranno 
    ''' hostati i dati via ftp
    ''' original AutoUpdate
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopiaPreGiserverSuStorico(ByVal p_GlobalData As GlobalData) As Boolean

        ' Prepares the remote side for a giserver update. It checks the local giserver.upd folder,
        ' connects, builds the storico tree for PackProdottoAttivo, copies its ini list, and then
        ' uploads the zip and ini through CopiaPreGiserver_Helper. It closes the session on every
        ' exit after a successful connect.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CopiaPreGiserver")

            Dim pc_GISERVERUPDATEdir As String

            ' This check looks under PackProdottoAttivo.DirProdotto, while the helper looks under
            ' InfoProdottoAttivo.NomeInterno. Both folders must exist for the full run to succeed.
            pc_GISERVERUPDATEdir = Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_GlobalData.Product.PackProdottoAttivo.DirProdotto)
            pc_GISERVERUPDATEdir = Path.Combine(pc_GISERVERUPDATEdir, "pre")
            pc_GISERVERUPDATEdir = Path.Combine(pc_GISERVERUPDATEdir, "giserver.upd")

            ' Checked before connecting, so a missing folder returns False (Return Nothing)
            ' without opening a session.
            If Not Directory.Exists(pc_GISERVERUPDATEdir) Then
                Logging.Writelog("[>>>ERROR<<<] Impossibile accedere a: " & pc_GISERVERUPDATEdir)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If

            ' On connect failure the handle is already Nothing, so no disconnect is made. The two
            ' message boxes were already shown inside FTPserver_Connect.
            If Not FTPserver_Connect(p_GlobalData, p_GlobalData.Paths.GisTmpInfoserverDir, False) Then
                'Errore durante l'avvio di ftp
                'viene fatto nella chiamante
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If

            ' CreaDirStorico has to succeed first, because it sets m_destpac_ini_dir, which
            ' CopiaListeSuStorico uses next.
            If Not CreaDirStorico(p_GlobalData, p_GlobalData.Product.PackProdottoAttivo) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                FTPserver_Disconnect(p_GlobalData)
                Return False
            End If

            If Not CopiaListeSuStorico(p_GlobalData, p_GlobalData.Product.PackProdottoAttivo) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                FTPserver_Disconnect(p_GlobalData)
                Return False
            End If

            ' The helper returns False without closing the session, so the disconnect here covers
            ' that path too.
            If Not CopiaPreGiserver_Helper(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                FTPserver_Disconnect(p_GlobalData)
                Return False
            End If

            'Preparata directory remota su GISTUDIO DI WORK
            FTPserver_Disconnect(p_GlobalData)

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' original AutoUpdate
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CopiaPreGiserver_Helper(ByVal p_GlobalData As GlobalData) As Boolean

        ' Uploads exactly one .zip and giserverUpd.ini from
        ' GistAppDir\NomeInterno\pre\giserver.upd into GiStorico\giserver, or giserver_TECNO when
        ' IsTECNO is set. It empties that remote folder first, then creates it again. Needs an
        ' open session.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CopiaPreGiserver_Helper")

            Dim pc_GISERVERUPDATEdir As String

            ' For example, GistAppDir "C:\G" and NomeInterno "N" give "C:\G\N\pre\giserver.upd".
            pc_GISERVERUPDATEdir = Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, p_GlobalData.Product.InfoProdottoAttivo.NomeInterno)
            pc_GISERVERUPDATEdir = Path.Combine(pc_GISERVERUPDATEdir, "pre")
            pc_GISERVERUPDATEdir = Path.Combine(pc_GISERVERUPDATEdir, "giserver.upd")
            Logging.Writelog("t_UPDlocaldir: " & pc_GISERVERUPDATEdir)

            If Not Directory.Exists(pc_GISERVERUPDATEdir) Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, impossibile accedere a: " & pc_GISERVERUPDATEdir)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If

            Dim pc_lf() As String
            pc_lf = Directory.GetFiles(pc_GISERVERUPDATEdir, "*.zip")
            ' Exactly one zip is required. Zero or two or more zips fail with the count logged,
            ' because the upload cannot pick which file to send.
            If pc_lf.Length <> 1 Then
                Logging.Writelog("[>>>ERROR<<<] contenuto installlatore, trovati n. " & pc_lf.Length.ToString & " .zip")
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If

            Dim pc_zipname As String

            ' The zip keeps its local file name on the server.
            pc_zipname = System.IO.Path.GetFileName(pc_lf(0))
            Logging.Writelog("t_zipname: " & pc_zipname)

            Dim pc_UPDlocalzipfilepath, pc_UPDlocalinifilepath As String
            pc_UPDlocalzipfilepath = System.IO.Path.Combine(pc_GISERVERUPDATEdir, pc_zipname)
            pc_UPDlocalinifilepath = System.IO.Path.Combine(pc_GISERVERUPDATEdir, "giserverUpd.ini")
            Logging.Writelog("t_UPDlocalzipfilepath: " & pc_UPDlocalzipfilepath)
            Logging.Writelog("t_UPDlocalinifilepath: " & pc_UPDlocalinifilepath)

            '-> in remoto i files andranno e in Path.Combine(${GISTUDIO}/GiStorico, CLASSEPRODOTTO)
            Dim pc_UPDremotedir As String

            ' pc_UPDremotedir and the folder emptied below are built from the same two parts, so
            ' the upload target is the folder just cleared.
            If p_GlobalData.Patching.IsTECNO _
                Then pc_UPDremotedir = Path.Combine("${GISTUDIO}/GiStorico", "giserver_TECNO") _
                Else pc_UPDremotedir = Path.Combine("${GISTUDIO}/GiStorico", "giserver")

            Logging.Writelog("t_UPDremotedir: " & pc_UPDremotedir)

            Dim pc_UPDremotezipfilepath, pc_UPDremoteinifilepath As String

            'tutti gli classeprodottonomi vengono qui svuotati
            Dim pr_destarkistorALLGDupd_dir As String

            ' The default is the giserver branch, and IsTECNO switches it to giserver_TECNO. This
            ' matches the choice made for pc_UPDremotedir above.
            pr_destarkistorALLGDupd_dir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "giserver")
            If p_GlobalData.Patching.IsTECNO Then pr_destarkistorALLGDupd_dir = System.IO.Path.Combine("${GISTUDIO}/GiStorico", "giserver_TECNO")


            Dim pr_destarkistorALLGDupdr_dir As String
            ' Resolved in Ftp mode before being handed to ClearRemoteDirectory. A False from the
            ' clear stops the helper before any mkdir.
            pr_destarkistorALLGDupdr_dir = Aliaser.SynResolver(pr_destarkistorALLGDupd_dir, p_GlobalData, e__TipoSubst.Ftp)

            'svuotamento directory se esiste
            If Not RemoteExecute.ClearRemoteDirectory(p_GlobalData, pr_destarkistorALLGDupdr_dir) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Dim pr_UPDdestdir As String
            ' Resolved again from the same unresolved path, so the mkdir and both uploads target
            ' the folder that was just emptied.
            pr_UPDdestdir = Aliaser.SynResolver(pc_UPDremotedir, p_GlobalData, e__TipoSubst.Ftp)
            pc_UPDremotezipfilepath = Path.Combine(pr_UPDdestdir, pc_zipname)
            pc_UPDremoteinifilepath = Path.Combine(pr_UPDdestdir, "giserverUpd.ini")
            Logging.Writelog("t_UPDremotezipfilepath: " & pc_UPDremotezipfilepath)
            Logging.Writelog("t_UPDremoteinifilepath: " & pc_UPDremoteinifilepath)

            'ATT facciamo un giro a valle a monte prima x la zip
            Logging.Writelog("mkdir dir su remoto per update: " & pr_UPDdestdir)

            ' The folder is created again after clearing, before any upload is attempted.
            m_FTPhandle.Titolo = "Creazione directory"
            m_FTPhandle.DirRemota = pr_UPDdestdir

            If Not m_FTPhandle.CreaDirRemota Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("Copia zip")
            Logging.Writelog("source: " & pc_UPDlocalzipfilepath)
            Logging.Writelog("dest..: " & pc_UPDremotezipfilepath)

            ' The zip is uploaded before the ini. A zip failure returns False and the ini is not
            ' sent.
            m_FTPhandle.Titolo = "Copia aggiornamento"
            m_FTPhandle.FileLocale = pc_UPDlocalzipfilepath
            m_FTPhandle.FileRemoto = pc_UPDremotezipfilepath

            If Not m_FTPhandle.CopiaFileSulServer Then
                MsgBox("Errore durante la copia di un file da client a server (ftp)", MsgBoxStyle.Critical)
                MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)

                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog("Copia ini")
            Logging.Writelog("source: " & pc_UPDlocalinifilepath)
            Logging.Writelog("dest..: " & pc_UPDremoteinifilepath)

            ' The ini upload is the last step, so True means both files reached the server.
            m_FTPhandle.Titolo = "Copia aggiornamento"
            m_FTPhandle.FileLocale = pc_UPDlocalinifilepath
            m_FTPhandle.FileRemoto = pc_UPDremoteinifilepath

            If Not m_FTPhandle.CopiaFileSulServer Then
                MsgBox("Errore durante la copia di un file da client a server (ftp)", MsgBoxStyle.Critical)
                MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)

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
    ''' AutoUpdate | ext_CopyPRODUCTPACKUPDATE2GISTUDIO | CopiaZipSuStorico su main
    ''' </summary>
    ''' <param name="p_globaldata"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' gira solo su user
    ''' </remarks>
    Private Function CopiaZipSuStorico_Archivio( _
                                        ByVal p_globaldata As GlobalData, _
                                        ByVal p_gistappdir As String, _
                                        ByVal p_stoappdir As String, _
                                        ByVal p_arch As s__Archivio, _
                                        ByVal p_titolo As String) As Boolean

        ' Uploads one archive zip under the same file name from the local ARKIVE folder to the
        ' remote ARKIVE folder. Expects the session opened by the caller.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).CopiaZipSuStorico_Archivio")

            m_FTPhandle.Titolo = p_titolo
            ' Local and remote paths share p_arch.ZipFileName. For example, "a.zip" goes from
            ' "<local ARKIVE>\a.zip" to "<remote ARKIVE>\a.zip".
            m_FTPhandle.FileLocale = Path.Combine(p_gistappdir, p_arch.ZipFileName)
            m_FTPhandle.FileRemoto = Path.Combine(p_stoappdir, p_arch.ZipFileName)
            Logging.Writelog("localpath.:" & Path.Combine(p_gistappdir, p_arch.ZipFileName))
            Logging.Writelog("remotepath:" & Path.Combine(p_stoappdir, p_arch.ZipFileName))

            ' On failure this method shows the two message boxes and closes the session before
            ' returning False.
            If Not m_FTPhandle.CopiaFileSulServer Then
                MsgBox("Errore durante la copia di un file da client a server (ftp)", MsgBoxStyle.Critical)
                MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)
                FTPserver_Disconnect(p_globaldata)
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_globaldata, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' riprende i dati aggiornati x il gisroot.ini dal server storico su pc del cliente
    ''' per sapere quali sono gli output dir da utilizzarsi x i compress x il cliente
    ''' gira su client e localclienti.
    ''' </summary>
    ''' <param name="p_globaldata"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' SUL SERVER STORICO SOVRASCRITTA PRECEDENTE VERSIONE RADICATO SU /GISTUDIO/CNFCLIENT.GISTUDIO
    '''  su cleiente 
    ''' </remarks>
    Public Function CopiaTlyFromServer(ByVal p_globaldata As GlobalData) As Boolean
        Dim pc_clidirs_gisrootinipath As String

        ' Refreshes the local packed file: fetches gisroot.ini, picks local file system or FTP as
        ' the source, picks the ".x" or ".w" variant from infogiserver.ini, wipes and recreates
        ' the local target folder, then copies the single file in.
        Try
            Logging.PushLog()
            Logging.Writelog("CopiaTlyFromServer @clientupdTime")

            'cerca locale gisrootini in ../clientupdTime/reserved/conf/gisroot.ini se e` locale cliente

            pc_clidirs_gisrootinipath = p_globaldata.Paths.ClientGisUpdatesDir & "\gisroot.ini"
            ' The gisroot.ini fetch must succeed. Otherwise the method returns False (Return
            ' Nothing) before touching the local folder.
            If Not Storage.Get_gisrootini(p_globaldata, pc_clidirs_gisrootinipath) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If


            'verifico se locale cliente o meno: 
            '-> verifico se in ../clientupdTime/reserved/conf/GIS_ftp.ini 
            '-> cerco in remoto in ${GISTUDIO}/.GPIACU

            'if file pc_clidirs_ftpiniPath esiste 
            '   -> riprendi con FTP
            'ma se invece copia lui stesso

            Dim pc_clidirs_ftpiniPath As String
            Dim pc_iflocal As Boolean
            ' The source is chosen only by whether GIS_ftp.ini exists in ClientGisUpdatesDir. If
            ' present, the file comes over FTP; if absent, it is copied from the file system.
            pc_clidirs_ftpiniPath = p_globaldata.Paths.ClientGisUpdatesDir & "\GIS_ftp.ini"

            Logging.Writelog("detect IfLocal, checkingfile:" & pc_clidirs_ftpiniPath)

            pc_iflocal = False 'x default lo prendo col ftp...
            ' pc_iflocal starts False and turns True only when the file is missing.
            If File.Exists(pc_clidirs_ftpiniPath) Then
                Logging.Writelog("ASSUME Client/Server")
            Else
                Logging.Writelog("ASSUME Locale")
                pc_iflocal = True
            End If

            'rileva se il server e` unix
            Dim pc_clientupdir_info As String
            ' infogiserver.ini must exist. Otherwise the StreamReader constructor throws and the
            ' method ends in AbEnd.
            pc_clientupdir_info = p_globaldata.Paths.ClientGisUpdatesDir & "\infogiserver.ini"

            Dim t_inforeader As StreamReader
            t_inforeader = New StreamReader(pc_clientupdir_info)
            Dim t_info As String
            t_info = t_inforeader.ReadToEnd
            t_inforeader.Close()
            Dim t_isserverclient As Boolean
            t_isserverclient = False
            ' A plain substring test. Any text containing "giserverDir=/opt/giserver" selects the
            ' ".x" variant, including a longer value that starts with it.
            If t_info.IndexOf("giserverDir=/opt/giserver") >= 0 Then
                t_isserverclient = True
            End If


            Dim pc_localtlystor_path As String
            ' The local target folder comes from resolving the ${_tly_clidir} symbol through
            ' Aliaser.StatSolver.
            pc_localtlystor_path = Aliaser.StatSolver(p_globaldata, "${_tly_clidir}")
            Dim pc_remotetlysto_path As String = Nothing

            Dim pr_iacuRemote As String
            ' The remote source sits in the .GPIACU folder under GiStorico, still in unresolved
            ' symbol form at this point.
            pr_iacuRemote = Path.Combine("${GISTUDIO}/GiStorico", ".GPIACU")

            Dim pc_remotetlyacu_path As String = Nothing


            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '
            '                   SVUOTA LOCALE CLIENTE
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If t_isserverclient Then
                ' "tly.zip".Replace(".zip", ".x") gives "tly.x", and the ".w" branch below gives
                ' "tly.w". The local and remote paths always use the same variant name.
                pc_remotetlysto_path = Path.Combine(pc_localtlystor_path, "tly.zip".Replace(".zip", ".x"))
                pc_remotetlyacu_path = Path.Combine(pr_iacuRemote, "tly.zip".Replace(".zip", ".x"))
            Else
                pc_remotetlysto_path = Path.Combine(pc_localtlystor_path, "tly.zip".Replace(".zip", ".w"))
                pc_remotetlyacu_path = Path.Combine(pr_iacuRemote, "tly.zip".Replace(".zip", ".w"))
            End If

            Logging.Writelog("t_remotetlysto_path:" & pc_remotetlyacu_path)
            Logging.Writelog("t_localtlystor_path:" & pc_remotetlysto_path)

            ' Any existing local folder is deleted recursively, so nothing left from an earlier
            ' run survives.
            If Directory.Exists(pc_localtlystor_path) Then Directory.Delete(pc_localtlystor_path, True)

            ' The folder is recreated empty before the copy. Otherwise File.Copy or the FTP
            ' download would have no destination folder.
            Directory.CreateDirectory(pc_localtlystor_path)

            'a questo punto posso copiare liberamente dal server storico o locale in remoto

            If pc_iflocal Then

                'ATT x nome tly evitare tly.zip, tly.z e tly.w , tly.x, tly. tuttotly xche non sappiamo da quale server si arriva
                pc_remotetlyacu_path = Aliaser.SynResolver(pc_remotetlyacu_path, p_globaldata, e__TipoSubst.Sistema)
                ' Local mode resolves the source with Sistema substitution, not Ftp, because the
                ' file is then read straight from disk.
                Logging.Writelog("RESOLVED t_remotetlysto_path:" & pc_remotetlyacu_path)

                ' In local mode the source path was resolved with Sistema and is read straight
                ' from the file system.
                File.Copy(pc_remotetlyacu_path, pc_remotetlysto_path)
            Else
                'preso dal server di installazione FTP (direttamente senza tramite IACU)
                If Not FTPserver_Connect(p_globaldata, p_globaldata.Paths.ClientGisUpdatesDir, True) Then
                    ' The download connects with the last argument True, so the ini used is
                    ' GIS_ftp.ini in ClientGisUpdatesDir, the same file that chose FTP mode.
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return Nothing 'file not found
                End If

                ' For CopiaFileDalServer, FileLocale is the download destination and FileRemoto is
                ' the source, so the two path variables point the opposite way from the upload
                ' methods.
                m_FTPhandle.Titolo = "Copia aggiornamento dal server"
                m_FTPhandle.FileLocale = pc_remotetlysto_path
                m_FTPhandle.FileRemoto = pc_remotetlyacu_path 'NO ARKIVE

                ' A failed download closes the session and returns False. The local folder has
                ' already been emptied at this point.
                If Not m_FTPhandle.CopiaFileDalServer Then
                    MsgBox("Errore durante la copia di un file da client a server (ftp)", MsgBoxStyle.Critical)
                    MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)
                    FTPserver_Disconnect(p_globaldata)

                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return Nothing 'file not found
                End If

                'chiude lo stream FTP
                FTPserver_Disconnect(p_globaldata)
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception
            Terminate.AbEnd(p_globaldata, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function


#Region " FTP "

    ''' <summary>
    ''' Creates a new OOftp each call, overwriting any earlier handle, and initializes it from an
    ''' ini in p_ftpinidir. It sets the session options and root path, then logs in. On failure it
    ''' shows two message boxes, sets the handle to Nothing, and returns False.
    ''' </summary>
    Private Function FTPserver_Connect(ByVal p_GlobalData As GlobalData, ByVal p_ftpinidir As String, ByVal p_UseUpdateFile As Boolean) As Boolean

        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).FTPserver_Connect")

            m_FTPhandle = New OOftp

            ' The ini name depends on the flag. True uses "GIS_ftp.ini", and False uses the server
            ' name plus "_ftp.ini"; for example, NomeIpServer "srv1" gives "srv1_ftp.ini".
            If p_UseUpdateFile Then
                'Sul server di storico
                m_FTPhandle.IniFilePath = Path.Combine(p_ftpinidir, "GIS_ftp.ini")
            Else
                'User in:
                'gistaller_CopiaAutoUpdateGISSulServer
                'Server in:
                'GiDocMain di CopiaAutoUpdateGISSulServer
                m_FTPhandle.IniFilePath = Path.Combine(p_ftpinidir, p_GlobalData.UIforms.NomeIpServer & "_ftp.ini")
            End If

            ' InitFtp must succeed before any property is set or the login is attempted.
            If Not m_FTPhandle.InitFtp() Then
                MsgBox("Errore durante l'avvio di ftp", MsgBoxStyle.Critical)
                MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)
                m_FTPhandle = Nothing
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If

            'open/connect
            Logging.Writelog("Connessione con...")
            Logging.Writelog("UseLocalInstaller: " & p_GlobalData.Modes.UseLocalInstaller.ToString)
            Logging.Writelog("sigla:" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

            ' Local-installer mode and the install sigla are passed to the handle before login,
            ' and passive mode is always on.
            m_FTPhandle.IsLocal = p_GlobalData.Modes.UseLocalInstaller
            m_FTPhandle.Sigla = p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome
            m_FTPhandle.ModoPassivo = True

            m_FTPhandle.UsaLog = True
            m_FTPhandle.Visualizza = True
            m_FTPhandle.Titolo = "Connessione ..."
            Dim pc_rootpath As String = Nothing

            ' The root path follows the same mode switch. Local-installer mode uses
            ' gisrootLocalpath, otherwise GisAppliRootPath from gisroot.ini.
            If p_GlobalData.Modes.UseLocalInstaller Then
                pc_rootpath = p_GlobalData.Paths.gisrootLocalpath
            Else
                pc_rootpath = p_GlobalData.Ini.gisrootini.GisAppliRootPath
            End If
            m_FTPhandle.RootPath = pc_rootpath
            Logging.Writelog("t_rootpath:" & pc_rootpath)

            ' Only a successful LoginAsincrono leaves a usable m_FTPhandle for the copy helpers.
            If Not m_FTPhandle.LoginAsincrono Then
                MsgBox("Errore durante la connessione al server (ftp)", MsgBoxStyle.Critical)
                MsgBox(m_FTPhandle.LastErrorMsg, MsgBoxStyle.Critical)
                m_FTPhandle = Nothing
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return Nothing
            End If


            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    Private Function FTPserver_Disconnect(ByVal p_globaldata As GlobalData) As Boolean
        ' Closes the current session but keeps the handle reference. It requires a prior
        ' successful FTPserver_Connect, because a Nothing handle throws here and the exception
        ' ends in AbEnd.
        Try
            Logging.PushLog()
            Logging.Writelog("(FTP).FTPserver_Disconnect")

            m_FTPhandle.CloseFtp()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(p_globaldata, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

#End Region


End Module
