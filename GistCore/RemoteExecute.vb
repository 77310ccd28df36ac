Imports System.IO
Imports System.Net
Imports Microsoft.Win32

Imports GisTypeLib.Enums

Imports GisTypeLib.Structures

''' <summary>
''' Stateless helpers except for tmpInizializzata; every function takes the shared GlobalData and
''' reads its paths, modes and server name from it, so callers must fill those before calling in.
''' </summary>
Public Module RemoteExecute
    'keys
    Private Const m_userRoot As String = "HKEY_CURRENT_USER"
    Private Const m_subkey As String = "Software\Acucorp\Acucobol-GT Thin Client\Checked Servers"
    ''' <summary>
    ''' Full key name with the hive prefix, in the form Registry.SetValue expects:
    ''' "HKEY_CURRENT_USER\Software\...\Checked Servers". The root and subkey are kept apart only to
    ''' build this one string.
    ''' </summary>
    Private Const m_keyName As String = m_userRoot & "\" & m_subkey

    ''' <summary>
    ''' Read by Get_InfosGUPD and Get_ApplicationServerInfo: while it is False, both call
    ''' InizializzaTmp before touching the temp directories.
    ''' </summary>
    Private tmpInizializzata As Boolean = False

    ''' <summary>
    ''' controlla utenti collegati e lock della sigla
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GistUserLocks_GetSet(ByVal p_GlobalData As GlobalData) As Boolean
        ' Result is True either in local-installer mode, where nothing is checked, or when
        ' GistUserLocks_ServerSide approves; a False from the server side makes this return False
        ' too. Exceptions are passed to AbEnd.
        Try
            PushLog()
            writelog("GistUserLocks_GetSet")
            If p_GlobalData.Modes.UseLocalInstaller Then
                writelog("locale, nessun controllo")
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            'controllo lato server
            If Not GistUserLocks_ServerSide(p_GlobalData) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' controlla su server le sigle in uso
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GistUserLocks_ServerSide(ByVal p_GlobalData As GlobalData) As Boolean
        ' Asks the server how many users are connected to the sigla being installed, and asks the
        ' user to confirm when that count is above zero. Local-installer mode and a new
        ' installation skip the check and return True.
        Try
            PushLog()
            writelog("GistUserLocks_ServerSide")
            If p_GlobalData.Modes.UseLocalInstaller Then
                writelog("locale, nessun controllo")
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            If p_GlobalData.UIforms.IsNewInstallationSelected Then
                writelog("nuova sigla, nessun controllo")
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            writelog("avvio controllo...")

            ' The only parameter is the name of the sigla to install, for example "ABC", so the
            ' command line carries just that name and no delimiter.
            Dim t_parms As String = String.Empty
            t_parms &= p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome
            ' CheckServerCmdBefore, reached through ExecServerSideCommand, deletes
            ' gistatus_rtnpath before the command runs, so the file tested below can only have
            ' been written by this run.
            If Not ExecServerSideCommand(p_GlobalData, "f6X(GistLock_GS)", ",", t_parms, Nothing) Then
                writelog("controllo fallito")
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            ' The same file was already read by CheckRemoteReturnStatus, which accepts any first
            ' line other than "1" for this command. Here that line must also hold an "=" for the
            ' user count to be parsed.
            If Not File.Exists(p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath) Then
                MsgBox("Errore in controllo utenti e lock gistaller, non trovo: " & p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath, MsgBoxStyle.Exclamation)
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog("Controlla: " & p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath)
            Dim t_stream As New StreamReader(p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath)
            Dim t_rtnline As String = t_stream.ReadLine()
            t_stream.Close()
            writelog("rtnline: " & t_rtnline)
            ' Takes the text after the first "=" as the user count: a line such as "USERS=3" gives
            ' 3. A line with no "=" (index 1 out of range), a non-numeric count or an empty file
            ' (ReadLine returns Nothing) throws and is handled by the Catch.
            Dim t_nusers As Integer = Convert.ToInt32(t_rtnline.Split(New Char() {"="c})(1))
            If t_nusers = 0 Then
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            ' DefaultButton2 makes "No" the default button, so pressing Enter stops the
            ' installation instead of going on with users still connected.
            If MsgBox("Ci sono " & t_nusers.ToString() & " utenti collegati, vuoi proseguire ugualmente ?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "GIS") = MsgBoxResult.No Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' esegue e controlla tramite remote exec l'elenco sigle installate
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_ExistDirInstalledSigInfo(ByVal p_GlobalData As GlobalData) As Boolean
        ' Shows a non-topmost "reading installation info" window while Get_ApplicationServerInfo
        ' runs. Refresh paints it before the long blocking call. The window is closed on both the
        ' success and the failure path before the result is returned.
        Try
            PushLog()
            writelog("Get_ExistDirInstalledSigInfo")
            Dim t_frminfos As New frm_Infos
            t_frminfos.TopMost = False
            t_frminfos.txt_Info.Text = "Lettura informazioni installazione ..."
            t_frminfos.Show()
            t_frminfos.Activate()
            t_frminfos.Refresh()
            ' Get_ApplicationServerInfo returns True at once when the info was already read, so
            ' repeated calls only show the window briefly.
            If Get_ApplicationServerInfo(p_GlobalData) Then
                t_frminfos.Close()
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            t_frminfos.Close()
            writelog(Boolean.FalseString)
            PopLog()
            Return False
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' notizie per run aggiornamento
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_InfosGUPD(ByRef p_GlobalData As GlobalData) As Boolean
        ' Prepares the files needed for a client update run: it empties the temp info directory,
        ' runs "f6X(TrasfInfosGUPD)" to copy the update info there, then reads it with
        ' Get_infogistudioini. A False from either step is passed back unchanged.
        Try
            PushLog()
            writelog("Get_InfosGUPD")
            writelog("tmpInizializzata: " & tmpInizializzata.ToString())
            ' InizializzaTmp only makes sure GisTmpIniDir exists; GisTmpInfoserverDir is rebuilt
            ' just below.
            If Not tmpInizializzata Then
                InizializzaTmp(p_GlobalData)
            End If
            ' Directory.Delete with True is recursive. Deleting and recreating the directory keeps
            ' files from an earlier transfer from being taken as part of this one.
            If Directory.Exists(p_GlobalData.Paths.GisTmpInfoserverDir) Then
                writelog("Clear: " & p_GlobalData.Paths.GisTmpInfoserverDir)
                Directory.Delete(p_GlobalData.Paths.GisTmpInfoserverDir, True)
            End If
            Directory.CreateDirectory(p_GlobalData.Paths.GisTmpInfoserverDir)
            'copia file gistaller.ini
            Dim t_parms As String = "GiDesk," & p_GlobalData.UIforms.NomeIpServer & ","
            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case False
                    writelog("NONlocalinstaller")
                    t_parms &= "n,nolocalpath" & ","
                Case True
                    writelog("localinstaller")
                    t_parms &= "s," & p_GlobalData.Paths.gisrootLocalpath & ","
            End Select
            If Not ExecServerSideCommand(p_GlobalData, "f6X(TrasfInfosGUPD)", ",", t_parms, Nothing) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            If Not Get_infogistudioini(p_GlobalData) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' legge le informazioni su prodotti e gis.ini dal server selezionato,
    ''' verifica connessione
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_ApplicationServerInfo(ByRef p_GlobalData As GlobalData) As Boolean
        ' Reads the product and gis.ini info of the selected server into the temp info directory,
        ' once per session. IsInfoDbpRead is set only after every step has succeeded, so a failure
        ' leaves it False and the next call retries the whole transfer.
        Try
            PushLog()
            writelog("Get_ApplicationServerInfo")
            writelog("tmpInizializzata: " & tmpInizializzata.ToString())
            writelog("p_GlobalData.UIforms.IsInfoDbpRead: " & p_GlobalData.UIforms.IsInfoDbpRead.ToString())
            If Not tmpInizializzata Then
                InizializzaTmp(p_GlobalData)
            End If
            ' Cache check: once set, the temp directory is reused as it stands and nothing is
            ' transferred again.
            If p_GlobalData.UIforms.IsInfoDbpRead Then
                writelog("già letto, return true")
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            If Directory.Exists(p_GlobalData.Paths.GisTmpInfoserverDir) Then
                writelog("Clear: " & p_GlobalData.Paths.GisTmpInfoserverDir)
                Directory.Delete(p_GlobalData.Paths.GisTmpInfoserverDir, True)
            End If
            Directory.CreateDirectory(p_GlobalData.Paths.GisTmpInfoserverDir)
            ' The active product is chosen by the selected name before its NomeInterno is used as
            ' the first parameter below.
            p_GlobalData.Product.InfoProdottoAttivo = p_GlobalData.Product.ElencoProdotti.Item(p_GlobalData.Product.SelectedName)
            'copia file gistaller.ini, file famiglie e profili
            Dim t_parms As String = p_GlobalData.Product.InfoProdottoAttivo.NomeInterno & "," & p_GlobalData.UIforms.NomeIpServer & ","
            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case False
                    writelog("NONlocalinstaller")
                    t_parms &= "n,nolocalpath" & ","
                Case True
                    writelog("localinstaller")
                    t_parms &= "s," & p_GlobalData.Paths.gisrootLocalpath & ","
            End Select
            If Not ExecServerSideCommand(p_GlobalData, "f6X(TrasfInfos)", ",", t_parms, Nothing) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            'check file esistenti
            If Not File.Exists(p_GlobalData.Paths.ServerSigListTempPath) Then
                MsgBox("Errore in trasferimento informazioni installazione." & vbCrLf & "Controllare la connessione con il server selezionato.", MsgBoxStyle.Exclamation)
                writelog("Errore in trasferimento informazioni installazione")
                writelog("[>>>ERROR<<<] Impossibile accedere a: " & p_GlobalData.Paths.ServerSigListTempPath)
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            ' Local and remote transfers leave differently named files (.MLini per sigla locally,
            ' .Mini remotely), so each has its own reader.
            If p_GlobalData.Modes.UseLocalInstaller Then
                If Not Get_ApplicationServerInfo_Local(p_GlobalData) Then
                    writelog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            ElseIf Not Get_ApplicationServerInfo_Remote(p_GlobalData) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            '*** flag controlli aggiornamento
            p_GlobalData.UIforms.IsInfoDbpRead = True
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' legge le informazioni su prodotti e gis.ini dal server selezionato locale
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_ApplicationServerInfo_Local(ByVal p_GlobalData As GlobalData) As Boolean
        ' For each sigla listed in ServerSigListTempPath, writes "<sigla>_Prodotti.lst" with one
        ' "Prodotto=" line per "<sigla>*.MLini" file and renames those files to .ini; .Sini files
        ' are also renamed to .ini. It then loads gis.ini from GisiniTmpPath. An empty list file
        ' writes no product lists and goes straight to Get_Gisini.
        Try
            PushLog()
            writelog("Get_ApplicationServerInfo_Local")
            writelog("p_GlobalData.Paths.ServerSigListTempPath: " & p_GlobalData.Paths.ServerSigListTempPath)
            If Not File.Exists(p_GlobalData.Paths.ServerSigListTempPath) Then
                writelog("Impossibile accedere a: " & p_GlobalData.Paths.ServerSigListTempPath)
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            Dim t_stream As New StreamReader(p_GlobalData.Paths.ServerSigListTempPath)
            Dim t_readlineString As String = ""
            Do
                t_readlineString = t_stream.ReadLine()
                If t_readlineString Is Nothing Then
                    Exit Do
                End If
                ' Each line is trimmed and used as both a file-name prefix and a search pattern. A
                ' blank line gives an empty sigla, so the list is named "_Prodotti.lst" and the
                ' pattern "*.MLini" takes every .MLini file still left.
                Dim t_sigla As String = t_readlineString.Trim
                ' The list file's first and last lines are the markers "Ini_ListaProdotti" and
                ' "Fine_ListaProdotti", and the "Prodotto=" lines sit between them.
                Dim t_writer As New StreamWriter(Path.Combine(p_GlobalData.Paths.GisTmpInfoserverDir, t_sigla & "_Prodotti.lst"))
                t_writer.WriteLine("Ini_ListaProdotti")
                Dim t_direzione As New DirectoryInfo(p_GlobalData.Paths.GisTmpInfoserverDir)
                '       cerca multiligue: rinomina e scrive 
                Dim t_issingleFilelist As FileInfo() = t_direzione.GetFiles(t_sigla & "*.MLini")
                ' For example, sigla "ABC" and file "ABC_P1.MLini" write "Prodotto=ABC_P1" and
                ' rename the file to "ABC_P1.ini". String.Replace is case-sensitive, so the
                ' extension is stripped only when the name is spelled ".MLini".
                For Each t_itemName As FileInfo In t_issingleFilelist
                    t_writer.WriteLine("Prodotto=" & t_itemName.Name.Replace(".MLini", String.Empty))
                    ' File.Move throws if the target .ini already exists. The Catch then handles
                    ' it, which is one reason the directory is emptied before each transfer.
                    File.Move(t_itemName.FullName, Path.ChangeExtension(t_itemName.FullName, "ini"))
                Next t_itemName
                t_writer.WriteLine("Fine_ListaProdotti")
                t_writer.Close()
                '       trasforma *.sini in *.ini
                Dim t_singleSigleIni As FileInfo() = t_direzione.GetFiles("*.Sini")
                For Each t_itemName As FileInfo In t_singleSigleIni
                    File.Move(t_itemName.FullName, Path.ChangeExtension(t_itemName.FullName, "ini"))
                Next t_itemName
            Loop
            t_stream.Close()
            If Not Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniTmpPath) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' legge le informazioni su prodotti e gis.ini dal server selezionato remoto
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_ApplicationServerInfo_Remote(ByVal p_GlobalData As GlobalData) As Boolean
        ' Remote version of the product-list build: it writes one "Prodotti.lst" for all products
        ' found as "*.Mini" files, renames them and the "*.Sini" files to .ini, then loads gis.ini
        ' from GisiniTmpPath. It does not read the sigla list file; the caller has only checked
        ' that the file exists.
        Try
            PushLog()
            writelog("Get_ApplicationServerInfo_Remote")
            '       scrive la lista dei prodotti
            Dim t_writer As New StreamWriter(Path.Combine(p_GlobalData.Paths.GisTmpInfoserverDir, "Prodotti.lst"))
            t_writer.WriteLine("Ini_ListaProdotti")
            Dim t_direzione As New DirectoryInfo(p_GlobalData.Paths.GisTmpInfoserverDir)
            Dim t_issingleFilelist As FileInfo() = t_direzione.GetFiles("*.Mini")
            For Each t_itemName As FileInfo In t_issingleFilelist
                ' For example, "P1.Mini" writes "Prodotto=P1" and becomes "P1.ini". The Replace is
                ' case-sensitive, like the .MLini one in the local reader.
                t_writer.WriteLine("Prodotto=" & t_itemName.Name.Replace(".Mini", String.Empty))
                '       trasforma gli Mini in ini
                File.Move(t_itemName.FullName, Path.ChangeExtension(t_itemName.FullName, "ini"))
            Next t_itemName
            t_writer.WriteLine("Fine_ListaProdotti")
            t_writer.Close()
            Dim t_singleSigleIni As FileInfo() = t_direzione.GetFiles("*.Sini")
            For Each t_itemName As FileInfo In t_singleSigleIni
                '       trasforma i Sini in ini
                File.Move(t_itemName.FullName, Path.ChangeExtension(t_itemName.FullName, "ini"))
            Next t_itemName
            If Not Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniTmpPath) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' esegue un comando definito dal programma
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <param name="p_fx"></param>
    ''' <param name="p_delim"></param>
    ''' <param name="p_parms"></param>
    ''' <param name="p_form"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecServerSideCommand(ByVal p_GlobalData As GlobalData, ByVal p_fx As String, ByVal p_delim As String, ByVal p_parms As String, Optional ByVal p_form As Form = Nothing) As Boolean
        ' Chooses how to run command p_fx and returns the launcher's result. That result is True
        ' only when the command ran, exited without an error code (or is "f6X(Is6like)") and its
        ' return status means success. The local machine's address is resolved only for the log.
        Try
            PushLog()
            writelog("ExecServerSideCommand")
            ' Prefers the first IPv4 address and falls back to the first entry of any family. An
            ' empty address list makes AddressList(0) throw, and the Catch handles it.
            Dim t_entry As IPHostEntry = Dns.GetHostEntry(Environment.MachineName)
            Dim t_ipaddress As IPAddress = t_entry.AddressList(0)
            For t_count As Integer = 0 To t_entry.AddressList.Length - 1
                If t_entry.AddressList(t_count).AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    t_ipaddress = t_entry.AddressList(t_count)
                    Exit For
                End If
            Next
            writelog("MachineName: " & Environment.MachineName)
            writelog("Resolved IP: " & t_ipaddress.ToString)
            writelog("p_GlobalData.Modes.UseLocalInstaller.: " & p_GlobalData.Modes.UseLocalInstaller.ToString())
            writelog("p_GlobalData.Modes.UIWizardMode......: " & p_GlobalData.Modes.UIWizardMode.ToString())
            writelog("p_GlobalData.Modes.GistallerType.....: " & p_GlobalData.Modes.GistallerType.ToString())
            writelog("p_GlobalData.ActiveGIS.GisLayout.....: " & p_GlobalData.ActiveGIS.GisLayout.ToString())
            writelog("p_GlobalData.Product.GistallerProduct: " & p_GlobalData.Product.GistallerProduct.ToString())
            ' Starts at 0 and is set only by the branches below. A branch that sets nothing, such
            ' as GiDesk without _licenza, goes to the dispatch with this initial value, and where
            ' that goes depends on the enum's numbers.
            Dim t_remoteCommandMode As e__RemoteCommandMode = 0
            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case True
                    Select Case p_GlobalData.ActiveGIS.GisLayout
                        ' Local installer on an empty or client site: no process is started and
                        ' every command is reported as successful. The empty sigla list is written
                        ' (StreamWriter creates or truncates the file) so that readers such as
                        ' Get_ApplicationServerInfo find the file and see no sigle.
                        Case e__GisLayout.Is_A_EmptySite
                            writelog("localinstaller & Is_A_EmptySite, write empty list, return true")
                            Dim t_localemptyListStreamWriter As New StreamWriter(p_GlobalData.Paths.ServerSigListTempPath)
                            t_localemptyListStreamWriter.Close()
                            writelog(Boolean.TrueString)
                            PopLog()
                            Return True
                        Case e__GisLayout.Is_A_ClientSite
                            writelog("localinstaller & Is_A_ClientSite, write empty list, return true")
                            Dim t_localemptyListStreamWriter As New StreamWriter(p_GlobalData.Paths.ServerSigListTempPath)
                            t_localemptyListStreamWriter.Close()
                            writelog(Boolean.TrueString)
                            PopLog()
                            Return True
                        ' Local installer on a full, remote-Unx or Is_A_CitrixLayout site runs
                        ' through the CVM launcher; WSlike and TermServOnFS use the local thin
                        ' client.
                        Case e__GisLayout.Is_A_FullSite, e__GisLayout.Is_A_RemoteUnx, e__GisLayout.Is_A_CitrixLayout
                            'col termserv
                            t_remoteCommandMode = e__RemoteCommandMode.CVM
                        Case e__GisLayout.Is_A_WSlike, e__GisLayout.Is_A_TermServOnFS
                            'col termserv con ins.pcconfig con locale
                            t_remoteCommandMode = e__RemoteCommandMode.AcuThinLocale
                        Case Else
                            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, "Tipo di installazione sconosciuta", "bad layout, p_GlobalData.ActiveGIS.GisLayout: " & p_GlobalData.ActiveGIS.GisLayout.ToString)
                    End Select
                Case False
                    ' Remote installer: empty and client sites always use the remote thin client;
                    ' for the other layouts the product decides, as below.
                    Select Case p_GlobalData.ActiveGIS.GisLayout
                        Case e__GisLayout.Is_A_EmptySite
                            t_remoteCommandMode = e__RemoteCommandMode.AcuThinRemoto
                        Case e__GisLayout.Is_A_ClientSite
                            t_remoteCommandMode = e__RemoteCommandMode.AcuThinRemoto
                        Case e__GisLayout.Is_A_CitrixLayout, e__GisLayout.Is_A_FullSite
                            'gitlaller su client remoto
                            Select Case p_GlobalData.Product.GistallerProduct
                                Case e__GistallerProduct.AcuGT
                                    'acuenternet
                                    t_remoteCommandMode = e__RemoteCommandMode.AcuThinRemoto
                                Case e__GistallerProduct.GisArt
                                    ' GisArt on a full or Is_A_CitrixLayout site is accepted only
                                    ' in the BynaryUpdate wizard mode; any other mode ends in
                                    ' internal error #13.
                                    If p_GlobalData.Modes.UIWizardMode = e__UIWizardMode.BynaryUpdate Then
                                        t_remoteCommandMode = e__RemoteCommandMode.AcuThinRemoto
                                    Else
                                        AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #13#")
                                    End If
                                Case e__GistallerProduct.GiDesk
                                    '       COL METODO THINCLIENT
                                    'thinclientbase
                                    Dim _licenza As Boolean
                                    Dim _aggiornamento As Boolean
                                    Dim _pruning As Boolean
                                    Dim _expiring As Boolean
                                    Dim _ActualNumClientLicensed As Boolean
                                    ' Only the license flag is read afterwards. The local thin
                                    ' client is chosen only when it is set; otherwise the mode
                                    ' stays at its initial value.
                                    ACUhelper.Get_AcuConnectStatus(p_GlobalData, _licenza, _aggiornamento, _pruning, _expiring, _ActualNumClientLicensed)
                                    If _licenza Then
                                        t_remoteCommandMode = e__RemoteCommandMode.AcuThinLocale
                                    End If
                                Case Else
                                    AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #14#")
                            End Select
                        Case e__GisLayout.Is_A_RemoteUnx, e__GisLayout.Is_A_WSlike, e__GisLayout.Is_A_TermServOnFS
                            'rdesk col termserv o installazione windows da citr/normale da cd 
                            Select Case p_GlobalData.Product.GistallerProduct
                                Case e__GistallerProduct.GiDesk
                                    'col termeserv o gistcnv
                                    t_remoteCommandMode = e__RemoteCommandMode.AcuThinLocale
                                Case e__GistallerProduct.AcuGT
                                    'acuenterprise
                                    t_remoteCommandMode = e__RemoteCommandMode.AcuThinRemoto
                                Case e__GistallerProduct.GisArt
                                    'col termeserv
                                    t_remoteCommandMode = e__RemoteCommandMode.AcuThinLocale
                                Case Else
                                    AbEnd(p_GlobalData, 1, Nothing, Nothing, "Tipo prodotto sconosciuto", "bad product, p_GlobalData.Product.GistallerProduct: " & p_GlobalData.Product.GistallerProduct.ToString)
                            End Select
                        Case Else
                            AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, "Tipo di installazione sconosciuta", "bad layout, p_GlobalData.ActiveGIS.GisLayout: " & p_GlobalData.ActiveGIS.GisLayout.ToString)
                    End Select
            End Select
            writelog("selected remote command mode: " & t_remoteCommandMode.ToString)
            ' AcuThinLocale runs the local thin client, AcuThinRemoto the remote one, and CVM the
            ' CVM runtime.
            Select Case t_remoteCommandMode
                Case e__RemoteCommandMode.AcuThinLocale
                    If StartLocalAcuThin(p_GlobalData, p_fx, p_delim, p_parms, p_form) Then
                        writelog(Boolean.TrueString)
                        PopLog()
                        Return True
                    End If
                    writelog(Boolean.FalseString)
                    PopLog()
                    Return False
                Case e__RemoteCommandMode.AcuThinRemoto
                    If StartRemoteAcuThin(p_GlobalData, p_fx, p_delim, p_parms, p_form) Then
                        writelog(Boolean.TrueString)
                        PopLog()
                        Return True
                    End If
                    writelog(Boolean.FalseString)
                    PopLog()
                    Return False
                Case e__RemoteCommandMode.CVM
                    If StartCVM(p_GlobalData, p_fx, p_delim, p_parms, p_form) Then
                        writelog(Boolean.TrueString)
                        PopLog()
                        Return True
                    End If
                    writelog(Boolean.FalseString)
                    PopLog()
                    Return False
                Case Else
                    AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Modo comando remoto non supportato: " & t_remoteCommandMode.ToString)
            End Select
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' esegue tutto il necessario prima di eseguire un comando su server
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <param name="p_fx"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckServerCmdBefore(ByVal p_GlobalData As GlobalData, ByVal p_fx As String) As Boolean
        ' Must run just before the process starts. It deletes the three shared return files so
        ' that a result left by an earlier command cannot be read as this command's outcome. It
        ' also accepts only the command names listed here; any other name goes to AbEnd.
        Try
            PushLog()
            writelog("CheckServerCmdBefore")
            writelog("command: " & p_fx)
            '       REMOVE RETURN PATHS
            If File.Exists(p_GlobalData.Paths.Gistaller_P.GISTx_rtnpath) Then
                File.Delete(p_GlobalData.Paths.Gistaller_P.GISTx_rtnpath)
            End If
            If File.Exists(p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath) Then
                File.Delete(p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath)
            End If
            If File.Exists(p_GlobalData.Paths.Gistaller_P.upd_rtnpath) Then
                File.Delete(p_GlobalData.Paths.Gistaller_P.upd_rtnpath)
            End If
            '       PRE COMMAND ACTIONS
            Select Case p_fx
                ' VB Select Case never falls through, so an empty branch accepts its command with
                ' no extra pre-action. A new command must be added here, in ExplainServerCmdAfter
                ' and, if it needs its own return handling, in CheckRemoteReturnStatus.
                Case "f6X(Is6like)"
                    '       controllo cvm
                Case "f6X(_gisupdate)"
                    '       gestione directory temp infos per update
                Case "f6X(TrasfInfos)"
                    '       CANCELLA I FILES
                    If File.Exists(p_GlobalData.Paths.infogiserverTempPath) Then File.Delete(p_GlobalData.Paths.infogiserverTempPath)
                    If File.Exists(p_GlobalData.Paths.infogistudioTempPath) Then File.Delete(p_GlobalData.Paths.infogistudioTempPath)
                Case "f6X(TrasfInfosGUPD)"
                    If File.Exists(p_GlobalData.Paths.infogiserverTempPath) Then File.Delete(p_GlobalData.Paths.infogiserverTempPath)
                    If File.Exists(p_GlobalData.Paths.infogistudioTempPath) Then File.Delete(p_GlobalData.Paths.infogistudioTempPath)
                Case "f6X(TrasferisceElPro)"
                    '       eventuale PRE COMMAND ACTION
                Case "f6X(SIGLAagg)"
                    '       eventuale PRE COMMAND ACTION
                Case "f6X(SIGLAreb)"
                    '       eventuale PRE COMMAND ACTION
                Case "f6X(SIGLEcodesync)"
                    '       eventuale PRE COMMAND ACTION
                Case "f6X(SincroETrasfSigle)"
                Case "f6X(ACURTagg)"
                Case "f6X(EseguiCbl)"
                Case "f6X(EseguiSys)"
                Case "f6X(EseguiShell)"
                Case "f6X(CopiaCS)"
                Case "f6X(Wupdater)"
                Case "f6X(Xupdater)"
                Case "f6X(StatoGIS)"
                Case "f6X(GistLock_GS)"
                Case "f6X(patch0000)"
                Case "f6X(patchcodeALL)"
                Case "f6X(CopyBackReLogs)"
                Case "f6X(RemoveReTEMP)"
                Case "f10X(acugpi)"
                Case Else
                    AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Comando remoto Gistaller non previsto: " & p_fx)
            End Select
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Maps a command name to a short Italian description for error messages. Each text starts with
    ''' vbCrLf, so callers can append it to a message and it appears on a new line. The accepted
    ''' names are the same list that CheckServerCmdBefore allows. An unknown name goes to AbEnd, and
    ''' after an exception the function returns Nothing.
    ''' </summary>
    Public Function ExplainServerCmdAfter(ByVal p_GlobalData As GlobalData, ByVal p_fx As String) As String
        Try
            PushLog()
            writelog("ExplainServerCmdAfter")
            writelog("command: " & p_fx)
            Dim p_explain As String = String.Empty

            Select Case p_fx
                Case "f6X(Is6like)"
                    p_explain = vbCrLf & "Controllo se tipo dvd tipo 6."
                Case "f6X(_gisupdate)"
                    p_explain = vbCrLf & "Aggiornamento di GIS."
                Case "f6X(TrasfInfos)"
                    p_explain = vbCrLf & "Trasferimento files di impostazione."
                Case "f6X(TrasfInfosGUPD)"
                    p_explain = vbCrLf & "Trasferimento informazioni per aggiornamernto client."
                Case "f6X(TrasferisceElPro)"
                    p_explain = vbCrLf & "Trasferimento 'Elenco prodotti'."
                Case "f6X(SIGLAagg)"
                    p_explain = vbCrLf & "Aggiornamento sigla."
                Case "f6X(SIGLAreb)"
                    p_explain = vbCrLf & "Ricostruzione sigla."
                Case "f6X(SIGLEcodesync)"
                    p_explain = vbCrLf & "Sincronizzazione sigle installate sul server."
                Case "f6X(SincroETrasfSigle)"
                    p_explain = vbCrLf & "Sincronizzazione/Trasferimento informazioni sigle."
                Case "f6X(ACURTagg)"
                    p_explain = vbCrLf & "Aggiornamento dei files ACURTx.ini."
                Case "f6X(EseguiCbl)"
                    p_explain = vbCrLf & "Esecuzione di un progamma COBOL."
                Case "f6X(EseguiSys)"
                    p_explain = vbCrLf & "Esecuzione di un comando di sistema."
                Case "f6X(EseguiShell)"
                    p_explain = vbCrLf & "Esecuzione di una shell."
                Case "f6X(CopiaCS)"
                    p_explain = vbCrLf & "Copia di un file."
                Case "f6X(Wupdater)"
                    p_explain = vbCrLf & "Copia dell'aggiornamento dell'installatore su server Win"
                Case "f6X(Xupdater)"
                    p_explain = vbCrLf & "Copia dell'aggiornamento dell'installatore su server Unx"
                Case "f6X(StatoGIS)"
                    p_explain = vbCrLf & "Controllo della stato di GIS."
                Case "f6X(GistLock_GS)"
                    p_explain = vbCrLf & "Controllo di 'Gistlock'."
                Case "f6X(patch0000)"
                    p_explain = vbCrLf & "Applicazione della patch 'zero'."
                Case "f6X(patchcodeALL)"
                    p_explain = vbCrLf & "Applicazione della patch 'ALL'."
                Case "f6X(CopyBackReLogs)"
                    p_explain = vbCrLf & "Copia dei log remoti."
                Case "f6X(RemoveReTEMP)"
                    p_explain = vbCrLf & "Cancellazione della TEMP remota."
                Case "f10X(acugpi)"
                    p_explain = vbCrLf & "Aggiornamento BT is/acu."
                Case Else
                    AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Comando server Gistaller non previsto: " & p_fx)
            End Select
            writelog(Boolean.TrueString)
            PopLog()
            Return p_explain
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''         esegue l'acuthin su server gis  
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <param name="p_fx"></param>
    ''' <param name="p_delim"></param>
    ''' <param name="p_parms"></param>
    ''' <param name="p_form"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function StartRemoteAcuThin(ByVal p_GlobalData As GlobalData, ByVal p_fx As String, ByVal p_delim As String, ByVal p_parms As String, Optional ByVal p_form As Form = Nothing) As Boolean
        ' Runs p_fx through the remote thin client in this order: check the pack ini, run the
        ' pre-actions, read THINCMD, the version-specific THINPARMS and THINWDIR, fill in the
        ' placeholders, pick the COBOL folder, register the server in the registry, start the
        ' process, poll it, check the exit code, then read the return status.
        Try
            PushLog()
            writelog("StartRemoteAcuThin")
            writelog("Parametri acuthin: " & p_GlobalData.Paths.PackAcuthinIniPath)
            ' The ini file is tested here, before CheckServerCmdBefore deletes any return file.
            If Not File.Exists(p_GlobalData.Paths.PackAcuthinIniPath) Then AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Impossibile accedere a: " & p_GlobalData.Paths.PackAcuthinIniPath)
            '       PRE ACTIONS
            If Not CheckServerCmdBefore(p_GlobalData, p_fx) Then
                writelog("Bad CheckServerCmdBefore")
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            '       THIN CLIENT COMMAND
            Dim t_ini As New GisIniFile.GetPut
            Dim t_thincmd As String
            Dim t_thinparms As String
            Dim t_thinwdir As String
            writelog("p_GlobalData.UpdatingCOBOL.Version: " & p_GlobalData.UpdatingCOBOL.Version.ToString)
            With t_ini
                .FileName = p_GlobalData.Paths.PackAcuthinIniPath
                .SectionName = "GISTALLER"
                .DefaultValue = "<bad THINCMD>"
                .EntryName = "THINCMD"
                t_thincmd = .GetValue

                .DefaultValue = "<bad THINPARMS>"
                ' The key name depends on the updating COBOL version: the version's text with
                ' "COBOL" removed is appended. A version printing as "COBOL81", for example, reads
                ' "THINPARMS81".
                .EntryName = "THINPARMS" & p_GlobalData.UpdatingCOBOL.Version.ToString().Replace("COBOL", String.Empty)
                t_thinparms = .GetValue

                .DefaultValue = "<bad THINWDIR>"
                .EntryName = "THINWDIR"
                t_thinwdir = .GetValue
            End With
            ' A missing version-specific key is seen by the default sentinel still being in place,
            ' and ends with internal error #15.
            If t_thinparms = "<bad THINPARMS>" Then AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #15#")

            ' Order matters: %gsd% and %gistemp% are expanded first, then the angle-bracket
            ' tokens, so a directory value containing "<fx>" or "<parms>" would also be replaced.
            t_thincmd = t_thincmd.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_thincmd = t_thincmd.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_thinparms = t_thinparms.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_thinparms = t_thinparms.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_thinparms = t_thinparms.Replace("<server>", p_GlobalData.UIforms.NomeIpServer)
            t_thinparms = t_thinparms.Replace("<porta>", p_GlobalData.Ini.GISacuini.PortaAthin.ToString())
            ' "<caller>" gets a trailing space, so the ini template can put the next token right
            ' after it.
            t_thinparms = t_thinparms.Replace("<caller>", "acuthin_rem ")
            t_thinparms = t_thinparms.Replace("<fx>", p_fx)
            t_thinparms = t_thinparms.Replace("<delim>", p_delim)
            ' "<parms>" becomes the caller's parameters, then the system drive, the COBOL BT
            ' directory and GISTEMP, each separated by one space. For example, "ABC" becomes "ABC
            ' <drive> <btdir> <gistemp>".
            t_thinparms = t_thinparms.Replace("<parms>", p_parms & " " & p_GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDRIVE & " " & CoreSupportFx.Fx_ComposeBTdir4COBOL(p_GlobalData) & " " & p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_thinwdir = t_thinwdir.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_thinwdir = t_thinwdir.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            ' Picks the COBOL folder for "%afolder%" in the command: an update run of AcuGT always
            ' uses the updating COBOL. In any other case the updating COBOL is used when its
            ' AcuRun directory exists, and the active installation's COBOL otherwise. Only the
            ' command is searched for this token.
            If p_GlobalData.Modes.GistallerType = e__GistallerType.UpdGistaller And p_GlobalData.Product.GistallerProduct = e__GistallerProduct.AcuGT Then
                'NOP, forzo uso cobol di aggiornamento
                writelog("use updating cobol (a)")
                t_thincmd = t_thincmd.Replace("%afolder%", p_GlobalData.UpdatingCOBOL.VersionFolder)
            Else
                If Directory.Exists(p_GlobalData.UpdatingCOBOL.AcuRunDir) Then
                    'use updating
                    writelog("use updating cobol (b)")
                    t_thincmd = t_thincmd.Replace("%afolder%", p_GlobalData.UpdatingCOBOL.VersionFolder)
                Else
                    writelog("updating cobol no found, use active cobol")
                    t_thincmd = t_thincmd.Replace("%afolder%", p_GlobalData.ActiveGIS.COBOL.VersionFolder)
                End If
            End If

            writelog("t_thincmd..: " & t_thincmd)
            writelog("t_thinparms: " & t_thinparms)
            writelog("t_thinwdir.: " & t_thinwdir)
            Dim _exe As New System.Diagnostics.Process
            With _exe
                With .StartInfo
                    .Arguments = t_thinparms
                    .CreateNoWindow = False
                    .ErrorDialog = True
                    .FileName = t_thincmd
                    .WindowStyle = ProcessWindowStyle.Minimized
                    ' Quotes are removed because WorkingDirectory needs a bare path, while the ini
                    ' value may be quoted for use on a command line.
                    .WorkingDirectory = t_thinwdir.Replace(Chr(34), String.Empty)
                    .UseShellExecute = False
                End With
                writelog(t_thincmd)
                writelog(t_thinparms)
                ' Writes the server name into the registry before every start. The write is
                ' repeated each time, and a repeated write only overwrites the same value.
                If Not RegisterAcucorpCheckedServer(p_GlobalData) Then
                    AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Unable to register Acucorp checked server: " & p_GlobalData.UIforms.NomeIpServer)
                End If
                .Start()
                ' Each pass waits up to one second and calls DoEvents so the UI keeps painting.
                ' The counter goes up only while the process is still running, so 7200 passes
                ' means about two hours without an exit, and the process is then killed.
                Dim t_elapsedTime As Integer = 0
                Do
                    Application.DoEvents()
                    .WaitForExit(1000)
                    If .HasExited Then
                        Exit Do
                    End If
                    t_elapsedTime += 1
                Loop While t_elapsedTime <> 7200
                If t_elapsedTime = 7200 Then
                    .Kill()
                    AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(timeout) Errore in esecuzione: " & t_thincmd & " " & t_thinparms)
                End If
            End With
            '       POST COMMAND CONTROL SUCCES
            Select Case p_fx
                ' "f6X(Is6like)" tolerates a non-zero exit code because its answer comes from the
                ' return file; for any other command a non-zero exit code goes to AbEnd.
                Case "f6X(Is6like)"
                    If _exe.ExitCode <> 0 Then
                        writelog("(badexitcode) Errore in esecuzione: " & t_thincmd & " " & t_thinparms & " - errno: " & _exe.ExitCode.ToString)
                        writelog("f6X(Is6like) -->> continue")
                    End If
                Case Else
                    If _exe.ExitCode <> 0 Then
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(badexitcode) Errore in esecuzione: " & t_thincmd & " " & t_thinparms & " - errno: " & _exe.ExitCode.ToString)
                    End If
            End Select
            '       leggi esito
            Dim t_rtnremotecmd As Boolean = False
            ' A False here means the status could not be read, or for "f6X(Is6like)" that the
            ' server is not 6-like. Otherwise t_rtnremotecmd holds the command's own success flag,
            ' and that flag is what is returned.
            If Not CheckRemoteReturnStatus(p_fx, p_GlobalData, t_rtnremotecmd) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            ' These patching flags may have just been set by CheckRemoteReturnStatus for
            ' "f6X(_gisupdate)"; they are logged for tracing only.
            writelog("A:" & p_GlobalData.Patching.ManuallyUpdateALL.ToString)
            writelog("P:" & p_GlobalData.Patching.ManuallyUpdatePREREQ.ToString)
            writelog("rtnX")
            PopLog()
            Return t_rtnremotecmd
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' esegue l'acuthin locale 
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <param name="p_fx"></param>
    ''' <param name="p_delim"></param>
    ''' <param name="p_parms"></param>
    ''' <param name="p_form"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' (4.10beta.3632) pg_GisTaller.Prodotto.GestInstallazioneAttiva.Cobol.Version 
    ''' </remarks>
    Public Function StartLocalAcuThin(ByVal p_GlobalData As GlobalData, ByVal p_fx As String, ByVal p_delim As String, ByVal p_parms As String, Optional ByVal p_form As Form = Nothing) As Boolean
        ' Same sequence as StartRemoteAcuThin, but it reads the THINLOCALCMD, THINLOCALPARMS and
        ' THINLOCALWDIR keys and passes "acuthin_loc " as the caller.
        Try
            PushLog()
            writelog("StartLocalAcuThin")
            '       PARAMETRI
            writelog("Parametri acuthin: " & p_GlobalData.Paths.PackAcuthinIniPath)
            If Not File.Exists(p_GlobalData.Paths.PackAcuthinIniPath) Then AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Impossibile accedere a: " & p_GlobalData.Paths.PackAcuthinIniPath)
            '       PRE ACTIONS
            If Not CheckServerCmdBefore(p_GlobalData, p_fx) Then
                writelog("Bad CheckServerCmdBefore")
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            '       THIN CLIENT COMMAND
            Dim t_ini As New GisIniFile.GetPut
            ' The defaults here are empty strings and there is no sentinel check, so a missing key
            ' leaves an empty command, argument string or working directory instead of stopping
            ' with an internal error.
            With t_ini
                .FileName = p_GlobalData.Paths.PackAcuthinIniPath
                .SectionName = "GISTALLER"
                .DefaultValue = String.Empty
                .EntryName = "THINLOCALCMD"
            End With
            Dim t_thincmd As String = t_ini.GetValue
            With t_ini
                .DefaultValue = String.Empty
                .EntryName = "THINLOCALPARMS"
            End With
            Dim t_thinparms As String = t_ini.GetValue
            With t_ini
                .DefaultValue = String.Empty
                .EntryName = "THINLOCALWDIR"
            End With
            Dim t_thinwdir As String = t_ini.GetValue

            t_thincmd = t_thincmd.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_thincmd = t_thincmd.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_thinparms = t_thinparms.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_thinparms = t_thinparms.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_thinparms = t_thinparms.Replace("<server>", p_GlobalData.UIforms.NomeIpServer)
            t_thinparms = t_thinparms.Replace("<porta>", p_GlobalData.Ini.GISacuini.PortaAthin.ToString())
            t_thinparms = t_thinparms.Replace("<caller>", "acuthin_loc ")
            t_thinparms = t_thinparms.Replace("<fx>", p_fx)
            t_thinparms = t_thinparms.Replace("<delim>", p_delim)
            t_thinparms = t_thinparms.Replace("<parms>", p_parms & " " & p_GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDRIVE & " " & CoreSupportFx.Fx_ComposeBTdir4COBOL(p_GlobalData) & " " & p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_thinwdir = t_thinwdir.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_thinwdir = t_thinwdir.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)
            ' Same COBOL folder choice as the remote launcher: forced to the updating COBOL for an
            ' AcuGT update run, otherwise taken from whether the updating AcuRun directory exists.
            If p_GlobalData.Modes.GistallerType = e__GistallerType.UpdGistaller And p_GlobalData.Product.GistallerProduct = e__GistallerProduct.AcuGT Then
                'NOP, forzo uso cobol di aggiornamento
                writelog("use updating cobol (a)")
                t_thincmd = t_thincmd.Replace("%afolder%", p_GlobalData.UpdatingCOBOL.VersionFolder)
            Else
                If Directory.Exists(p_GlobalData.UpdatingCOBOL.AcuRunDir) Then
                    'use updating
                    writelog("use updating cobol (b)")
                    t_thincmd = t_thincmd.Replace("%afolder%", p_GlobalData.UpdatingCOBOL.VersionFolder)
                Else
                    writelog("updating cobol no found, use active cobol")
                    t_thincmd = t_thincmd.Replace("%afolder%", p_GlobalData.ActiveGIS.COBOL.VersionFolder)
                End If
            End If

            writelog("t_thincmd..: " & t_thincmd)
            writelog("t_thinparms: " & t_thinparms)
            writelog("t_thinwdir.: " & t_thinwdir)
            Dim _exe As New System.Diagnostics.Process
            With _exe
                With .StartInfo
                    .Arguments = t_thinparms
                    .CreateNoWindow = False
                    .ErrorDialog = True
                    .FileName = t_thincmd
                    .WindowStyle = ProcessWindowStyle.Minimized
                    .WorkingDirectory = t_thinwdir.Replace(Chr(34), String.Empty)
                    .UseShellExecute = False
                End With
                writelog(t_thincmd)
                writelog(t_thinparms)
                ' The server is registered before launching here as well, so both thin-client
                ' launchers write the same registry value.
                If Not RegisterAcucorpCheckedServer(p_GlobalData) Then AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Unable to register checked server: " & p_GlobalData.UIforms.NomeIpServer)
                .Start()
                ' Same polling as the remote launcher: one-second waits with DoEvents, and a kill
                ' after 7200 waits without the process exiting.
                Dim t_elapsedTime As Integer = 0
                Do
                    Application.DoEvents()
                    .WaitForExit(1000)
                    If .HasExited Then
                        Exit Do
                    End If
                    t_elapsedTime += 1
                Loop While t_elapsedTime <> 7200
                If t_elapsedTime = 7200 Then
                    .Kill()
                    AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(timeout) Errore in esecuzione: " & t_thincmd & " " & t_thinparms)
                End If
            End With
            '       POST COMMAND CONTROLLED SUCCES
            Select Case p_fx
                Case "f6X(Is6like)"
                    If _exe.ExitCode <> 0 Then
                        writelog("(badexitcode) Errore in esecuzione: " & t_thincmd & " " & t_thinparms & " - errno: " & _exe.ExitCode.ToString)
                        writelog("f6X(Is6like) -->> continue")
                    End If
                Case Else
                    If _exe.ExitCode <> 0 Then
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(badexitcode) Errore in esecuzione: " & t_thincmd & " " & t_thinparms & " - errno: " & _exe.ExitCode.ToString)
                    End If
            End Select
            Dim t_rtnremotecmd As Boolean = False
            ' The return value has the same meaning as in StartRemoteAcuThin: the command's
            ' success flag, or False when the status read failed.
            If Not CheckRemoteReturnStatus(p_fx, p_GlobalData, t_rtnremotecmd) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog("A:" & p_GlobalData.Patching.ManuallyUpdateALL.ToString)
            writelog("P:" & p_GlobalData.Patching.ManuallyUpdatePREREQ.ToString)
            writelog("rtnX")
            PopLog()
            Return t_rtnremotecmd
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' su server gis sono installati gli acu 
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <param name="p_fx"></param>
    ''' <param name="p_delim"></param>
    ''' <param name="p_parms"></param>
    ''' <param name="p_form"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' (4.10beta.3632) pg_GisTaller.Prodotto.GestInstallazioneAttiva.Cobol.Version
    ''' </remarks>
    Public Function StartCVM(ByVal p_GlobalData As GlobalData, ByVal p_fx As String, ByVal p_delim As String, ByVal p_parms As String, Optional ByVal p_form As Form = Nothing) As Boolean
        ' Runs p_fx through the CVM runtime. It follows the same steps as the thin-client
        ' launchers but uses CVM keys and passes "cvm " as the caller, and it writes nothing to
        ' the registry.
        Try
            PushLog()
            writelog("StartCVM")
            '       PARAMETRI
            writelog("Parametri cvm: " & p_GlobalData.Paths.PackAcuthinIniPath)
            If Not File.Exists(p_GlobalData.Paths.PackAcuthinIniPath) Then AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Impossibile accedere a: " & p_GlobalData.Paths.PackAcuthinIniPath)
            '       PRE ACTIONS
            If Not CheckServerCmdBefore(p_GlobalData, p_fx) Then
                writelog("Bad CheckServerCmdBefore")
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            '       SERVER CMD SYNTAX
            Dim t_ini As New GisIniFile.GetPut
            Dim t_cvmcmd As String = String.Empty
            Dim t_cvmparms As String = String.Empty
            Dim t_cvmwdir As String = String.Empty
            With t_ini
                .FileName = p_GlobalData.Paths.PackAcuthinIniPath
                .SectionName = "GISTALLER"
                ' The command key depends on the installer mode, CVMCMDloc for a local one and
                ' CVMCMDrem for a remote one, while parameters and working directory share
                ' CVMPARMS and CVMWDIR. Empty defaults mean a missing key gives an empty value.
                Select Case p_GlobalData.Modes.UseLocalInstaller
                    Case False
                        .DefaultValue = String.Empty
                        .EntryName = "CVMCMDrem"
                        t_cvmcmd = .GetValue
                    Case True
                        .DefaultValue = String.Empty
                        .EntryName = "CVMCMDloc"
                        t_cvmcmd = .GetValue
                End Select
                .DefaultValue = String.Empty
                .EntryName = "CVMPARMS"
                t_cvmparms = .GetValue

                .DefaultValue = String.Empty
                .EntryName = "CVMWDIR"
                t_cvmwdir = .GetValue
            End With

            t_cvmcmd = t_cvmcmd.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_cvmcmd = t_cvmcmd.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_cvmparms = t_cvmparms.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_cvmparms = t_cvmparms.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_cvmparms = t_cvmparms.Replace("<server>", p_GlobalData.UIforms.NomeIpServer)
            t_cvmparms = t_cvmparms.Replace("<porta>", p_GlobalData.Ini.GISacuini.PortaAthin.ToString())
            t_cvmparms = t_cvmparms.Replace("<caller>", "cvm ")
            t_cvmparms = t_cvmparms.Replace("<fx>", p_fx)
            t_cvmparms = t_cvmparms.Replace("<delim>", p_delim)
            t_cvmparms = t_cvmparms.Replace("<parms>", p_parms & " " & p_GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDRIVE & " " & CoreSupportFx.Fx_ComposeBTdir4COBOL(p_GlobalData) & " " & p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)

            t_cvmwdir = t_cvmwdir.Replace("%gsd%", CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
            t_cvmwdir = t_cvmwdir.Replace("%gistemp%", p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP)
            If p_GlobalData.Modes.GistallerType = e__GistallerType.UpdGistaller And p_GlobalData.Product.GistallerProduct = e__GistallerProduct.AcuGT Then
                'NOP, forzo uso cobol di aggiornamento
                writelog("use updating cobol (a)")
                t_cvmcmd = t_cvmcmd.Replace("%afolder%", p_GlobalData.UpdatingCOBOL.VersionFolder)
            Else
                ' Unlike the thin-client launchers, the updating COBOL is used here only when its
                ' AcuRun directory exists and ACUhelper also reports a CVM license. Both operands
                ' of And are always evaluated.
                If Directory.Exists(p_GlobalData.UpdatingCOBOL.AcuRunDir) And ACUhelper.ExistAcuCVMlicense(p_GlobalData) Then
                    'use updating
                    writelog("use updating cobol (b)")
                    t_cvmcmd = t_cvmcmd.Replace("%afolder%", p_GlobalData.UpdatingCOBOL.VersionFolder)
                Else
                    writelog("updating cobol no found, use active cobol")
                    t_cvmcmd = t_cvmcmd.Replace("%afolder%", p_GlobalData.ActiveGIS.COBOL.VersionFolder)
                End If
            End If
            writelog("t_cvmcmd..: " & t_cvmcmd)
            writelog("t_cvmparms: " & t_cvmparms)
            writelog("t_cvmwdir.: " & t_cvmwdir)
            Dim _exe As New System.Diagnostics.Process
            With _exe
                With .StartInfo
                    .Arguments = t_cvmparms
                    .CreateNoWindow = False
                    .ErrorDialog = True
                    .FileName = t_cvmcmd
                    .WindowStyle = ProcessWindowStyle.Minimized
                    .WorkingDirectory = t_cvmwdir.Replace(Chr(34), String.Empty)
                    .UseShellExecute = False
                End With
                writelog(t_cvmcmd)
                writelog(t_cvmparms)
                ' No registry write comes before this start; the remaining steps (polling,
                ' exit-code check, status read) match the thin-client launchers.
                .Start()
                Dim t_elapsedTime As Integer = 0
                Do
                    Application.DoEvents()
                    .WaitForExit(1000)
                    If .HasExited Then
                        Exit Do
                    End If
                    t_elapsedTime += 1
                Loop While t_elapsedTime <> 7200
                If t_elapsedTime = 7200 Then
                    .Kill()
                    AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(timeout) Errore in esecuzione: " & t_cvmcmd & " " & t_cvmparms)
                End If
            End With
            Select Case p_fx
                Case "f6X(Is6like)"
                    If _exe.ExitCode <> 0 Then
                        writelog("(badexitcode) Errore in esecuzione: " & t_cvmcmd & " " & t_cvmparms & " - errno: " & _exe.ExitCode.ToString)
                        writelog("f6X(Is6like) -->> continue")
                    End If
                Case Else
                    If _exe.ExitCode <> 0 Then
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(badexitcode) Errore in esecuzione: " & t_cvmcmd & " " & t_cvmparms & " - errno: " & _exe.ExitCode.ToString)
                    End If
            End Select
            Dim t_rtnremotecmd As Boolean = False
            If Not CheckRemoteReturnStatus(p_fx, p_GlobalData, t_rtnremotecmd) Then
                writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            writelog("A:" & p_GlobalData.Patching.ManuallyUpdateALL.ToString)
            writelog("P:" & p_GlobalData.Patching.ManuallyUpdatePREREQ.ToString)
            writelog("rtnX")
            PopLog()
            Return t_rtnremotecmd
        Catch ex As System.Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' crea la directory temporanea degli ini se non esiste
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InizializzaTmp(ByVal p_GlobalData As GlobalData) As Boolean
        ' Creates GisTmpIniDir when it is missing and returns True. An existing directory is left
        ' as it is, with its contents.
        Try
            PushLog()
            writelog("InizializzaTmp")
            If Not Directory.Exists(p_GlobalData.Paths.GisTmpIniDir) Then
                Directory.CreateDirectory(p_GlobalData.Paths.GisTmpIniDir)
            End If
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' legge lo stato di ritorno del comando eseguito su server
    ''' </summary>
    ''' <param name="p_fx"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckRemoteReturnStatus(ByVal p_fx As String, ByVal p_GlobalData As GlobalData, ByRef p_cmdreturn As Boolean) As Boolean
        ' Has two outputs. The return value says whether a usable status was obtained, and
        ' p_cmdreturn says whether the command succeeded. A missing file or a "1" returns True
        ' with p_cmdreturn False, because the error has already been shown to the user.
        Try
            PushLog()
            writelog("CheckRemoteReturnStatus, fx........: " & p_fx)
            p_cmdreturn = False
            Dim t_rtnfile As String
            Dim t_rtnline As String
            '       gestione caso speciale
            writelog("dvd.6 like return area")
            ' These three commands write no return file of their own, so they count as successful
            ' without reading anything.
            Select Case p_fx
                Case "f6X(CopyBackReLogs)"
                    p_cmdreturn = True
                    writelog(Boolean.TrueString)
                    PopLog()
                    Return True
                Case "f6X(RemoveReTEMP)"
                    p_cmdreturn = True
                    writelog(Boolean.TrueString)
                    PopLog()
                    Return True
                Case "f10X(acugpi)"
                    p_cmdreturn = True
                    writelog(Boolean.TrueString)
                    PopLog()
                    Return True
            End Select
            Select Case p_fx
                ' For "f6X(Is6like)" the answer is the return value itself: True only when the
                ' first trimmed line of the GISTx return file is exactly "6LIKE". A missing file
                ' or any other text means not 6-like, and no message is shown.
                Case "f6X(Is6like)"
                    t_rtnfile = p_GlobalData.Paths.Gistaller_P.GISTx_rtnpath
                    If Not File.Exists(t_rtnfile) Then
                        writelog("Impossibile accedere al returnpath: " & t_rtnfile)
                        writelog("[>>>ASSUME<<<] SERVER IS NOT 6-like")
                        p_cmdreturn = False
                        writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
                    writelog("Trovato il returnpath: " & t_rtnfile)
                    Dim t_stream As New StreamReader(t_rtnfile)
                    t_rtnline = t_stream.ReadLine().Trim
                    t_stream.Close()
                    writelog("con valore t_rtnline: " & t_rtnline)
                    If t_rtnline = "6LIKE" Then
                        writelog("[>>>ASSUME<<<] SERVER IS 6-like")
                        p_cmdreturn = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        Return True
                    End If
                    writelog("[>>>ASSUME<<<] SERVER IS NOT 6-like")
                    p_cmdreturn = False
                    writelog(Boolean.FalseString)
                    PopLog()
                    Return False
                ' Which file holds the status: "f6X(_gisupdate)" uses upd_rtnpath,
                ' "f6X(GistLock_GS)" and "f6X(StatoGIS)" use gistatus_rtnpath, and every other
                ' command uses GISTx_rtnpath.
                Case "f6X(_gisupdate)"
                    t_rtnfile = p_GlobalData.Paths.Gistaller_P.upd_rtnpath
                Case "f6X(GistLock_GS)"
                    t_rtnfile = p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath
                Case "f6X(StatoGIS)"
                    t_rtnfile = p_GlobalData.Paths.Gistaller_P.gistatus_rtnpath
                Case Else
                    t_rtnfile = p_GlobalData.Paths.Gistaller_P.GISTx_rtnpath
            End Select
            writelog("rtn file: " & t_rtnfile)
            If Not File.Exists(t_rtnfile) Then
                MsgBox("Errore durante l'esecuzione di un comando su server" & ExplainServerCmdAfter(p_GlobalData, p_fx) & " Nessun ritorno.", MsgBoxStyle.SystemModal Or MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, GistallerTitle)
                p_cmdreturn = False
                writelog("[>>>ERROR<<<] Impossibile accedere al returnpath: " & t_rtnfile)
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            'lettura file
            Dim t_stream2 As New StreamReader(t_rtnfile)
            ' Only the first line is read and trimmed; an empty file gives Nothing, and the Trim
            ' call throws into the Catch.
            t_rtnline = t_stream2.ReadLine.Trim
            t_stream2.Close()
            writelog("t_rtnline: " & t_rtnline)
            ' "0" and "1" mean success and failure for every command; any other value is read per
            ' command below.
            If t_rtnline = "0" Then
                p_cmdreturn = True
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            ElseIf t_rtnline = "1" Then
                MsgBox("Errore durante l'esecuzione di un comando su server" & ExplainServerCmdAfter(p_GlobalData, p_fx), MsgBoxStyle.SystemModal Or MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, GistallerTitle)
                p_cmdreturn = False
                writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            writelog("p_fx: " & p_fx)
            ' For "f6X(_gisupdate)", a known code sets Patching flags and counts as success. For
            ' example, "411" sets both IsServerPatchRequired and IsGiDeskPatchToStoreRequired.
            ' Only "400" clears flags, and the other codes leave the flags they do not name as
            ' they were.
            Select Case p_fx
                Case "f6X(_gisupdate)"
                    If t_rtnline = "410" Then
                        writelog("k__YESupdategiserver")
                        p_GlobalData.Patching.IsServerPatchRequired = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    ElseIf t_rtnline = "401" Then
                        writelog("k__YESstoregidesk")
                        p_GlobalData.Patching.IsGiDeskPatchToStoreRequired = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    ElseIf t_rtnline = "411" Then
                        writelog("k__YESupandstore")
                        p_GlobalData.Patching.IsServerPatchRequired = True
                        p_GlobalData.Patching.IsGiDeskPatchToStoreRequired = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    ElseIf t_rtnline = "400" Then
                        writelog("k__NOupdate")
                        p_GlobalData.Patching.IsServerPatchRequired = False
                        p_GlobalData.Patching.IsGiDeskPatchToStoreRequired = False
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    ElseIf t_rtnline = "777" Then
                        writelog("k__YESrestartgistaller")
                        p_GlobalData.Patching.GistallerNeedsToRestart = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    ElseIf t_rtnline = "888" Then
                        writelog("k__YESrebootOSserver")
                        p_GlobalData.Patching.OSserverNeedsToReboot = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    ElseIf t_rtnline = "3072" Then
                        writelog("k__manuallyUpdateALL")
                        p_GlobalData.Patching.ManuallyUpdateALL = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    ElseIf t_rtnline = "2048" Then
                        writelog("k__manuallyUpdatePRE")
                        p_GlobalData.Patching.ManuallyUpdatePREREQ = True
                        writelog(Boolean.TrueString)
                        PopLog()
                        p_cmdreturn = True
                        Return True
                    Else
                        MsgBox("Anomalia durante l'esecuzione di un comando su server." & ExplainServerCmdAfter(p_GlobalData, p_fx), MsgBoxStyle.SystemModal Or MsgBoxStyle.OkOnly Or MsgBoxStyle.Question Or MsgBoxStyle.Critical, GistallerTitle)
                        p_cmdreturn = False
                        writelog(Boolean.TrueString)
                        PopLog()
                        Return True
                    End If
                ' For the lock check, any first line other than "0" or "1" (the user-count line,
                ' for example) counts as success; GistUserLocks_ServerSide then parses that line
                ' itself.
                Case "f6X(GistLock_GS)"
                    p_cmdreturn = True
                    writelog(Boolean.TrueString)
                    PopLog()
                    Return True
                Case "f6X(CopyBackReLogs)"
                    p_cmdreturn = True
                    writelog(Boolean.TrueString)
                    PopLog()
                    Return True
                Case "f6X(RemoveReTEMP)"
                    p_cmdreturn = True
                    writelog(Boolean.TrueString)
                    PopLog()
                    Return True
            End Select
            '       default
            p_cmdreturn = False
            writelog("rtnFalse (default)")
            PopLog()
            Return False
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' predisposizione
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AutoPatch_CobolZero(ByVal p_GlobalData As GlobalData) As Boolean
        ' Runs "f6X(patch0000)" with the fixed parameters "N,N". The local and remote branches
        ' send the same call, so the mode changes only how ExecServerSideCommand picks its
        ' launcher. Returns the command's result.
        Writelog("AutoPatch_CobolZero")
        Try
            PushLog()
            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case False
                    Dim t_parms As String = String.Empty

                    t_parms &= "N,N"
                    If Not ExecServerSideCommand(p_GlobalData, "f6X(patch0000)", ",", t_parms, Nothing) Then
                        writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
                Case True
                    Dim t_parms As String = String.Empty

                    t_parms &= "N,N"
                    If Not ExecServerSideCommand(p_GlobalData, "f6X(patch0000)", ",", t_parms, Nothing) Then
                        writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
            End Select
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' predisposizione
    ''' </summary>
    ''' <param name="p_GlobalData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AutoPatch_CobolALL(ByVal p_GlobalData As GlobalData) As Boolean
        ' Runs "f6X(patchcodeALL)" with "N,N", in the same way as AutoPatch_CobolZero.
        Try
            PushLog()
            Writelog("AutoPatch_CobolALL")
            Select Case p_GlobalData.Modes.UseLocalInstaller
                Case False
                    Dim t_parms As String = String.Empty

                    t_parms &= "N,N"
                    If Not ExecServerSideCommand(p_GlobalData, "f6X(patchcodeALL)", ",", t_parms, Nothing) Then
                        writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
                Case True
                    Dim t_parms As String = String.Empty

                    t_parms &= "N,N"
                    If Not ExecServerSideCommand(p_GlobalData, "f6X(patchcodeALL)", ",", t_parms, Nothing) Then
                        writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
            End Select
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' CANCELLA E RICREA DIRECTORY
    ''' </summary>
    ''' <param name="p_globaldata"></param>
    ''' <param name="p_dirpath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ClearRemoteDirectory(ByVal p_globaldata As GlobalData, ByVal p_dirpath As String) As Boolean
        ' Asks the server to delete and recreate p_dirpath. It builds "w_CLEARDIR|<path>",
        ' resolves it through Aliaser.SynResolver_Shell, turns every space into a comma and pads
        ' the string with spaces to 128 characters, then runs it as "f6X(EseguiShell)".
        Try
            PushLog()
            writelog("ClearRemoteDirectory (remove & make)")
            Dim t_shellcommand As String = String.Empty
            t_shellcommand = "w_CLEARDIR|" & p_dirpath
            t_shellcommand = Aliaser.SynResolver_Shell(t_shellcommand, p_globaldata)
            ' After this replace, the only spaces in the string are the trailing padding. PadRight
            ' leaves a string longer than 128 characters unchanged and never cuts it.
            t_shellcommand = t_shellcommand.Replace(" ", ",")
            t_shellcommand = t_shellcommand.PadRight(128, " "c)
            writelog("delete & remake remotedir ...")
            writelog(t_shellcommand)
            Select Case p_globaldata.Modes.UseLocalInstaller
                Case False
                    If Not ExecServerSideCommand(p_globaldata, "f6X(EseguiShell)", ",", t_shellcommand, Nothing) Then
                        writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
                Case True
                    If Not ExecServerSideCommand(p_globaldata, "f6X(EseguiShell)", ",", t_shellcommand, Nothing) Then
                        writelog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
            End Select
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' registra il server nell'elenco dei servers acucorp
    ''' per evitare la domanda se si allel'accesso al server Gis
    ''' </summary>
    ''' <param name="p_globaldata"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RegisterAcucorpCheckedServer(ByVal p_globaldata As GlobalData) As Boolean
        ' Writes the server name as a DWORD value of 0 under m_keyName in the current user's hive.
        ' Registry.SetValue creates the key when it does not exist. Returns True once the write is
        ' done; failures go to AbEnd.
        Try
            PushLog()
            writelog("RegisterAcucorpCheckedServer")
            writelog("m_keyName........................: " & m_keyName)
            writelog("p_globaldata.UIforms.NomeIpServer: " & p_globaldata.UIforms.NomeIpServer)
            Microsoft.Win32.Registry.SetValue(m_keyName, p_globaldata.UIforms.NomeIpServer, 0, RegistryValueKind.DWord)
            writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function
End Module
