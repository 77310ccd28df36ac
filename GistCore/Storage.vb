' Loads and saves the installer configuration held in GlobalData. This covers product packing
' lists and per-product ini files, the product catalogue, the ini files kept in the pre and ini
' directories, COBOL version entries from the GISTALLER sys data, and the multi-install queue in
' the GistSettings ini. Get_ProductPacks hands each list file to Get_ProductPacks_lstx, which
' calls Get_PackingList for every product line and files the result in the ProductPacks and
' InstallerPacks dictionaries. Set_Pre and Set_PreLocal create missing pre files from defaults,
' copy them into the ini directory, then pass the copies to the Get_xxx readers that fill
' GlobalData.Ini. Get_GISTALLERSYS and Get_GistSettings feed tagged lines to Set_ActiveCOBOL and
' Set_LastrunCOBOL. Update_GistSettingsMultiList shortens the install queue that
' Update_GistSettingsMultiIni writes and Get_GistSettings parses, and every method sends
' unexpected exceptions to AbEnd.
Option Explicit On
Option Strict On

Imports System.IO.Path
Imports GisTypeLib.Enums
Imports GisTypeLib.Structures

Public Module Storage

    'global variables
    Public m_LastInstalledName As String = String.Empty


#Region " Get_ProductPacks (if all ok, so return True)"
    ''' <summary>
    ''' Fills GlobalData.Product.ProductPacks and InstallerPacks from the product list at
    ''' p_lsTempPath. Only when the local installer is in use and a history list is wanted does it
    ''' switch to Get_ProductPacks_Local, which reads one list per sigla. Otherwise the single list
    ''' goes straight to Get_ProductPacks_lstx with the history prefix. The result is True only when
    ''' every list involved loads.
    ''' </summary>
    Public Function Get_ProductPacks _
(ByVal p_IsGistPackinglist As Boolean _
, ByVal p_lsTempPath As String _
, ByRef p_GlobalData As GlobalData _
) As Boolean

        Try
            ' PushLog here and a PopLog before each Return keep the log nesting balanced. The same
            ' pairing recurs in the methods below, so any new exit path needs its own PopLog.
            PushLog()
            WriteLog("Get_ProductPacks da lista dell'installatore: " + p_IsGistPackinglist.ToString)
            WriteLog("Get_ProductPacks path: " + p_lsTempPath)
            WriteLog("Get_ProductPacks islocal: " + p_GlobalData.Modes.UseLocalInstaller.ToString)
            If p_GlobalData.Modes.UseLocalInstaller And Not p_IsGistPackinglist Then
                If Get_ProductPacks_Local(p_IsGistPackinglist, p_lsTempPath, p_GlobalData) Then
                    WriteLog(Boolean.TrueString)
                    PopLog()
                    Return True
                Else
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            Else
                ' The prefix becomes the first segment of each history key, e.g.
                ' "$zz_storico_|<PackDesc>|<V_product>". When p_IsGistPackinglist is True the
                ' callee ignores it and uses the installer prefix instead.
                If Get_ProductPacks_lstx("$zz_storico_", p_IsGistPackinglist, p_lsTempPath, p_GlobalData) Then
                    WriteLog(Boolean.TrueString)
                    PopLog()
                    Return True
                Else
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            End If
        Catch ex As Exception
            ' If AbEnd returns control, the function ends without a Return and so yields False,
            ' the Boolean default. Every Catch in this module has this shape.
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function
    'solo installatore - Get_ProductPacks_Local
    'carica i prodotti dalle liste locali di ciascuna sigla
    Private Function Get_ProductPacks_Local _
(ByVal p_IsGistPackinglist As Boolean _
, ByVal p_lsTempPath As String _
, ByRef p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Get_ProductPacks_Local")

            ' Each line of the sigla list names one sigla. The list is read to its end or to the
            ' first blank line, whichever comes first. Each sigla gets its own product list,
            ' loaded into the same shared dictionaries.
            Dim t_file As New IO.StreamReader(p_GlobalData.Paths.ServerSigListTempPath)
            Dim t_rec As String

            Do
                t_rec = t_file.ReadLine
                If t_rec Is Nothing Then Exit Do
                t_rec = t_rec.Trim
                If t_rec.Length < 1 Then Exit Do
                Dim t_lsTempPath As String = p_lsTempPath
                ' Derives the sigla's list path by renaming every "Prodotti.lst" in the path. With
                ' p_lsTempPath "<dir>\Prodotti.lst" and sigla "ABC", the list read is
                ' "<dir>\ABC_Prodotti.lst" and the key prefix passed on is "ABC_".
                t_lsTempPath = t_lsTempPath.Replace("Prodotti.lst", t_rec + "_Prodotti.lst")
                WriteLog("accesso alla lista locale: " + t_lsTempPath)
                ' The first sigla that fails stops the loop and the method returns False. Packs
                ' already added for earlier sigle stay in the dictionaries.
                If Not Get_ProductPacks_lstx(t_rec + "_", p_IsGistPackinglist, t_lsTempPath, p_GlobalData) Then
                    t_file.Close()
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            Loop
            t_file.Close()
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Reads one product list: every line starting with "Prodotto=" names a product whose ini
    ''' Get_PackingList parses into an s__ProductPacking. Each pack is filed in ProductPacks under
    ''' "&lt;prefix&gt;|PackDesc|V_product". InstallerPacks maps the installer-form key of the same
    ''' PackDesc and version to the ProductPacks key that currently represents it. After the last
    ''' line, the newest history pack read in this call is flagged IsMostRecentInstalled. Returns
    ''' False when the list file is missing, a product fails to load or a history key repeats.
    ''' </summary>
    Private Function Get_ProductPacks_lstx _
(ByVal p_pfx As String _
, ByVal p_IsGistPackinglist As Boolean _
, ByVal p_lsTempPath As String _
, ByRef p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Get_ProductPacks_lstx")

            ' A missing list is reported in a message box and gives False, leaving the decision to
            ' the caller; it does not go through AbEnd.
            If Not IO.File.Exists(p_lsTempPath) Then
                MsgBox("Impossibile accedere a: " + p_lsTempPath)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            Dim t_File As New IO.StreamReader(p_lsTempPath)
            Dim t_apath As String = String.Empty
            Dim t_productpack As New s__ProductPacking
            Dim t_productpack1 As s__ProductPacking
            Dim t_V_product As String = String.Empty
            ' t_gistleftkey holds the ProductPacks key that stands for the pack just read.
            ' t_mostrecentkey and t_V_product hold the key and version of the best history pack
            ' seen so far in this call.
            Dim t_mostrecentkey As String = String.Empty
            Dim t_gistleftkey As String = String.Empty
            Dim t_key As String = String.Empty
            '$zz_storico_grsgrdg|JBE|22636444
            Dim t_SplitLine() As String

            WriteLog("IsGistPackinglist: " + p_IsGistPackinglist.ToString)
            Dim t_NewVer As String
            While True
                t_apath = t_File.ReadLine
                If t_apath Is Nothing Then Exit While
                ' Other lines add no pack, but they still reach the most-recent check after End
                ' If. There the last pack is compared with its own version, so the choice stays as
                ' it was.
                If t_apath.StartsWith("Prodotto=") Then
                    ' Split on "=" keeps only the text between the first and second "=":
                    ' "Prodotto=ABC" gives Name "ABC".
                    t_SplitLine = t_apath.Split("=".ToCharArray)
                    ' Clearing the pack first means no field, list or flag from the previous
                    ' product survives into this one; Get_PackingList then refills it.
                    t_productpack = Nothing
                    t_productpack.IsSelectedManual = False
                    t_productpack.Name = t_SplitLine(1)
                    ' The Boolean picks where the product ini is looked for: the installer folders
                    ' for the installer list, the infoserver temp directory for history lists.
                    If Not Get_PackingList _
(p_GlobalData _
, p_IsGistPackinglist _
, t_productpack _
) Then
                        t_File.Close()
                        WriteLog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
                    'creazione chiave univoca x dicitura prodotto
                    If p_IsGistPackinglist Then
                        ' Example: PackDesc "Base" and V_product "7.1" give
                        ' "$AA_installatore_|Base|7.1" for the installer list, and "ABC_|Base|7.1"
                        ' for sigla ABC's history list.
                        t_key = "$AA_installatore_" + "|" + t_productpack.PackDesc + "|" + t_productpack.V_product
                    Else
                        t_key = p_pfx + "|" + t_productpack.PackDesc + "|" + t_productpack.V_product
                    End If
                    ' t_NewVer is always the installer-form key, so InstallerPacks has one entry
                    ' per PackDesc and version, whichever source loaded it first. Its value names
                    ' the ProductPacks entry for that pair.
                    t_NewVer = "$AA_installatore_" + "|" + t_productpack.PackDesc + "|" + t_productpack.V_product
                    WriteLog("Product (Pkey): " + t_key)
                    WriteLog("NewVer  (Nkey): " + t_NewVer)
                    ' Exactly one of the two container flags is set, recording which source the
                    ' pack came from. Only packs marked as GisUpdates take part in the most-recent
                    ' choice below.
                    If p_IsGistPackinglist Then
                        t_productpack.ContainerIsFolderGisUpdates = False
                        t_productpack.ContainerIsFolderGistaller = True
                    Else
                        t_productpack.ContainerIsFolderGisUpdates = True
                        t_productpack.ContainerIsFolderGistaller = False
                    End If
                    t_productpack.IsMostRecentInstalled = False
                    Select Case p_IsGistPackinglist
                        Case True
                            Dim t_value As String
                            'caso più frequente, Product con key = NewVer
                            If p_GlobalData.Product.InstallerPacks.ContainsKey(t_NewVer) Then
                                ' A hit whose value equals t_NewVer means the installer pack is
                                ' already filed. A different value is the key of a history pack
                                ' that registered the same PackDesc and version earlier; the
                                ' installer pack then takes its place in both dictionaries.
                                t_value = DirectCast(p_GlobalData.Product.InstallerPacks(t_NewVer), String)
                                If t_value = t_NewVer Then ' è il prodotto corrente
                                    'nothing to do
                                    WriteLog("esiste come Product.InstallerPacks, no add")
                                Else
                                    'è il prodotto storico e un prodotto successivo lo dovrà sostituire
                                    WriteLog("esiste come storico, set come Product.InstallerPacks")
                                    p_GlobalData.Product.InstallerPacks(t_NewVer) = t_NewVer
                                    'caso molto raro
                                    p_GlobalData.Product.ProductPacks.Remove(t_value)
                                    ' The history entry is removed before the installer entry is
                                    ' added, so ProductPacks keeps one pack for the pair.
                                    p_GlobalData.Product.ProductPacks.Add(t_key, t_productpack)
                                    t_gistleftkey = t_key
                                End If
                            Else
                                WriteLog("non esiste come Product.InstallerPacks, add")
                                ' First sighting of this PackDesc and version: the pack is filed
                                ' and its key, which here equals t_NewVer, is registered.
                                p_GlobalData.Product.ProductPacks.Add(t_key, t_productpack)
                                t_gistleftkey = t_key
                                p_GlobalData.Product.InstallerPacks.Add(t_NewVer, t_key)
                            End If
                        ' For history lists a key repeated in ProductPacks stops the load with
                        ' False. A new key whose NewVer is already mapped is skipped without a
                        ' message: the mapped pack is either an installer pack or the same pack
                        ' from a sigla loaded earlier. So among history sources the first one
                        ' loaded keeps the entry, and stands for the skipped pack when the most
                        ' recent one is marked.
                        Case False
                            'no install
                            'provo ad aggiungere solo se key non già presente
                            If p_GlobalData.Product.ProductPacks.ContainsKey(t_key) Then
                                'lo storico ha chiavi uniche generate da nomefile.zip univoco, possibile errore x duplicazione caricamento storico?
                                MsgBox("Anomalia caricamento storico, packaging già esistente: " + t_key)
                                t_File.Close()
                                WriteLog(Boolean.FalseString)
                                PopLog()
                                Return False
                            Else
                                'comunque aggiorna l'installed solo se Newvalue non è già nel rispettivo dictionary
                                If p_GlobalData.Product.InstallerPacks.ContainsKey(t_NewVer) Then
                                    WriteLog("esiste come Product.InstallerPacks, non add")
                                    t_gistleftkey = DirectCast(p_GlobalData.Product.InstallerPacks(t_NewVer), String)
                                Else
                                    WriteLog("non esiste come Product.InstallerPacks, add")
                                    p_GlobalData.Product.ProductPacks.Add(t_key, t_productpack)
                                    t_gistleftkey = t_key
                                    p_GlobalData.Product.InstallerPacks.Add(t_NewVer, t_key)
                                End If
                            End If
                    End Select
                End If
                ' Versions are compared as strings. With ">=" a tie goes to the later line, so
                ' among history packs with equal V_product the last one read is kept. The first
                ' history pack always qualifies because t_V_product starts empty.
                If t_productpack.ContainerIsFolderGisUpdates = True AndAlso t_productpack.V_product >= t_V_product Then
                    t_mostrecentkey = t_gistleftkey
                    t_V_product = t_productpack.V_product
                End If
            End While
            t_File.Close()
            ' One entry is flagged per call, but Get_ProductPacks_Local calls this once per sigla,
            ' so several entries can carry the flag after a local load. The pack is read out,
            ' changed and stored back under the same key so the dictionary holds the updated
            ' value.
            If t_mostrecentkey <> String.Empty Then
                t_productpack1 = DirectCast(p_GlobalData.Product.ProductPacks(t_mostrecentkey), s__ProductPacking)
                t_productpack1.IsMostRecentInstalled = True
                p_GlobalData.Product.ProductPacks(t_mostrecentkey) = t_productpack1
            End If
            ' The dumps list the full dictionaries, including entries added by earlier calls, not
            ' just this list's packs.
            WriteLog("Contenuto packlist (keys and values)...")
            Dim t_idict As IDictionaryEnumerator = p_GlobalData.Product.ProductPacks.GetEnumerator
            While t_idict.MoveNext()
                Dim t_k As String = DirectCast(t_idict.Key, String)
                t_productpack1 = DirectCast(t_idict.Value, s__ProductPacking)
                WriteLog("Key: " + t_k)
                WriteLog("Nome: " + t_productpack1.Name)
                WriteLog("Tipo: " + t_productpack1.Gistallertype.ToString)
                WriteLog("IsMRI: " + t_productpack1.IsMostRecentInstalled.ToString)
                WriteLog("ContainerIsFolderGistaller: " + t_productpack1.ContainerIsFolderGistaller.ToString)
                WriteLog("ContainerIsFolderGisUpdates: " + t_productpack1.ContainerIsFolderGisUpdates.ToString)
            End While

            WriteLog("Contenuto Product.InstallerPacks (keys)...")
            Dim a_idict As IDictionaryEnumerator = p_GlobalData.Product.InstallerPacks.GetEnumerator
            While a_idict.MoveNext()
                Dim k_idict As String = DirectCast(a_idict.Key, String)
                Dim v_idict As String = DirectCast(a_idict.Value, String)
                WriteLog("(Nkey).(Pkey): " + "(" + k_idict + ")" + ".(" + v_idict + ")")
            End While
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try


    End Function
    ''' <summary>
    ''' Fills p_productpacking from "&lt;Name&gt;.ini". Lines before "Ini_Prodotto" are skipped.
    ''' Until "Fine_Prodotto", each "key=value" line sets the matching field, and "ListaArchivi_Ini"
    ''' opens a nested block of "Archivio_Ini"…"Archivio_Fine" records, each becoming an
    ''' s__Archivio. A file with no "Fine_Prodotto" ends in AbEnd. Several product blocks in one
    ''' file are all read, with later values overwriting earlier ones.
    ''' </summary>
    Private Function Get_PackingList _
