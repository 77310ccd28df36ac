' Helpers for the installer core: recursive directory copy and read-only clearing, conversions
' between dotted four-part version strings and s__Version values, lookups of configured root
' directories, a version comparison, a scan of network hosts, and an evaluator for dot-separated
' condition strings. Every function takes the GlobalData instance and hands unexpected exceptions
' to AbEnd with trace information. Most of them also bracket their work with PushLog and PopLog
' around WriteLog calls. EvaluateCondition sends conditions that start with "RPN" on to
' EvaluateCondition_RPNexpression.
Option Explicit On 

Imports GisTypeLib.Structures
Imports GisTypeLib.Enums


Public Module CoreSupportFx


    ''' <summary>
    ''' Copies the whole tree under p_sourcedir into p_destdir, creating the destination as needed
    ''' and overwriting existing files. Subdirectories are handled by recursion, each level with its
    ''' own PushLog/PopLog pair. A recursive call that returns False stops the copy and makes this
    ''' level return False too.
    ''' </summary>
    Public Function Fx_CopyDir(ByVal p_globaldata As GlobalData, _
                         ByVal p_sourcedir As String, _
                         ByVal p_destdir As String) As Boolean
        'Fx_CopyDir --------------------------------------------------------

        Try
            PushLog()
            WriteLog("(supportfx) Fx_CopyDir")
            WriteLog(p_sourcedir + " -> " + p_destdir)

            Dim t_destdir As String
            t_destdir = p_destdir
            ' The trailing separator lets each child name be appended by plain concatenation, so
            ' "C:\dst" plus "a.txt" becomes "C:\dst\a.txt".
            If Not t_destdir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                t_destdir = t_destdir + System.IO.Path.DirectorySeparatorChar
            End If
            If Not System.IO.Directory.Exists(t_destdir) Then
                System.IO.Directory.CreateDirectory(t_destdir)
            End If

            Dim t_items() As String
            ' GetFileSystemEntries returns files and subdirectories together, so the loop below
            ' tells them apart by asking whether the entry is an existing directory.
            t_items = System.IO.Directory.GetFileSystemEntries(p_sourcedir)
            Dim t_item As String
            For Each t_item In t_items
                Dim t_destItem As String
                ' GetFileName on a directory path with no trailing separator returns the last
                ' folder name, so a subfolder keeps its name under the destination.
                t_destItem = t_destdir + System.IO.Path.GetFileName(t_item)
                If System.IO.Directory.Exists(t_item) Then
                    If Not Fx_CopyDir(p_globaldata, t_item, t_destItem) Then
                        WriteLog("errore")
                        WriteLog(t_item + " -> " + t_destItem)
                        WriteLog(Boolean.FalseString)
                        PopLog()
                        Return False
                    End If
                    ' ricorsivo
                Else
                    WriteLog(t_item + " -> " + t_destItem)
                    ' The True argument overwrites a file that already exists at the destination
                    ' instead of raising.
                    System.IO.File.Copy(t_item, t_destItem, True)
                End If
            Next

            WriteLog(Boolean.TrueString)
            PopLog()
            Return True

        Catch ex As Exception           'errore inatteso
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Strips file attributes from every file directly in p_dirpath, and from every file in its
    ''' subdirectories when p_recursive is set. Directories keep their own attributes. A path that
    ''' is unresolved or missing counts as success, so callers can pass configured paths without
    ''' checking them first.
    ''' </summary>
    Public Function Fx_RemoveReadOnlyFlag(ByVal p_globaldata As GlobalData, _
                                    ByVal p_dirpath As String, ByVal p_recursive As Boolean) As Boolean

        Try
            PushLog()
            WriteLog("Fx_RemoveReadOnlyFlag")
            WriteLog("Directory: " + p_dirpath)
            ' A path that still holds any of the characters % $ ( [ is taken as an unexpanded
            ' placeholder and skipped with a True result, before any disk access is tried.
            If p_dirpath.IndexOfAny("%$([".ToCharArray) >= 0 Then
                WriteLog("Nothing To Do, Unresolved path")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If
            If Not System.IO.Directory.Exists(p_dirpath) Then
                WriteLog("Nothing To Do, Directory not found")
                WriteLog(Boolean.TrueString)
                PopLog()
                Return True
            End If

            Dim t_items() As String
            t_items = System.IO.Directory.GetFileSystemEntries(p_dirpath)
            Dim t_item As String
            For Each t_item In t_items
                If System.IO.Directory.Exists(t_item) Then
                    If p_recursive Then
                        ' The result of the recursive call is not checked. A subdirectory's
                        ' failure goes through its own AbEnd handling, not through this return
                        ' value.
                        Fx_RemoveReadOnlyFlag(p_globaldata, t_item, True)
                    End If
                Else
                    Dim t_destItem As System.IO.FileInfo
                    t_destItem = New System.IO.FileInfo(t_item)
                    ' Setting Normal replaces the whole attribute set, so hidden, system and
                    ' archive flags are cleared along with read-only.
                    t_destItem.Attributes = System.IO.FileAttributes.Normal
                End If
            Next

            WriteLog(Boolean.TrueString)
            PopLog()
            Return True

        Catch ex As Exception           'errore inatteso
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    <CLSCompliant(False)> _
    Public Function Fx_String2VGist(ByVal p_globaldata As GlobalData, ByVal p_string As String) As s__Version

        Dim t_var As s__Version

        Try
            If p_string.IndexOf(".") < 0 Then
                t_var.Major = 0
                t_var.Minor = 0
                t_var.BuildNumber = 0
                t_var.Revision = 0
                Return t_var
            End If

            Dim t_tks() As String
            ' Exactly the first four parts are read. A string with a dot but fewer than four
            ' parts, such as "1.2", fails on the index, and a non-numeric part fails in
            ' Convert.ToInt32; both end up in AbEnd.
            t_tks = p_string.Split("."c)
            t_var.Major = System.Convert.ToInt32(t_tks(0))
            t_var.Minor = System.Convert.ToInt32(t_tks(1))
            t_var.BuildNumber = System.Convert.ToInt32(t_tks(2))
            t_var.Revision = System.Convert.ToInt32(t_tks(3))
            Return t_var

        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try

    End Function

    <CLSCompliant(False)> _
    Public Function Fx_Ver2String(ByVal p_globaldata As GlobalData, ByVal p_ver As s__Version) As String

        Dim t_str As String

        Try
            t_str = String.Empty + _
                        p_ver.Major.ToString + "." + _
                        p_ver.Minor.ToString + "." + _
                        p_ver.BuildNumber.ToString + "." + _
                        p_ver.Revision.ToString
            Return t_str
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
        Return Nothing

    End Function

    Public Function Fx_PadVersionString(ByVal p_globaldata As GlobalData, _
                                        ByVal p_ver As String) As String

        Dim t_str As String
        Dim t_tks As Array

        Try
            t_tks = p_ver.Split("."c)
            ' Fewer than four parts makes GetValue throw, which routes to AbEnd. Any parts after
            ' the fourth are dropped.
            t_str = String.Empty + _
                        DirectCast(t_tks.GetValue(0), String).PadLeft(4, "0"c) + "." + _
                        DirectCast(t_tks.GetValue(1), String).PadLeft(4, "0"c) + "." + _
                        DirectCast(t_tks.GetValue(2), String).PadLeft(4, "0"c) + "." + _
                        DirectCast(t_tks.GetValue(3), String).PadLeft(4, "0"c)
            Return t_str
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the BTech root directory exactly as stored in the system data from gv_GSYS, without
    ''' checking or normalising it.
    ''' </summary>
    Public Function Fx_ComposeBTdir(ByVal p_globaldata As GlobalData) As String

        Try
            Return p_globaldata.gv_GSYS.GetGistallerSysData.BTechRootDir
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a backslash-wrapped directory string from GISYSTEMDIR. For example, "GIS" gives
    ''' "\GIS\", while any value that already starts with a backslash gives just "\".
    ''' </summary>
    Public Function Fx_ComposeBTdir4COBOL(ByVal p_globaldata As GlobalData) As String

        Dim t_str As String
        Try
            ' An empty GISYSTEMDIR makes Substring(0, 1) throw, which goes to AbEnd.
            If p_globaldata.gv_GSYS.GetGistallerSysData.GISYSTEMDIR.Substring(0, 1) = "\" Then
                t_str = "\"
            Else
                t_str = "\" + p_globaldata.gv_GSYS.GetGistallerSysData.GISYSTEMDIR + "\"
            End If
            Return t_str
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the application root directory exactly as stored in the system data from gv_GSYS.
    ''' </summary>
    Public Function Fx_ComposeAPdir(ByVal p_globaldata As GlobalData) As String

        Try
            Return p_globaldata.gv_GSYS.GetGistallerSysData.AppliRootDir
        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Compares the installed version p_versionX against the patch version p_versionY using
    ''' p_opcode, which may only be "&gt;=" or "&gt;". Each version is packed into one Long so that
    ''' a single numeric comparison orders all four parts.
    ''' </summary>
    Public Function IsInstalledVersionXopPatchVersionY(ByVal p_globaldata As GlobalData, ByVal p_versionX As String, ByVal p_versionY As String, ByVal p_opcode As String) As Boolean

        Try
            PushLog()
            WriteLog("IsInstalledVersionXopPatchVersionY")
            WriteLog("p_versionX: " + p_versionX)
            WriteLog("p_versionY: " + p_versionY)
            WriteLog("p_opcode....: " + p_opcode)

            Dim t_VGistVINstallata As s__Version
            Dim t_VGistVPatch As s__Version

            ' The parsing here uses CFX_String2Ver from GisHelperFx, not Fx_String2VGist in this
            ' module.
            t_VGistVINstallata = GisHelperFx.CommonFX.CFX_String2Ver(p_versionX)
            t_VGistVPatch = GisHelperFx.CommonFX.CFX_String2Ver(p_versionY)

            Dim t_itVerInstallata As Long = 0
            Dim t_itVerPatch As Long = 0

            t_itVerInstallata = t_VGistVINstallata.Major * 1000000000000
            t_itVerInstallata += CLng(t_VGistVINstallata.Minor) * 100000000
            t_itVerInstallata += CLng(t_VGistVINstallata.BuildNumber) * 10000
            t_itVerInstallata += t_VGistVINstallata.Revision * 1

            t_itVerPatch = t_VGistVPatch.Major * 1000000000000
            t_itVerPatch += CLng(t_VGistVPatch.Minor) * 100000000
            t_itVerPatch += CLng(t_VGistVPatch.BuildNumber) * 10000
            t_itVerPatch += t_VGistVPatch.Revision * 1

            WriteLog("Compare installata <op> patch: " + t_itVerInstallata.ToString + "," + t_itVerPatch.ToString)

            ' The opcode must match exactly. When a known comparison is false, control falls
            ' through to the shared "compare is false" exit below.
            Select Case p_opcode
                Case ">="
                    If t_itVerInstallata >= t_itVerPatch Then
                        WriteLog("Compare is true: t_vinstallata >= t_vpatch")
                        WriteLog(Boolean.FalseString)
                        PopLog()
                        Return True
                    End If
                Case ">"
                    If t_itVerInstallata > t_itVerPatch Then
                        WriteLog("Compare is true: t_vinstallata > t_vpatch")
                        WriteLog(Boolean.FalseString)
                        PopLog()
                        Return True
                    End If
                ' Any opcode other than ">=" or ">" is reported through AbEnd, with the Italian
                ' message meaning "unknown opcode".
                Case Else
                    AbEnd(p_globaldata, 1, Nothing, Nothing, "opcode sconosciuto", "opcode sconosciuto")
            End Select

            WriteLog("compare is false")
            WriteLog(Boolean.FalseString)
            PopLog()
            Return False

        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the hosts found by GisBrowser.PCbrowser as a SortedList whose keys and values are both
    ''' "name@address". A progress form is shown while the names are resolved. Failures on single
    ''' hosts, or on the listing itself, are logged and skipped, so the result may be partial or
    ''' empty but is still returned.
    ''' </summary>
    Public Function GetPCList(ByVal p_globaldata As GlobalData) As SortedList

        Dim t_frminfos As frm_Infos
        Dim t_pcbrowser As GisBrowser.PCbrowser
        Dim t_HostList As SortedList
        Dim t_hostnames As ArrayList
        Dim t_name As String

        Try
            PushLog()
            WriteLog("GetPCList")

            ' "caricamento" ...
            t_frminfos = New frm_Infos()
            ' The form is shown, activated and refreshed right away so that its text is painted
            ' before the DNS lookups below block the thread.
            t_frminfos.StartPosition = FormStartPosition.CenterScreen
            With t_frminfos
                .txt_Info.Text = "Ricerca server..."
                .Show()
                .Activate()
                .Refresh()
            End With

            ' lista dei server di downloading
            t_pcbrowser = New GisBrowser.PCbrowser()
            t_HostList = New SortedList

            Try
                ' If ListAll throws, the outer inner Try logs the error and the method still
                ' returns the empty list.
                t_hostnames = t_pcbrowser.ListAll
                For Each t_name In t_hostnames
                    Try
                        WriteLog("Resolving hostname: " + t_name)
                        ' Each host sits in its own Try, so an unresolvable name, an empty address
                        ' list, or a key already in the SortedList (Add throws on a duplicate)
                        ' only logs the exception and moves on to the next name.
                        Dim t_host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(t_name)
                        Dim t_lastaddr As Int32 = t_host.AddressList.Length - 1
                        Dim t_ipAddress As System.Net.IPAddress
                        ' The first address is the fallback, and the loop below replaces it with
                        ' the first IPv4 address if there is one. A host with only IPv6 addresses
                        ' is therefore listed under its first IPv6 address.
                        t_ipAddress = t_host.AddressList(0)
                        For t_xaddr = 0 To t_lastaddr
                            If t_host.AddressList(t_xaddr).AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                t_ipAddress = t_host.AddressList(t_xaddr)
                                Exit For
                            End If
                        Next
                        ' come chiave del sortedlist per evitare totalmente i duplicati
                        ' (puo accadeere che browser lo stesso server su risorse differenti)
                        t_HostList.Add(t_name + "@" + t_ipAddress.ToString, t_name + "@" + t_ipAddress.ToString)
                    Catch ex As Exception
                        WriteLog("[>>>EXCEPTION<<<]" + ControlChars.NewLine + _
                                                       ex.Message + ControlChars.NewLine)
                    End Try
                Next
            Catch ex As Exception
                WriteLog("[>>>EXCEPTION<<<]" + ControlChars.NewLine + _
                                               ex.Message + ControlChars.NewLine)
            End Try
            ' The progress form is closed on the normal path only. If an exception reaches the
            ' outermost Catch, the form is left open.
            t_frminfos.Close()
            WriteLog(Boolean.TrueString)
            PopLog()
            Return t_HostList

        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Evaluates a condition string whose tokens are separated by dots, with the first token
    ''' choosing the kind. "RPN" sends the whole string to the postfix evaluator, "True" or "False"
    ''' give a constant, "IfGroupSelected.&lt;key&gt;" checks the selected groups, and
    ''' "OR.&lt;flag&gt;.&lt;flag&gt;..." ORs named installer flags. Token matching is
    ''' case-sensitive.
    ''' </summary>
    Public Function EvaluateCondition(ByVal p_globaldata As GlobalData, _
                                      ByVal p_condition As String) As Boolean

        Const BTrue As Boolean = True
        Const BFalse As Boolean = False

        Try
            PushLog()
            WriteLog("EvaluateCondition: " + p_condition)

            Dim t_tks() As String

            ' At least two tokens are required, so a bare "True" fails this check and goes to
            ' AbEnd. A form such as "True.x" passes, and the second token is then ignored.
            t_tks = p_condition.Split(CChar("."))
            If t_tks.Length < 2 Then
                AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad Condition line (length) ")
            End If

            WriteLog("Select First Op: " + t_tks(0))
            Select Case t_tks(0)

                ' The full string, including the leading "RPN", is passed on; the RPN evaluator
                ' skips token 0 itself.
                Case "RPN"                               'espressione in rpn
                    If EvaluateCondition_RPNexpression(p_globaldata, p_condition) Then
                        WriteLog(BTrue.ToString)
                        PopLog()
                        Return True
                    Else
                        WriteLog(BFalse.ToString)
                        PopLog()
                        Return False
                    End If

                ' BTrue.ToString and BFalse.ToString give "True" and "False", so the token must be
                ' spelled exactly that way.
                Case BTrue.ToString
                    WriteLog(BTrue.ToString)
                    PopLog()
                    Return True

                Case BFalse.ToString
                    WriteLog(BFalse.ToString)
                    PopLog()
                    Return False

                ' The second token is used directly as the key into UIforms.SelectedGroups. Any
                ' tokens after it are ignored.
                Case "IfGroupSelected"                   'gruppo specifico in selezione
                    If p_globaldata.UIforms.SelectedGroups.ContainsKey(t_tks(1)) Then
                        WriteLog(BTrue.ToString)
                        PopLog()
                        Return True
                    Else
                        WriteLog(BFalse.ToString)
                        PopLog()
                        Return False
                    End If

                Case "OR"                               'espressione or
                    WriteLog("ORing ...")
                    Dim t_bVal As Boolean = False
                    Dim t_itc As Integer
                    ' Every flag is evaluated, with no early stop when one is already true. An
                    ' unknown flag name is reported through AbEnd instead of counting as false.
                    ' For example, "OR.IsLocal.IsGiDeskUpdate" is True when the local installer is
                    ' in use, or when the product is GiDesk with an update-type base.
                    For t_itc = 1 To t_tks.Length - 1
                        WriteLog("ORvar: " + t_tks(t_itc))
                        Select Case t_tks(t_itc)

                            Case "IsGiDeskFull"
                                If p_globaldata.Product.GistallerProduct = e__GistallerProduct.GiDesk And _
                                   p_globaldata.Modes.GistallerType = e__GistallerType.BaseCompleta Then
                                    t_bVal = t_bVal Or BTrue
                                Else
                                    t_bVal = t_bVal Or BFalse
                                End If

                            Case "IsGiDeskUpdate"
                                If p_globaldata.Product.GistallerProduct = e__GistallerProduct.GiDesk And _
                                   p_globaldata.Modes.GistallerType = e__GistallerType.BaseAggiornamento Then
                                    t_bVal = t_bVal Or BTrue
                                Else
                                    t_bVal = t_bVal Or BFalse
                                End If

                            Case "IsLocal"
                                If p_globaldata.Modes.UseLocalInstaller = True Then
                                    t_bVal = t_bVal Or BTrue
                                Else
                                    t_bVal = t_bVal Or BFalse
                                End If

                            Case Else
                                AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, _
                                                            "Bad OR Condition Op")

                        End Select
                    Next
                    WriteLog(t_bVal.ToString)
                    PopLog()
                    Return t_bVal

                Case Else
                    AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad First Op")

            End Select

        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Evaluates a postfix expression such as "RPN.IsLocal.IsPreReqServer.OR.NOT" over a fixed
    ''' stack of Booleans. Named flags and True/False literals push a value. NOT negates the top
    ''' value. OR and AND fold the whole stack, not just the top two values, into one value at the
    ''' bottom.
    ''' </summary>
    Private Function EvaluateCondition_RPNexpression(ByVal p_globaldata As GlobalData, _
                                                     ByVal p_condition As String) As Boolean

        ' Dim t_stack(64) allocates indices 0 to 64. The check inside the loop stops further
        ' tokens once 64 values are in use.
        Dim t_stack(64) As Boolean                              'stack valutazione
        Dim t_istack As Integer = 0
        Dim t_tks() As String

        Const BTrue As Boolean = True
        Const BFalse As Boolean = False

        Try
            PushLog()
            WriteLog("EvaluateCondition_RPNexpression: " + p_condition)

            t_tks = p_condition.Split(CChar("."))
            If t_tks.Length = 0 Or t_tks.Length < 2 Then
                AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad Condition line (length)")
            End If

            WriteLog("Select First Op: " + t_tks(0))
            Dim t_xterm As Integer
            ' Token 0 is the "RPN" marker and is skipped. Evaluation starts at token 1.
            For t_xterm = 1 To t_tks.Length - 1

                ' The depth check runs before every token, operators included, so a 65th token is
                ' rejected even when it would not push anything.
                If t_istack >= 64 Then
                    AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad Condition Evaluation (stack overflow) ")
                End If

                WriteLog("t_tks(t_xterm): " + t_tks(t_xterm))
                Select Case t_tks(t_xterm)
                    Case BTrue.ToString
                        t_stack(t_istack) = BTrue
                        t_istack += 1

                    Case BFalse.ToString
                        t_stack(t_istack) = BFalse
                        t_istack += 1

                    Case "IsGiDeskFull"
                        If p_globaldata.Product.GistallerProduct = e__GistallerProduct.GiDesk And _
                           p_globaldata.Modes.GistallerType = e__GistallerType.BaseCompleta Then
                            t_stack(t_istack) = BTrue
                            t_istack += 1
                        Else
                            t_stack(t_istack) = BFalse
                            t_istack += 1
                        End If

                    Case "IsGiDeskUpdate"
                        If p_globaldata.Product.GistallerProduct = e__GistallerProduct.GiDesk And _
                           p_globaldata.Modes.GistallerType = e__GistallerType.BaseAggiornamento Then
                            t_stack(t_istack) = BTrue
                            t_istack += 1
                        Else
                            t_stack(t_istack) = BFalse
                            t_istack += 1
                        End If

                    Case "IsLocal"
                        If p_globaldata.Modes.UseLocalInstaller = True Then
                            t_stack(t_istack) = BTrue
                            t_istack += 1
                        Else
                            t_stack(t_istack) = BFalse
                            t_istack += 1
                        End If

                    Case "IsPreReqServer"
                        If p_globaldata.SetupInfos.PreReqMode = e__PreReqMode.eprereq_Server Then
                            t_stack(t_istack) = BTrue
                            t_istack += 1
                        Else
                            t_stack(t_istack) = BFalse
                            t_istack += 1
                        End If

                    ' NOT works in place on the top entry and leaves the depth unchanged. For
                    ' example, "RPN.False.NOT" leaves True at index 0.
                    Case "NOT"
                        If t_istack < 1 Then
                            AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad Condition Evaluation (stack underflow) ")
                        End If
                        WriteLog("NOTing ...")
                        t_stack(t_istack - 1) = Not t_stack(t_istack - 1)
                        WriteLog("t_stack(istack - 1): " + t_stack(t_istack - 1).ToString)

                    ' At least two values are required. Every value currently on the stack is
                    ' ORed, and the stack collapses to depth 1. For example, with False, False,
                    ' True stacked, the result is True at index 0.
                    Case "OR"
                        If t_istack < 2 Then
                            AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad Condition Evaluation (stack underflow) ")
                        End If
                        WriteLog("ORing ...")
                        Dim t_bVal As Boolean = False
                        Dim t_itc1 As Integer
                        ' The loop visits every entry with no early exit, unlike the AND branch
                        ' below.
                        For t_itc1 = t_istack - 1 To 0 Step -1
                            WriteLog("ORvalue: " + t_stack(t_itc1).ToString)
                            Select Case t_stack(t_itc1)
                                Case BTrue
                                    t_bVal = t_bVal Or BTrue
                                Case BFalse
                                    t_bVal = t_bVal Or BFalse
                            End Select
                        Next
                        t_stack(0) = t_bVal
                        t_istack = 1
                        WriteLog("t_stack(0): " + t_stack(0).ToString)

                    ' Like OR, this needs two values and collapses the whole stack to depth 1.
                    ' Here the scan from the top stops at the first False, which already fixes the
                    ' result.
                    Case "AND"
                        If t_istack < 2 Then
                            AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad Condition Evaluation (stack underflow) ")
                        End If
                        WriteLog("ANDing ...")
                        Dim t_bVal As Boolean = True
                        Dim t_itc1 As Integer
                        For t_itc1 = t_istack - 1 To 0 Step -1
                            WriteLog("ANDvalue: " + t_stack(t_itc1).ToString)
                            Select Case t_stack(t_itc1)
                                Case BTrue
                                    t_bVal = t_bVal And BTrue
                                Case BFalse
                                    t_bVal = t_bVal And BFalse
                                    Exit For
                            End Select
                        Next
                        t_stack(0) = t_bVal
                        t_istack = 1
                        WriteLog("t_stack(0): " + t_stack(0).ToString)

                    Case Else
                        AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad Term")

                End Select
            Next

            ' The result is read from index 0, the bottom of the stack. Values left above it are
            ' ignored, so "RPN.True.False" returns True.
            WriteLog(t_stack(0).ToString)
            PopLog()
            Return t_stack(0)

        Catch ex As Exception
            AbEnd(p_globaldata, 1, Nothing, GetTraceInfos(ex), ex.Message, Nothing)
            Return False
        End Try

    End Function


End Module
