' Installs and refreshes the desktop side of a GIS client for the sigla in
' ActiveGIS.InfoSiglaToInstall: the GiDesk menu ini files, Windows shortcuts, and the per-sigla
' and shared sigla.ini files. UpdateMenuFile is the entry point for the menu and shortcuts. It
' copies the menu templates, appends a menu node for the sigla, then creates desktop, Programs and
' Startup shortcuts in that order. NewSig builds the per-sigla directory structure and first-time
' ini files, and UpdateSiglaIni_Sigla later rewrites selected entries in an existing sigla.ini
' through GisIniFile.GetPut. Every step logs inside a PushLog/PopLog pair and sends any exception
' to Terminate.AbEnd. Results are chained as Booleans, so the first False stops the caller's
' sequence.
Imports GisTypeLib

Public Module DesktopMenu

    ''' <summary>
    ''' Runs the menu and shortcut steps in a fixed order and returns True only when every step
    ''' returns True. Steps that do not apply to the current installer type still return True, so
    ''' the chain continues past them.
    ''' </summary>
    Public Function UpdateMenuFile(ByVal p_GlobalData As GlobalData, ByVal p_IsOnlyAdmin As Boolean) As Boolean

        Dim t_ret As Boolean = True

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: UpdateMenuFile")
            Logging.Writelog("UseLocalInstaller: " & p_GlobalData.Modes.UseLocalInstaller.ToString)
            Logging.Writelog("IsOnlyAdmin: " & p_IsOnlyAdmin.ToString)

            ' The base menu file is copied from gisTmenubaseiniServerpath in either installer
            ' mode. Copy is called with overwrite True, so any existing local copy is replaced on
            ' each run.
            Select Case p_GlobalData.Modes.UseLocalInstaller

                Case Is = False
                    System.IO.File.Copy(p_GlobalData.Paths.gisTmenubaseiniServerpath, _
                                        p_GlobalData.Paths.GiDesk_P.gismenubaseinipath, _
                                        True)

                Case Is = True
                    System.IO.File.Copy(p_GlobalData.Paths.gisTmenubaseiniServerpath, _
                                        p_GlobalData.Paths.GiDesk_P.gismenubaseinipath, _
                                        True)

            End Select

            ' The application menu file is seeded only when it is missing, and Copy is called with
            ' overwrite False. Entries added by NewSiglaMenuEntry on earlier runs therefore
            ' survive. The source is the server template normally and the local template when
            ' UseLocalInstaller is set.
            If Not System.IO.File.Exists(p_GlobalData.Paths.GiDesk_P.gismenuappinipath) Then
                Select Case p_GlobalData.Modes.UseLocalInstaller

                    Case Is = False
                        System.IO.File.Copy(p_GlobalData.Paths.gisTmenuappiniServerpath, _
                                            p_GlobalData.Paths.GiDesk_P.gismenuappinipath, _
                                            False)

                    Case Is = True
                        System.IO.File.Copy(p_GlobalData.Paths.gisTmenuappiniLocalpath, _
                                            p_GlobalData.Paths.GiDesk_P.gismenuappinipath, _
                                            False)

                End Select
            End If

            ' NewSiglaMenuEntry reads gismenuappinipath, so it must run after the seeding copy
            ' above. The shortcut steps follow it, and any False result returns immediately
            ' without running the later steps.
            If Not NewSiglaMenuEntry(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not UpdateDesktopGidesk(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not UpdateProgramsGidesk(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not UpdateAutoStartupGidesk(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            ' Exit code 1 carries the trace and message of the exception. If AbEnd returns, the
            ' function ends without a Return, so the caller gets the Boolean default, False.
            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds an Ini_Nodo…Fine_Nodo block for the sigla to the application menu file, unless a
    ''' matching Sigla= line is already there. It rewrites the whole file so that Fine_Menu stays
    ''' the last line.
    ''' </summary>
    Private Function NewSiglaMenuEntry(ByVal p_GlobalData As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: NewSiglaMenuEntry")

            ' A missing or whitespace-only sigla name counts as nothing to install, and the method
            ' returns True so that UpdateMenuFile carries on with the shortcuts.
            If p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome Is Nothing Then
                Logging.Writelog("mDesk: null string, nessuna sigla da installare")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True

            ElseIf p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome.Trim = String.Empty Then
                Logging.Writelog("mDesk: empty string, nessuna sigla da installare")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True

            End If

            'sanatoria vecchie installazioni ... MIGRATION to runlevel
            Dim t_menureader As New System.IO.StreamReader(p_GlobalData.Paths.GiDesk_P.gismenuappinipath)
            Dim t_menutext As String
            ' Replace strips every Fine_Menu marker from the text. This makes sure the file ends
            ' up with exactly one terminator, the one written at the end of this method, even if
            ' earlier runs left several.
            t_menutext = t_menureader.ReadToEnd.Replace("Fine_Menu", String.Empty)
            t_menureader.Close()

            ' Opening the writer on the same path truncates the file. The old content survives
            ' only through t_menutext, which is why the file is read and closed first.
            Dim t_gisapplifile As New System.IO.StreamWriter(p_GlobalData.Paths.GiDesk_P.gismenuappinipath)

            ' With AutoFlush each WriteLine reaches the file at once. If an exception is raised
            ' halfway, the file already holds the lines written up to that point.
            t_gisapplifile.AutoFlush = True

            ' The old content is written back trimmed, so blank lines left where Fine_Menu was
            ' removed do not pile up at the end of the file.
            t_gisapplifile.WriteLine(t_menutext.Trim)

            ' The test looks for the sigla name followed directly by CR, LF or Fine_Nodo, so a
            ' longer name does not count as a match. For example, with Nome "ABC", the text
            ' "Sigla=ABC" followed by CRLF matches and no node is added. The text "Sigla=ABCD"
            ' does not match, because the character after ABC is D. The leading 0 adds nothing to
            ' the Or chain.
            If 0 Or _
                (t_menutext.IndexOf("Sigla=" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome & vbCr) > 0) Or _
                (t_menutext.IndexOf("Sigla=" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome & vbLf) > 0) Or _
                (t_menutext.IndexOf("Sigla=" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome & "Fine_Nodo") > 0) Then
                'skip
            Else

                t_gisapplifile.WriteLine("Ini_Nodo")
                ' The node Id is the sigla name prefixed with "S_", for example S_ABC, while Nome
                ' and Sigla hold the plain name.
                t_gisapplifile.WriteLine("Id=S_" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

                ' The parent node depends on the mode. A local installer gives APPLOC. Otherwise
                ' TerminalServiceType picks APPTSE, and its absence picks APPNET.
                If p_GlobalData.Modes.UseLocalInstaller Then
                    t_gisapplifile.WriteLine("Parent=APPLOC")
                Else
                    If p_GlobalData.ActiveGIS.TerminalServiceType Then
                        t_gisapplifile.WriteLine("Parent=APPTSE")
                    Else
                        t_gisapplifile.WriteLine("Parent=APPNET")
                    End If
                End If

                t_gisapplifile.WriteLine("Nome=" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)
                t_gisapplifile.WriteLine("Cmd=EXEAPP")
                t_gisapplifile.WriteLine("Sigla=" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

                t_gisapplifile.WriteLine("Fine_Nodo")

            End If

            ' The terminator is always written last, whether a node was added or skipped. This
            ' restores the marker removed by the Replace above.
            t_gisapplifile.WriteLine("Fine_Menu")
            t_gisapplifile.Close()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Creates the "GIS" and "Assistenza GIS" shortcuts on the desktop chosen by UserSettings, and
    ''' deletes same-named shortcuts from the other desktop scope. It does nothing for installer
    ''' types that do not get desktop links.
    ''' </summary>
    Private Function UpdateDesktopGidesk(ByVal p_GlobalData As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: UpdateDesktopGidesk")

            Dim t_apply As Boolean = False

            ' Applies for NET_FULL_CLIENT only with the local installer or the GISTOOLS product.
            ' It always applies for NET_FULL_CLIENT_WITH_LOCALS. It never applies for
            ' NET_THIN_CLIENT, NET_LOCALS_ONLY or any other type.
            Select Case p_GlobalData.Modes.GistallerType
                Case Is = GisTypeLib.Enums.e__GistallerType.NET_FULL_CLIENT

                    If p_GlobalData.Modes.UseLocalInstaller Then
                        t_apply = True
                    ElseIf p_GlobalData.Product.GistallerProduct = Enums.e__GistallerProduct.GISTOOLS Then
                        t_apply = True
                    Else
                        t_apply = False
                    End If

                Case Is = GisTypeLib.Enums.e__GistallerType.NET_FULL_CLIENT_WITH_LOCALS
                    t_apply = True

                Case Is = GisTypeLib.Enums.e__GistallerType.NET_THIN_CLIENT
                    t_apply = False

                Case Is = Enums.e__GistallerType.NET_LOCALS_ONLY
                    t_apply = False

                Case Else
                    t_apply = False

            End Select

            ' When skipped, the method returns before any file work, so shortcuts from an earlier
            ' install are neither replaced nor removed.
            If t_apply = False Then
                Logging.Writelog("mDesk: not apply, return true")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            ' The WSH shell object supplies the special-folder paths and the CreateShortcut
            ' factory used for every .lnk below.
            Dim t_WshShell As New IWshRuntimeLibrary.WshShell

            Dim t_stdcommondesk As String = String.Empty
            Dim t_stdpersonaldesk As String = String.Empty
            Dim t_shortcn_anonyms As String = String.Empty
            Dim t_shortcn_gidesk As String = String.Empty

            ' "Personal" is the scope that receives the shortcuts and "common" is the scope that
            ' gets cleaned. OnlyThisUser targets the user's desktop, and AllUsers swaps the two.
            ' Any other setting leaves both strings empty, so Path.Combine yields bare "GIS" names
            ' with no folder.
            Select Case p_GlobalData.UIforms.UIoptions.UserSettings
                Case Is = GisTypeLib.Enums.e__UserSettings.OnlyThisUser
                    t_stdpersonaldesk = t_WshShell.SpecialFolders.Item("Desktop").ToString
                    t_stdcommondesk = t_WshShell.SpecialFolders.Item("AllUsersDesktop").ToString

                Case Is = GisTypeLib.Enums.e__UserSettings.AllUsers
                    t_stdpersonaldesk = t_WshShell.SpecialFolders.Item("AllUsersDesktop").ToString
                    t_stdcommondesk = t_WshShell.SpecialFolders.Item("Desktop").ToString

            End Select

            'crea link su desktop PERSONALIZZATO
            t_shortcn_gidesk = System.IO.Path.Combine(t_stdpersonaldesk, _
                                                        "GIS")
            t_shortcn_gidesk &= ".lnk"

            ' The same file name in the opposite scope is removed first, so the icon does not
            ' appear twice on a desktop after switching between per-user and all-users installs.
            t_shortcn_anonyms = System.IO.Path.Combine(t_stdcommondesk, _
                                                        "GIS")
            t_shortcn_anonyms &= ".lnk"
            If System.IO.File.Exists(t_shortcn_anonyms) Then System.IO.File.Delete(t_shortcn_anonyms)

            Dim t_shortcut_gidesk As IWshRuntimeLibrary.IWshShortcut = _
                       DirectCast(t_WshShell.CreateShortcut(t_shortcn_gidesk), IWshRuntimeLibrary.IWshShortcut)

            t_shortcut_gidesk.TargetPath = p_GlobalData.Paths.GiDesk_P.GideskMenuExe
            ' WindowStyle 1 opens the target in a normal window.
            t_shortcut_gidesk.WindowStyle = 1 'set window Style
            t_shortcut_gidesk.Description = "Valdetia - GIS"
            ' Quote characters are stripped from giserverTmpDir, because the shortcut's
            ' WorkingDirectory must be a bare path.
            t_shortcut_gidesk.WorkingDirectory = p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace("""", String.Empty)
            ' The ", 0" suffix selects the first icon resource in the GideskMenuIco file.
            t_shortcut_gidesk.IconLocation = p_GlobalData.Paths.GiDesk_P.GideskMenuIco & ", 0"
            t_shortcut_gidesk.Arguments = "/modo:auto"
            t_shortcut_gidesk.Save()

            ' The second shortcut follows the same pattern: it is created in the target scope and
            ' removed from the other scope, this time pointing at LiveResolveExe with the TEMP
            ' folder as working directory.
            t_shortcn_gidesk = System.IO.Path.Combine(t_stdpersonaldesk, _
                                                      "Assistenza GIS")
            t_shortcn_gidesk &= ".lnk"

            t_shortcn_anonyms = System.IO.Path.Combine(t_stdcommondesk, _
                                                        "Assistenza GIS")
            t_shortcn_anonyms &= ".lnk"
            If System.IO.File.Exists(t_shortcn_anonyms) Then System.IO.File.Delete(t_shortcn_anonyms)

            Dim t_shortcut_gidesk1 As IWshRuntimeLibrary.IWshShortcut = _
                       DirectCast(t_WshShell.CreateShortcut(t_shortcn_gidesk), IWshRuntimeLibrary.IWshShortcut)

            t_shortcut_gidesk1.TargetPath = p_GlobalData.Paths.GiDesk_P.LiveResolveExe
            t_shortcut_gidesk1.WindowStyle = 1 'set window Style
            t_shortcut_gidesk1.Description = "Valdetia - Assistenza GIS"
            ' TEMP is read from the environment of the installing process, so the shortcut stores
            ' that expanded path rather than a variable.
            t_shortcut_gidesk1.WorkingDirectory = System.Environment.GetEnvironmentVariable("TEMP")
            t_shortcut_gidesk1.IconLocation = p_GlobalData.Paths.GiDesk_P.LiveResolveIco & ", 0"
            t_shortcut_gidesk1.Save()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Creates GIS, "GIS - Amministrazione" and "Assistenza GIS" shortcuts under a Valdetia folder
    ''' in the Programs menu of the scope chosen by UserSettings.
    ''' </summary>
    Private Function UpdateProgramsGidesk(ByVal p_GlobalData As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: UpdateProgramsGidesk")

            Dim t_WshShell As New IWshRuntimeLibrary.WshShell
            Dim t_stdcommonprograms As String = String.Empty
            Dim t_stdpersonalprograms As String = String.Empty
            Dim t_shortcn_gidesk As String = String.Empty
            Dim t_shortcn_anonyms As String = String.Empty

            Select Case p_GlobalData.UIforms.UIoptions.UserSettings
                Case Is = GisTypeLib.Enums.e__UserSettings.OnlyThisUser
                    t_stdpersonalprograms = t_WshShell.SpecialFolders.Item("Programs").ToString
                    t_stdcommonprograms = t_WshShell.SpecialFolders.Item("AllUsersPrograms").ToString

                Case Is = GisTypeLib.Enums.e__UserSettings.AllUsers
                    t_stdpersonalprograms = t_WshShell.SpecialFolders.Item("AllUsersPrograms").ToString
                    t_stdcommonprograms = t_WshShell.SpecialFolders.Item("Programs").ToString

            End Select

            ' Both scopes get a Valdetia subfolder name. One is the target and the other is the
            ' folder to remove.
            t_stdpersonalprograms = System.IO.Path.Combine(t_stdpersonalprograms, _
                                                           "Valdetia")
            t_stdcommonprograms = System.IO.Path.Combine(t_stdcommonprograms, _
                                                        "Valdetia")

            If Not System.IO.Directory.Exists(t_stdpersonalprograms) Then
                System.IO.Directory.CreateDirectory(t_stdpersonalprograms)
            End If
            ' The folder cleanup runs before the apply check. So even when no shortcuts are
            ' created, the target Valdetia folder is made and the opposite scope's Valdetia folder
            ' is deleted recursively, with all its contents.
            If System.IO.Directory.Exists(t_stdcommonprograms) Then System.IO.Directory.Delete(t_stdcommonprograms, True)

            Dim t_apply As Boolean = False

            ' Same decision table as the desktop step: full client only with the local installer
            ' or GISTOOLS, full-with-locals always, everything else never.
            Select Case p_GlobalData.Modes.GistallerType
                Case Is = GisTypeLib.Enums.e__GistallerType.NET_FULL_CLIENT

                    If p_GlobalData.Modes.UseLocalInstaller Then
                        t_apply = True
                    ElseIf p_GlobalData.Product.GistallerProduct = Enums.e__GistallerProduct.GISTOOLS Then
                        t_apply = True
                    Else
                        t_apply = False
                    End If

                Case Is = GisTypeLib.Enums.e__GistallerType.NET_FULL_CLIENT_WITH_LOCALS
                    t_apply = True

                Case Is = GisTypeLib.Enums.e__GistallerType.NET_THIN_CLIENT
                    t_apply = False

                Case Is = Enums.e__GistallerType.NET_LOCALS_ONLY
                    t_apply = False

                Case Else
                    t_apply = False

            End Select

            If t_apply = False Then
                Logging.Writelog("mDesk: stop apply, return true")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            'crea link su programma  PERSONALIZZATO
            t_shortcn_gidesk = System.IO.Path.Combine(t_stdpersonalprograms, _
                                                      "GIS")
            t_shortcn_gidesk &= ".lnk"

            Dim t_shortcut_gidesk As IWshRuntimeLibrary.IWshShortcut = _
                       DirectCast(t_WshShell.CreateShortcut(t_shortcn_gidesk), IWshRuntimeLibrary.IWshShortcut)

            t_shortcut_gidesk.TargetPath = p_GlobalData.Paths.GiDesk_P.GideskMenuExe
            t_shortcut_gidesk.WindowStyle = 1 'set window Style
            t_shortcut_gidesk.Description = "Valdetia - GIS"
            t_shortcut_gidesk.WorkingDirectory = p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace("""", String.Empty)
            t_shortcut_gidesk.IconLocation = p_GlobalData.Paths.GiDesk_P.GideskMenuIco & ", 0"
            t_shortcut_gidesk.Arguments = "/modo:auto"
            t_shortcut_gidesk.Save()

            'crea link su programma - GIS AMMINISTRAZIONE
            t_shortcn_gidesk = System.IO.Path.Combine(t_stdpersonalprograms, _
                                                      "GIS - Amministrazione")
            t_shortcn_gidesk &= ".lnk"

            Dim t_shortcut_gidesk2 As IWshRuntimeLibrary.IWshShortcut = _
                       DirectCast(t_WshShell.CreateShortcut(t_shortcn_gidesk), IWshRuntimeLibrary.IWshShortcut)

            ' The target is built from the SystemRoot environment variable, giving for example
            ' C:\Windows\System32\gisadmin.exe when SystemRoot is C:\Windows.
            t_shortcut_gidesk2.TargetPath = System.IO.Path.Combine(System.Environment.GetEnvironmentVariable("SystemRoot"), "System32\gisadmin.exe")
            t_shortcut_gidesk2.WindowStyle = 1 'set window Style
            t_shortcut_gidesk2.Description = "Valdetia - GIS"
            t_shortcut_gidesk2.WorkingDirectory = System.Environment.GetEnvironmentVariable("TEMP")
            t_shortcut_gidesk2.IconLocation = p_GlobalData.Paths.GiDesk_P.GideskMenuIco & ", 0"
            t_shortcut_gidesk2.Arguments = String.Empty
            t_shortcut_gidesk2.Save()

            'crea link su programma  PERSONALIZZATO
            t_shortcn_gidesk = System.IO.Path.Combine(t_stdpersonalprograms, _
                                                      "Assistenza GIS")
            t_shortcn_gidesk &= ".lnk"

            Dim t_shortcut_gidesk1 As IWshRuntimeLibrary.IWshShortcut = _
                       DirectCast(t_WshShell.CreateShortcut(t_shortcn_gidesk), IWshRuntimeLibrary.IWshShortcut)

            t_shortcut_gidesk1.TargetPath = p_GlobalData.Paths.GiDesk_P.LiveResolveExe
            t_shortcut_gidesk1.WindowStyle = 1 'set window Style
            t_shortcut_gidesk1.Description = "Valdetia - Assistenza GIS"
            t_shortcut_gidesk1.WorkingDirectory = System.Environment.GetEnvironmentVariable("TEMP")
            t_shortcut_gidesk1.IconLocation = p_GlobalData.Paths.GiDesk_P.LiveResolveIco & ", 0"
            t_shortcut_gidesk1.Arguments = String.Empty
            t_shortcut_gidesk1.Save()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Puts the "Valdetia - Avvio Automatico GIS" shortcut to GideskStartExe in the Startup folder
    ''' of the chosen scope, and deletes the same shortcut from the other scope. Unlike the desktop
    ''' and Programs steps, it runs for every installer type.
    ''' </summary>
    Private Function UpdateAutoStartupGidesk(ByVal p_GlobalData As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: UpdateAutoStartupGidesk")
            Logging.Writelog("Checking upgrade status")
            ' A gis.config directory at the root of the system drive, for example C:\gis.config,
            ' marks a machine upgraded to the newer layout. Its presence skips all Startup
            ' shortcut work and returns True.
            Dim t_gisconfigdir As String = System.Environment.GetEnvironmentVariable("SystemDrive") & "\gis.config"

            If System.IO.Directory.Exists(t_gisconfigdir) Then
                Logging.Writelog("Trovata: " & t_gisconfigdir)
                Logging.Writelog("UPGRADED A NUOVO AT -> SKIP OLD LINKS")
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            Else
                Logging.Writelog("NOT FOUND: " & t_gisconfigdir)
            End If

            Dim t_WshShell As New IWshRuntimeLibrary.WshShell

            Dim t_stdcommonstartup As String = String.Empty
            Dim t_stdpersonalstartup As String = String.Empty
            Dim t_shortcn_gidesk As String = String.Empty
            Dim t_shortcn_anonyms As String = String.Empty

            ' Here t_stdcommonstartup is the folder that receives the shortcut and
            ' t_stdpersonalstartup is the one cleaned. This is the reverse of how the common and
            ' personal names are used in the methods above. For OnlyThisUser the shortcut goes to
            ' the user's Startup folder.
            Select Case p_GlobalData.UIforms.UIoptions.UserSettings
                Case Is = GisTypeLib.Enums.e__UserSettings.OnlyThisUser
                    t_stdcommonstartup = t_WshShell.SpecialFolders.Item("Startup").ToString
                    t_stdpersonalstartup = t_WshShell.SpecialFolders.Item("AllUsersStartup").ToString

                Case Is = GisTypeLib.Enums.e__UserSettings.AllUsers
                    t_stdcommonstartup = t_WshShell.SpecialFolders.Item("AllUsersStartup").ToString
                    t_stdpersonalstartup = t_WshShell.SpecialFolders.Item("Startup").ToString

            End Select

            ' The .lnk name is fixed, and the same name is used in both scopes so the delete below
            ' finds the counterpart.
            t_shortcn_gidesk = System.IO.Path.Combine(t_stdcommonstartup, _
                                                       "Valdetia - Avvio Automatico GIS")
            t_shortcn_gidesk &= ".lnk"

            t_shortcn_anonyms = System.IO.Path.Combine(t_stdpersonalstartup, _
                                                        "Valdetia - Avvio Automatico GIS")
            t_shortcn_anonyms &= ".lnk"
            Logging.Writelog("ShortCuTempPath: " & t_shortcn_gidesk)
            Logging.Writelog("delShortCuTempPath: " & t_shortcn_anonyms)

            ' Deleting before creating means that switching between OnlyThisUser and AllUsers
            ' leaves a single auto-start entry, not two.
            If System.IO.File.Exists(t_shortcn_anonyms) Then System.IO.File.Delete(t_shortcn_anonyms)

            Dim t_shortcut_gidesk As IWshRuntimeLibrary.IWshShortcut = _
                       DirectCast(t_WshShell.CreateShortcut(t_shortcn_gidesk), IWshRuntimeLibrary.IWshShortcut)

            ' The auto-start shortcut runs GideskStartExe with no arguments, while the menu
            ' shortcuts run GideskMenuExe with /modo:auto.
            t_shortcut_gidesk.TargetPath = p_GlobalData.Paths.GiDesk_P.GideskStartExe
            t_shortcut_gidesk.WindowStyle = 1 'set window Style
            t_shortcut_gidesk.Description = "Valdetia - Avvio automatico GIS"
            t_shortcut_gidesk.WorkingDirectory = p_GlobalData.Paths.giserver_P.giserverTmpDir.Replace("""", String.Empty)
            t_shortcut_gidesk.IconLocation = p_GlobalData.Paths.GiDesk_P.GideskMenuIco & ", 0"
            t_shortcut_gidesk.Arguments = String.Empty
            t_shortcut_gidesk.Save()


            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Prepares the directories for the sigla being installed and writes its ini files the first
    ''' time. It removes the gideskINSname file for the sigla, and for local installs presets
    ''' gisroot.ini through Storage.
    ''' </summary>
    Public Function NewSig(ByVal p_GlobalData As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: NewSig")

            '.giserver.TMP
            If Not System.IO.Directory.Exists(p_GlobalData.Paths.giserver_P.giserverTmpDir) Then
                System.IO.Directory.CreateDirectory(p_GlobalData.Paths.giserver_P.giserverTmpDir)
            End If

            '.giserver.tmp\gidesk
            If Not System.IO.Directory.Exists(p_GlobalData.Paths.GiDesk_P.GiDeskDir) Then
                System.IO.Directory.CreateDirectory(p_GlobalData.Paths.GiDesk_P.GiDeskDir)
            End If

            Dim t_siglainidir As String

            ' ${sigla} in the GiDeskiniDir template is replaced by the sigla name. With Nome
            ' "ABC", a template ending in "\${sigla}" becomes "\ABC".
            t_siglainidir = p_GlobalData.Paths.GiDesk_P.GiDeskiniDir.Replace("${sigla}", p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)
            Logging.Writelog("mDesk: controllo t_siglainidir: " & t_siglainidir)

            ' The existence of the per-sigla directory is the only test for a new sigla. If the
            ' directory exists but its sigla.ini is missing, no ini is written here, and
            ' UpdateSiglaIni_Sigla then skips its update too.
            If Not System.IO.Directory.Exists(t_siglainidir) Then
                Logging.Writelog("mDesk: directory sigla assente, crea")

                If Not CreaStrutturaSigla(p_GlobalData) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If

                If Not ScriviNuovaSiglaIni(p_GlobalData) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If

            Else
                Logging.Writelog("mDesk: sigla esistente")
            End If

            'cancella gideskINSname
            Dim delshortcut As String = p_GlobalData.Paths.GiDesk_P.gideskINSname.Replace("${sigla}", p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)
            If System.IO.File.Exists(delshortcut) Then System.IO.File.Delete(delshortcut)

            Logging.Writelog("p_GlobalData.Modes.UseLocalInstaller: " & p_GlobalData.Modes.UseLocalInstaller.ToString)

            ' Only local installs get gisroot.ini preset, using gisrootLocalpath and the sigla
            ' name. A False from Storage stops NewSig with False.
            If p_GlobalData.Modes.UseLocalInstaller Then
                Logging.Writelog("IsLocal -> make gisroot.ini")
                If Not Storage.PreSet_gisrootiniLocal(p_GlobalData, p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome, p_GlobalData.Paths.gisrootLocalpath) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the per-sigla ini directory and the shared GideskGisIniDir. Both are created only
    ''' when absent, so repeated calls do nothing extra.
    ''' </summary>
    Private Function CreaStrutturaSigla(ByVal p_globaldata As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("CreaStrutturaSigla")

            Dim t_str As String

            t_str = p_globaldata.Paths.GiDesk_P.GiDeskiniDir.Replace("${sigla}", p_globaldata.ActiveGIS.InfoSiglaToInstall.Nome)
            If Not System.IO.Directory.Exists(t_str) Then
                System.IO.Directory.CreateDirectory(t_str)
            End If

            ''  La directory .giserver\gis.ini è stata spostata in 
            ''  .giserver\gidesk\ini\gis.ini

            t_str = p_globaldata.Paths.GiDesk_P.GideskGisIniDir
            If Not System.IO.Directory.Exists(t_str) Then
                System.IO.Directory.CreateDirectory(t_str)
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_globaldata, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes the per-sigla sigla.ini first and then the shared one in GideskGisIniDir. A failure
    ''' in the first skips the second.
    ''' </summary>
    Private Function ScriviNuovaSiglaIni(ByVal p_GlobalData As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: ScriviNuovaSiglaIni")

            If Not ScriviNuovaSiglaIni_Sigla(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            If Not ScriviNuovaSiglaIni_Gis(p_GlobalData) Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes a complete, new per-sigla sigla.ini from scratch, using the installer mode, COBOL
    ''' runtime settings and server name held in GlobalData.
    ''' </summary>
    Private Function ScriviNuovaSiglaIni_Sigla(ByVal p_GlobalData As GlobalData) As Boolean

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: ScriviNuovaSiglaIni_Sigla")

            Dim t_siglainidir As String

            t_siglainidir = p_GlobalData.Paths.GiDesk_P.GiDeskiniDir.Replace("${sigla}", p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)
            t_siglainidir = System.IO.Path.Combine(t_siglainidir, "sigla.ini")

            ' The StreamWriter constructor with only a path creates the file or truncates an
            ' existing one, so any previous per-sigla settings are lost. The caller reaches this
            ' only when the sigla directory was just created.
            Dim t_file As New System.IO.StreamWriter(t_siglainidir)

            t_file.WriteLine("[GISTALLER]")
            t_file.WriteLine("Versione=" & GistCoreGlobal.GistallerVersion)
            t_file.WriteLine("DataAggiornamento=" & Now.ToLongDateString)
            t_file.WriteLine("OraAggiornamento=" & Now.ToLongTimeString)


            ' The ISCOBOL section is written switched off, with On=0, and with empty connection
            ' fields and fixed debug defaults.
            t_file.WriteLine("[ISCOBOL]")
            t_file.WriteLine("On=0")
            t_file.WriteLine("iscclient=")
            t_file.WriteLine("args=")
            t_file.WriteLine("hostname=")
            t_file.WriteLine("localconfig=")
            t_file.WriteLine("look=")
            t_file.WriteLine("port=")
            t_file.WriteLine("program=")
            t_file.WriteLine("remoteconfig=")
            t_file.WriteLine("Debug=0")
            t_file.WriteLine("DebugPrefix=C:\src")
            t_file.WriteLine("DebugPort=9999")

            t_file.WriteLine("[GIDESK]")
            ' The local installer writes TipoClient=AcuCVM with Connessione=LA. Network installs
            ' write TipoClient=AcuThin with Connessione=RA.
            If p_GlobalData.Modes.UseLocalInstaller Then
                t_file.WriteLine("TipoClient=AcuCVM")
                t_file.WriteLine("Connessione=LA")
            Else
                t_file.WriteLine("TipoClient=AcuThin")
                t_file.WriteLine("Connessione=RA")
            End If

            t_file.WriteLine("ScreenMode=0")
            t_file.WriteLine("Gistart=1")

            t_file.WriteLine("[giserver]")
            ' NomeServer comes from the server name or IP entered in the UI, and IPserver is left
            ' empty.
            t_file.WriteLine("NomeServer=" & p_GlobalData.UIforms.NomeIpServer)
            t_file.WriteLine("IPserver=")

            t_file.WriteLine("[GISTUDIO]")
            t_file.WriteLine("GIStmpNetPath=")
            ' The ${...} tokens are written literally. This method does not expand them, so
            ' whatever reads the file must resolve them.
            t_file.WriteLine("DiscoLavoro=${GISTEMPDISK}")
            t_file.WriteLine("DirLavoro=${GISTEMP}\GIS.tmp\${sigla}\${SESSIONNAME}\TEMP")
            t_file.WriteLine("PCLViewCmd=${GISYSTEM}\Pcl\sview.exe")
            t_file.WriteLine("PCLViewParms=")

            t_file.WriteLine("[ACUCORP]")

            ' Only the five listed COBOL version numbers are accepted, each written back as the
            ' same text. Any other value goes to AbEnd with internal error #8.
            Select Case p_GlobalData.UpdatingCOBOL.Version
                Case Is = 7032
                    t_file.WriteLine("Version=7032")

                Case Is = 8032
                    t_file.WriteLine("Version=8032")

                Case Is = 9032
                    t_file.WriteLine("Version=9032")

                Case Is = 9232
                    t_file.WriteLine("Version=9232")

                Case Is = 10032
                    t_file.WriteLine("Version=10032")
                Case Else
                    Call Terminate.AbEnd(p_GlobalData, _
                                         Konstants.k__TERMINATE_CriticalError, _
                                         Nothing, _
                                         Nothing, _
                                         Nothing, _
                                         "[>>> Gistaller Internal Error <<<] #8#")
            End Select

            t_file.WriteLine("VersionFolder=" & p_GlobalData.UpdatingCOBOL.VersionFolder)

            ' The thin-client command is AcuThinDir followed by bin and acuthin.exe, joined with
            ' konstants.k__dsp.
            t_file.WriteLine("ComandoThin=" & _
                             p_GlobalData.UpdatingCOBOL.AcuThinDir & konstants.k__dsp & "bin" & konstants.k__dsp & "acuthin.exe")

            ' Version 7032 gets only "<connection> -w <sigla>". The other listed versions prefix
            ' "--accept --register". An unknown version goes to AbEnd with error #9.
            Select Case p_GlobalData.UpdatingCOBOL.Version
                Case Is = 7032
                    t_file.WriteLine("OpzioniThin=<connection> -w " & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

                Case Is = 8032
                    t_file.WriteLine("OpzioniThin=--accept --register <connection> -w " & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

                Case Is = 9032
                    t_file.WriteLine("OpzioniThin=--accept --register <connection> -w " & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

                Case Is = 9232
                    t_file.WriteLine("OpzioniThin=--accept --register <connection> -w " & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

                Case Is = 10032
                    t_file.WriteLine("OpzioniThin=--accept --register <connection> -w " & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)

                Case Else
                    Call Terminate.AbEnd(p_GlobalData, _
                                         Konstants.k__TERMINATE_CriticalError, _
                                         Nothing, _
                                         Nothing, _
                                         Nothing, _
                                         "[>>> Gistaller Internal Error <<<] #9#")
            End Select

            ' PortaThin is written from the port loaded from the acu ini data, converted with
            ' ToString.
            t_file.WriteLine("PortaThin=" & p_GlobalData.Ini.GISacuini.PortaAthin.ToString)
            t_file.WriteLine("ComandoCVM=" & _
                             p_GlobalData.UpdatingCOBOL.AcuRunDir & konstants.k__dsp & "bin" & konstants.k__dsp & "wrun32.exe")

            Dim t_str As String
            ' The CVM options are "-c", the ACURTiniPath resolved by Aliaser with system
            ' substitution, "-w", and the COBOL load name. For example, a resolved
            ' "D:/acu/cblconfig" and load name "gisload" give "-c D:\acu\cblconfig -w gisload"
            ' after the slash replacement.
            t_str = "-c " & _
                    Aliaser.SynResolver(p_GlobalData.Product.PackProdottoAttivo.ACURTiniPath, _
                                        p_GlobalData, _
                                        GisTypeLib.Enums.e__TipoSubst.Sistema) & _
                    " -w " & _
                    p_GlobalData.Product.PackProdottoAttivo.COBOLLOADnome
            ' Every forward slash becomes a backslash, including any inside the load name.
            t_str = t_str.Replace("/", "\")
            t_file.WriteLine("OpzioniCVM=" & t_str)


            ' GisRoot and ServiceType are written as they are, even when not using the local
            ' installer; ServiceType uses Boolean.ToString.
            t_file.WriteLine("[GISlocal]")
            t_file.WriteLine("GisRoot=" & p_GlobalData.Paths.gisrootLocalpath)
            t_file.WriteLine("[GISTERMINAL]")
            t_file.WriteLine("ServiceType=" & p_GlobalData.ActiveGIS.TerminalServiceType.ToString)
            t_file.Close()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes a fresh shared sigla.ini in GideskGisIniDir. It stamps the installer version and time
    ''' and sets fixed GIDESK and GIDESKTECNO version entries that UpdateSiglaIni_Gis later
    ''' replaces.
    ''' </summary>
    Private Function ScriviNuovaSiglaIni_Gis(ByVal p_GlobalData As GlobalData) As Boolean

        Dim t_gisinidir As String

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: ScriviNuovaSiglaIni_Gis")

            t_gisinidir = p_GlobalData.Paths.GiDesk_P.GideskGisIniDir
            t_gisinidir = System.IO.Path.Combine(t_gisinidir, "sigla.ini")

            Dim t_file As New System.IO.StreamWriter(t_gisinidir)

            t_file.WriteLine("[GISTALLER]")
            t_file.WriteLine("Versione=" & GistCoreGlobal.GistallerVersion)
            t_file.WriteLine("DataAggiornamento=" & Now.ToLongDateString)
            t_file.WriteLine("OraAggiornamento=" & Now.ToLongTimeString)

            Logging.Writelog("mDesk: Assume minimal client")

            t_file.WriteLine("[GIDESK]")

            t_file.WriteLine("Versione=3.5.0.0")
            t_file.WriteLine("VersionFileTime=0")

            t_file.WriteLine("[GIDESKTECNO]")

            t_file.WriteLine("Versione=3.5.0.0")
            t_file.WriteLine("VersionFileTime=0")

            t_file.Close()

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites selected entries of an existing per-sigla sigla.ini and refreshes the shared one.
    ''' p_ClientSigName picks a sigla other than the one being installed, and p_ApplicationInfo
    ''' enables the OpzioniCVM rewrite.
    ''' </summary>
    Public Function UpdateSiglaIni_Sigla(ByVal p_GlobalData As GlobalData, _
                                         ByVal p_ApplicationInfo As Boolean, _
                                         Optional ByVal p_ClientSigName As String = Nothing) As Boolean
        Dim t_temp As String

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: UpdateSiglaIni_Sigla")

            Dim t_p As String = String.Empty
            Dim t_sigladir As String = String.Empty
            Dim t_signame As String = String.Empty
            Dim t_str As String = String.Empty

            Logging.Writelog("p_ApplicationInfo: " & p_ApplicationInfo.ToString)

            ' Without p_ClientSigName, both the ini directory and the sigla name used in
            ' OpzioniThin come from InfoSiglaToInstall.Nome. With it, both come from that name
            ' instead.
            If p_ClientSigName Is Nothing Then
                Logging.Writelog("p_ClientSigName is nothing")
                t_sigladir = p_GlobalData.Paths.GiDesk_P.GiDeskiniDir.Replace("${sigla}", p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)
                t_signame = p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome

            Else
                Logging.Writelog("use p_ClientSigName: " & p_ClientSigName)
                t_sigladir = p_GlobalData.Paths.GiDesk_P.GiDeskiniDir.Replace("${sigla}", p_ClientSigName)
                t_signame = p_ClientSigName

            End If

            Logging.Writelog("t_sigladir: " & t_sigladir)
            Logging.Writelog("t_signame.: " & t_signame)

            Dim t_siglaIniPath As String = System.IO.Path.Combine(t_sigladir, "sigla.ini")

            ' A missing sigla.ini is treated as a sigla not yet set up and returns True with
            ' nothing changed. NewSig is the path that creates the file.
            If Not System.IO.File.Exists(t_siglaIniPath) Then
                Logging.Writelog("Assume new sig, not found: " & t_siglaIniPath)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If


            'MODIFICA IL FILE DI INI ESISTENTE

            Logging.Writelog("p_GlobalData.Modes.GistallerType: " & p_GlobalData.Modes.GistallerType.ToString)

            ' Every installer type except NET_LOCALS_ONLY refreshes the shared ini here. For those
            ' types UpdateSiglaIni_Gis runs a second time after the commit below.
            Select Case p_GlobalData.Modes.GistallerType
                Case Is <> GisTypeLib.Enums.e__GistallerType.NET_LOCALS_ONLY
                    If Not UpdateSiglaIni_Gis(p_GlobalData) Then
                        Logging.Writelog(Boolean.FalseString)
                        Logging.PopLog()
                        Return False
                    End If
            End Select

            ' The GetPut object is driven by setting FileName, SectionName, EntryName and
            ' DefaultValue or SetValue, then calling GetValue or PutValue. The single Commit near
            ' the end finishes the batch.
            Dim t_gpps As New GisIniFile.GetPut

            With t_gpps

                .FileName = t_siglaIniPath
                .SectionName = "ACUCORP"

                'sempre aggiornati !!
                .EntryName = "ComandoCVM"
                .DefaultValue = String.Empty
                .SetValue = p_GlobalData.UpdatingCOBOL.AcuRunDir & konstants.k__dsp & "bin" & konstants.k__dsp & "wrun32.exe"
                .PutValue()

                .EntryName = "ComandoThin"
                .DefaultValue = String.Empty
                .SetValue = p_GlobalData.UpdatingCOBOL.AcuThinDir & konstants.k__dsp & "bin" & konstants.k__dsp & "acuthin.exe"
                .PutValue()

                Dim t_SIA As String

                ' OpzioniCVM is rebuilt only for application info. With no GisAppliRootPath, the
                ' rebuild happens only for the local installer. With a path, it happens unless the
                ' path contains a forward slash, which the code treats as a Unix-style root.
                If p_ApplicationInfo = True Then

                    If p_GlobalData.Ini.gisrootini.GisAppliRootPath Is Nothing Then
                        If p_GlobalData.Modes.UseLocalInstaller Then
                            Logging.Writelog("FORCE CVM update for .UseLocalInstaller declared applinfo")
                            .EntryName = "OpzioniCVM"
                            .DefaultValue = "?"
                            t_SIA = .GetValue.ToLower
                            t_temp = String.Empty
                            Dim t_wd As Integer = 0
                            ' A Boolean Or-ed into an Integer becomes -1 when True, so t_wd is
                            ' nonzero if any of " -d", " -wd" or " -dw" appears in the lowercased
                            ' old value. For example, "-c x -d -w gisload" keeps the " -d -w "
                            ' separator, and "-c x -w gisload" gets " -w ".
                            t_wd = t_wd Or t_SIA.IndexOf(" -d") >= 0
                            t_wd = t_wd Or t_SIA.IndexOf(" -wd") >= 0
                            t_wd = t_wd Or t_SIA.IndexOf(" -dw") >= 0

                            If t_wd Then
                                t_temp = " -d -w "
                            Else
                                t_temp = " -w "
                            End If

                            Logging.Writelog("Setting ACURTiniPath for CVM: " & p_GlobalData.Product.PackProdottoAttivo.ACURTiniPath)
                            t_str = "-c " & _
                                    Aliaser.SynResolver(p_GlobalData.Product.PackProdottoAttivo.ACURTiniPath, _
                                                        p_GlobalData, _
                                                        GisTypeLib.Enums.e__TipoSubst.Sistema) & _
                                    t_temp & _
                                    p_GlobalData.Product.PackProdottoAttivo.COBOLLOADnome
                            t_str = t_str.Replace("/", "\")
                            .DefaultValue = String.Empty
                            .SetValue = t_str
                            .PutValue()
                        End If

                    Else
                        'unxos .. noo
                        If p_GlobalData.Ini.gisrootini.GisAppliRootPath.IndexOf("/") >= 0 Then
                            Logging.Writelog("GisAppliRootPath is unxos, No CVM update")
                        Else
                            Logging.Writelog("FORCE CVM update for applinfo")
                            .EntryName = "OpzioniCVM"
                            .DefaultValue = "?"
                            t_SIA = .GetValue.ToLower
                            t_temp = String.Empty
                            Dim t_wd As Integer = 0
                            t_wd = t_wd Or t_SIA.IndexOf(" -d") >= 0
                            t_wd = t_wd Or t_SIA.IndexOf(" -wd") >= 0
                            t_wd = t_wd Or t_SIA.IndexOf(" -dw") >= 0

                            If t_wd Then
                                t_temp = " -d -w "
                            Else
                                t_temp = " -w "
                            End If

                            Logging.Writelog("Setting ACURTiniPath for CVM: " & p_GlobalData.Product.PackProdottoAttivo.ACURTiniPath)
                            t_str = "-c " & _
                                    Aliaser.SynResolver(p_GlobalData.Product.PackProdottoAttivo.ACURTiniPath, _
                                                        p_GlobalData, _
                                                        GisTypeLib.Enums.e__TipoSubst.Sistema) & _
                                    t_temp & _
                                    p_GlobalData.Product.PackProdottoAttivo.COBOLLOADnome
                            t_str = t_str.Replace("/", "\")
                            .DefaultValue = String.Empty
                            .SetValue = t_str
                            .PutValue()
                        End If
                    End If
                End If

                ' The thin-client options and port are maintained only for network installs. Local
                ' installs keep whatever OpzioniThin and PortaThin already hold.
                If Not p_GlobalData.Modes.UseLocalInstaller Then

                    .EntryName = "OpzioniThin"
                    .DefaultValue = "?"
                    t_SIA = .GetValue.ToLower

                    t_temp = String.Empty
                    Dim t_wd As Integer = 0
                    t_wd = t_wd Or t_SIA.IndexOf(" -d") >= 0
                    t_wd = t_wd Or t_SIA.IndexOf(" -wd") >= 0
                    t_wd = t_wd Or t_SIA.IndexOf(" -dw") >= 0

                    If t_wd Then
                        t_temp = " -d -w "
                    Else
                        t_temp = " -w "
                    End If

                    .DefaultValue = String.Empty

                    ' OpzioniThin is rebuilt from scratch for the version, keeping only the -d
                    ' choice detected above. For example, version 9032 with old " -d -w ABC" and
                    ' signame ABC gives "--accept --register <connection> -d -w ABC".
                    Select Case p_GlobalData.UpdatingCOBOL.Version
                        Case Is = 7032
                            .SetValue = "<connection>" & t_temp & t_signame

                        Case Is = 8032
                            .SetValue = "--accept --register <connection>" & t_temp & t_signame

                        Case Is = 9032
                            .SetValue = "--accept --register <connection>" & t_temp & t_signame

                        Case Is = 9232
                            .SetValue = "--accept --register <connection>" & t_temp & t_signame

                        Case Is = 10032
                            .SetValue = "--accept --register <connection>" & t_temp & t_signame

                        Case Else
                            Call Terminate.AbEnd(p_GlobalData, _
                                                 Konstants.k__TERMINATE_CriticalError, _
                                                 Nothing, _
                                                 Nothing, _
                                                 Nothing, _
                                                 "[>>> Gistaller Internal Error <<<]  #8#")
                    End Select

                    .PutValue()

                    ' PortaThin is overwritten with the current port. The "16001" default plays no
                    ' part in a put.
                    .EntryName = "PortaThin"
                    .DefaultValue = "16001"
                    .SetValue = p_GlobalData.Ini.GISacuini.PortaAthin.ToString
                    .PutValue()

                End If

                ' The stored Version follows the current COBOL version. 0 maps to "7032", the five
                ' listed values map to themselves, and anything else is stored as "0".
                .EntryName = "Version"
                .DefaultValue = "7032"
                t_p = .GetValue

                Select Case p_GlobalData.UpdatingCOBOL.Version
                    Case Is = 0
                        .SetValue = "7032"
                    Case Is = 7032
                        .SetValue = "7032"
                    Case Is = 8032
                        .SetValue = "8032"
                    Case Is = 9032
                        .SetValue = "9032"
                    Case Is = 9232
                        .SetValue = "9232"
                    Case Is = 10032
                        .SetValue = "10032"
                    Case Else
                        .SetValue = "0"
                End Select
                .PutValue()

                ' VersionFolder is always overwritten with the current runtime folder.
                .EntryName = "VersionFolder"
                .DefaultValue = "700"
                t_p = .GetValue()
                .SetValue = p_GlobalData.UpdatingCOBOL.VersionFolder
                .PutValue()

                ' ScreenMode, Gistart, GIStmpNetPath and ServiceType are written only when
                ' GetValue returns the "?" default. An existing choice is never replaced, while a
                ' missing entry gets the default shown.
                .SectionName = "GIDESK"
                .EntryName = "ScreenMode"
                .DefaultValue = "?"
                t_p = .GetValue()
                If t_p = "?" Then
                    .SetValue = "0"
                    .PutValue()
                End If

                .SectionName = "GIDESK"
                .EntryName = "Gistart"
                .DefaultValue = "?"
                t_p = .GetValue()
                If t_p = "?" Then
                    .SetValue = "1"
                    .PutValue()
                End If

                ' Gistart is read after the fill-in above, so a file that lacked it counts as "1"
                ' from here on.
                .SectionName = "GIDESK"
                .EntryName = "Gistart"
                .DefaultValue = "?"
                Dim t_gistart As String = .GetValue

                ' NomeServer is always replaced with the UI server name, and IPserver is always
                ' cleared, unlike the fill-only entries around them.
                .SectionName = "giserver"
                .EntryName = "NomeServer"
                .SetValue = p_GlobalData.UIforms.NomeIpServer
                .PutValue()

                .SectionName = "giserver"
                .EntryName = "IPserver"
                .SetValue = String.Empty
                .PutValue()

                .SectionName = "GISTUDIO"
                .EntryName = "GIStmpNetPath"
                .DefaultValue = "?"
                t_p = .GetValue()
                If t_p = "?" Then
                    .SetValue = String.Empty
                    .PutValue()
                End If

                .SectionName = "GISTERMINAL"
                .EntryName = "ServiceType"
                .DefaultValue = "?"
                t_p = .GetValue()
                If t_p = "?" Then
                    .SetValue = p_GlobalData.ActiveGIS.TerminalServiceType.ToString
                    .PutValue()
                End If

                ' With Gistart=1 on a network install, "--nosplash" is put before "<connection>"
                ' when IndexOf gives -1, that is, when it is absent. For example, "--accept
                ' --register <connection> -w ABC" becomes "--accept --register --nosplash
                ' <connection> -w ABC".
                If t_gistart = "1" And Not p_GlobalData.Modes.UseLocalInstaller Then
                    .SectionName = "ACUCORP"
                    .EntryName = "OpzioniThin"
                    .DefaultValue = "?"
                    t_p = .GetValue()
                    If t_p.IndexOf("--nosplash") < 2 Then
                        t_p = t_p.Replace("<connection>", "--nosplash <connection>")
                    End If
                    .SetValue = t_p
                    .PutValue()

                Else
                    ' Otherwise every "--nosplash " with its trailing space is removed, so the
                    ' splash returns when Gistart is not 1 or the install is local.
                    .SectionName = "ACUCORP"
                    .EntryName = "OpzioniThin"
                    .DefaultValue = "?"
                    t_p = .GetValue()
                    t_p = t_p.Replace("--nosplash ", String.Empty)
                    .SetValue = t_p
                    .PutValue()

                End If

                ' A failed Commit goes to AbEnd as a critical error tagged UNCOMMITTED.
                If Not .Commit() Then
                    Call Terminate.AbEnd(p_GlobalData, _
                                         Konstants.k__TERMINATE_CriticalError, _
                                         Nothing, _
                                         Nothing, _
                                         Nothing, _
                                         "[>>>UNCOMMITTED<<<]")
                End If

            End With

            Logging.Writelog("t_gpps.IsLastOpOk: " & t_gpps.IsLastOpOk.ToString)
            ' The result follows IsLastOpOk from GetPut. Only on success is the shared ini
            ' refreshed once more, and that refresh's result decides the return value.
            If Not t_gpps.IsLastOpOk Then
                Logging.Writelog(Boolean.FalseString)
                Logging.PopLog()
                Return False
            Else
                If Not UpdateSiglaIni_Gis(p_GlobalData) Then
                    Logging.Writelog(Boolean.FalseString)
                    Logging.PopLog()
                    Return False
                End If
                Logging.PopLog()
                Return True
            End If

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates the shared sigla.ini in GideskGisIniDir. It sets the GIDESK and GIDESKTECNO version
    ''' entries by installer type, then always restamps the installer version, date, time and server
    ''' name.
    ''' </summary>
    Private Function UpdateSiglaIni_Gis(ByVal p_GlobalData As GlobalData) As Boolean

        Dim t_gisinidir As String

        Try

            Logging.PushLog()
            Logging.Writelog("mDesk: UpdateSiglaIni_Gis")

            t_gisinidir = p_GlobalData.Paths.GiDesk_P.GideskGisIniDir
            t_gisinidir = System.IO.Path.Combine(t_gisinidir, "sigla.ini")

            Logging.Writelog("p_GlobalData.Modes.GistallerType: " & p_GlobalData.Modes.GistallerType.ToString)
            Logging.Writelog("p_GlobalData.Product.PackProdottoAttivo.Name: " & p_GlobalData.Product.PackProdottoAttivo.Name)
            Logging.Writelog("p_GlobalData.Product.PackProdottoAttivo.PackDesc: " & p_GlobalData.Product.PackProdottoAttivo.PackDesc)
            Logging.Writelog("p_GlobalData.Product.PackProdottoAttivo.BundleDesc: " & p_GlobalData.Product.PackProdottoAttivo.BundleDesc)

            Dim t_gpps As New GisIniFile.GetPut

            With t_gpps

                .FileName = t_gisinidir

                ' Full clients store the product version in both sections, or V_GiDeskForLocals
                ' when local, with VersionFileTime forced to "0". Thin clients store version and
                ' FileTime in one section only.
                Select Case p_GlobalData.Modes.GistallerType
                    Case Is = Enums.e__GistallerType.NET_FULL_CLIENT
                        Logging.Writelog("mDesk: fullclient -> NO more time update")
                        .SectionName = "GIDESK"
                        .EntryName = "Versione"

                        If p_GlobalData.Modes.UseLocalInstaller Then
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.V_GiDeskForLocals
                        Else
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.V_product
                        End If
                        .PutValue()

                        .SectionName = "GIDESK"
                        .EntryName = "VersionFileTime"
                        .SetValue = "0"
                        .PutValue()

                        .SectionName = "GIDESKTECNO"
                        .EntryName = "Versione"

                        If p_GlobalData.Modes.UseLocalInstaller Then
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.V_GiDeskForLocals
                        Else
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.V_product
                        End If
                        .PutValue()

                        .SectionName = "GIDESKTECNO"
                        .EntryName = "VersionFileTime"
                        .SetValue = "0"
                        .PutValue()


                    Case Is = Enums.e__GistallerType.NET_THIN_CLIENT

                        ' The TECNO section is picked only when BundleDesc equals this exact text,
                        ' parentheses included. Any other bundle updates the standard GIDESK
                        ' section.
                        If p_GlobalData.Product.PackProdottoAttivo.BundleDesc = "(GIS - componenti sistema Windows)" Then
                            Logging.Writelog("mDesk: updating TECNO")
                            .SectionName = "GIDESKTECNO"
                            .EntryName = "Versione"
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.V_product
                            .PutValue()

                            .SectionName = "GIDESKTECNO"
                            .EntryName = "VersionFileTime"
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.FileTime
                            .PutValue()

                        Else
                            Logging.Writelog("mDesk: updating standard")
                            .SectionName = "GIDESK"
                            .EntryName = "Versione"
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.V_product
                            .PutValue()

                            .SectionName = "GIDESK"
                            .EntryName = "VersionFileTime"
                            .SetValue = p_GlobalData.Product.PackProdottoAttivo.FileTime
                            .PutValue()

                        End If

                    ' Other installer types touch the version sections only when the shared ini
                    ' file does not exist, seeding GIDESK at 3.4.0000.0000 and GIDESKTECNO at
                    ' 3.5.0000.0000.
                    Case Else
                        If Not System.IO.File.Exists(t_gisinidir) Then
                            .SectionName = "GIDESK"
                            .EntryName = "Versione"
                            .SetValue = "3.4.0000.0000"
                            .PutValue()

                            .SectionName = "GIDESK"
                            .EntryName = "VersionFileTime"
                            .SetValue = "0"
                            .PutValue()

                            .SectionName = "GIDESKTECNO"
                            .EntryName = "Versione"
                            .SetValue = "3.5.0000.0000"
                            .PutValue()

                            .SectionName = "GIDESKTECNO"
                            .EntryName = "VersionFileTime"
                            .SetValue = "0"
                            .PutValue()

                        End If
                End Select

                ' The GISTALLER stamp and NomeServer are written for every installer type, so even
                ' the Case Else path with an existing file changes these entries.
                .SectionName = "GISTALLER"
                .EntryName = "DataAggiornamento"
                .SetValue = Now.ToLongDateString
                .PutValue()

                .SectionName = "GISTALLER"
                .EntryName = "OraAggiornamento"
                .SetValue = Now.ToLongTimeString
                .PutValue()

                .SectionName = "GISTALLER"
                .EntryName = "Versione"
                .SetValue = GistCoreGlobal.GistallerVersion
                .PutValue()

                .SectionName = "giserver"
                .EntryName = "NomeServer"
                .SetValue = p_GlobalData.UIforms.NomeIpServer
                .PutValue()

                ' GIDESK Versione is read before and after Commit and both reads are logged, so
                ' the log shows whether the committed value matches what was set.
                .SectionName = "GIDESK"
                .EntryName = "Versione"
                .DefaultValue = String.Empty
                Logging.Writelog("PreCommit gidesk version: " & .GetValue)

                If Not .Commit() Then
                    Call Terminate.AbEnd(p_GlobalData, _
                                         Konstants.k__TERMINATE_CriticalError, _
                                         Nothing, _
                                         Nothing, _
                                         Nothing, _
                                         "[>>>UNCOMMITTED<<<]")
                End If

                .FileName = t_gisinidir
                .SectionName = "GIDESK"
                .EntryName = "Versione"
                .DefaultValue = String.Empty
                Logging.Writelog("PostCommit gidesk version: " & .GetValue)

            End With

            Logging.Writelog("t_gpps.IsLastOpOk: " & t_gpps.IsLastOpOk.ToString)
            Logging.PopLog()
            ' The return value is GetPut's last-operation flag, which here belongs to the
            ' post-commit read rather than to the Commit call.
            Return t_gpps.IsLastOpOk

        Catch ex As Exception

            Call Terminate.AbEnd(p_GlobalData, _
                                 1, _
                                 Nothing, _
                                 Terminate.GetTraceInfos(ex), _
                                 ex.Message)
        End Try

    End Function

End Module