(ByRef p_GlobalData As GlobalData _
, ByVal p_UseGistArchiveList As Boolean _
, ByRef p_productpacking As s__ProductPacking _
) As Boolean

        Try
            PushLog()
            WriteLog("Get_PackingList")
            ' Fresh lists on every call, so archives and list-view items of one product never mix
            ' with another's; 128 is only the initial capacity.
            p_productpacking.ListaArchivi = New SortedList(128)

            p_productpacking.ListaAutoListViewItem = New SortedList(128)
            ' SubProdotto defaults to "Applicativo" and is also published as SubProdottoInstaller.
            ' An ini "SubProdotto" entry overrides the pack field, and the global one only for
            ' installer lists, so the global keeps whatever the last parsed product left.
            p_productpacking.SubProdotto = "Applicativo" 'sempre (anche x p_UseGistArchiveList == false)
            p_GlobalData.Product.SubProdottoInstaller = p_productpacking.SubProdotto
            Dim t_FileRead As IO.StreamReader
            Dim t_apath As String = String.Empty
            ' For Name "ABC" the folder part is "ABC\ini" and the file "ABC.ini". Installer lists
            ' read "<GistAppDir or GistBaseDir>\ABC\ini\ABC.ini"; history lists read
            ' "<GisTmpInfoserverDir>\ABC.ini".
            Dim t_prodinifolder As String = IO.Path.Combine(p_productpacking.Name, "ini")
            Dim t_prodininame As String = p_productpacking.Name + ".ini"
            WriteLog("t_prodinifolder.....: " + t_prodinifolder)
            WriteLog("t_prodininame.......: " + t_prodininame)
            WriteLog("p_UseGistArchiveList: " + p_UseGistArchiveList.ToString)

            If p_UseGistArchiveList Then
                WriteLog("Get_PackingList, da installatore")
                ' The application directory is preferred when its product list exists, and the
                ' base directory otherwise. If neither list exists the run goes to AbEnd.
                If IO.File.Exists(p_GlobalData.Paths.Gistaller_P.GistAppliProLstPath) Then
                    WriteLog("Get_PackingList, #1#")
                    t_apath = IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.GistAppDir, t_prodinifolder)
                    WriteLog("partial t_apath: " + t_apath)
                Else
                    WriteLog("Get_PackingList, #2#")
                    If IO.File.Exists(p_GlobalData.Paths.Gistaller_P.GistBaseProLstPath) Then
                        WriteLog("Get_PackingList, #3#")
                        t_apath = IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.GistBaseDir, t_prodinifolder)
                        WriteLog("partial t_apath: " + t_apath)
                    Else
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Lista prodotti assente in Gistaller")
                    End If
                End If
            Else
                WriteLog("Get_PackingList, da GiStorico")
                t_apath = p_GlobalData.Paths.GisTmpInfoserverDir
                WriteLog("partial t_apath: " + t_apath)

            End If
            WriteLog("last partial t_apath: " + t_apath)
            t_apath = IO.Path.Combine(t_apath, t_prodininame)
            WriteLog("final t_apath: " + t_apath)
            If IO.File.Exists(t_apath) = False Then
                AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "PackingList assente in Gistaller")
            End If

            Dim t_apathsubcount As String
            Dim t_inipath As String = t_apath
            t_FileRead = New IO.StreamReader(t_apath)
            ' Set only when a "Fine_Prodotto" line closes a product block; checked once the file
            ' has been read.
            Dim t_prodan_check As Boolean = False
            While True
                t_apath = t_FileRead.ReadLine
                If t_apath Is Nothing Then Exit While
                WriteLog("LP_packingline> " + t_apath)

                'cerca tag che definiscono un prodotto
                If Not (t_apath.StartsWith("Ini_Prodotto")) Then Continue While
                While True
                    t_apath = t_FileRead.ReadLine
                    If t_apath Is Nothing Then Exit While
                    WriteLog("PR_packingline> " + t_apath)
                    If t_apath.StartsWith("Fine_Prodotto") Then
                        t_prodan_check = True
                        Exit While
                    End If
                    ' Text after a second "=" is dropped. Marker lines without "=", such as
                    ' "Requisiti_ini", match their own Case and do nothing, and unlisted keys are
                    ' ignored. A recognised key with no "=" has no index 1 and throws into the
                    ' Catch.
                    Dim t_SplitLine() As String = t_apath.Split("=".ToCharArray)
                    Select Case t_SplitLine(0)
                        Case "Name"
                            p_productpacking.Name = t_SplitLine(1)
                        Case "BundleDesc"
                            p_productpacking.BundleDesc = t_SplitLine(1)
                        Case "PackDesc"
                            p_productpacking.PackDesc = t_SplitLine(1)
                        Case "TipoGist"
                            ' The code is matched case-insensitively, so "BC" and "bc" both give
                            ' BaseCompleta. Any other code stores the enum's zero value.
                            Select Case t_SplitLine(1).ToLower
                                Case "bc"
                                    p_productpacking.Gistallertype = e__GistallerType.BaseCompleta
                                Case "ba"
                                    p_productpacking.Gistallertype = e__GistallerType.BaseAggiornamento
                                Case "pc"
                                    p_productpacking.Gistallertype = e__GistallerType.ProdottoCompleto
                                Case "pa"
                                    p_productpacking.Gistallertype = e__GistallerType.ProdottoAggiornamento
                                Case Else
                                    p_productpacking.Gistallertype = Nothing
                            End Select
                        Case "GiornoPack_s"
                            p_productpacking.GiornoPack_s = t_SplitLine(1)
                        Case "DirProdotto"
                            p_productpacking.DirProdotto = t_SplitLine(1)
                        Case "SubProdotto"
                            p_productpacking.SubProdotto = t_SplitLine(1)
                            If p_UseGistArchiveList Then p_GlobalData.Product.SubProdottoInstaller = p_productpacking.SubProdotto
                        Case "DirStorico"
                            p_productpacking.DirStorico = t_SplitLine(1)
                        Case "DllModule"
                            p_productpacking.DllModule = t_SplitLine(1)
                        Case "ACURTiniId"
                            p_productpacking.ACURTiniId = t_SplitLine(1)
                        Case "COBOLLOADnome"
                            p_productpacking.COBOLLOADnome = t_SplitLine(1)
                        Case "ACURTiniPath"
                            p_productpacking.ACURTiniPath = t_SplitLine(1)
                        ' Flags are set only for the exact strings "True" and "False". Any other
                        ' spelling, e.g. "true", leaves the value from the caller's reset. The
                        ' same holds for the flags that follow.
                        Case "ShowOnlyInstPack"
                            Select Case t_SplitLine(1)
                                Case Boolean.FalseString
                                    p_productpacking.ShowOnlyInstPack = False
                                Case Boolean.TrueString
                                    p_productpacking.ShowOnlyInstPack = True
                            End Select
                        Case "ShowSameYearPack"
                            Select Case t_SplitLine(1)
                                Case Boolean.FalseString
                                    p_productpacking.ShowSameYearPack = False
                                Case Boolean.TrueString
                                    p_productpacking.ShowSameYearPack = True
                            End Select
                        Case "UpdateDbpIsDisabled"
                            Select Case t_SplitLine(1)
                                Case Boolean.FalseString
                                    p_productpacking.UpdateDbpIsDisabled = False
                                Case Boolean.TrueString
                                    p_productpacking.UpdateDbpIsDisabled = True
                            End Select
                        Case "ForceApplInstaller"
                            Select Case t_SplitLine(1)
                                Case Boolean.FalseString
                                    p_productpacking.ForceApplInstaller = False
                                Case Boolean.TrueString
                                    p_productpacking.ForceApplInstaller = True
                            End Select
                        Case "FileTime"
                            p_productpacking.FileTime = t_SplitLine(1)

                        Case "ForceUpdateGiDesk"
                            Select Case t_SplitLine(1)
                                Case Boolean.FalseString
                                    p_productpacking.ForceUpdateGiDesk = False
                                Case Boolean.TrueString
                                    p_productpacking.ForceUpdateGiDesk = True
                            End Select
                        Case "ForceUpdateGiserver"
                            Select Case t_SplitLine(1)
                                Case Boolean.FalseString
                                    p_productpacking.ForceUpdateGiserver = False
                                Case Boolean.TrueString
                                    p_productpacking.ForceUpdateGiserver = True
                            End Select
                        Case "Requisiti_ini"
                            'nothing to do
                        Case "V_GideskMin"
                            p_productpacking.V_GideskMin = t_SplitLine(1)

                        Case "V_GiserverMin"
                            p_productpacking.V_GiserverMin = t_SplitLine(1)

                        Case "V_AcuMin"
                            p_productpacking.V_AcuMin = t_SplitLine(1)

                        Case "V_GiDeskForLocals"
                            p_productpacking.V_GiDeskForLocals = t_SplitLine(1)

                        Case "GISTactionList_Ini"
                            ' Actions are gathered between "GISTactionList_Ini" and
                            ' "GISTactionList_End". Lines "GISTactionx=a" and "GISTactionx=b"
                            ' build "a,b,", and the end marker trims the trailing commas to "a,b".
                            p_productpacking.GISTactions = String.Empty
                        Case "GISTactionx"
                            p_productpacking.GISTactions += t_SplitLine(1) + ","


                        Case "GISTactionList_End"
                            p_productpacking.GISTactions = p_productpacking.GISTactions.TrimEnd(","c)

                        Case "VersioneProdotto"
                            p_productpacking.V_product = t_SplitLine(1)
                        Case "VersioniMinime"
                            p_productpacking.V_Minime = t_SplitLine(1)
                        Case "Requisiti_fine"
                            'nothing to do
                        Case "ListaArchivi_Ini"
                            ' The archive counter restarts for every ListaArchivi block. Lines in
                            ' the block other than "Archivio_Ini" and "ListaArchivi_Fine" are
                            ' skipped.
                            Dim num_archives As Integer = 0
                            While True
                                t_apath = t_FileRead.ReadLine
                                If t_apath Is Nothing Then Exit While
                                WriteLog("LA_packingline> " + t_apath)
                                If t_apath.StartsWith("ListaArchivi_Fine") Then Exit While
                                't_apath="Archivio_Ini" contiene il tag di inizio tabella
                                t_apathsubcount = t_apath.Split("=".ToCharArray)(0)
                                If t_apathsubcount = "Archivio_Ini" Then
                                    ' A new record per archive, so no field carries over from the
                                    ' previous archive.
                                    Dim t_archivio As New s__Archivio
                                    While True
                                        'formato =>> grsgrdg.zip=2812511
                                        t_apath = t_FileRead.ReadLine
                                        'if file finito la lettura, oppure trova tag di fine archivio
                                        If t_apath Is Nothing Then Exit While
                                        WriteLog("AR_packingline> " + t_apath)
                                        If t_apath.StartsWith("Archivio_Fine") Then
                                            num_archives += 1
                                            ' The key is a two-digit sequence number followed by
                                            ' the zip name, e.g. the third archive "data.zip"
                                            ' becomes "03data.zip". The SortedList thus keeps file
                                            ' order for up to 99 archives, and the same zip name
                                            ' may appear twice.
                                            Dim t_archivekey As String = num_archives.ToString.PadLeft(2, "0"c) + t_archivio.ZipFileName
                                            p_productpacking.ListaArchivi.Add(t_archivekey, t_archivio)
                                            WriteLog("newarchive> " + t_archivekey)
                                            ' Only archives with ListViewShow_Enabled=True get a
                                            ' list-view item, keyed by InstallManager.
                                            ' SortedList.Add throws on a repeated key, so two
                                            ' enabled archives sharing an InstallManager end in
                                            ' the Catch.
                                            If t_archivio.AutoListView_Enabled Then
                                                Dim t_AutoListViewItem As New s__AutoListViewItem
                                                With t_AutoListViewItem
                                                    .IsSelected = False
                                                    .ListViewUnsupportedOS = t_archivio.AutoListView_UnsupportedOS
                                                    .ListViewShowCondition = t_archivio.AutoListView_Condition
                                                    .Desc = t_archivio.AutoListView_Desc
                                                    .InstallManager = t_archivio.InstallManager
                                                    .InstallGroup = t_archivio.InstallGroup

                                                    .Data = t_archivio.AutoListView_Data
                                                    .Minima = t_archivio.AutoListView_Minima
                                                    .Versione = t_archivio.AutoListView_Versione
                                                End With


                                                p_productpacking.ListaAutoListViewItem.Add(t_archivio.InstallManager, t_AutoListViewItem)
                                                WriteLog("newAutoListViewItem> " + t_archivio.Desc)
                                            End If
                                            'loopfile attende linea dopo tag successivo
                                            Exit While
                                        Else
                                            Dim t_FieldSplit() As String = t_apath.Split("=".ToCharArray)
                                            Select Case t_FieldSplit(0)
                                                Case "Desc"
                                                    t_archivio.Desc = t_FieldSplit(1)
                                                Case "OS"
                                                    t_archivio.OS = t_FieldSplit(1)
                                                Case "Type"
                                                    t_archivio.SourceType = t_FieldSplit(1)
                                                Case "InstallManager"
                                                    t_archivio.InstallManager = t_FieldSplit(1)
                                                Case "InstallGroup"
                                                    t_archivio.InstallGroup = t_FieldSplit(1)
                                                Case "InstallCondition"
                                                    t_archivio.InstallCondition = t_FieldSplit(1)
                                                Case "ListViewShow_Enabled"
                                                    t_archivio.AutoListView_Enabled = t_FieldSplit(1) = Boolean.TrueString
                                                Case "ListViewShow_UnsupportedOS"
                                                    t_archivio.AutoListView_UnsupportedOS = t_FieldSplit(1)
                                                Case "ListViewShow_Condition"
                                                    t_archivio.AutoListView_Condition = t_FieldSplit(1)
                                                Case "ListViewShow_Desc"
                                                    t_archivio.AutoListView_Desc = t_FieldSplit(1)
                                                Case "ListViewShow_Versione"
                                                    t_archivio.AutoListView_Versione = t_FieldSplit(1)
                                                Case "ListViewShow_Minima"
                                                    t_archivio.AutoListView_Minima = t_FieldSplit(1)
                                                Case "ListViewShow_Data"
                                                    t_archivio.AutoListView_Data = t_FieldSplit(1)
                                                Case "UpdateMode"
                                                    t_archivio.UpdateMode = t_FieldSplit(1).ToUpper
                                                Case "PreDelete"
                                                    t_archivio.PreDelete = t_FieldSplit(1)
                                                Case "ZipFilePath"
                                                    t_archivio.ZipFilePath = t_FieldSplit(1)
                                                Case "ZipFileName"
                                                    t_archivio.ZipFileName = t_FieldSplit(1)
                                                Case "UnzipDir"
                                                    t_archivio.UnzipDir = t_FieldSplit(1)
                                                Case "PostActions"
                                                    t_archivio.PostActions = t_FieldSplit(1)
                                                Case "SetupLineCmd"
                                                    t_archivio.SetupLineCmd = t_FieldSplit(1)
                                                Case "SetupLineParms"
                                                    t_archivio.SetupLineParms = t_FieldSplit(1)
                                                Case "SetupLineMode"
                                                    t_archivio.SetupLineMode = t_FieldSplit(1)
                                                Case "SetupDeleteAfter"
                                                    t_archivio.SetupDeleteAfter = t_FieldSplit(1)
                                                Case "DirCount"
                                                    ' DirCount, Filecount and Size must be decimal
                                                    ' integers within Int32 range. Otherwise
                                                    ' Convert.ToInt32 throws and the product load ends
                                                    ' in the Catch.
                                                    t_archivio.DirCount = Convert.ToInt32(t_FieldSplit(1))
                                                Case "Filecount"
                                                    t_archivio.Filecount = Convert.ToInt32(t_FieldSplit(1))
                                                Case "Size"
                                                    t_archivio.Size = Convert.ToInt32(t_FieldSplit(1))
                                            End Select
                                        End If
                                    End While
                                End If
                            End While
                    End Select
                End While
            End While
            t_FileRead.Close()
            If t_prodan_check = False Then AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Il file del prodotto contiene informazioni errate, path: " + t_inipath)
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
#End Region

