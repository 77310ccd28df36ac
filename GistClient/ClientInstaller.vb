''' <summary>
''' Installs the client side of the active product in one fixed sequence driven by RunInstall. Each
''' archive of the active pack is classified as skipped, standard or managed, and a progress form
''' shows progress for the pack and for the current archive. A standard archive has its target
''' folder cleared or pruned, is unzipped and may then run a setup program; a managed one goes to an
''' install manager and falls back to standard. RunInstall then updates menu and sigla files, writes
''' the version files, updates and possibly sets back the COBOL record, calls SetSystemVar_JCLIENT
''' and SetWindowsInfo4Client, optionally runs the TMY calls, grants folder rights and clears
''' per-user compatibility entries. Every step returns False to stop the chain, unexpected
''' exceptions go to Terminate.AbEnd, and all steps share one GlobalData instance, including flags
''' such as MustRebootAtEnd.
''' </summary>
Public Module ClientInstaller

	''' <summary>
	''' Registry paths opened under HKEY_CURRENT_USER by ResetRunAsAdmin_OneKey; in both keys
	''' Windows keeps per-program compatibility data as values named by the program's full path, so
	''' deleting such a value drops the stored setting for that executable.
	''' </summary>
	Const baseKeyStore As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Compatibility Assistant\Store"
	Const baseKeyLayers As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers"
	Public m_SelectedServer As String = String.Empty

	Public Function RunInstall(ByVal p_GlobalData As GistCore.GlobalData) As Boolean

		Try
			' Each PushLog in this module is paired with a PopLog before every normal Return, so
			' any added early return needs its own PopLog to keep the log nesting balanced.
			GistCore.Logging.PushLog()

			GistCore.Logging.Writelog("GistClient RunInstall")
			GistCore.Logging.Writelog("gislive: " & p_GlobalData.GistSettings.GisLive.IsOn.ToString)

			' The steps run strictly in order and the first one returning False ends the install
			' with False; nothing already done is rolled back. NewSig runs before the wait form
			' exists, so its failure path has no form to close.
			If NewSig(p_GlobalData) = False Then
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			' Archive processing owns its own progress form; the wait form is created only after
			' it returns, so the wait form appears once that work is done.
			If Arkives_ProcessInstallation(p_GlobalData) = False Then
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If


			' The wait form is shown modelessly and kept painted with Activate and Refresh between
			' steps, because the work runs on the UI thread; every False return below closes it
			' first.
			Dim l_frmWait As New frm_Wait
			l_frmWait.txt_InfoRem.Text = "Aggiornamento ..."
			l_frmWait.Show()
			l_frmWait.Activate()
			l_frmWait.Refresh()

			' Menu and sigla files are updated before the version files are written, so a failure
			' here leaves v_server.ini and dvd.ini untouched.
			If UpdateClientInfos(p_GlobalData) = False Then
				l_frmWait.Close()
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			l_frmWait.Activate()
			l_frmWait.Refresh()

			If SetClientVersion(p_GlobalData) = False Then
				l_frmWait.Close()
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			l_frmWait.Activate()
			l_frmWait.Refresh()

			' The COBOL record is updated first and SetBackCobolVersion may then set it back,
			' depending on installer type and layout; swapping these two calls would change the
			' final record.
			If GistCore.Storage.Update_GISTALLERSYS_COBOL(p_GlobalData) = False Then
				l_frmWait.Close()
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			l_frmWait.Activate()
			l_frmWait.Refresh()

			If SetBackCobolVersion(p_GlobalData) = False Then
				l_frmWait.Close()
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			l_frmWait.Activate()
			l_frmWait.Refresh()

			If GistHelperSharp.SharpHelperFx.SetSystemVar_JCLIENT(p_GlobalData, GistCore.Logging.GistallerLogFile) = False Then
				l_frmWait.Close()
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If


			l_frmWait.Activate()
			l_frmWait.Refresh()
			If SysinfoHelper.SetWindowsInfo4Client(p_GlobalData) = False Then
				l_frmWait.Close()
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			' GetSysinfoFromServer, RepackTly and PostTMY run only when bTMYenabled is set, in
			' that order, and any False stops the install like the steps above.
			If p_GlobalData.bTMYenabled Then

				GistCore.Logging.Writelog("Running TMY !!")

				l_frmWait.Activate()
				l_frmWait.Refresh()
				If SysinfoHelper.GetSysinfoFromServer(p_GlobalData) = False Then
					l_frmWait.Close()
					GistCore.Logging.Writelog(Boolean.FalseString)
					GistCore.Logging.PopLog()
					Return False
				End If

				l_frmWait.Activate()
				l_frmWait.Refresh()
				If SysinfoHelper.RepackTly(p_GlobalData) = False Then
					l_frmWait.Close()
					GistCore.Logging.Writelog(Boolean.FalseString)
					GistCore.Logging.PopLog()
					Return False
				End If

				l_frmWait.Activate()
				l_frmWait.Refresh()
				If SysinfoHelper.PostTMY(p_GlobalData) = False Then
					l_frmWait.Close()
					GistCore.Logging.Writelog(Boolean.FalseString)
					GistCore.Logging.PopLog()
					Return False
				End If


			End If

			GistCore.Logging.Writelog("(RE)assign rights, recur not used ")

			' The array has five slots (upper bound 4) but only indices 0 and 1 are filled and
			' visited by the loop; a folder missing on disk is skipped without error.
			Dim l_rightsdirs(4) As String
			l_rightsdirs(0) = p_GlobalData.Paths.GiDesk_P.GiDeskDir
			l_rightsdirs(1) = p_GlobalData.Paths.giserver_P.giserver

			Dim l_seq As Int32
			For l_seq = 0 To 1
				l_frmWait.Activate()
				l_frmWait.Refresh()
				GistCore.Logging.Writelog("dir: " & l_rightsdirs(l_seq))

				If System.IO.Directory.Exists(l_rightsdirs(l_seq)) = True Then
					GistCore.Logging.Writelog("set Full Control to Admin ... ")
					GisHelperFx.CommonFX.CFX_SetAdminGroupRights(l_rightsdirs(l_seq), False)
					GistCore.Logging.Writelog("set Full Control to Users ... ")
					GisHelperFx.CommonFX.CFX_SetUserGroupRights(l_rightsdirs(l_seq), False)
				End If
			Next

			' Runs after rights are granted and before any GisLive program is launched; its
			' Boolean result is ignored, so registry exceptions reach AbEnd through its own Catch
			' instead of stopping here.
			ResetRunAsAdmin(p_GlobalData)

			l_frmWait.Activate()
			l_frmWait.Refresh()

			'-------------------------------------------------------------------
			' chiama l'installer GisLive
			'-------------------------------------------------------------------
			If p_GlobalData.GistSettings.GisLive.IsOn = True Then
				GistCore.Logging.Writelog("GISLIVE.post: " & p_GlobalData.GistSettings.GisLive.PostInstall)
				' PostInstall is trimmed and then matched case-sensitively: blank means nothing to
				' do, "ExecGideskMenu" launches the menu command, and any other value aborts as an
				' unknown command.
				Select Case p_GlobalData.GistSettings.GisLive.PostInstall.Trim
					Case String.Empty
						GistCore.Logging.Writelog("No.GISLIVEPostInstall")
					Case "ExecGideskMenu"
						GistCore.Logging.Writelog("esegue: " & p_GlobalData.Paths.GiDesk_P.GdkMenuRunCmdLine)

						' Shell starts the command without waiting (its Wait argument defaults to
						' False), so the install finishes while the menu program is already
						' running.
						Shell(p_GlobalData.Paths.GiDesk_P.GdkMenuRunCmdLine, AppWinStyle.NormalFocus)
					Case Else
						GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Comando GISLIVE.PostInstall sconosciuto")
				End Select
			End If

			l_frmWait.Close()

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			' If AbEnd returns, the function ends without a Return and yields False, the Boolean
			' default; the same holds for every Catch in this module.
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Walks every archive of the active pack in the dictionary's enumeration order, choosing an
	''' install mode per archive and driving a two-level progress form. It returns False as soon as
	''' a standard install fails, and True once all archives are handled.
	''' </summary>
	Private Function Arkives_ProcessInstallation(ByVal p_GlobalData As GistCore.GlobalData) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("GistClient - Arkives_ProcessInstallation")

			Dim l_Enumerator As IDictionaryEnumerator = p_GlobalData.Product.PackProdottoAttivo.ListaArchivi.GetEnumerator

			' form
			Dim l_frmClient As New frm_Client
			With l_frmClient
				.Text = "GIS - Client per la sigla " & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome
				.pbar_ClientProgress.Minimum = 0
				.pbar_ClientProgress.Maximum = 1000
				If p_GlobalData.Product.PackProdottoAttivo.ListaArchivi.Count <> 0 Then
					' The pack bar spans 0..1000 with one step per archive; VB's / yields a Double
					' that is rounded on assignment, e.g. 3 archives give 333.33, so 333 per step
					' and the bar stops at 999. The 750 branch only guards the division, since
					' with no archives the loop never steps.
					.pbar_ClientProgress.Step = 1000 / p_GlobalData.Product.PackProdottoAttivo.ListaArchivi.Count
				Else
					.pbar_ClientProgress.Step = 750
				End If

				.pbar_ClientProgress.Value = 0

				.lbl_Pacco.Text = p_GlobalData.Product.PackProdottoAttivo.PackDesc

				.Show()
				.Activate()
				.Refresh()
			End With

			Dim l_arkivepack As GisTypeLib.Structures.s__Archivio
			Dim l_arkinstallmode As GisTypeLib.Enums.e__ArkiveInstallMode

			Do While l_Enumerator.MoveNext
				' The step is taken before the archive is processed, so the bar counts archives
				' started, not finished.
				l_frmClient.pbar_ClientProgress.PerformStep()

				' Dictionary values are cast to s__Archivio; a value of any other type throws and
				' ends in the Catch.
				l_arkivepack = CType(l_Enumerator.Value, GisTypeLib.Structures.s__Archivio)
				GistCore.Logging.Writelog("Processing: " & l_arkivepack.Desc)

				'-------------------------------------------------------------------------
				' Esamino un archivio del  PACK CORRENTE
				'-------------------------------------------------------------------------

				l_frmClient.lbl_Archivio.Text = l_arkivepack.Desc
				l_frmClient.lbl_Archivio.Refresh()

				' init progress
				l_frmClient.pbar_Archive.Minimum = 0
				l_frmClient.pbar_Archive.Maximum = 100000
				If l_arkivepack.Filecount <> 0 Then
					' Same scheme per archive on a 0..100000 range, e.g. 400 files give a step of
					' 250; this bar is later handed to UnZipDirectory.
					l_frmClient.pbar_Archive.Step = 100000 / l_arkivepack.Filecount
				Else
					l_frmClient.pbar_Archive.Step = 75000
				End If
				l_frmClient.pbar_Archive.Value = 0
				l_frmClient.pbar_Archive.Refresh()

				' Nothing resets the enum to its zero value; in the non-auto branch the later '=
				' Nothing' test uses that to see that no InstallCondition decided the mode.
				l_arkinstallmode = Nothing

				GistCore.Logging.Writelog("Check for AutoListViewItem type")
				Select Case l_arkivepack.AutoListView_Enabled
					Case True
						'-------------------------------------------------------------------------
						' autoitems del dialog
						' Check for InstallCondition, maybe an error in package packaging
						' check for manager 
						' Ok ho una auto item selezionata: verifico se sono abilitati managers
						'-------------------------------------------------------------------------
						GistCore.Logging.Writelog("InstallCondition: " & l_arkivepack.InstallCondition)
						' Auto items may not carry a condition: anything but empty or "null"
						' aborts.
						Select Case l_arkivepack.InstallCondition
							Case String.Empty, "null"
								' nop, continue
							Case Else
								GistCore.Terminate.AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "Install Condition unsupported for autoitems")
						End Select

						' Even an empty or "null" InstallManager must exist as a key in
						' ListaAutoListViewItem, otherwise the install aborts with internal error
						' #4.
						If p_GlobalData.Product.PackProdottoAttivo.ListaAutoListViewItem.ContainsKey(l_arkivepack.InstallManager) = False Then
							GistCore.Terminate.AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #4#")
						End If

						GistCore.Logging.Writelog("Is AutoListViewItem, group: " & l_arkivepack.InstallGroup)

						' An auto item installs only if the user selected its InstallGroup; then a
						' real manager name gives a managed install, while empty or "null" gives a
						' standard one.
						If p_GlobalData.UIforms.SelectedGroups.ContainsKey(l_arkivepack.InstallGroup) = True Then
							GistCore.Logging.Writelog("AutoListViewItem IS selected, check for manager")
							Select Case l_arkivepack.InstallManager
								Case String.Empty, "null"
									l_arkinstallmode = GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_StandardInstall
								Case Else
									l_arkinstallmode = GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_ManagedInstall

							End Select
						Else
							GistCore.Logging.Writelog("AutoListViewItem NOT selected")

							l_arkinstallmode = GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_NoInstall
						End If


					Case False
						'-------------------------------------------------------------------------
						' tutto il resto del pack, occorre controllare
						' se esiste una condizione di installazione e, se si, valutarla
						' (lsolve & co)
						' check for manager 
						'-------------------------------------------------------------------------

						GistCore.Logging.Writelog("InstallCondition: " & l_arkivepack.InstallCondition)
						' Conditions are evaluated only for non-auto archives. A True result sets
						' standard install directly, so the manager check below is skipped even
						' when InstallManager is set; False means no install.
						Select Case l_arkivepack.InstallCondition
							Case String.Empty, "null"
								' le archiviazioni senza condizione vengono
								' sempre installate
								' nop, continue
							Case Else
								If GistCore.CoreSupportFx.EvaluateCondition(p_GlobalData, l_arkivepack.InstallCondition) = True Then
									l_arkinstallmode = GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_StandardInstall
								Else
									l_arkinstallmode = GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_NoInstall
								End If
						End Select

						' Still zero only when there was no condition, so these archives always
						' install, managed or standard according to InstallManager.
						If l_arkinstallmode = Nothing Then
							GistCore.Logging.Writelog("Check for manager")
							Select Case l_arkivepack.InstallManager
								Case String.Empty, "null"
									l_arkinstallmode = GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_StandardInstall
								Case Else
									l_arkinstallmode = GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_ManagedInstall

							End Select
						End If

				End Select

				GistCore.Logging.Writelog("t_arkinstallmode: " & l_arkinstallmode.ToString)

				' Undefined and any value outside the three handled modes abort with internal
				' errors #5 and #6.
				Select Case l_arkinstallmode

					Case GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_Undefined
						GistCore.Terminate.AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #5#")
					Case GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_NoInstall
						' Skipped and managed archives jump the archive bar to its midpoint, 50000
						' of 100000; DoEvents lets the form repaint before moving on.
						l_frmClient.pbar_Archive.Value = (l_frmClient.pbar_Archive.Maximum / 2)
						l_frmClient.pbar_Archive.Refresh()
						Application.DoEvents()

						GistCore.Logging.Writelog("NO install")
					Case GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_ManagedInstall
						l_frmClient.pbar_Archive.Value = (l_frmClient.pbar_Archive.Maximum / 2)
						l_frmClient.Refresh()
						l_frmClient.BringToFront()
						Application.DoEvents()

						' A manager returning False means it did not handle this archive, not that
						' it failed, so the standard unzip-and-setup path runs instead.
						If Arkives_ExecuteInstallManager(p_GlobalData, l_arkivepack) = True Then
							GistCore.Logging.Writelog("IM executed, next pack")
						Else
							GistCore.Logging.Writelog("IM NOT executed, fallback to standard install")
							If Arkives_ExecuteStandardInstall(p_GlobalData, l_arkivepack, l_frmClient) = False Then
								GistCore.Logging.Writelog(Boolean.FalseString)
								GistCore.Logging.PopLog()
								Return False
							End If
						End If
					Case GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_StandardInstall
						If Arkives_ExecuteStandardInstall(p_GlobalData, l_arkivepack, l_frmClient) = False Then
							GistCore.Logging.Writelog(Boolean.FalseString)
							GistCore.Logging.PopLog()
							Return False
						End If

					Case Else
						GistCore.Terminate.AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #6#")

				End Select

				' UpdateMode and PostActions are checked only for archives that were installed,
				' after the install itself ran; UpdateMode must be exactly "STANDARD".
				If l_arkinstallmode <> GisTypeLib.Enums.e__ArkiveInstallMode.earkinst_NoInstall Then

					GistCore.Logging.Writelog("Check for special UpdateMode: " & l_arkivepack.UpdateMode)
					Select Case l_arkivepack.UpdateMode
						Case "STANDARD"
							'OK
						Case Else
							GistCore.Terminate.AbEnd(p_GlobalData, GisTypeLib.Konstants.k__TERMINATE_CriticalError, Nothing, Nothing, Nothing, "[>>> Gistaller Internal Error <<<] #7#")
					End Select

					GistCore.Logging.Writelog("Check for special PostActions: " & l_arkivepack.PostActions)
					' The Boolean is discarded; bad post actions abort inside Arkives_PostActions,
					' and a CLIrebootAtEnd:S entry sets Modes.MustRebootAtEnd on the shared
					' GlobalData.
					Arkives_PostActions(p_GlobalData, l_arkivepack)

				End If
			Loop

			' Reached only after every archive; each False path of Arkives_ExecuteStandardInstall
			' already closed this form itself.
			l_frmClient.Close()

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Installs one archive in a fixed order: clear or prune the target folder, run the lsolve hook
	''' (which may skip the rest), unzip, run the giscommon hook, then launch the setup command. It
	''' shares the progress form with its caller and closes it on every False return.
	''' </summary>
	Private Function Arkives_ExecuteStandardInstall(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_ArkivePack As GisTypeLib.Structures.s__Archivio, ByVal p_frm As frm_Client) As Boolean

		Try
			GistCore.Logging.PushLog()

			GistCore.Logging.Writelog("Arkives_ExecuteStandardInstall")

			Dim l_Unzipper As New GistCore.UnZipper

			'------------------------------------------------------------------------
			' verifico se la directory di destinazione esiste e, se del caso
			' la cancello
			'------------------------------------------------------------------------
			If TryDeleteUnzipDir(p_GlobalData, p_ArkivePack) = False Then
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				p_frm.Close()
				Return False
			End If

			'------------------------------------------------------------------------
			' lsolve extensions 
			'------------------------------------------------------------------------
			Select Case p_ArkivePack.InstallGroup
				' The lsolve hook runs before unzipping because it can ask through p_skipupdate
				' that the archive not be unpacked; in that case True is returned and the form
				' stays open for the next archive.
				Case "GRP_lsolve"
					Dim l_skipupdate As Boolean = False

					If ExecuteStandardExtension_lsolve(p_GlobalData, p_ArkivePack, p_frm, l_skipupdate) = False Then
						GistCore.Logging.Writelog(Boolean.FalseString)
						GistCore.Logging.PopLog()
						p_frm.Close()
						Return False
					End If

					If l_skipupdate = True Then
						GistCore.Logging.Writelog("lsolve: skipping the update")
						GistCore.Logging.Writelog(Boolean.TrueString)
						GistCore.Logging.PopLog()
						Return True
					End If
			End Select


			' UnzipDir is passed as stored in the archive, without the SynResolver call
			' TryDeleteUnzipDir applies for its own checks; the archive bar is updated during the
			' unzip.
			If l_Unzipper.UnZipDirectory(p_GlobalData, p_ArkivePack.UnzipDir, p_ArkivePack.ZipFilePath, p_frm.pbar_Archive) = False Then
				GistCore.Logging.Writelog(Boolean.FalseString)
				p_frm.Close()
				GistCore.Logging.PopLog()
				Return False
			End If


			GistCore.Logging.Writelog("p_ArkivePack.InstallGroup: " & p_ArkivePack.InstallGroup)
			' The giscommon hook runs only after the files are on disk.
			Select Case p_ArkivePack.InstallGroup

					'------------------------------------------------------------------------
					' giscommon extensions
					'------------------------------------------------------------------------
				Case "GRP_giscommon"
					If ExecuteStandardExtension_giscommon(p_GlobalData, p_ArkivePack, p_frm) = False Then
						GistCore.Logging.Writelog(Boolean.FalseString)
						GistCore.Logging.PopLog()
						p_frm.Close()
						Return False
					End If
			End Select

			' Only the exact lowercase text "null" skips the setup step; any other value, empty
			' included, goes on to Arkives_ExecuteSetup.
			If p_ArkivePack.SetupLineCmd <> "null" Then

				p_frm.Activate()
				p_frm.Refresh()

				If Arkives_ExecuteSetup(p_GlobalData, p_ArkivePack) = False Then
					GistCore.Logging.Writelog(Boolean.FalseString)
					GistCore.Logging.PopLog()
					p_frm.Close()
					Return False
				End If

				p_frm.Activate()
				p_frm.Refresh()

			End If

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Hook called after a GRP_giscommon archive is unzipped; it only logs and returns True.
	''' </summary>
	Private Function ExecuteStandardExtension_giscommon(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_ArkivePack As GisTypeLib.Structures.s__Archivio, ByVal p_frm As frm_Client) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("ExecuteStandardExtension_giscommon")

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Hook for GRP_lsolve archives, called before unzipping; the ByRef p_skipupdate is what
	''' Arkives_ExecuteStandardInstall reads to decide whether to skip the unpack.
	''' </summary>
	Private Function ExecuteStandardExtension_lsolve(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_ArkivePack As GisTypeLib.Structures.s__Archivio, ByVal p_frm As frm_Client, ByRef p_skipupdate As Boolean) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("ExecuteStandardExtension_lsolve")

			p_skipupdate = False
			Dim l_os As New GistCore.OServices

			Dim l_count As Int32 = l_os.GetActiveInstanceCount(p_GlobalData, "LiveLet")
			If l_count > 0 Then
				GistCore.Logging.Writelog("Marco dice che la segnalazione è inutile")

				p_skipupdate = False
			End If

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Chooses from the resolved PreDelete value how to prepare the target folder: "!nodel!" and
	''' "no" leave it alone, "!del!" deletes and recreates the whole folder, and any other text is a
	''' delete list for TryDeleteUnzipDir_PreDeleteList. A folder whose resolved path contains
	''' "giserver" in any case is never touched, whatever PreDelete says.
	''' </summary>
	Private Function TryDeleteUnzipDir(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_arkivepack As GisTypeLib.Structures.s__Archivio) As Boolean

		Try
			GistCore.Logging.PushLog()

			GistCore.Logging.Writelog("TryDeleteUnzipDir")

			' Both values go through SynResolver with Sistema substitution, so the checks below
			' see the substituted text rather than the stored one.
			Dim l_UnzippingDir As String = GistCore.Aliaser.SynResolver(p_arkivepack.UnzipDir, p_GlobalData, GisTypeLib.Enums.e__TipoSubst.Sistema)
			Dim l_PreDeleteList As String = GistCore.Aliaser.SynResolver(p_arkivepack.PreDelete, p_GlobalData, GisTypeLib.Enums.e__TipoSubst.Sistema)

			GistCore.Logging.Writelog("p_arkivepack.Desc..........: " & p_arkivepack.Desc)
			GistCore.Logging.Writelog("p_arkivepack.InstallManager: " & p_arkivepack.InstallManager)
			GistCore.Logging.Writelog("p_arkivepack.ZipFilePath...: " & p_arkivepack.ZipFilePath)
			GistCore.Logging.Writelog("p_arkivepack.ZipFileName...: " & p_arkivepack.ZipFileName)
			GistCore.Logging.Writelog("p_arkivepack.UnzipDir......: " & p_arkivepack.UnzipDir)

			GistCore.Logging.Writelog("t_UnzippingDir.............: " & l_UnzippingDir)
			GistCore.Logging.Writelog("t_PreDeleteList............: " & l_PreDeleteList)

			' easy ones first
			If l_UnzippingDir.ToLower.IndexOf("giserver") >= 0 Then
				' A plain substring test, so e.g. D:\GISERVER2\bin also matches after lowercasing.
				GistCore.Logging.Writelog("Is a giserver pack, no delete")
				GistCore.Logging.Writelog(Boolean.TrueString)
				GistCore.Logging.PopLog()
				Return True
			End If

			If l_PreDeleteList.ToLower = "!nodel!" Then
				GistCore.Logging.Writelog("YES explici nodelete")
				GistCore.Logging.Writelog(Boolean.TrueString)
				GistCore.Logging.PopLog()
				Return True
			End If

			' "no" is compared case-sensitively here, so "NO" is treated as a delete list while
			' "no" falls through to the explicit-delete test below.
			If l_PreDeleteList <> "no" And l_PreDeleteList.ToLower <> "!del!" Then
				Dim l_result As Boolean = TryDeleteUnzipDir_PreDeleteList(p_GlobalData, p_arkivepack)
				GistCore.Logging.PopLog()
				Return l_result
			End If

			GistCore.Logging.Writelog("NO predelete list, cont")

			If l_PreDeleteList.ToLower <> "!del!" Then
				GistCore.Logging.Writelog("NO explicit delete")
				GistCore.Logging.Writelog(Boolean.TrueString)
				GistCore.Logging.PopLog()
				Return True
			End If

			GistCore.Logging.Writelog("NO PreDeleteList && YES explicit delete")

			Try
				' A missing folder is not an error; the result is still True.
				If System.IO.Directory.Exists(l_UnzippingDir) = True Then

					GistCore.Logging.Writelog("secure deleting: " & l_UnzippingDir)

					' aggiunta per gestione share remote e cd-rom
					GisHelperFx.CommonFX.CFX_RemoveReadOnlyFlag(l_UnzippingDir, True)

					' The folder is recreated empty right after the recursive delete so the unzip
					' finds it in place; a failure in either call returns False, which stops the
					' whole install.
					System.IO.Directory.Delete(l_UnzippingDir, True)
					System.IO.Directory.CreateDirectory(l_UnzippingDir)

				End If
			Catch ex As Exception
				GistCore.Logging.Writelog("[>>>WARNING<<<] Bad Delete, ERROR ...")
				GistCore.Logging.Writelog("________________________________________________________________________________________________________")
				GistCore.Logging.Writelog(ex.Message)
				GistCore.Logging.Writelog("________________________________________________________________________________________________________")
				GistCore.Logging.PopLog()
				Return False
			End Try

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Handles a PreDelete value that is neither a keyword nor "no"; it resolves PreDelete again
	''' itself rather than taking the caller's resolved string.
	''' </summary>
	Private Function TryDeleteUnzipDir_PreDeleteList(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_arkivepack As GisTypeLib.Structures.s__Archivio) As Boolean

		Try
			Dim l_canbedeleted As Boolean = True

			GistCore.Logging.PushLog()

			GistCore.Logging.Writelog("TryDeleteUnzipDir_PreDeleteList")
			GistCore.Logging.Writelog("Use PreDeleteList")

			Dim l_PreDeleteList As String = GistCore.Aliaser.SynResolver(p_arkivepack.PreDelete, p_GlobalData, GisTypeLib.Enums.e__TipoSubst.Sistema)

			Dim l_donotdeletelist() As String = Nothing

			' "!" marks the exclusion form "dir!name1,name2"; e.g. "C:\App!cfg,local.ini" gives
			' the folder C:\App and the names cfg and local.ini to keep. Any other part count, one
			' or three or more, goes to the "|"-separated folder list below.
			Dim l_predeleteparts() As String = l_PreDeleteList.Split("!")

			If l_predeleteparts.Length = 2 Then

				GistCore.Logging.Writelog("Check exclusion list")

				Dim l_predeletedir As String = l_predeleteparts(0)
				' A missing folder means nothing to prune and counts as success.
				If System.IO.Directory.Exists(l_predeletedir) = False Then
					GistCore.Logging.Writelog("predeletedir NOT found, true")
					GistCore.Logging.Writelog(Boolean.TrueString)
					GistCore.Logging.PopLog()
					Return True
				Else
					' aggiunta per gestione share remote e cd-rom
					GisHelperFx.CommonFX.CFX_RemoveReadOnlyFlag(l_predeletedir, True)

					l_donotdeletelist = l_predeleteparts(1).Split(",")
				End If

				' Only the direct entries of the folder are visited: each entry not excluded is
				' removed, a subfolder by recursive delete and recreation as an empty folder, a
				' file by plain delete.
				Dim l_dirEntries() As String = System.IO.Directory.GetFileSystemEntries(l_predeletedir)
				Dim l_seq As Integer

				For l_seq = 0 To l_dirEntries.Length - 1
					GistCore.Logging.Writelog("check4Notdelete: " & l_dirEntries(l_seq))

					l_canbedeleted = True

					If l_donotdeletelist Is Nothing = False Then
						Dim l_file As String = System.IO.Path.GetFileName(l_dirEntries(l_seq))
						' Names are matched exactly and case-sensitively against the entry's last
						' path part, so "Cfg" does not protect a folder named cfg, and a space
						' after a comma becomes part of the next name.
						If Array.IndexOf(l_donotdeletelist, l_file) >= 0 Then
							l_canbedeleted = False
						End If
					End If

					GistCore.Logging.Writelog("bCanDelete: " & l_canbedeleted.ToString)

					If l_canbedeleted = True And System.IO.Directory.Exists(l_dirEntries(l_seq)) = True Then

						GistCore.Logging.Writelog("secure deletion: " & l_dirEntries(l_seq))

						Try
							System.IO.Directory.Delete(l_dirEntries(l_seq), True)
							System.IO.Directory.CreateDirectory(l_dirEntries(l_seq))
						Catch ex As Exception
							GistCore.Logging.Writelog("[>>>WARNING<<<] Bad Delete, ERROR ...")
							GistCore.Logging.Writelog("________________________________________________________________________________________________________")
							GistCore.Logging.Writelog(ex.Message)
							GistCore.Logging.Writelog("________________________________________________________________________________________________________")
							GistCore.Logging.PopLog()
							Return False
						End Try

					End If

					' An entry is either a folder or a file, so at most one of the two delete
					' blocks acts on it; the first failure returns False.
					If l_canbedeleted = True And System.IO.File.Exists(l_dirEntries(l_seq)) = True Then

						GistCore.Logging.Writelog("secure deletion: " & l_dirEntries(l_seq))
						Try
							System.IO.File.Delete(l_dirEntries(l_seq))
						Catch ex As Exception
							GistCore.Logging.Writelog("[>>>WARNING<<<] Bad Delete, ERROR ...")
							GistCore.Logging.Writelog("________________________________________________________________________________________________________")
							GistCore.Logging.Writelog(ex.Message)
							GistCore.Logging.Writelog("________________________________________________________________________________________________________")
							GistCore.Logging.PopLog()
							Return False
						End Try

					End If

				Next

			Else
				GistCore.Logging.Writelog("NOT Use exclusion list (!), standard del with predeleteList")

				l_canbedeleted = True

				' Without the exclusion form the value is a "|"-separated list of folders, e.g.
				' "C:\A|C:\B"; each existing one loses its read-only flags, is deleted and
				' recreated empty, and missing ones are skipped. Files named here are not deleted,
				' since only Directory.Exists is tested.
				Dim l_array() As String = l_PreDeleteList.Split("|")
				Dim l_seq As Integer

				For l_seq = 0 To l_array.Length - 1

					If System.IO.Directory.Exists(l_array(l_seq)) = True Then
						GistCore.Logging.Writelog("secure deletion: " & l_array(l_seq))
						Try
							' aggiunta per gestione share remote e cd-rom
							GisHelperFx.CommonFX.CFX_RemoveReadOnlyFlag(l_array(l_seq), True)

							System.IO.Directory.Delete(l_array(l_seq), True)
							System.IO.Directory.CreateDirectory(l_array(l_seq))
						Catch ex As Exception
							GistCore.Logging.Writelog("[>>>WARNING<<<] Bad Delete, ERROR ...")
							GistCore.Logging.Writelog("________________________________________________________________________________________________________")
							GistCore.Logging.Writelog(ex.Message)
							GistCore.Logging.Writelog("________________________________________________________________________________________________________")
							GistCore.Logging.PopLog()
							Return False
						End Try

					End If

				Next

			End If

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)

		End Try

	End Function

	''' <summary>
	''' Only the IM_PreReq manager is known, and only for BaseCompleta and BaseAggiornamento
	''' installers; every other combination returns False, which the caller treats as not handled
	''' and answers with a standard install.
	''' </summary>
	Private Function Arkives_ExecuteInstallManager(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_arkivepack As GisTypeLib.Structures.s__Archivio) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("Arkives_ExecuteInstallManager")

			GistCore.Logging.Writelog("p_arkivepack.Desc.........: " & p_arkivepack.Desc)
			GistCore.Logging.Writelog("p_arkivepack.InstallManager: " & p_arkivepack.InstallManager)

			Select Case p_GlobalData.Modes.GistallerType
				Case GisTypeLib.Enums.e__GistallerType.BaseCompleta, GisTypeLib.Enums.e__GistallerType.BaseAggiornamento
					Select Case p_arkivepack.InstallManager
						Case "IM_PreReq"
							Dim l_execresult As Boolean = Arkives_ExecuteIM_PREREQ(p_GlobalData, p_arkivepack)
							GistCore.Logging.Writelog(l_execresult.ToString)
							GistCore.Logging.PopLog()
							Return l_execresult

					End Select


			End Select

			GistCore.Logging.Writelog("No InstallManager to execute, return false to force standard install")
			GistCore.Logging.Writelog(Boolean.FalseString)
			GistCore.Logging.PopLog()
			Return False

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	Private Function Arkives_ExecuteIM_PREREQ(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_arkivepack As GisTypeLib.Structures.s__Archivio) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("Arkives_ExecuteIM_PREREQ")

			' With a local installer the OS field of infogistudioini is set to UnxOS directly;
			' otherwise the ini data is read from storage first, and a read failure aborts.
			Select Case p_GlobalData.Modes.UseLocalInstaller
				Case True
					p_GlobalData.Ini.infogistudioini.OS = GisTypeLib.Enums.e__eGisOSes.UnxOS
				Case Else
					If GistCore.Storage.Get_infogistudioini(p_GlobalData) = False Then
						GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Previous error in: Storage.Get_infogistudioini")
					End If
			End Select

			If GistCore.PreReq.Install(p_GlobalData, p_arkivepack) = False Then
				GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Errore in installazione PREREQ")
			End If

			' True tells Arkives_ProcessInstallation to skip the standard fallback; PreReq errors
			' abort instead of returning False.
			GistCore.Logging.Writelog("Return True to signal this pack has been installed")
			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True


		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Runs the archive's setup command as a separate process built from SetupLineCmd,
	''' SetupLineParms and SetupLineMode after SynResolver substitution, honouring directives
	''' embedded in the command and mode strings, and optionally waits for it under a time limit.
	''' </summary>
	Private Function Arkives_ExecuteSetup(ByVal p_globaldata As GistCore.GlobalData, ByVal p_arkive As GisTypeLib.Structures.s__Archivio) As Boolean

		Try
			Dim l_arkive As New GisTypeLib.Structures.s__Archivio

			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("Arkives_ExecuteSetup")

			l_arkive = p_arkive

			l_arkive.SetupDeleteAfter = GistCore.Aliaser.SynResolver(l_arkive.SetupDeleteAfter, p_globaldata, GisTypeLib.Enums.e__TipoSubst.Sistema)

			l_arkive.SetupLineCmd = GistCore.Aliaser.SynResolver(l_arkive.SetupLineCmd, p_globaldata, GisTypeLib.Enums.e__TipoSubst.Sistema)

			l_arkive.SetupLineParms = GistCore.Aliaser.SynResolver(l_arkive.SetupLineParms, p_globaldata, GisTypeLib.Enums.e__TipoSubst.Sistema)


			GistCore.Logging.Writelog("t_arkive.SetupLineCmd..: " & l_arkive.SetupLineCmd)
			GistCore.Logging.Writelog("t_arkive.SetupLineParms: " & l_arkive.SetupLineParms)
			GistCore.Logging.Writelog("t_arkive.SetupLineMode.: " & l_arkive.SetupLineMode)

			If l_arkive.SetupLineParms = "null" Then
				l_arkive.SetupLineParms = String.Empty
			End If

			' The mode is lowercased once so the directive tests below can use lowercase literals.
			l_arkive.SetupLineMode = l_arkive.SetupLineMode.ToLower

			' fix for data not consolidate on 3.5 clients
			If l_arkive.SetupLineMode = "null" Then
				l_arkive.SetupLineMode = GisTypeLib.Konstants.k__def_setuplinemode
			End If

			GistCore.Logging.Writelog("Before Directive Check t_arkive.SetupLineCmd: " & l_arkive.SetupLineCmd)

			' Directives are found with IndexOf > 0, so they must follow at least one character:
			' "c:\setup.exe %ignorenotfound" qualifies, while "%ignorenotfound" at position 0 does
			' not.
			Dim l_IgnoreNotFound As Boolean = l_arkive.SetupLineCmd.ToLower.IndexOf("%ignorenotfound") > 0

			Dim l_NoClientUpdate As Boolean = l_arkive.SetupLineCmd.ToLower.IndexOf("%noclientupdate") > 0

			' Both directives are removed and the command trimmed; the whole command, path
			' included, ends up lowercase, and that is what File.Exists and Process.Start receive.
			l_arkive.SetupLineCmd = l_arkive.SetupLineCmd.ToLower.Replace("%ignorenotfound", String.Empty).Trim
			l_arkive.SetupLineCmd = l_arkive.SetupLineCmd.ToLower.Replace("%noclientupdate", String.Empty).Trim

			GistCore.Logging.Writelog("After Directive Check t_arkive.SetupLineCmd: " & l_arkive.SetupLineCmd)

			' With %ignorenotfound a missing setup file counts as done; without it the missing
			' file reaches Process.Start, which throws, and the Catch aborts.
			If l_IgnoreNotFound = True AndAlso System.IO.File.Exists(l_arkive.SetupLineCmd) = False Then
				GistCore.Logging.Writelog("(%ignorenotfound) && (setup line cmd not found) --> no ops, return true")
				GistCore.Logging.Writelog(Boolean.TrueString)
				GistCore.Logging.PopLog()
				Return True
			End If

			' %noclientupdate skips the setup only on update installs (BaseAggiornamento); full
			' installs still run it.
			If l_NoClientUpdate = True AndAlso p_globaldata.Modes.GistallerType = GisTypeLib.Enums.e__GistallerType.BaseAggiornamento Then
				GistCore.Logging.Writelog("(%noclientupdate) && (e__GistallerType.BaseAggiornamento) --> no ops, return true")
				GistCore.Logging.Writelog(Boolean.TrueString)
				GistCore.Logging.PopLog()
				Return True
			End If

			Dim l_Process As New System.Diagnostics.Process()

			With l_Process.StartInfo
				.Arguments = l_arkive.SetupLineParms
				' Mode directives use the same > 0 test: %newwin lets the process create a window,
				' %errdlg allows the error dialog, %shell switches to ShellExecute. A mode of
				' exactly "%shell" sits at position 0 and is not detected.
				.CreateNoWindow = Not (l_arkive.SetupLineMode.IndexOf("%newwin") > 0)
				.ErrorDialog = l_arkive.SetupLineMode.IndexOf("%errdlg") > 0
				.FileName = l_arkive.SetupLineCmd
				.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
				.WorkingDirectory = p_globaldata.gv_GSYS.GetGistallerSysData.GISTEMP.Replace("""", String.Empty)
				.UseShellExecute = l_arkive.SetupLineMode.IndexOf("%shell") > 0
			End With

			With l_Process.StartInfo
				GistCore.Logging.Writelog(".Arguments........: " & .Arguments)
				GistCore.Logging.Writelog(".CreateNoWindow...: " & .CreateNoWindow.ToString)
				GistCore.Logging.Writelog(".ErrorDialog......: " & .ErrorDialog.ToString)
				GistCore.Logging.Writelog(".FileName=........: " & .FileName)
				GistCore.Logging.Writelog(".WindowStyle......: " & .WindowStyle.ToString)
				GistCore.Logging.Writelog(".WorkingDirectory.: " & .WorkingDirectory)
				GistCore.Logging.Writelog(".UseShellExecute..: " & .UseShellExecute.ToString)
			End With

			GistCore.Logging.Writelog("starting setup")

			l_Process.Start()

			' %wait is tested with < 0, so unlike the other directives it counts at any position,
			' the very start included; without it the process is left running and True is returned
			' at once.
			If l_arkive.SetupLineMode.IndexOf("%wait") < 0 Then
				GistCore.Logging.Writelog("no waiting, return true")
				GistCore.Logging.Writelog(Boolean.TrueString)
				GistCore.Logging.PopLog()
				Return True
			End If

			GistCore.Logging.Writelog("waiting setup to finish ...")

			Dim l_cnt As Int32
			' The counter measures seconds: each pass waits up to 5000 ms and the line below adds
			' 4, so with the loop's own +1 it advances 5 per pass. It goes 0, 5, 10, … 7195, and
			' the next increment to 7200 ends the loop after 1440 passes, about two hours.
			For l_cnt = 0 To 7199
				l_Process.WaitForExit(5000)
				If l_Process.HasExited = True Then
					Exit For
				End If
				l_cnt = l_cnt + 5 - 1
			Next

			' Exit For leaves the counter below 7200, so reaching 7200 means the process outlived
			' the limit; it is killed before the abort.
			If l_cnt >= 7200 Then
				l_Process.Kill()
				GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "(timeout) Errore in esecuzione setup")
			End If

			' Any non-zero exit code of a waited setup aborts the install.
			If l_Process.ExitCode <> 0 Then
				GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "(badexitcode) Errore in esecuzione setup")
			End If

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)

		End Try

	End Function

	''' <summary>
	''' Applies the archive's post actions to the shared GlobalData; the only action with an effect
	''' is CLIrebootAtEnd:S, and any unknown name or value aborts.
	''' </summary>
	Private Function Arkives_PostActions(ByRef p_globaldata As GistCore.GlobalData, ByVal p_arkive As GisTypeLib.Structures.s__Archivio) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("GistClient - Arkives_PostActions")

			Dim l_postactions() As String
			Dim l_seq As Int32
			' Entries are comma-separated "name:value" pairs, e.g. "null" or "CLIrebootAtEnd:S". A
			' CLIrebootAtEnd entry without ':' throws on l_postaction(1) and ends in the Catch.
			l_postactions = p_arkive.PostActions.Split(",")

			For l_seq = 0 To l_postactions.Length - 1
				' Entries are not trimmed, so "null, CLIrebootAtEnd:S" yields " CLIrebootAtEnd"
				' with a leading space, which falls to Case Else and aborts.
				Dim l_postaction() As String = l_postactions(l_seq).Split(":")

				GistCore.Logging.Writelog("Try postaction: " & l_postaction(0))
				Select Case l_postaction(0)

					' nop
					Case "null"

						' CliReboot at the end of execution
					Case "CLIrebootAtEnd"
						Select Case l_postaction(1)
							Case "S"
								' Nothing in this module resets the flag, so a single archive
								' asking for a reboot is enough.
								p_globaldata.Modes.MustRebootAtEnd = True
							Case "N"
								' continue
							Case Else
								GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad PostaActionValue  (S/N): " & p_arkive.PostActions)
						End Select

					Case Else
						GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "Bad / Invalid PostAction: " & p_arkive.PostActions)
				End Select

			Next

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function


	''' <summary>
	''' Logs and forwards to DesktopMenu.NewSig, turning its False into this function's False.
	''' </summary>
	Private Function NewSig(ByVal p_GlobalData As GistCore.GlobalData) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("NewSig")

			If GistCore.DesktopMenu.NewSig(p_GlobalData) = False Then
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)

		End Try

	End Function

	''' <summary>
	''' Both DesktopMenu updates get False as their second argument and run in order; the sigla ini
	''' update is skipped when the menu file update fails.
	''' </summary>
	Private Function UpdateClientInfos(ByVal p_GlobalData As GistCore.GlobalData) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("UpdateClientInfos")

			If GistCore.DesktopMenu.UpdateMenuFile(p_GlobalData, False) = False Then
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			If GistCore.DesktopMenu.UpdateSiglaIni_Sigla(p_GlobalData, False) = False Then
				GistCore.Logging.Writelog(Boolean.FalseString)
				GistCore.Logging.PopLog()
				Return False
			End If

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Public, so it can also be called outside RunInstall. Writes v_server.ini into GiDeskVerDir,
	''' creating the folder first, and copies dvd.ini from AutoSetupDir beside it.
	''' </summary>
	Public Function SetClientVersion(ByVal p_GlobalData As GistCore.GlobalData) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("SetClientVersion")

			If System.IO.Directory.Exists(p_GlobalData.Paths.GiDesk_P.GiDeskVerDir) = False Then
				System.IO.Directory.CreateDirectory(p_GlobalData.Paths.GiDesk_P.GiDeskVerDir)
			End If

			GistCore.Logging.Writelog("Setting client version to: " & p_GlobalData.Product.PackProdottoAttivo.V_product)

			' imposto la versione client (ini)

			Dim l_swini As New System.IO.StreamWriter(System.IO.Path.Combine(p_GlobalData.Paths.GiDesk_P.GiDeskVerDir, "v_server.ini"))

			l_swini.WriteLine("[VERSIONINFO]")
			l_swini.WriteLine("V_GISERVER=" & p_GlobalData.Product.PackProdottoAttivo.V_product)

			l_swini.Close()

			' imposto la versione client (dvd.sig) -- in deprecazione --
			Dim l_dvdini_src As String = System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.AutoSetupDir, "dvd.ini")
			Dim l_dvdini_target As String = System.IO.Path.Combine(p_GlobalData.Paths.GiDesk_P.GiDeskVerDir, "dvd.ini")

			GistCore.Logging.Writelog("copy: " & l_dvdini_src)
			GistCore.Logging.Writelog("  to: " & l_dvdini_target)

			' A missing source aborts; the copy overwrites an existing target, as its third
			' argument is True.
			If System.IO.File.Exists(l_dvdini_src) = False Then
				GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Impossibile accedere a:" & l_dvdini_src)

			End If
			System.IO.File.Copy(l_dvdini_src, l_dvdini_target, True)

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	''' <summary>
	''' Only full installs (BaseCompleta) on layouts 3V5V0, 3V5V5 or 3V5V7 call
	''' SetBack_GISTALLERSYS_GIDESKCOBOL, going from UpdatingCOBOL back to ActiveGIS.COBOL as the
	''' log line states. Layouts 2V0V0 and 3V0V0 and all other installer types do nothing, and an
	''' unknown layout on a full install aborts.
	''' </summary>
	Private Function SetBackCobolVersion(ByVal p_globaldata As GistCore.GlobalData) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("SetBackCobolVersion")

			GistCore.Logging.Writelog("p_GlobalData.Modes.GistallerType: " & p_globaldata.Modes.GistallerType.ToString)
			GistCore.Logging.Writelog("p_GlobalData.ActiveGIS.GisLayout: " & p_globaldata.ActiveGIS.GisLayout.ToString)

			Select Case p_globaldata.Modes.GistallerType

				Case GisTypeLib.Enums.e__GistallerType.BaseCompleta
					Select Case p_globaldata.ActiveGIS.GisLayout
						Case GisTypeLib.Enums.e__GisLayout.e__GISLAYOUT_2V0V0
							GistCore.Logging.Writelog("NO setback")
						Case GisTypeLib.Enums.e__GisLayout.e__GISLAYOUT_3V0V0
							GistCore.Logging.Writelog("NO setback")
						Case GisTypeLib.Enums.e__GisLayout.e__GISLAYOUT_3V5V0, GisTypeLib.Enums.e__GisLayout.e__GISLAYOUT_3V5V5,
						 GisTypeLib.Enums.e__GisLayout.e__GISLAYOUT_3V5V7
							GistCore.Logging.Writelog("Setback updating cobol from: " & p_globaldata.UpdatingCOBOL.Version.ToString & "  to previous:" & p_globaldata.ActiveGIS.COBOL.Version.ToString)
							If GistCore.Storage.SetBack_GISTALLERSYS_GIDESKCOBOL(p_globaldata) = False Then
								GistCore.Logging.Writelog(Boolean.FalseString)
								GistCore.Logging.PopLog()
								Return False
							End If
						Case Else
							GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, Nothing, Nothing, "p_GlobalData.ActiveGIS.GisLayout sconosciuto: " & p_globaldata.ActiveGIS.GisLayout.ToString)
					End Select

				Case GisTypeLib.Enums.e__GistallerType.BaseAggiornamento
					GistCore.Logging.Writelog("NO setback")
				Case Else
					GistCore.Logging.Writelog("NO setback")
			End Select

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_globaldata, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function
	''' <summary>
	''' Clears stored compatibility entries for two executables, the GiDesk menu program and
	''' Gistart.exe under BTechRootDir, by calling ResetRunAsAdmin_OneKey once for each.
	''' </summary>
	Private Function ResetRunAsAdmin(ByVal p_GlobalData As GistCore.GlobalData) As Boolean
		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("ResetRunAsAdmin")

			Dim l_KeyValueMenu As String = p_GlobalData.Paths.GiDesk_P.GideskMenuExe
			' Plain concatenation, so BTechRootDir must end with a backslash.
			Dim l_KeyValueGistart As String = p_GlobalData.gv_GSYS.GetGistallerSysData.BTechRootDir & "Gistart\Gistart.exe"

			ResetRunAsAdmin_OneKey(p_GlobalData, l_KeyValueMenu)
			ResetRunAsAdmin_OneKey(p_GlobalData, l_KeyValueGistart)

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

	Private Function ResetRunAsAdmin_OneKey(ByVal p_GlobalData As GistCore.GlobalData, ByVal p_KeyValue As String) As Boolean

		Try
			GistCore.Logging.PushLog()
			GistCore.Logging.Writelog("TryReset -> " & p_KeyValue)

			' OpenSubKey returns Nothing when the key does not exist; the True argument opens it
			' writable so DeleteValue is allowed.
			Dim objHive As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(baseKeyStore, True)

			' ChangeLog 1.94.08 fix no store entry admin level
			If objHive Is Nothing = False Then
				' The value name is the full executable path; absent values are left alone, since
				' DeleteValue with only a name throws for a missing value.
				If objHive.GetValue(p_KeyValue) Is Nothing = False Then
					objHive.DeleteValue(p_KeyValue)
					GistCore.Logging.Writelog("Deleted -> " & p_KeyValue)
				End If
				objHive.Close()
			End If

			' The same value name is removed from the Layers key, where Windows keeps the
			' compatibility layers chosen for a program.
			objHive = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(baseKeyLayers, True)

			' ChangeLog 1.94.08 fix no store entry admin level
			If objHive Is Nothing = False Then
				If objHive.GetValue(p_KeyValue) Is Nothing = False Then
					objHive.DeleteValue(p_KeyValue)
					GistCore.Logging.Writelog("Deleted -> " & p_KeyValue)
				End If

				objHive.Close()
			End If

			GistCore.Logging.Writelog(Boolean.TrueString)
			GistCore.Logging.PopLog()
			Return True

		Catch ex As Exception
			GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

End Module