#Region "Get-Set_EleProdIni"
    ''' <summary>
    ''' Loads the product catalogue into ElencoProdotti, first refreshing the file from the server
    ''' when p_FromTheServer is True. Products sit between "Ini_Prodotto" and "Fine_Prodotto" inside
    ''' an "Ini_Lista" section, and "Nome", "Desc" and "NomeProdotto" fill an s__InfoProdotto.
    ''' Returns False when the refresh fails or the file is missing, and ends in AbEnd when no
    ''' product is found.
    ''' </summary>
    Public Function Get_EleProdIni _
(ByRef p_GlobalData As GlobalData _
, ByVal p_FromTheServer As Boolean _
) As Boolean

        Try
            PushLog()
            WriteLog("Get_EleProdIni")
            If p_FromTheServer Then
                WriteLog("get from the server...")
                If Not Get_EleprodIniFromServer(p_GlobalData) Then
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            End If
            WriteLog("get from the installer: " + p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath)
            If Not IO.File.Exists(p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath) Then
                MsgBox("Impossibile accedere all'archivio: " + p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            Dim t_File As New IO.StreamReader(p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath)
            Dim t_rec As String
            Dim t_InfoProdotto As s__InfoProdotto
            Dim t_Found As Boolean = False

            While True
                t_rec = t_File.ReadLine
                ' A "Fine_Lista" line stops reading only before "Ini_Lista". Inside the list, the
                ' inner loop reads to the end of file and treats "Fine_Lista" like any other line.
                If t_rec Is Nothing OrElse t_rec.StartsWith("Fine_Lista") Then Exit While
                If t_rec.StartsWith("Ini_Lista") Then
                    While True
                        t_rec = t_File.ReadLine
                        If t_rec Is Nothing Then Exit While
                        If t_rec.StartsWith("Ini_Prodotto") Then
                            ' Reset per product so the fields of the previous entry are not
                            ' inherited.
                            t_InfoProdotto = Nothing
                            While True
                                t_rec = t_File.ReadLine
                                If t_rec Is Nothing Then Exit While
                                If t_rec.StartsWith("Fine_Prodotto") Then
                                    'skiplinea
                                    If t_InfoProdotto.NomeInterno Is Nothing Then Exit While
                                    t_Found = True
                                    WriteLog("adding " + t_InfoProdotto.Desc)
                                    ' The same record is stored under its Nome and under its Desc,
                                    ' so callers can look it up by either.
                                    p_GlobalData.Product.ElencoProdotti.Add(t_InfoProdotto.Nome, t_InfoProdotto)
                                    p_GlobalData.Product.ElencoProdotti.Add(t_InfoProdotto.Desc, t_InfoProdotto)
                                    Exit While
                                Else
                                    Dim t_ln() As String = t_rec.Split("=".ToCharArray)
                                    Select Case t_ln(0)
                                        Case "Nome"
                                            t_InfoProdotto.Nome = t_ln(1)
                                        Case "Desc"
                                            t_InfoProdotto.Desc = t_ln(1)
                                        Case "NomeProdotto"
                                            t_InfoProdotto.NomeInterno = t_ln(1)
                                    End Select
                                End If
                            End While
                        End If
                    End While
                End If
            End While
            t_File.Close()
            If t_Found = False Then
                'script di installazione errati
                AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Nessun prodotto trovato nel file: " + p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath)
            End If
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Asks the server side to transfer the catalogue file. The local copy is deleted first so that
    ''' finding the file afterwards shows this transfer produced it, not an earlier run.
    ''' </summary>
    Private Function Get_EleprodIniFromServer _
(ByVal p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Get_EleprodIniFromServer")
            If IO.File.Exists(p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath) Then IO.File.Delete(p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath)
            If Not ExecServerSideCommand(p_GlobalData, "f6X(TrasferisceElPro)", ",", "N,N", Nothing) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            If IO.File.Exists(p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath) = False Then
                'problemi di trasferimento non previsti
                'attivati dalla sessione primaria nel server side
                MsgBox("Errore in trasferimento: " + p_GlobalData.Paths.Gistaller_P.GistEleProdIniPath, MsgBoxStyle.Exclamation)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
#End Region

#Region "Set_Pre"
    'ckfor/create x tutti i file e le dir di servizio lato pre
    Public Function Set_Pre(ByVal p_GlobalData As GlobalData) As Boolean

        Try
            PushLog()
            WriteLog("Set_Pre")
            ' For a GistallerSTARTS product on a server, server-local or client layout, the method
            ' returns True at once without touching any pre file. Other layouts go on.
            If p_GlobalData.Product.GistallerProduct = e__GistallerProduct.GistallerSTARTS Then
                Select Case p_GlobalData.ActiveGIS.GisLayout
                    Case e__GisLayout.Is_A_ServerSite, e__GisLayout.Is_A_ServerLocalSite, e__GisLayout.Is_A_ClientSite
                        'non fare nulla su pre (pre ancora non esiste)
                        WriteLog("nothing to do, layout is: " + p_GlobalData.ActiveGIS.GisLayout.ToString)
                        WriteLog(Boolean.TrueString)
                        PopLog()
                        Return True
                End Select
            End If
            ' Local installs are handled by Set_PreLocal and its result is returned; nothing below
            ' runs for them.
            If p_GlobalData.Modes.UseLocalInstaller = True Then
                'installazione dalla GIS$CD sul server o dalla tmp del server
                If Set_PreLocal(p_GlobalData) Then
                    WriteLog(Boolean.TrueString)
                    PopLog()
                    Return True
                Else
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            End If
            ' When NomeInterno is "GiDesk" in any case, only the user ini from Set_PreGidesk is
            ' needed. NomeInterno must be set, because ToLower on Nothing throws.
            If p_GlobalData.Product.InfoProdottoAttivo.NomeInterno.ToLower = "GiDesk".ToLower Then
                If Set_PreGidesk(p_GlobalData) Then
                    WriteLog(Boolean.TrueString)
                    PopLog()
                    Return True
                Else
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            End If

            ' Remote path: the pre directory is filled first, each ini copied from its default
            ' only when missing, so files already there keep their settings. The ini directory is
            ' then filled from those pre files, which is why the pre copies must exist first.
            WriteLog("Set_Pre come remoto")
            'set pre
            WriteLog("ckfor: " + p_GlobalData.Paths.giserver_P.giserverPreDir)
            If Not IO.Directory.Exists(p_GlobalData.Paths.giserver_P.giserverPreDir) Then
                IO.Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverPreDir)
            End If

            'ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisiniPrePath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisiniPrePath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisiniPrePathDef)
                IO.File.Copy(p_GlobalData.Paths.GisiniPrePathDef, p_GlobalData.Paths.GisiniPrePath)
            End If
            'gisacu.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisAcuiniPrePath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisAcuiniPrePath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisAcuiniPrePathDef)
                IO.File.Copy(p_GlobalData.Paths.GisAcuiniPrePathDef, p_GlobalData.Paths.GisAcuiniPrePath)
            End If
            'gisftp.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GISftpiniPrePath)
            ' gisftp.ini placeholders are resolved only right after this copy, so a pre file that
            ' already exists is not rewritten.
            If Not IO.File.Exists(p_GlobalData.Paths.GISftpiniPrePath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GISftpiniPrePathDef)
                IO.File.Copy(p_GlobalData.Paths.GISftpiniPrePathDef, p_GlobalData.Paths.GISftpiniPrePath)
                'sostituisce le variabili nel file di inizializzazione gisftp con le variabili di gistaller.sys
                If Not ResolveSyn_PreFtpini(p_GlobalData, p_GlobalData.Paths.GISftpiniPrePath) Then
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If
            End If
            'gisroot.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisrootiniPrePath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisrootiniPrePath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.gisrootiniPrePathDef)
                IO.File.Copy(p_GlobalData.Paths.gisrootiniPrePathDef, p_GlobalData.Paths.GisrootiniPrePath)
            End If

            '-----------------------------   giserver.ini
            'finiti x pre
            'ora ini
            'giserver.ini (solo dir)
            WriteLog("ckfor: " + p_GlobalData.Paths.giserver_P.giserverIniDir)
            If Not IO.Directory.Exists(p_GlobalData.Paths.giserver_P.giserverIniDir) Then
                WriteLog("copypre: " + p_GlobalData.Paths.giserver_P.giserverIniDir)
                IO.Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverIniDir)
            End If
            'gis.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisiniPath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisiniPath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisiniPrePath)
                IO.File.Copy(p_GlobalData.Paths.GisiniPrePath, p_GlobalData.Paths.GisiniPath)
            End If
            'gisacu.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisAcuiniPath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisAcuiniPath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisAcuiniPrePath)
                IO.File.Copy(p_GlobalData.Paths.GisAcuiniPrePath, p_GlobalData.Paths.GisAcuiniPath)
            End If
            'gisftp.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GISftpiniPath)
            If Not IO.File.Exists(p_GlobalData.Paths.GISftpiniPath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GISftpiniPrePath)
                IO.File.Copy(p_GlobalData.Paths.GISftpiniPrePath, p_GlobalData.Paths.GISftpiniPath)
            End If
            'gisroot.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisrootiniPath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisrootiniPath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisrootiniPrePath)
                IO.File.Copy(p_GlobalData.Paths.GisrootiniPrePath, p_GlobalData.Paths.GisrootiniPath)
            End If
            ' The four readers fill GlobalData.Ini from the ini-directory copies, and the first
            ' one that fails makes the method return False. Get_Gisini and Get_gisrootini really
            ' read here, since the local case returned earlier.
            If Not Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniPath) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            If Not Get_GisAcuini(p_GlobalData, p_GlobalData.Paths.GisAcuiniPath) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            If Not Get_GISftpini(p_GlobalData, p_GlobalData.Paths.GISftpiniPath) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            If Not Get_gisrootini(p_GlobalData, p_GlobalData.Paths.GisrootiniPath) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
    '    BackupPre (per _LOCAL nel single site)
    Private Function Set_PreLocal _
(ByVal p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Set_PreLocal")
            WriteLog("ckfor: " + p_GlobalData.Paths.giserver_P.giserverPreDir)
            ' Local counterpart of the remote path in Set_Pre. gisacu.ini is copied to the ini
            ' directory at once, gisroot.ini is only ensured in pre, and gisftp.ini is not
            ' handled. The directory created is giserverIniLocDir, not giserverIniDir.
            If Not IO.Directory.Exists(p_GlobalData.Paths.giserver_P.giserverPreDir) Then
                IO.Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverPreDir)
            End If

            'ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisiniPrePath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisiniPrePath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisiniPrePathDef)
                IO.File.Copy(p_GlobalData.Paths.GisiniPrePathDef, p_GlobalData.Paths.GisiniPrePath)
            End If
            'gisacu.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisAcuiniPrePath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisAcuiniPrePath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisAcuiniPrePathDef)
                IO.File.Copy(p_GlobalData.Paths.GisAcuiniPrePathDef, p_GlobalData.Paths.GisAcuiniPrePath)
            End If
            WriteLog("ckfor: " + p_GlobalData.Paths.GisAcuiniPath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisAcuiniPath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisAcuiniPrePath)
                IO.File.Copy(p_GlobalData.Paths.GisAcuiniPrePath, p_GlobalData.Paths.GisAcuiniPath)
            End If

            'gisroot.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisrootiniPrePath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisrootiniPrePath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisrootiniPrePath)
                IO.File.Copy(p_GlobalData.Paths.gisrootiniPrePathDef, p_GlobalData.Paths.GisrootiniPrePath)

            End If


            'gis.ini
            WriteLog("ckfor: " + p_GlobalData.Paths.GisiniPath)
            If Not IO.File.Exists(p_GlobalData.Paths.GisiniPath) Then
                WriteLog("copypre: " + p_GlobalData.Paths.GisiniPath)
                IO.File.Copy(p_GlobalData.Paths.GisiniPrePath, p_GlobalData.Paths.GisiniPath)
            End If

            '-----------------------------   giserver.ini
            'giserver.ini (solo dir)
            WriteLog("ckfor: " + p_GlobalData.Paths.giserver_P.giserverIniLocDir)
            If Not IO.Directory.Exists(p_GlobalData.Paths.giserver_P.giserverIniLocDir) Then
                IO.Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverIniLocDir)
            End If
            'fine pre
            'ora ini

            If Not Get_Gisini(p_GlobalData, p_GlobalData.Paths.GisiniPath) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            ' Get_Gisini above returns True without reading, because UseLocalInstaller is True on
            ' this path; only Get_GisAcuini parses its file.
            If Not Get_GisAcuini(p_GlobalData, p_GlobalData.Paths.GisAcuiniPath) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Ensures the user ini unless the layout is server, server-local or client, where it returns
    ''' True without doing anything. Unlike Set_Pre, it does not look at the product type.
    ''' </summary>
    Public Function Get_PreAppli(ByVal p_GlobalData As GlobalData) As Boolean

        Try
            PushLog()
            WriteLog("Get_PreAppli")
            Select Case p_GlobalData.ActiveGIS.GisLayout
                Case e__GisLayout.Is_A_ServerSite, e__GisLayout.Is_A_ServerLocalSite, e__GisLayout.Is_A_ClientSite
                    'non fare nulla su pre (pre ancora non esiste)
                    WriteLog("nothing to do, layout is: " + p_GlobalData.ActiveGIS.GisLayout.ToString)
                    WriteLog(Boolean.TrueString)
                    PopLog()
                    Return True
            End Select
            If Set_PreGidesk(p_GlobalData) Then
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            Else
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Creates the user directory and seeds the user ini from the default pre copy when it is
    ''' missing; an existing user ini is kept.
    ''' </summary>
    Private Function Set_PreGidesk _
(ByVal p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Set_PreGidesk")
            If Not IO.Directory.Exists(p_GlobalData.Paths.giserver_P.giserverUserDir) Then
                IO.Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverUserDir)
            End If
            If Not IO.File.Exists(p_GlobalData.Paths.Gistaller_P.GistallerUserPath) Then
                IO.File.Copy(p_GlobalData.Paths.Gistaller_P.GistallerPrePathDef, p_GlobalData.Paths.Gistaller_P.GistallerUserPath)
            End If
            ' The result is discarded; Get_GistallerUserini returns True on every path that does
            ' not throw.
            Call Get_GistallerUserini(p_GlobalData, p_GlobalData.Paths.Gistaller_P.GistallerUserPath)
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function
#End Region

#Region "Get_INI_xxx"
    ''' <summary>
    ''' Reads [GIS] from gis.ini into Ini.GISini. The transport must be "ftp" and the OS "unxos" or
    ''' "winos", in any case, or the run goes to AbEnd; RemoteTEMP is copied as read. In local mode
    ''' nothing is read and True is returned.
    ''' </summary>
    Public Function Get_Gisini _
(ByRef p_GlobalData As GlobalData _
, ByVal p_inipath As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_Gisini")
            WriteLog("path: " + p_inipath)
            If p_GlobalData.Modes.UseLocalInstaller Then
                WriteLog("locale, nessuna op")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            ' One GetPut serves every entry of the section. EntryName and DefaultValue are
            ' reassigned before each GetValue so an earlier default does not carry into the next
            ' read.
            With New GisIniFile.GetPut
                .FileName = p_inipath
                .SectionName = "GIS"
                .EntryName = "TrasportoDati"
                .DefaultValue = "ftp"
                ' Values are lower-cased before matching, so "FTP" is accepted too.
                Dim t_wrk As String = .GetValue.ToLower
                Select Case t_wrk
                    Case "ftp"
                        p_GlobalData.Ini.GISini.TrasportoDati = e__GideskTransportLayer.ftp
                    Case Else
                        'script di installazione errati
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(GIS.ini) Tipo TrasportoDati sconosciuto" + t_wrk)
                End Select
                .EntryName = "OS"
                .DefaultValue = String.Empty
                ' An OS value other than the two names, including an empty one, reaches Case Else
                ' and AbEnd.
                t_wrk = .GetValue.ToLower
                Select Case t_wrk
                    Case "unxos"
                        p_GlobalData.Ini.GISini.OS = e__eGisOSes.UnxOS
                    Case "winos"
                        p_GlobalData.Ini.GISini.OS = e__eGisOSes.WinOS
                    Case Else
                        'script di installazione errati
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "(GIS.ini) Tipo OS sconosciuto: " + t_wrk)
                End Select
                .EntryName = "RemoteTEMP"
                .DefaultValue = "<UndefRemoteTEMP>"
                p_GlobalData.Ini.GISini.RemoteTEMP = .GetValue
            End With

            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Reads [ACU] from gisacu.ini into Ini.GISacuini. Values already in GlobalData take
    ''' precedence: a host given as an IP or as a name other than LOCALHOST is kept, and so is a
    ''' port above 1024; otherwise the ini value is used. AcuVersion and AcuVersionFolder are read
    ''' from the ini on each call. A missing file gives False.
    ''' </summary>
    Public Function Get_GisAcuini _
(ByRef p_GlobalData As GlobalData _
, ByVal p_inipath As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_GisAcuini")
            WriteLog("path: " + p_inipath)
            If Not IO.File.Exists(p_inipath) Then
                WriteLog("ini assente: " + p_inipath)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            With New GisIniFile.GetPut
                Dim t_Ivalue As Integer = 0
                .FileName = p_inipath
                .SectionName = "ACU"
                'GIS.AcuHost (usato in Athin/TransLMR)
                .EntryName = "AcuHost"
                ' The ini default is LOCALHOST, or the host already in GlobalData when that is
                ' non-blank. A Nothing host is replaced by LOCALHOST so the tests below have a
                ' string.
                .DefaultValue = "LOCALHOST"
                'assegna solo se in GisAcuini c'è un valore
                If p_GlobalData.Ini.GISacuini.AcuHost IsNot Nothing Then
                    If p_GlobalData.Ini.GISacuini.AcuHost.Trim.Length > 0 Then
                        .DefaultValue = p_GlobalData.Ini.GISacuini.AcuHost.Trim
                    End If
                Else
                    'valore non definito, riscritto come "localhost"
                    p_GlobalData.Ini.GISacuini.AcuHost = "LOCALHOST"
                End If
                ' Substring(0, 2) needs at least two characters; a shorter host throws into the
                ' Catch. A host beginning "19" counts as a user IP and is kept, and "srv01" is
                ' kept as a user name. "localhost" in any case is replaced by the ini value,
                ' upper-cased.
                If IsNumeric(p_GlobalData.Ini.GISacuini.AcuHost.Substring(0, 2)) Then
                    WriteLog("User defined IP - p_GlobalData.Ini.GISacuini.AcuHost: " + p_GlobalData.Ini.GISacuini.AcuHost)
                ElseIf p_GlobalData.Ini.GISacuini.AcuHost.ToUpper <> "LOCALHOST" Then
                    WriteLog("User defined NAME - p_GlobalData.Ini.GISacuini.AcuHost: " + p_GlobalData.Ini.GISacuini.AcuHost)
                Else
                    p_GlobalData.Ini.GISacuini.AcuHost = .GetValue.ToUpper
                    WriteLog("INI defined - p_GlobalData.Ini.GISacuini.AcuHost: " + p_GlobalData.Ini.GISacuini.AcuHost)
                End If
                'assegna solo se in GisAcuini c'è un valore
                .EntryName = "PortaAthin"
                ' Ports up to 1024, including the zero of an unset field, are replaced by the ini
                ' value, default 16001. CType throws on non-numeric text.
                If p_GlobalData.Ini.GISacuini.PortaAthin > 1024 Then
                    WriteLog("User defined PORT - p_GlobalData.Ini.GISacuini.PortaAthin: " + p_GlobalData.Ini.GISacuini.PortaAthin.ToString)
                Else
                    .DefaultValue = "16001"
                    p_GlobalData.Ini.GISacuini.PortaAthin = CType(.GetValue, Integer)
                    WriteLog("INI defined PORT - p_GlobalData.Ini.GISacuini.PortaAthin: " + p_GlobalData.Ini.GISacuini.PortaAthin.ToString)
                End If
                'GIS.AcuVersion (gestita come e__COBOL enum in WindowsDir\GISTALLER_V7.SYS e GiDesk.ini)
                .EntryName = "AcuVersion"
                ' The stored integer is cast to e__COBOL without checking that it names a member.
                .DefaultValue = CType(e__COBOL.COBOL_7032, Integer).ToString
                t_Ivalue = Convert.ToInt32(.GetValue)
                p_GlobalData.Ini.GISacuini.Version = CType(t_Ivalue, e__COBOL)

                'GIS.AcuVersionFolder
                .EntryName = "AcuVersionFolder"
                .DefaultValue = "900"
                p_GlobalData.Ini.GISacuini.VersionFolder = .GetValue
            End With
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Writes the host and port from Ini.GISacuini, and the version and folder from UpdatingCOBOL,
    ''' into [ACU] of gisacu.ini. Each entry is set with SetValue and PutValue, and Commit is called
    ''' once after all four. A failed Commit goes to AbEnd with the critical-error code. Returns
    ''' IsLastOpOk, or False when the file is missing.
    ''' </summary>
    Public Function Update_GisAcuini _
(ByVal p_GlobalData As GlobalData _
, ByVal p_inipath As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Update_GisAcuini")
            WriteLog("path: " + p_inipath)
            If Not IO.File.Exists(p_inipath) Then
                WriteLog("ini assente: " + p_inipath)
                WriteLog(Boolean.TrueString)
                PopLog()
                Return False
            End If
            With New GisIniFile.GetPut
                'GIS.AcuHost (usato in Athin/TransLMR)
                .FileName = p_inipath
                .SectionName = "ACU"
                .EntryName = "AcuHost"
                .SetValue = p_GlobalData.Ini.GISacuini.AcuHost

                .PutValue()
                'GIS.PortaAthin
                .EntryName = "PortaAthin"
                .SetValue = p_GlobalData.Ini.GISacuini.PortaAthin.ToString
                .PutValue()
                'GIS.AcuVersion
                .EntryName = "AcuVersion"
                ' The version written is the one being installed, from UpdatingCOBOL, not the
                ' active one. Get_GisAcuini reads it back into Ini.GISacuini.Version.
                .SetValue = CType(p_GlobalData.UpdatingCOBOL.Version, Integer).ToString
                .PutValue()
                'GIS.AcuVersionFolder
                .EntryName = "AcuVersionFolder"
                .SetValue = p_GlobalData.UpdatingCOBOL.VersionFolder
                .PutValue()
                If Not .Commit() Then AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>>UNCOMMITTED<<<]")
                WriteLog(.IsLastOpOk.ToString)
                PopLog()
                Return .IsLastOpOk
            End With
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Returns True whether or not the user ini exists.
    ''' </summary>
    Public Function Get_GistallerUserini _
(ByRef p_GlobalData As GlobalData _
, ByVal p_inipath As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_GistallerUserini")
            WriteLog("path: " + p_inipath)
            If Not IO.File.Exists(p_inipath) Then
                WriteLog("File NOT found: " + p_inipath)
                WriteLog("NO defaults settings, True")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            With New GisIniFile.GetPut

            End With
            WriteLog("NO defaults settings to apply")
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Reads [FTP] from gisftp.ini into Ini.GISftpini. In local mode only the file at
    ''' GISftpiniLocPath is read; any other path returns True at once.
    ''' </summary>
    Public Function Get_GISftpini _
(ByRef p_GlobalData As GlobalData _
, ByVal p_inipath As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_.ini.GISftpini")
            WriteLog("path: " + p_inipath)
            If p_GlobalData.Modes.UseLocalInstaller And p_inipath <> p_GlobalData.Paths.GISftpiniLocPath Then
                WriteLog("locale, nessuna op")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            With New GisIniFile.GetPut
                .FileName = p_inipath
                .SectionName = "FTP"
                .EntryName = "gftp_NomeServer"
                .DefaultValue = "NoFtpServerName"
                p_GlobalData.Ini.GISftpini.gftp_NomeServer = .GetValue
                .EntryName = "gftp_IpServer"
                .DefaultValue = String.Empty
                p_GlobalData.Ini.GISftpini.gftp_IPserver = .GetValue
                ' An IP of 7 to 15 characters after trimming, the length span of dotted IPv4 text
                ' with one to three digits per part, replaces the server name. Shorter or longer
                ' text leaves the name as read.
                If p_GlobalData.Ini.GISftpini.gftp_IPserver.Trim.Length > 6 And _
                p_GlobalData.Ini.GISftpini.gftp_IPserver.Trim.Length < 16 Then
                    p_GlobalData.Ini.GISftpini.gftp_NomeServer = p_GlobalData.Ini.GISftpini.gftp_IPserver.Trim
                End If
                .EntryName = "gftp_Login"
                .DefaultValue = "gis"
                p_GlobalData.Ini.GISftpini.gftp_Login = .GetValue
                .EntryName = "gftp_Pwd"
                .DefaultValue = "FTP_PASSWORD_PLACEHOLDER"
                p_GlobalData.Ini.GISftpini.gftp_Pwd = .GetValue
                .EntryName = "gftp_PortaRemota"
                .DefaultValue = "21"
                ' Port and timeout go through Convert.ToInt32, so non-numeric text throws into the
                ' Catch.
                p_GlobalData.Ini.GISftpini.gftp_PortaRemota = Convert.ToInt32(.GetValue)
                .EntryName = "gftp_Timeout"
                .DefaultValue = "60"
                p_GlobalData.Ini.GISftpini.gftp_Timeout = Convert.ToInt32(.GetValue)
                .EntryName = "gftp_PathCompleto"
                .DefaultValue = "NO"
                ' Only "SI", in any case, switches full paths on; everything else, including the
                ' default "NO", gives False.
                Dim t_e As String = .GetValue.ToUpper
                Select Case t_e
                    Case "NO"
                        p_GlobalData.Ini.GISftpini.gftp_PathCompleto = False
                    Case "SI"
                        p_GlobalData.Ini.GISftpini.gftp_PathCompleto = True
                    Case Else
                        p_GlobalData.Ini.GISftpini.gftp_PathCompleto = False
                End Select
            End With
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Reads GisRoot from [GIS] of gisroot.ini into Ini.gisrootini.GisAppliRootPath, which
    ''' Update_GDKUversion uses to locate the history folder. In local mode nothing is read and the
    ''' previous value stays.
    ''' </summary>
    Public Function Get_gisrootini _
(ByRef p_GlobalData As GlobalData _
, ByVal p_inipath As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_gisrootini")
            WriteLog("inipath: " + p_inipath)
            If p_GlobalData.Modes.UseLocalInstaller Then
                WriteLog("Islocale, no ops !!")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            With New GisIniFile.GetPut
                .FileName = p_inipath
                WriteLog("inipath= " + p_inipath)
                .SectionName = "GIS"
                .EntryName = "GisRoot"
                .DefaultValue = "<GisRootAssente>"
                Dim t_wrk As String = .GetValue
                p_GlobalData.Ini.gisrootini.GisAppliRootPath = t_wrk
                WriteLog("gisRootPath= " + p_GlobalData.Ini.gisrootini.GisAppliRootPath)
            End With
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function
#End Region


#Region "Get/Set_infogiserverini"
    ''' <summary>
    ''' Reads V_GIST0002 and giserverDir from [giserver] into Ini.infogiserverini. Unlike
    ''' Get_GisAcuini, it does not check first that the file exists.
    ''' </summary>
    Public Function Get_infogiserverini _
(ByRef p_GlobalData As GlobalData _
, ByVal p_inipath As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_infogiserverini")
            WriteLog("path: " + p_inipath)
            With New GisIniFile.GetPut
                .FileName = p_inipath
                .SectionName = "giserver"
                .EntryName = "V_GIST0002"
                .DefaultValue = "0.0.0.0"
                p_GlobalData.Ini.infogiserverini.V_GIST0002 = .GetValue

                .EntryName = "giserverDir"
                .DefaultValue = "??gsdir"
                p_GlobalData.Ini.infogiserverini.RemoteGiserverDir = .GetValue
            End With
            WriteLog("vgist0002: " + p_GlobalData.Ini.infogiserverini.V_GIST0002)
            WriteLog("giserverdir: " + p_GlobalData.Ini.infogiserverini.RemoteGiserverDir)
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    'GLSpecific
    Public Function Get_infogistudioini _
(ByRef p_GlobalData As GlobalData _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_infogistudioini")
            WriteLog("GisLive.IsOn: " + p_GlobalData.GistSettings.GisLive.IsOn.ToString)
            ' Both file paths depend on GisLive mode: the temp paths normally, ClientGisUpdatesDir
            ' when GisLive is on. The result is True only when both files exist and the list file
            ' reads to its end without error.
            Dim t_iniPath As String = String.Empty
            With New GisIniFile.GetPut
                Select Case p_GlobalData.GistSettings.GisLive.IsOn
                    Case False   'normale
                        t_iniPath = p_GlobalData.Paths.infogistudioTempPath
                    Case True
                        t_iniPath = IO.Path.Combine(p_GlobalData.Paths.ClientGisUpdatesDir, "infogistudio.ini")
                End Select

                WriteLog("assume ini path: " + t_iniPath)
                If Not IO.File.Exists(t_iniPath) Then
                    WriteLog("Impossibile accedere al file ini")
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If

                ''lista sigle installate
                Dim t_apath As String = String.Empty
                Dim t_filelst As IO.StreamReader
                Select Case p_GlobalData.GistSettings.GisLive.IsOn
                    Case False   'normale
                        t_apath = p_GlobalData.Paths.ServerSigListTempPath
                    Case True
                        t_apath = IO.Path.Combine(p_GlobalData.Paths.ClientGisUpdatesDir, "listasigle.lst")
                End Select

                WriteLog("assume listasigle.lst path: " + t_apath)
                If Not IO.File.Exists(t_apath) Then
                    WriteLog("Impossibile accedere al file lst")
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
                End If

                t_filelst = New IO.StreamReader(t_apath)
                While Not t_filelst.ReadLine() Is Nothing
                End While
                'chiusura
                t_filelst.Close()

            End With
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reads one sigla's install root from "&lt;giserverDbpSigDir&gt;\&lt;sigla&gt;\gisroot.ini",
    ''' the file PreSet_gisrootiniLocal writes, into Paths.gisrootLocalpath.
    ''' </summary>
    Public Function Get_gisrootiniLocal _
(ByRef p_GlobalData As GlobalData _
, ByVal p_sigla As String _
) As Boolean
        Try
            PushLog()
            WriteLog("Get_gisrootiniLocal")
            WriteLog("p_sigla: " + p_sigla)
            Dim t_sigpath As String = IO.Path.Combine(p_GlobalData.Paths.giserver_P.giserverDbpSigDir, p_sigla)
            t_sigpath = IO.Path.Combine(t_sigpath, "gisroot.ini")
            WriteLog("inipath: " + t_sigpath)
            With New GisIniFile.GetPut
                .FileName = t_sigpath
                .SectionName = "GIS"
                .EntryName = "GisRoot"
                .DefaultValue = "<GisRootAssente>"
                Dim t_wrk As String = .GetValue
                p_GlobalData.Paths.gisrootLocalpath = t_wrk
                WriteLog("[>>>MOD<<<].gisrootLocalpath: " + p_GlobalData.Paths.gisrootLocalpath)
            End With
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Creates the sigla folder if needed and writes its gisroot.ini from scratch, replacing any
    ''' existing file. For install dir "&lt;dir&gt;" the file holds "[GIS]" and
    ''' "GisRoot=&lt;dir&gt;", the entry Get_gisrootiniLocal reads.
    ''' </summary>
    Public Function PreSet_gisrootiniLocal _
(ByVal p_globaldata As GlobalData _
, ByVal p_sigla As String _
, ByVal p_installdir As String _
) As Boolean
        Try
            PushLog()
            WriteLog("PreSet_gisrootiniLocal")
            Dim t_sigpath As String = IO.Path.Combine(p_globaldata.Paths.giserver_P.giserverDbpSigDir, p_sigla)
            If Not (IO.Directory.Exists(t_sigpath)) Then
                IO.Directory.CreateDirectory(t_sigpath)
            End If
            t_sigpath = IO.Path.Combine(t_sigpath, "gisroot.ini")
            With New IO.StreamWriter(t_sigpath)
                .WriteLine("[GIS]")
                .WriteLine("GisRoot=" + p_installdir)
                .Close()
            End With
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Merges GiDeskUpd.ini from the installer's update folder into GiDeskUpd.lst in the history
    ''' folder under the gisroot path. Entries already in the list keep their value and only new
    ''' keys are added: list "a=1" plus ini "a=2" and "b=3" gives "a=1" and "b=3". The list is
    ''' rewritten in key order. Relative or slash-rooted update paths and BaseCompleta installs
    ''' return True without changes, and a missing folder returns False.
    ''' </summary>
    Public Function Update_GDKUversion _
(ByVal p_GlobalData As GlobalData _
) As Boolean
        Try
            PushLog()
            WriteLog("Update_GDKUversion")

            ' Path.Combine returns the second part alone when it is rooted, so an absolute
            ' GistGideskupdRelDir ignores HomeDir.
            Dim t_Updates_Dir As String = IO.Path.Combine(p_GlobalData.Paths.HomeDir, p_GlobalData.Paths.Gistaller_P.GistGideskupdRelDir)
            WriteLog("gist dir: " + t_Updates_Dir)
            WriteLog("Controllo tipo dir: " + t_Updates_Dir)
            If t_Updates_Dir.StartsWith(".") Then
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            If t_Updates_Dir.StartsWith("/") Then
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            If p_GlobalData.Modes.GistallerType = e__GistallerType.BaseCompleta Then
                WriteLog("Base completa, nessun aggiornamento")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If

            WriteLog("Controllo dir: " + t_Updates_Dir)

            If Not IO.Directory.Exists(t_Updates_Dir) Then
                WriteLog("[>>>ERROR<<<] Impossibile accedere a: " + t_Updates_Dir)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            'lettura del path sotto gisroot
            If Not Get_gisrootini(p_GlobalData, p_GlobalData.Paths.GisrootiniPath) Then
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            ' Get_gisrootini reads only in non-local mode; otherwise GisAppliRootPath keeps the
            ' value set earlier.
            Dim t_StoricoUpdates_Dir As String = IO.Path.Combine(p_GlobalData.Ini.gisrootini.GisAppliRootPath, p_GlobalData.Paths.Gistaller_P.StoGideskupdRelDir)
            WriteLog("storico dir: " + t_Updates_Dir)
            If Not IO.Directory.Exists(t_StoricoUpdates_Dir) Then
                WriteLog("[>>>ERROR<<<] Impossibile accedere a: " + t_StoricoUpdates_Dir)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            WriteLog("inizio Aggiornamento...")
            Dim t_NewIniFile As String = IO.Path.Combine(t_Updates_Dir, "GiDeskUpd.ini")
            Dim t_OldLstFile As String = IO.Path.Combine(t_StoricoUpdates_Dir, "GiDeskUpd.lst")
            ' An empty list is created when none exists, so the read below always has a file.
            If Not IO.File.Exists(t_OldLstFile) Then
                Dim t_OldFileObj As New IO.StreamWriter(t_OldLstFile)
                t_OldFileObj.Close()
            End If
            Dim t_idict As SortedList

            t_idict = New SortedList(256)
            Dim t_rec As String = String.Empty
            WriteLog("lettura: " + t_OldLstFile)
            With New IO.StreamReader(t_OldLstFile)
                While True
                    t_rec = .ReadLine
                    If t_rec Is Nothing Then Exit While
                    WriteLog(t_rec)
                    ' split Key/Value
                    Dim t_splitRead() As String = t_rec.Split("="c)
                    ' Only lines with exactly one "=" are taken. A key repeated inside the list
                    ' makes SortedList.Add throw into the Catch.
                    If t_splitRead.GetUpperBound(0) = 1 Then
                        t_idict.Add(t_splitRead(0), t_splitRead(1))
                    End If
                End While
                .Close()
            End With

            'letture e scritture su dictionary
            WriteLog("lettura: " + t_NewIniFile)
            ' GiDeskUpd.ini must exist in the update folder; if it is missing, StreamReader throws
            ' into the Catch.
            With New IO.StreamReader(t_NewIniFile)
                While True
                    t_rec = .ReadLine
                    If t_rec Is Nothing Then Exit While
                    WriteLog(t_rec)
                    ' split Key/Value
                    Dim t_splitRead() As String = t_rec.Split("="c)
                    If t_splitRead.GetUpperBound(0) = 1 Then
                        ' The ini may repeat keys or reuse list keys. The ContainsKey test keeps
                        ' the first value seen, with the list read first.
                        If Not t_idict.ContainsKey(t_splitRead(0)) Then
                            t_idict.Add(t_splitRead(0), t_splitRead(1))
                        End If
                    End If
                End While
                .Close()
            End With

            WriteLog("scrittura: " + t_OldLstFile)
            ' The StreamWriter replaces the list file, and SortedList enumeration writes the lines
            ' ordered by key.
            With New IO.StreamWriter(t_OldLstFile)
                Dim t_idictEnum As IDictionaryEnumerator = t_idict.GetEnumerator
                While t_idictEnum.MoveNext()
                    t_rec = String.Empty
                    t_rec += CType(t_idictEnum.Key, String)
                    t_rec += "="c
                    t_rec += CType(t_idictEnum.Value, String)
                    .WriteLine(t_rec)
                End While
                .Close()
            End With

            WriteLog("fine Aggiornamento...")

            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites a freshly copied gisftp.ini with local values. "${nomeserver}" becomes the machine
    ''' name, and "${RemotePort}" the default port. "${IPserver}" becomes the host IP from the sys
    ''' data or, when that is LOCALHOST, this machine's IPv4 address. With host "srvhost" and port
    ''' 2121, "host=${IPserver}:${RemotePort}" becomes "host=srvhost:2121".
    ''' </summary>
    Private Function ResolveSyn_PreFtpini _
(ByVal p_globaldata As GlobalData _
, ByVal p_filepath As String _
) As Boolean

        Try
            PushLog()
            WriteLog("ResolveSyn_PreFtpini")
            ' The first IPv4 address of this machine is used, falling back to the first address of
            ' any family. An empty address list throws into the Catch.
            Dim t_iphost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Environment.MachineName)
            Dim t_ipaddress As System.Net.IPAddress = t_iphost.AddressList(0)
            For i As Integer = 0 To t_iphost.AddressList.Length - 1
                If t_iphost.AddressList(i).AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then

                    t_ipaddress = t_iphost.AddressList(i)
                    Exit For
                End If
            Next

            'opening resources
            Dim t_reader As New IO.StreamReader(p_filepath)
            Dim t_writer As New IO.StreamWriter(p_filepath + ".tmp")
            t_writer.AutoFlush = True
            Dim t_l As String
            While True
                t_l = t_reader.ReadLine
                If t_l Is Nothing Then Exit While
                WriteLog("pre line: " + t_l)

                t_l = t_l.Replace("${nomeserver}", System.Environment.MachineName)
                ' The comparison ignores case, so "localhost" in any spelling switches to this
                ' machine's own address.
                If p_globaldata.gv_GSYS.GetGistallerSysData.FZserverHostIP.ToLower <> "LOCALHOST".ToLower Then
                    t_l = t_l.Replace("${IPserver}", p_globaldata.gv_GSYS.GetGistallerSysData.FZserverHostIP)
                Else
                    t_l = t_l.Replace("${IPserver}", t_ipaddress.ToString)

                End If
                t_l = t_l.Replace("${RemotePort}", p_globaldata.gv_GSYS.GetGistallerSysData.FZserverDefaultPort.ToString)

                t_writer.WriteLine(t_l)
                WriteLog("post line: " + t_l)
            End While
            t_reader.Close()
            t_writer.Close()
            IO.File.Delete(p_filepath)
            IO.File.Move(p_filepath + ".tmp", p_filepath)
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Moves the current server name to the head of the server history and rewrites the list file
    ''' under [LRU] as "S00=", "S01=" and so on. A name already present is first removed from its
    ''' old place, so it appears once. If the list directory is missing, nothing changes and True is
    ''' returned.
    ''' </summary>
    Public Function Update_ServerNamesHistory _
(ByVal p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Update_ServerNamesHistory")
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath)) Then
                WriteLog("non trovo la dir: " + IO.Path.GetDirectoryName(p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath))
                WriteLog("no updates")
                PopLog()
                Return True
            End If

            Dim t_listcount As Integer
            ' Array.IndexOf matches exact, case-sensitive text. A match is shifted out by moving
            ' every later slot one place left and blanking slot Count-1.
            Dim t_dup As Integer = Array.IndexOf(p_GlobalData.UIforms.ServerNameHistory, p_GlobalData.UIforms.NomeIpServer)
            If t_dup >= 0 Then
                WriteLog("elimina: " + p_GlobalData.UIforms.NomeIpServer + " dalla pos: " + t_dup.ToString)
                For i As Integer = t_dup To p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0) - 1
                    p_GlobalData.UIforms.ServerNameHistory(i) = p_GlobalData.UIforms.ServerNameHistory(i + 1)
                Next
                t_listcount = p_GlobalData.UIforms.ServerNameHistoryCount - 1
                p_GlobalData.UIforms.ServerNameHistory(t_listcount) = String.Empty
            Else
                t_listcount = p_GlobalData.UIforms.ServerNameHistoryCount
            End If

            'caso limite con campo full
            If t_listcount >= p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0) Then
                WriteLog("history full")
                ' When the history already fills the array, the oldest name drops off: only UBound
                ' names are carried over behind the new head.
                t_listcount = p_GlobalData.UIforms.ServerNameHistory.GetUpperBound(0)
            End If
            WriteLog("history bound: " + t_listcount.ToString)

            ' Trace with history A, B, C (Count 3), current B and room in the array: B is removed,
            ' leaving A, C, and t_listcount is 2. t_list becomes B, A, C, the file gets S00=B,
            ' S01=A, S02=C, and Count stays 3. A new name D instead gives D, A, B, C and Count 4.
            Dim t_list(t_listcount + 2) As String
            ' scroll e shift a destra degli elementi 
            Array.Copy(p_GlobalData.UIforms.ServerNameHistory, 0, t_list, 1, t_listcount)
            ' inserimento in testa del nome attivo
            t_list(0) = p_GlobalData.UIforms.NomeIpServer
            'riscrittura stringhe nel nuovo ordine nel file
            With New IO.StreamWriter(p_GlobalData.Paths.GiDesk_P.GideskServerListIniPath)
                .WriteLine("[LRU]")
                For i As Integer = 0 To t_listcount
                    ' Entries equal to the two loopback names are left out of the file but keep
                    ' their index, so the numbering can skip, e.g. S00 then S02. They remain in
                    ' the in-memory list.
                    Select Case t_list(i).ToUpper
                        Case "127.0.0.1", "LOCALHOST"
                            'esclusi
                        Case Else
                            Dim t_recordset As String = "S" + i.ToString.PadLeft(2, "0"c) + "=" + t_list(i)
                            .WriteLine(t_recordset)
                    End Select

                Next
                .Close()
            End With
            p_GlobalData.UIforms.ServerNameHistoryCount = t_listcount + 1
            ' riscrittura e sovrascrittura dell'elenco in memoria con righe ordinate
            Array.Copy(t_list, 0, p_GlobalData.UIforms.ServerNameHistory, 0, p_GlobalData.UIforms.ServerNameHistoryCount)
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
        'gestione del MRU list
    End Function
    'su file specificato, sostituisce p_tag nelle linee non commentate
    Public Function Replace_InstallTags _
(ByVal p_GlobalData As GlobalData _
, ByVal p_filepath As String _
, ByVal p_tag As String _
) As Boolean

        Try
            PushLog()
            WriteLog("Replace_InstallTags")
            WriteLog("filepath: " + p_filepath)
            WriteLog("tag.....: " + p_tag)
            If Not IO.File.Exists(p_filepath) Then
                WriteLog("file inesistente, nessuna modifica, no errrors")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            Dim t_reader As New IO.StreamReader(p_filepath)
            Dim t_writer As New IO.StreamWriter(p_filepath + ".sgt.tmp")
            t_writer.AutoFlush = True
            Dim t_l As String
            While True
                t_l = t_reader.ReadLine
                If t_l Is Nothing Then Exit While
                ' Only the first character is tested, so an indented "#" line is still processed.
                If t_l.IndexOf(p_tag) >= 0 And Not (t_l.StartsWith("#")) Then
                    WriteLog("line pre: " + t_l)
                    Select Case p_tag
                        Case "%gsd%"
                            t_l = t_l.Replace(p_tag, CoreSupportFx.Fx_ComposeBTdir(p_GlobalData))
                        Case "%afolder%"
                            t_l = t_l.Replace(p_tag, p_GlobalData.UpdatingCOBOL.VersionFolder)
                        Case "%serverip%"
                            ' %serverip% and %servername% exclude each other. A host whose first
                            ' two characters are numeric fills %serverip% lines and turns
                            ' %servername% lines into "### " lines; a name does the reverse. The
                            ' "#" prefix makes later runs leave those lines alone.
                            If IsNumeric(p_GlobalData.Ini.GISacuini.AcuHost.Substring(0, 2)) Then
                                t_l = t_l.Replace(p_tag, p_GlobalData.Ini.GISacuini.AcuHost)
                            Else
                                t_l = "### " + t_l
                            End If
                        Case "%servername%"
                            If Not IsNumeric(p_GlobalData.Ini.GISacuini.AcuHost.Substring(0, 2)) Then
                                t_l = t_l.Replace(p_tag, p_GlobalData.Ini.GISacuini.AcuHost)
                            Else
                                t_l = "### " + t_l
                            End If
                        Case "%acurclport%"
                            t_l = t_l.Replace(p_tag, p_GlobalData.Ini.GISacuini.PortaAthin.ToString)
                        ' An unknown tag reaches AbEnd only when some live line contains it; a
                        ' file without the tag passes with its text unchanged.
                        Case Else
                            'script di installazione errati
                            AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Errore configurazione, tag sconosciuto: " + p_tag)
                    End Select
                    WriteLog("line post: " + t_l)

                End If
                t_writer.WriteLine(t_l)
            End While
            t_reader.Close()
            t_writer.Close()

            IO.File.Copy(p_filepath + ".sgt.tmp", p_filepath, True)
            IO.File.Delete(p_filepath + ".sgt.tmp")
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

#Region "Update_GISTALLERSYS"
    ''' <summary>
    ''' Writes the in-memory sys data back only while a multi-install is under way. It skips the
    ''' write and returns True when the file is missing, the queue is empty, or one product is left
    ''' with no application-start entries.
    ''' </summary>
    Public Function Update_GISTALLERSYS_MUI _
(ByVal p_GlobalData As GlobalData _
) As Boolean
        Try
            PushLog()
            WriteLog("Update_GISTALLERSYS_MUI")
            If Not p_GlobalData.gv_GSYS.Exist(e__GSysFiles.GistallerSys, "UndefSigla") Then
                WriteLog("noupd, non esiste: " + p_GlobalData.gv_GSYS.GetGistallerSysPath)
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            If p_GlobalData.GistSettings.MultInstaller.PRODUCT_InstallCount = 0 Then
                WriteLog("noupd, count == 0, no multinstall")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            If p_GlobalData.GistSettings.MultInstaller.PRODUCT_InstallCount = 1 And p_GlobalData.GistSettings.MultInstaller.APPLISTART_InstallCount = 0 Then
                WriteLog("noupd, count == 1, è l'ultimo")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            p_GlobalData.gv_GSYS.Logging = True

            ' Logging is switched on before the write so GistallerSysWrite reports into the
            ' installer log. A failed write logs the reported error and returns False.
            If Not p_GlobalData.gv_GSYS.GistallerSysWrite(Logging.GistallerLogFile) Then
                WriteLog(p_GlobalData.gv_GSYS.GetGistallerSysData.ErrorMessage)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    'update GIDESKCOBOL, SERVERCOBOL su GISTALLER_V7.SYS
    Public Function Update_GISTALLERSYS_COBOL _
(ByVal p_GlobalData As GlobalData _
) As Boolean
        Try
            PushLog()
            WriteLog("Update_GISTALLERSYS_COBOL")
            ' Unlike Update_GISTALLERSYS_MUI, a missing sys file is a failure here and returns
            ' False.
            If Not p_GlobalData.gv_GSYS.Exist(e__GSysFiles.GistallerSys, "UndefSigla") Then
                WriteLog("Non esiste: " + p_GlobalData.gv_GSYS.GetGistallerSysPath)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            ' Only Applicativo and GiServer products may change the COBOL tags; any other product
            ' returns False.
            Select Case p_GlobalData.Product.GistallerProduct
                Case e__GistallerProduct.Applicativo, e__GistallerProduct.GiServer
                    'ai fini della COBOLmanagement sono comportamenti uguali
                Case Else
                    'non c'è sito associato x l'operazione
                    WriteLog("Operazioni non eseguibile per questo tipo di prodotto: " + p_GlobalData.Product.GistallerProduct.ToString)
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
            End Select
            'write new line in memory data for GISTALLERSYS
            WriteLog("new GIDESKCOBOL=" + CType(p_GlobalData.UpdatingCOBOL.Version, Integer).ToString)
            ' Both tags get the integer of UpdatingCOBOL.Version. A failure on the first tag skips
            ' the second tag and the write.
            If Not p_GlobalData.gv_GSYS.GistallerSysModifyTag("GIDESKCOBOL=", CType(p_GlobalData.UpdatingCOBOL.Version, Integer).ToString) Then
                WriteLog("[>>>ERROR<<<] Impossibile modificare il tag: GIDESKCOBOL=")
                WriteLog(p_GlobalData.gv_GSYS.GetGistallerSysData.ErrorMessage)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            WriteLog("new SERVERCOBOL=" + CType(p_GlobalData.UpdatingCOBOL.Version, Integer).ToString)
            If Not p_GlobalData.gv_GSYS.GistallerSysModifyTag("SERVERCOBOL=", CType(p_GlobalData.UpdatingCOBOL.Version, Integer).ToString) Then
                WriteLog("[>>>ERROR<<<] Impossibile modificare il tag: SERVERCOBOL=")
                WriteLog(p_GlobalData.gv_GSYS.GetGistallerSysData.ErrorMessage)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            p_GlobalData.gv_GSYS.Logging = True

            If Not p_GlobalData.gv_GSYS.GistallerSysWrite(Logging.GistallerLogFile) Then
                WriteLog(p_GlobalData.gv_GSYS.GetGistallerSysData.ErrorMessage)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Records the active COBOL version under GIDESKCOBOL_LASTRUN= for Applicativo products and
    ''' writes the sys data. Set_LastrunCOBOL is the reader that turns such a line into
    ''' UpdatingCOBOL. A missing file or another product type returns False.
    ''' </summary>
    Public Function SetBack_GISTALLERSYS_GIDESKCOBOL _
(ByVal p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("SetBack_GISTALLERSYS_GIDESKCOBOL")
            If Not p_GlobalData.gv_GSYS.Exist(e__GSysFiles.GistallerSys, "UndefSigla") Then
                WriteLog("Non esiste: " + p_GlobalData.gv_GSYS.GetGistallerSysPath)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If
            WriteLog("SetBack_GISTALLERSYS_GIDESKCOBOL #1#")
            Select Case p_GlobalData.Product.GistallerProduct
                Case e__GistallerProduct.Applicativo
                Case Else
                    'non c'è sito associato x l'operazione
                    WriteLog("Operazioni non eseguibile per questo tipo di prodotto: " + p_GlobalData.Product.GistallerProduct.ToString)
                    WriteLog(Boolean.FalseString)
                    PopLog()
                    Return False
            End Select
            WriteLog("SetBack_GISTALLERSYS_GIDESKCOBOL #2#")
            'write new line in memory data for GISTALLERSYS
            If Not p_GlobalData.gv_GSYS.GistallerSysModifyTag("GIDESKCOBOL_LASTRUN=", CType(p_GlobalData.ActiveGIS.COBOL.Version, Integer).ToString) Then
                WriteLog("[>>>ERROR<<<] Impossibile modificare il tag: GIDESKCOBOL_LASTRUN=")
                WriteLog(p_GlobalData.gv_GSYS.GetGistallerSysData.ErrorMessage)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            WriteLog("SetBack_GISTALLERSYS_GIDESKCOBOL #3#")

            p_GlobalData.gv_GSYS.Logging = True
            If Not p_GlobalData.gv_GSYS.GistallerSysWrite(Logging.GistallerLogFile) Then
                WriteLog(p_GlobalData.gv_GSYS.GetGistallerSysData.ErrorMessage)
                WriteLog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Reads the GISTALLER sys data at startup and logs to a separate pre-log. It resets
    ''' GistSettings and copies the product and application-start queues from the sys data into
    ''' MultInstaller. Each COBOL line goes to Set_ActiveCOBOL and, for some installer types, to
    ''' Set_LastrunCOBOL. A missing sys file is not an error; a failed read ends in AbEnd.
    ''' </summary>
    Public Function Get_GISTALLERSYS _
(ByRef p_GlobalData As GlobalData _
) As Boolean
        Try
            'scritto prelog dopo l'inizializzazione obbligatoria delle paths base
            Dim t_logwriter As New IO.StreamWriter(GistCoreGlobal.gsys__prelogpath)
            ' The StreamWriter replaces any earlier pre-log, and AutoFlush keeps each line on disk
            ' even if the run ends abruptly.
            t_logwriter.AutoFlush = True
            t_logwriter.WriteLine("****************************************************************")
            t_logwriter.WriteLine("Apertura PRElogfile Gistaller: " + GistCoreGlobal.GistallerVersion)
            t_logwriter.WriteLine(Date.Today.ToLongDateString)
            t_logwriter.WriteLine(Date.Now.ToLongTimeString)
            t_logwriter.WriteLine("****************************************************************")
            t_logwriter.WriteLine("gsys__GISTALLERSYSPath: " + p_GlobalData.gv_GSYS.GetGistallerSysPath)
            'gistallersys.ini read
            p_GlobalData.UIforms.LimitSiglaName15 = False
            p_GlobalData.GistSettingsIsOn = False
            ' GistSettings is cleared to its default before the queue fields are set, so values
            ' from any earlier load are dropped. Get_GistSettings is what fills it from the
            ' settings file.
            p_GlobalData.GistSettings = Nothing
            With p_GlobalData.GistSettings.MultInstaller
                .IsOn = False
                .PRODUCT_InstallCount = 0
                ' Each queue array has 65 slots, indexes 0 to 64. More entries in the sys data
                ' would overflow it and throw into the Catch.
                ReDim .PRODUCT_InstallNames(64)
                .PRODUCT_NextInstallName = Nothing
                .APPLISTART_InstallCount = 0
                ReDim .APPLISTART_InstallNames(64)
                .NomeIpServer = Nothing
                .Sigla = Nothing
                .LastPatchedServer = "<NoLastPatchedServer>"
                .IsFirstRun = True
            End With
            If Not p_GlobalData.gv_GSYS.Exist(e__GSysFiles.GistallerSys, "UndefSigla") Then
                t_logwriter.WriteLine(p_GlobalData.gv_GSYS.GetGistallerSysPath + " not found, return true")
                t_logwriter.WriteLine("****************************************************************")
                t_logwriter.WriteLine("Chiusura PRElogfile Gistaller: " + GistCoreGlobal.GistallerVersion)
                t_logwriter.WriteLine(Date.Today.ToLongDateString)
                t_logwriter.WriteLine(Date.Now.ToLongTimeString)
                t_logwriter.WriteLine("****************************************************************")
                t_logwriter.Close()
                Return True
            End If
            p_GlobalData.gv_GSYS.Logging = True
            If Not p_GlobalData.gv_GSYS.GistallerSysRead(t_logwriter) Then
                t_logwriter.WriteLine("****************************************************************")
                t_logwriter.WriteLine("Chiusura PRElogfile Gistaller: " + GistCoreGlobal.GistallerVersion)
                t_logwriter.WriteLine(Date.Today.ToLongDateString)
                t_logwriter.WriteLine(Date.Now.ToLongTimeString)
                t_logwriter.WriteLine("****************************************************************")
                t_logwriter.Close()
                AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Errore in acccesso a GISTALLER_V7.SYS")
            End If

            With p_GlobalData.gv_GSYS.GetGistallerSysData
                Terminate.DebugLevel = .DebugLevel
                p_GlobalData.ActiveGIS.TerminalServiceType = .TerminalServiceType
            End With
            'Alignment of missing names in queue
            For i As Integer = 0 To p_GlobalData.gv_GSYS.GetGistallerSysData.ProductCount - 1
                ' Any product in the sys data turns multi-install mode on, and names are appended
                ' in sys-data order.
                With p_GlobalData.GistSettings.MultInstaller
                    .IsOn = True
                    .PRODUCT_InstallNames(.PRODUCT_InstallCount) = p_GlobalData.gv_GSYS.GetGistallerSysData.GISPRODUCT(i)
                    .PRODUCT_InstallCount += 1
                    t_logwriter.WriteLine("added PRODUCT Multi-InstallName: " + .PRODUCT_InstallNames(.PRODUCT_InstallCount - 1))
                End With
            Next
            For i As Integer = 0 To p_GlobalData.gv_GSYS.GetGistallerSysData.AppliSTARTCount - 1
                With p_GlobalData.GistSettings.MultInstaller
                    .APPLISTART_InstallNames(.APPLISTART_InstallCount) = p_GlobalData.gv_GSYS.GetGistallerSysData.GISAPPLISTART(i)
                    .APPLISTART_InstallCount += 1
                    t_logwriter.WriteLine("added APPLISTART Multi-InstallName: " + .APPLISTART_InstallNames(.APPLISTART_InstallCount - 1))
                End With
            Next

            If p_GlobalData.GistSettings.MultInstaller.IsOn Then
                Dim t_tlist As String = String.Empty
                t_logwriter.WriteLine("Is MultInstaller, check for reorder... ")
                With p_GlobalData.GistSettings.MultInstaller
                    For i As Integer = 0 To p_GlobalData.gv_GSYS.GetGistallerSysData.ProductCount - 1
                        t_tlist += .PRODUCT_InstallNames(i) + ","c
                    Next
                End With
            End If

            For i As Integer = 0 To p_GlobalData.gv_GSYS.GetGistallerSysData.LineCount - 1
                Dim t_LineToSet As String = p_GlobalData.gv_GSYS.GetGistallerSysData.GISTALLERSYSLines(i)
                ' IndexOf > 0 needs text before the tag, as in "@PROP::SERVERCOBOL=..."; a line
                ' starting with COBOL is skipped. Set_ActiveCOBOL and Set_LastrunCOBOL act only on
                ' lines with their own tags, and the tags do not overlap: "GIDESKCOBOL=" is not
                ' found in "GIDESKCOBOL_LASTRUN=".
                If t_LineToSet.ToUpper.IndexOf("COBOL") > 0 Then
                    ' Every installer type sets the active version. BaseCompleta and an undefined
                    ' type also load the last-run version into UpdatingCOBOL. Only the undefined
                    ' type accepts an unknown COBOL number, mapping it to COBOL_0000.
                    Select Case p_GlobalData.Modes.GistallerType
                        Case e__GistallerType.ProdottoCompleto
                            If Not Set_ActiveCOBOL(p_GlobalData, t_LineToSet, t_logwriter) Then Return False
                        Case e__GistallerType.BaseCompleta
                            If Not Set_ActiveCOBOL(p_GlobalData, t_LineToSet, t_logwriter) Then Return False
                            If Not Set_LastrunCOBOL(p_GlobalData, t_LineToSet, t_logwriter) Then Return False
                        Case e__GistallerType.ProdottoAggiornamento
                            If Not Set_ActiveCOBOL(p_GlobalData, t_LineToSet, t_logwriter) Then Return False
                        Case e__GistallerType.BaseAggiornamento
                            If Not Set_ActiveCOBOL(p_GlobalData, t_LineToSet, t_logwriter) Then Return False
                        Case Else
                            t_logwriter.WriteLine("Tipo installatore non definito in questa fase, assume come default: " + e__GistallerType.BaseCompleta.ToString)
                            If Not Set_ActiveCOBOL(p_GlobalData, t_LineToSet, t_logwriter, True) Then Return False
                            If Not Set_LastrunCOBOL(p_GlobalData, t_LineToSet, t_logwriter) Then Return False
                    End Select
                End If
            Next
            t_logwriter.WriteLine("****************************************************************")
            t_logwriter.WriteLine("Chiusura PRElogfile Gistaller: " + GistCoreGlobal.GistallerVersion)
            t_logwriter.WriteLine(Date.Today.ToLongDateString)
            t_logwriter.WriteLine(Date.Now.ToLongTimeString)
            t_logwriter.WriteLine("****************************************************************")
            t_logwriter.Close()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Loads UpdatingCOBOL from a line holding GIDESKCOBOL_LASTRUN= or SERVERCOBOL_LASTRUN=; other
    ''' lines return True untouched. The number after the first "=" selects the version and its
    ''' folder, e.g. a number equal to COBOL_9232 gives folder "920". An unknown number ends in
    ''' AbEnd, and a non-numeric one throws into the Catch.
    ''' </summary>
    Public Function Set_LastrunCOBOL _
(ByRef p_globaldata As GlobalData _
, ByVal p_line As String _
, ByVal p_log As IO.StreamWriter _
) As Boolean

        Try
            p_log.WriteLine("Set_LastrunCOBOL")
            p_log.WriteLine("Line: " + p_line)
            If Not (p_line.ToUpper.IndexOf("GIDESKCOBOL_LASTRUN=") > 0 Or p_line.ToUpper.IndexOf("SERVERCOBOL_LASTRUN=") > 0) Then
                p_log.WriteLine("no entries to process, return true")
                p_log.WriteLine(Boolean.TrueString)
                Return True
            End If
            p_log.WriteLine("active cobol: " + p_globaldata.ActiveGIS.COBOL.Version.ToString + " " + p_globaldata.ActiveGIS.COBOL.VersionFolder)
            p_globaldata.UpdatingCOBOL.SetLine = p_line
            Dim t_CobolTypeRead As Integer = Convert.ToInt32(p_line.Split("="c)(1))
            Select Case t_CobolTypeRead
                Case e__COBOL.COBOL_7032
                    p_globaldata.UpdatingCOBOL.Version = e__COBOL.COBOL_7032
                    p_globaldata.UpdatingCOBOL.VersionFolder = "700"
                Case e__COBOL.COBOL_8032
                    p_globaldata.UpdatingCOBOL.Version = e__COBOL.COBOL_8032
                    p_globaldata.UpdatingCOBOL.VersionFolder = "800"
                Case e__COBOL.COBOL_9032
                    p_globaldata.UpdatingCOBOL.Version = e__COBOL.COBOL_9032
                    p_globaldata.UpdatingCOBOL.VersionFolder = "900"
                Case e__COBOL.COBOL_9232
                    p_globaldata.UpdatingCOBOL.Version = e__COBOL.COBOL_9232
                    p_globaldata.UpdatingCOBOL.VersionFolder = "920"
                Case e__COBOL.COBOL_10032
                    p_globaldata.UpdatingCOBOL.Version = e__COBOL.COBOL_10032
                    p_globaldata.UpdatingCOBOL.VersionFolder = "1000"
                Case Else
                    'script di installazione errati
                    p_log.WriteLine("[>>>ERROR<<<] !!!-AbEnding... Tipo COBOL_LASTRUN non gestito: " + t_CobolTypeRead.ToString)
                    AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Tipo COBOL_LASTRUN non gestito: " + t_CobolTypeRead.ToString)
            End Select
            ' ReAssignGlobalVars runs after the version fields change. The lines logged after it
            ' show the resulting AcuConnectDir for both versions.
            p_globaldata.ReAssignGlobalVars()
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.Version......: " + p_globaldata.ActiveGIS.COBOL.Version.ToString)
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.VersionFolder: " + p_globaldata.ActiveGIS.COBOL.VersionFolder)
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.AcuConnectDir: " + p_globaldata.ActiveGIS.COBOL.AcuConnectDir)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.Version........: " + p_globaldata.UpdatingCOBOL.Version.ToString)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.VersionFolder..: " + p_globaldata.UpdatingCOBOL.VersionFolder)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.AcuConnectDir..: " + p_globaldata.UpdatingCOBOL.AcuConnectDir)
            p_log.WriteLine(Boolean.TrueString)
            Return True
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same mapping as Set_LastrunCOBOL, but fills ActiveGIS.COBOL from the GIDESKCOBOL=
    ''' and SERVERCOBOL= tags. With p_CobolTypeCanBeZero True, an unmatched number sets COBOL_0000
    ''' and folder "000" instead of ending in AbEnd.
    ''' </summary>
    Public Function Set_ActiveCOBOL _
(ByRef p_globaldata As GlobalData _
, ByVal p_line As String _
, ByVal p_log As IO.StreamWriter _
, Optional ByVal p_CobolTypeCanBeZero As Boolean = False _
) As Boolean

        Try
            p_log.WriteLine("Set_ActiveCOBOL")
            p_log.WriteLine("Line: " + p_line)
            p_log.WriteLine("p_CobolTypeCanBeZero: " + p_CobolTypeCanBeZero.ToString)
            If Not (p_line.ToUpper.IndexOf("GIDESKCOBOL=") > 0 Or p_line.ToUpper.IndexOf("SERVERCOBOL=") > 0) Then
                p_log.WriteLine("no entries to process, return true")
                p_log.WriteLine(Boolean.TrueString)
                Return True
            End If
            p_globaldata.ActiveGIS.COBOL.SetLine = p_line
            Dim t_CobolTypeRead As Integer = Convert.ToInt32(p_line.Split("="c)(1))
            Select Case t_CobolTypeRead
                Case e__COBOL.COBOL_7032
                    p_globaldata.ActiveGIS.COBOL.Version = e__COBOL.COBOL_7032
                    p_globaldata.ActiveGIS.COBOL.VersionFolder = "700"
                Case e__COBOL.COBOL_8032
                    p_globaldata.ActiveGIS.COBOL.Version = e__COBOL.COBOL_8032
                    p_globaldata.ActiveGIS.COBOL.VersionFolder = "800"
                Case e__COBOL.COBOL_9032
                    p_globaldata.ActiveGIS.COBOL.Version = e__COBOL.COBOL_9032
                    p_globaldata.ActiveGIS.COBOL.VersionFolder = "900"
                Case e__COBOL.COBOL_9232
                    p_globaldata.ActiveGIS.COBOL.Version = e__COBOL.COBOL_9232
                    p_globaldata.ActiveGIS.COBOL.VersionFolder = "920"
                Case e__COBOL.COBOL_10032
                    p_globaldata.ActiveGIS.COBOL.Version = e__COBOL.COBOL_10032
                    p_globaldata.ActiveGIS.COBOL.VersionFolder = "1000"
                Case Else
                    Select Case p_CobolTypeCanBeZero
                        Case False
                            'script di installazione errati
                            p_log.WriteLine("[>>>ERROR<<<] !!!-AbEnding... Tipo COBOL non gestito: " + t_CobolTypeRead.ToString)
                            AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Tipo COBOL non gestito: " + t_CobolTypeRead.ToString)
                        Case True
                            p_globaldata.ActiveGIS.COBOL.Version = e__COBOL.COBOL_0000
                            p_globaldata.ActiveGIS.COBOL.VersionFolder = "000"
                    End Select
            End Select
            ' Logging both before and after ReAssignGlobalVars lets the log show what that call
            ' changed.
            p_log.WriteLine("[BEFORE p_globaldata.ReAssignGlobalVars()]")
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.Version......: " + p_globaldata.ActiveGIS.COBOL.Version.ToString)
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.VersionFolder: " + p_globaldata.ActiveGIS.COBOL.VersionFolder)
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.AcuConnectDir: " + p_globaldata.ActiveGIS.COBOL.AcuConnectDir)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.Version........: " + p_globaldata.UpdatingCOBOL.Version.ToString)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.VersionFolder..: " + p_globaldata.UpdatingCOBOL.VersionFolder)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.AcuConnectDir..: " + p_globaldata.UpdatingCOBOL.AcuConnectDir)
            p_globaldata.ReAssignGlobalVars()
            p_log.WriteLine("[AFTER p_globaldata.ReAssignGlobalVars()]")
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.Version......: " + p_globaldata.ActiveGIS.COBOL.Version.ToString)
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.VersionFolder: " + p_globaldata.ActiveGIS.COBOL.VersionFolder)
            p_log.WriteLine("p_globaldata.ActiveGIS.COBOL.AcuConnectDir: " + p_globaldata.ActiveGIS.COBOL.AcuConnectDir)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.Version........: " + p_globaldata.UpdatingCOBOL.Version.ToString)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.VersionFolder..: " + p_globaldata.UpdatingCOBOL.VersionFolder)
            p_log.WriteLine("p_globaldata.UpdatingCOBOL.AcuConnectDir..: " + p_globaldata.UpdatingCOBOL.AcuConnectDir)
            p_log.WriteLine(Boolean.TrueString)
            Return True
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Loads the GistSettings ini into GlobalData section by section. [COBOL] sets the active
    ''' version, [Unattended] and [GisLive] fill their settings, and [MultInstaller] restores the
    ''' install queue, HomeDir, forced local mode and layout. Without the file it returns True and
    ''' GistSettingsIsOn is not set. Bad MUIForceLocalInstaller or MUILayout values end in AbEnd.
    ''' </summary>
    Public Function Get_GistSettings _
(ByRef p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Get_GistSettings")
            WriteLog("path: " + p_GlobalData.Paths.GistSettingsIniPath)
            'set valori di default true in caso di gistsettings assente        
            If Not IO.File.Exists(p_GlobalData.Paths.GistSettingsIniPath) Then
                WriteLog("assume NO GistSettings, non trova: " + p_GlobalData.Paths.GistSettingsIniPath)
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            WriteLog("assume SI GistSettings, trovato: " + p_GlobalData.Paths.GistSettingsIniPath)
            p_GlobalData.GistSettingsIsOn = True
            ' One GetPut is reused, with FileName and SectionName set again at the top of each
            ' section block.
            Dim t_GetPut As New GisIniFile.GetPut

            'cobol
            With t_GetPut
                .FileName = p_GlobalData.Paths.GistSettingsIniPath
                .SectionName = "COBOL"
                .EntryName = "SetLine"
                .DefaultValue = "@PROP::SERVERCOBOL=0000"
                p_GlobalData.GistSettings.COBOL.SetLine = .GetValue
            End With
            WriteLog("COBOL.SetLine: " + p_GlobalData.GistSettings.COBOL.SetLine)
            ' The SetLine written by Update_GistSettingsMultiIni comes back through here.
            ' Set_ActiveCOBOL logs to the installer log and its result is ignored.
            Call Set_ActiveCOBOL(p_GlobalData, p_GlobalData.GistSettings.COBOL.SetLine, Logging.GistallerLogFile)

            'Unattended
            With t_GetPut
                .FileName = p_GlobalData.Paths.GistSettingsIniPath
                .SectionName = "Unattended"
                .EntryName = "IsOn"
                .DefaultValue = Boolean.FalseString
                ' IsOn accepts "true" in any case; anything else gives False.
                If .GetValue.ToLower = Boolean.TrueString.ToLower Then
                    p_GlobalData.GistSettings.Unattended.IsOn = True
                Else
                    p_GlobalData.GistSettings.Unattended.IsOn = False
                End If
                .EntryName = "SelezioneProdotto"
                .DefaultValue = e__AutoManual.Automatico.ToString
                ' Values other than "auto" and "manuale" leave the field as it was.
                Select Case .GetValue.ToLower
                    Case "auto"
                        p_GlobalData.GistSettings.Unattended.SelezioneProdotto = e__AutoManual.Automatico
                    Case "manuale"
                        p_GlobalData.GistSettings.Unattended.SelezioneProdotto = e__AutoManual.Manuale
                    Case Else
                End Select
                .EntryName = "TipoClient"
                ' Only "acuthin" and "acucvm", in any case, change the field; the default, the
                ' AcuThin member name, lower-cases to "acuthin".
                .DefaultValue = e__TipoClent.AcuThin.ToString
                Select Case .GetValue.ToLower
                    Case "acuthin"
                        p_GlobalData.GistSettings.Unattended.TipoClient = e__TipoClent.AcuThin
                    Case "acucvm"
                        p_GlobalData.GistSettings.Unattended.TipoClient = e__TipoClent.CVM
                    Case Else
                End Select
                .EntryName = "NomeServer"
                .DefaultValue = e__AutoManual.Manuale.ToString
                p_GlobalData.GistSettings.Unattended.NomeServer = .GetValue
                .EntryName = "IPserver"
                .DefaultValue = "127.0.0.1"
                p_GlobalData.GistSettings.Unattended.IPserver = .GetValue
                .EntryName = "Sigla"
                .DefaultValue = "Tutte"
                p_GlobalData.GistSettings.Unattended.Sigla = .GetValue
            End With

            'GisLive
            With t_GetPut
                .FileName = p_GlobalData.Paths.GistSettingsIniPath
                .SectionName = "GisLive"
                .EntryName = "IsOn"
                .DefaultValue = Boolean.FalseString
                If .GetValue.ToLower = Boolean.TrueString.ToLower Then
                    p_GlobalData.GistSettings.GisLive.IsOn = True
                Else
                    p_GlobalData.GistSettings.GisLive.IsOn = False
                End If
                .EntryName = "Modo"
                .DefaultValue = e__AutoManual.Manuale.ToString
                Select Case .GetValue.ToLower
                    Case "auto"
                        p_GlobalData.GistSettings.GisLive.Modo = e__AutoManual.Automatico
                    Case "manuale"
                        p_GlobalData.GistSettings.GisLive.Modo = e__AutoManual.Manuale
                    Case Else
                End Select
                ' The sigla record is cleared before Nome is set, so no other field survives from
                ' earlier.
                p_GlobalData.ActiveGIS.InfoSiglaToInstallGisUpdates = Nothing
                .EntryName = "Sigla"
                .DefaultValue = "SiglaNuovaGL"
                p_GlobalData.ActiveGIS.InfoSiglaToInstallGisUpdates.Nome = .GetValue
                .EntryName = "AcuThinServerNameIP"
                .DefaultValue = "127.0.0.1"

                ' The GisLive server name or IP becomes UIforms.NomeIpServer, the value
                ' Update_ServerNamesHistory puts at the head of the history.
                p_GlobalData.UIforms.NomeIpServer = .GetValue
                .EntryName = "PostInstall"
                .DefaultValue = String.Empty
                p_GlobalData.GistSettings.GisLive.PostInstall = .GetValue
            End With
            WriteLog("GL.IsOn: " + p_GlobalData.GistSettings.GisLive.IsOn.ToString)
            WriteLog("GL.modo: " + p_GlobalData.GistSettings.GisLive.Modo.ToString)
            WriteLog("GL.Sigla: " + p_GlobalData.ActiveGIS.InfoSiglaToInstallGisUpdates.Nome)
            WriteLog("GL.uiforms.NomeIpServer: " + p_GlobalData.UIforms.NomeIpServer.ToString)
            WriteLog("GL.PostInstall " + p_GlobalData.GistSettings.GisLive.PostInstall)
            'multinstaller
            With t_GetPut
                .FileName = p_GlobalData.Paths.GistSettingsIniPath
                .SectionName = "MultInstaller"
                .EntryName = "IsFirstRun"
                .DefaultValue = Boolean.FalseString
                ' Unlike the IsOn entries, this comparison is case-sensitive: only "True", as
                ' Update_GistSettingsMultiIni writes it, gives True.
                p_GlobalData.GistSettings.MultInstaller.IsFirstRun = (.GetValue = Boolean.TrueString)
                .EntryName = "NomeIpServer"
                .DefaultValue = "127.0.0.1"
                p_GlobalData.GistSettings.MultInstaller.NomeIpServer = .GetValue
                .EntryName = "Sigla"
                .DefaultValue = "NoSiglaMI"
                p_GlobalData.GistSettings.MultInstaller.Sigla = .GetValue
                .EntryName = "HomeDir"
                .DefaultValue = Environment.CurrentDirectory
                ' HomeDir defaults to the current directory and also becomes Paths.HomeDir, the
                ' base that Update_GDKUversion combines with.
                p_GlobalData.GistSettings.MultInstaller.HomeDir = .GetValue
                p_GlobalData.Paths.HomeDir = p_GlobalData.GistSettings.MultInstaller.HomeDir
                .EntryName = "ListaNomi"
                .DefaultValue = String.Empty
                Dim t_tlist As String = .GetValue
                WriteLog("tlist nomi: " + t_tlist)
                With p_GlobalData.GistSettings.MultInstaller
                    ' The list is written with a comma after every name, so Split yields one
                    ' element more than there are names. For example, "P1,P2," gives P1, P2 and an
                    ' empty string, so UBound and count are both 2. An empty list, or one with no
                    ' comma after its first character, turns the mode off with count -1.
                    If t_tlist.Trim = String.Empty Or t_tlist.IndexOf(","c) < 1 Then
                        .IsOn = False
                        .PRODUCT_InstallCount = -1
                    Else
                        .IsOn = True
                        .PRODUCT_InstallNames = t_tlist.Split(","c)
                        .PRODUCT_InstallCount = .PRODUCT_InstallNames.GetUpperBound(0)
                    End If
                End With
                .EntryName = "LastPatchedServer"
                .DefaultValue = "<NoLastPatchedServer.ini>"
                p_GlobalData.GistSettings.MultInstaller.LastPatchedServer = .GetValue
                .EntryName = "MUIForceLocalInstaller"
                .DefaultValue = Boolean.FalseString.ToLower
                Dim t_wrk As String = .GetValue.ToLower
                ' Only "true" and "false", in any case, are accepted. Update_GistSettingsMultiIni
                ' writes Boolean text that lower-cases to one of them.
                Select Case t_wrk
                    Case Boolean.FalseString.ToLower
                        p_GlobalData.Modes.MUIForceLocalInstaller = False
                    Case Boolean.TrueString.ToLower
                        p_GlobalData.Modes.MUIForceLocalInstaller = True
                    Case Else
                        'discrepanze x errori non sw
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Bad Value in GistSettings.ini, 'MUIForceLocal': " + t_wrk)
                End Select


                .EntryName = "MUILayout"
                .DefaultValue = "Undef"
                Dim t_mui As String = .GetValue
                ' Names must match the e__GisLayout member names exactly, as GisLayout.ToString
                ' writes them in Update_GistSettingsMultiIni; "Undef" is the default.
                Select Case t_mui
                    Case "Is_A_ClientLocalSite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_ClientLocalSite
                    Case "Is_A_ClientServerLocalSite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_ClientServerLocalSite
                    Case "Is_A_ClientServerSite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_ClientServerSite
                    Case "Is_A_ClientSite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_ClientSite
                    Case "Is_A_EmptySite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_EmptySite
                    Case "Is_A_LocalSite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_LocalSite
                    Case "Is_A_ServerLocalSite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_ServerLocalSite
                    Case "Is_A_ServerSite"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Is_A_ServerSite
                    Case "Undef"
                        p_GlobalData.ActiveGIS.GisLayout = e__GisLayout.Undef
                    Case Else
                        'discrepanze x errori non sw
                        AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Bad Value in GistSettings.ini, 'MUILayout': " + t_mui)
                End Select
            End With
            WriteLog("MI.isfirstrun...: " + p_GlobalData.GistSettings.MultInstaller.IsFirstRun.ToString)
            WriteLog("MI.servernameip.: " + p_GlobalData.GistSettings.MultInstaller.NomeIpServer)
            WriteLog("MI.sigla........: " + p_GlobalData.GistSettings.MultInstaller.Sigla)
            WriteLog("MI.paths.HomeDir: " + p_GlobalData.GistSettings.MultInstaller.HomeDir)
            WriteLog("MI.listanomi...")
            With p_GlobalData.GistSettings.MultInstaller
                ' With count -1 or 0 the loop logs nothing.
                For i As Integer = 0 To .PRODUCT_InstallCount - 1
                    WriteLog("MI.nome: " + .PRODUCT_InstallNames(i))
                Next
            End With
            WriteLog("MI.lastpatchedserver...........: " + p_GlobalData.GistSettings.MultInstaller.LastPatchedServer)
            WriteLog("MI.Modes.MUIForceLocalInstaller: " + p_GlobalData.Modes.MUIForceLocalInstaller.ToString)
            WriteLog("MI.ActiveGIS.GisLayout.........: " + p_GlobalData.ActiveGIS.GisLayout.ToString)

            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Advances the multi-install queue. With no application-start entries pending, it pops the
    ''' head product into m_LastInstalledName and makes the next one PRODUCT_NextInstallName.
    ''' Otherwise it clears the application-start entries, records "APPLISTART", points at the
    ''' current head without popping and sets IsFirstRun. The queue left here is what
    ''' Update_GistSettingsMultiIni writes.
    ''' </summary>
    Public Function Update_GistSettingsMultiList _
(ByVal p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Update_GistSettingsMultiList")
            If p_GlobalData.GistSettings.MultInstaller.APPLISTART_InstallCount = 0 Then
                'collezione standard di product da installare in multiini
                WriteLog("APPLISTART_InstallCount = 0 -->> standard product install")
                With p_GlobalData.GistSettings.MultInstaller
                    m_LastInstalledName = .PRODUCT_InstallNames(0)
                    WriteLog("m_LastInstalledName: " + m_LastInstalledName)
                    ' Trace: names A, B, C with count 3 leave B, C with count 2 and next B. With
                    ' count 1 the array is emptied, count becomes 0 and next is Nothing. With
                    ' count 0 the head is recorded but nothing is removed.
                    If .PRODUCT_InstallCount >= 1 Then
                        'ridefinisci multiini modificato in gistsettings
                        Dim t_temp(128) As String
                        'clone in later pkgs (ridotta)
                        Array.Copy(.PRODUCT_InstallNames, 1, t_temp, 0, .PRODUCT_InstallCount - 1)
                        ' Names move through a 129-slot buffer and the array is re-created with 65
                        ' slots, so slots beyond the new count hold Nothing.
                        ReDim .PRODUCT_InstallNames(64)
                        '(ridotta)
                        Array.Copy(t_temp, 0, .PRODUCT_InstallNames, 0, .PRODUCT_InstallCount - 1)
                        .PRODUCT_InstallCount -= 1
                        .PRODUCT_NextInstallName = .PRODUCT_InstallNames(0)
                        WriteLog("n. prod ancora da installare: " + .PRODUCT_InstallCount.ToString)
                        WriteLog("next: " + .PRODUCT_NextInstallName)
                    End If
                End With

            Else
                'in gistsetting restart as first product 
                WriteLog("APPLISTART_InstallCount <> 0 -->> REstart as first product to install")
                With p_GlobalData.GistSettings.MultInstaller
                    m_LastInstalledName = "APPLISTART"
                    .APPLISTART_InstallCount = 0
                    .APPLISTART_InstallNames = Nothing
                    .PRODUCT_NextInstallName = .PRODUCT_InstallNames(0)
                    .IsFirstRun = True
                    WriteLog("n. prod ancora installare: " + .PRODUCT_InstallCount.ToString)
                    WriteLog("next: " + .PRODUCT_NextInstallName)
                End With
            End If
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the GistSettings ini from scratch with just the [COBOL] and [MultInstaller]
    ''' sections, in the forms Get_GistSettings parses. Other sections present in the file are not
    ''' kept.
    ''' </summary>
    Public Function Update_GistSettingsMultiIni _
(ByVal p_GlobalData As GlobalData _
) As Boolean

        Try
            PushLog()
            WriteLog("Update_GistSettingsMultiIni")
            WriteLog("path: " + p_GlobalData.Paths.GistSettingsIniPath)
            With p_GlobalData.GistSettings.MultInstaller
                Dim t_writer As New IO.StreamWriter(p_GlobalData.Paths.GistSettingsIniPath)
                t_writer.AutoFlush = True
                t_writer.WriteLine("[COBOL]")
                t_writer.WriteLine("SetLine=" + p_GlobalData.ActiveGIS.COBOL.SetLine)

                t_writer.WriteLine("[MultInstaller]")
                t_writer.WriteLine("IsFirstRun=" + .IsFirstRun.ToString)
                t_writer.WriteLine("NomeIpServer=" + .NomeIpServer)
                t_writer.WriteLine("Sigla=" + .Sigla)
                t_writer.WriteLine("HomeDir=" + p_GlobalData.Paths.HomeDir)
                t_writer.WriteLine("LastPatchedServer=" + .LastPatchedServer)
                ' The current UseLocalInstaller value is stored under MUIForceLocalInstaller, so
                ' Get_GistSettings reads it back into Modes.MUIForceLocalInstaller.
                t_writer.WriteLine("MUIForceLocalInstaller=" + p_GlobalData.Modes.UseLocalInstaller.ToString)
                t_writer.WriteLine("MUILayout=" + p_GlobalData.ActiveGIS.GisLayout.ToString)
                If .PRODUCT_InstallCount <= 1 Then
                    WriteLog("Ultimo installatore della lista")
                End If
                ' Every name gets a trailing comma, e.g. B and C give "ListaNomi=B,C,". With count
                ' 0 the line is "ListaNomi=", which Get_GistSettings reads as multi-install off.
                Dim t_tlist As String = "ListaNomi="
                For i As Integer = 0 To .PRODUCT_InstallCount - 1
                    t_tlist += .PRODUCT_InstallNames(i) + ","c
                Next
                WriteLog("Nuova lista: " + t_tlist)
                t_writer.WriteLine(t_tlist)
                t_writer.Close()
            End With
            WriteLog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            AbEnd(p_GlobalData, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function


End Module
