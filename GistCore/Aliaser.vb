' Turns paths that carry placeholder tokens into concrete paths built from the global
' configuration. SynResolver is the main entry point. It repeats whole-string replacement of
' ${...} tokens until none remain or a pass cap is hit, expands ${GISLOGFILE:name} into a
' timestamped file under a per-session temp folder, then passes the result to SubstEnvVars for
' $[VAR] environment variables and finally normalises slashes. StatSolver and SynResolver_Shell
' handle smaller fixed token sets in one place each. Failures are routed to Terminate.AbEnd, and
' the string functions return Nothing if it comes back.
Imports GisTypeLib

#Region "Class Aliaser"

Public Module Aliaser

#Region "STATSOLVER"
	''' <summary>
	''' effettua la risoluzione dei synonimi da usare al posto di path eterogenei e difficili da digitare a mano
	''' i campi da usare dopo la risoluzione della stringa sono debbono essere racchiusi tra apici indicandoli così ${nomevar}
	''' e le variabili speciali possono essere aggiunte dove servono per processare parti di file txt o di ini file
	''' </summary>
	''' <param name="p_path">path in ingresso da risolvere</param>
	''' <param name="p_GlobalData">parametri globali</param>
	''' <returns>path in uscita risolto</returns>
	''' <remarks>usato dalla valida funzionalità "elabfile"
	''' </remarks>
	Public Function StatSolver(ByVal p_GlobalData As GlobalData,
							   ByVal p_path As String) As String
		Try
			Logging.PushLog()
			Logging.Writelog("StatSolver")
			' Folder names are appended to Fx_ComposeBTdir's result by plain concatenation, with
			' no separator added here.
			Dim serverdir As String = Fx_ComposeBTdir(p_GlobalData) & "giserver"
			Dim cliendir As String = Fx_ComposeBTdir(p_GlobalData) & "GiDesk\" & p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome

			Dim lv_path_in As String = p_path
			Logging.Writelog("in: " & lv_path_in)
			' Slashes are converted first, so a single collapse pass catches both forms. For
			' example, "a//b" becomes "a\\b" and then "a\b".
			lv_path_in = lv_path_in.Replace("/", "\")
			lv_path_in = lv_path_in.Replace("\\", "\")

			' Each token is replaced once, in a single pass. Any token not in this list stays in
			' the output unchanged, with no abort.
			lv_path_in = lv_path_in.Replace("${_mid}", System.IO.Path.Combine(serverdir, "ini") & "\mid.dat")
			lv_path_in = lv_path_in.Replace("${_guid_s}", System.IO.Path.Combine(serverdir, "ini") & "\gis.guid")
			lv_path_in = lv_path_in.Replace("${_tly_clidir}", System.IO.Path.Combine(cliendir, ".tly"))
			lv_path_in = lv_path_in.Replace("${_tmy_clidir}", System.IO.Path.Combine(cliendir, ".tmy"))

			Logging.Writelog("out: " & lv_path_in)
			Logging.PopLog()
			Return lv_path_in
		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
			Return Nothing
		End Try
	End Function
#End Region

#Region "IsX64machine"
	''' <summary>
	''' determina se il sistema attuale è un 64 bit
	''' </summary>
	''' <param name="p_GlobalData"></param>
	''' <returns>true se lo è</returns>
	Public Function IsX64machine(ByVal p_GlobalData As GlobalData) As Boolean
		' Only eOSpa_x86x64 yields True; 32-bit and any other architecture value yield False. No
		' PushLog is done here, so no PopLog is needed.
		Try
			Logging.Writelog("IsX64machine.ProcessorArchitecture: " & p_GlobalData.SetupInfos.OSinfo.ProcessorArchitecture.ToString)
			Select Case p_GlobalData.SetupInfos.OSinfo.ProcessorArchitecture
				Case Enums.e__OSpa.eOSpa_x86x32 'X86 32
					Return False
				Case Enums.e__OSpa.eOSpa_x86x64 'X86 64 
					Return True
				Case Else
					Return False
			End Select
		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try
	End Function
#End Region

#Region "SynResolver"
	''' <summary>
	''' converte in path reale i path logici marcati come
	''' ${GISTUDIO} o ${GISTBASE} o pure ${PROD}
	''' ${GISLOGFILE:nome}
	''' </summary>
	''' <param name="p_string">path logico da risolvere</param>
	''' <param name="p_GlobalData">struttura dati globale</param>
	''' <returns>path risolto in forma reale os.specific</returns>
	''' <remarks></remarks>
	<CLSCompliant(False)>
	Public Function SynResolver(ByVal p_string As String, ByRef p_GlobalData As GlobalData,
								ByVal p_tiposubst As Enums.e__TipoSubst) As String
		Try
			Logging.PushLog()
			Logging.Writelog("SynResolver")
			Logging.Writelog("p_string...: " & p_string)
			Logging.Writelog("p_tiposubst: " & p_tiposubst.ToString)
			Dim lv_synlog As String = "${GISLOGFILE:"
			Dim lv_string As String = p_string
			Dim lv_tmp As Integer = 0
			Dim lv_GIStmp As String = "<NoGisTmp>"
			Dim lv_TEMPINST As String = "<NoTEMPINST>"
			Dim lv_GisMachineType As String = "<NoGisMachineType>"

			'compongo la directory di GISTmp SOLO se abbiamo passato la sigla
			If p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome IsNot Nothing Then
				lv_GIStmp = IO.Path.Combine(p_GlobalData.gv_GSYS.GetGistallerSysData.GISTEMP, "GIS.tmp")
				lv_GIStmp = IO.Path.Combine(lv_GIStmp, p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)
				lv_GIStmp = IO.Path.Combine(lv_GIStmp, p_GlobalData.gv_GSYS.GetSessionName)
				lv_GIStmp = IO.Path.Combine(lv_GIStmp, "TEMP")
				If Not IO.Directory.Exists(lv_GIStmp) Then
					Logging.Writelog("Create directory for GIStmp: " & lv_GIStmp)
					IO.Directory.CreateDirectory(lv_GIStmp)
				End If
			End If
			' Architectures other than these two leave "<NoGisMachineType>" as the
			' ${GISMACHINETYPE} value.
			Select Case p_GlobalData.SetupInfos.OSinfo.ProcessorArchitecture
				Case Enums.e__OSpa.eOSpa_x86x32
					lv_GisMachineType = "x86_x32"
				Case Enums.e__OSpa.eOSpa_x86x64
					lv_GisMachineType = "x86_x64"
			End Select


			lv_TEMPINST = p_GlobalData.gv_GSYS.GetGistallerSysData.GISYSTEMDRIVE & Konstants.k__dsp & "$GISEXPAND$"


			' Every pass applies all replacements to the whole string and loops while any "${"
			' remains. A substituted value that itself contains a token is therefore expanded on a
			' later pass. An unrecognised token never goes away and drives the loop to the pass
			' cap below.
			Do
				If lv_string.IndexOf("${") >= 0 Then
					lv_string = lv_string.Replace("${GISPROD}", p_GlobalData.Product.InfoProdottoAttivo.NomeInterno)
					lv_string = lv_string.Replace("${BTECHDIR}", Fx_ComposeBTdir(p_GlobalData))

					lv_string = lv_string.Replace("${GIDESK}", Fx_ComposeBTdir(p_GlobalData) & "GiDesk")
					lv_string = lv_string.Replace("${GIDESKgis}", Fx_ComposeBTdir(p_GlobalData) & "GiDesk\Gis")
					lv_string = lv_string.Replace("${GIDESKsys}", Fx_ComposeBTdir(p_GlobalData) & "GiDesk\Gis" & Konstants.k__dsp & "System")

					lv_string = lv_string.Replace("${GISERVER}", Fx_ComposeBTdir(p_GlobalData) & "giserver")
					lv_string = lv_string.Replace("${giserver}", Fx_ComposeBTdir(p_GlobalData) & "giserver")
					lv_string = lv_string.Replace("${giservercli}", Fx_ComposeBTdir(p_GlobalData) & "giserver")
					lv_string = lv_string.Replace("${GDsigpath}", Fx_ComposeBTdir(p_GlobalData) & "GiDesk\Gis")
					lv_string = lv_string.Replace("${GDsigla}", p_GlobalData.ActiveGIS.InfoSiglaToInstall.Nome)
					lv_string = lv_string.Replace("${GISTgistu}", p_GlobalData.Paths.Gistaller_P.AutoGistudioDir)
					lv_string = lv_string.Replace("${GISTappli}", p_GlobalData.Paths.Gistaller_P.GistAppDir)
					lv_string = lv_string.Replace("${GISTbase}", p_GlobalData.Paths.Gistaller_P.GistBaseDir)
					' Computed only when the token is present because it builds a sanitised folder
					' name from the product description. Spaces, "/", "(" and ")" all become "_",
					' so "Base Pack (A/B)" becomes "Base_Pack__A_B_".
					If lv_string.Contains("${GISTtmp}") Then lv_string = lv_string.Replace("${GISTtmp}", System.IO.Path.Combine(p_GlobalData.Paths.Gistaller_P.GistallerTmpDir, p_GlobalData.Product.InfoProdottoAttivo.Desc.Replace(" ", "_").Replace("/", "_").Replace("(", "_").Replace(")", "_")))

					lv_string = lv_string.Replace("${GIStmp}", lv_GIStmp)

					lv_string = lv_string.Replace("${TEMPINST}", lv_TEMPINST)
					lv_string = lv_string.Replace("${OSLABEL}", p_GlobalData.gv_GSYS.GetGistallerSysData.GISOSLABEL)
					lv_string = lv_string.Replace("${GISMACHINETYPE}", lv_GisMachineType)

					' In Sistema mode, ${GISTUDIO} is the local installer root when
					' UseLocalInstaller is set, otherwise the ini root; every "/" in the string is
					' also turned into the OS separator. Ftp mode swaps the token for a marker
					' without "${", so the loop can end. It is put back after the loop.
					Select Case p_tiposubst
						Case GisTypeLib.Enums.e__TipoSubst.Sistema
							If p_GlobalData.Modes.UseLocalInstaller Then
								lv_string = lv_string.Replace("${GISTUDIO}", p_GlobalData.Paths.gisrootLocalpath).Replace("/", IO.Path.DirectorySeparatorChar)
							Else
								lv_string = lv_string.Replace("${GISTUDIO}", p_GlobalData.Ini.gisrootini.GisAppliRootPath).Replace("/", IO.Path.DirectorySeparatorChar)
							End If

						Case GisTypeLib.Enums.e__TipoSubst.Ftp
							lv_string = lv_string.Replace("${GISTUDIO}", "<NoReplace>")

						Case Else
							Logging.Writelog(lv_string)
							Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Tipo sostituzione alias sconoscita: " & p_tiposubst.ToString)
					End Select

					' Worked trace: for "X${GISLOGFILE:inst}", the prefix is 13 characters
					' starting at index 1, so t_ininame is 14. The "}" is at 18, giving t_endname
					' 17 and t_length 4. t_syn is then the 18 characters "${GISLOGFILE:inst}" and
					' t_name is "inst". Only the first occurrence is located per pass; a different
					' one is handled on a following pass.
					If lv_string.IndexOf(lv_synlog) >= 0 Then
						Dim t_ininame As Integer = lv_string.IndexOf(lv_synlog) + lv_synlog.Length
						Dim t_endname As Integer = 0
						Dim t_length As Integer = 0

						Logging.Writelog("searching name in range " & t_ininame.ToString & " to " & (t_ininame + 32).ToString)
						' Looks at most 33 characters after the colon; the name ends before the first
						' "}". With no "}", t_endname stays 0 and the check below aborts.
						For i As Integer = t_ininame To t_ininame + 32
							If i >= lv_string.Length Then
								Logging.Writelog("s is over, length: " & lv_string.Length.ToString)
								Exit For
							End If
							If lv_string.Substring(i, 1) = "}" Then
								t_endname = i - 1
								Exit For
							End If
						Next

						If t_endname < 2 Then
							Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Sintassi ${GISLOGFILE:nome} errata: " & lv_string)
						End If
						t_length = t_endname - t_ininame + 1
						Logging.Writelog("t_ininame: " & t_ininame.ToString)
						Logging.Writelog("t_endname: " & t_endname.ToString)
						Logging.Writelog("t_length.: " & t_length.ToString)

						Dim t_syn As String = lv_string.Substring(lv_string.IndexOf(lv_synlog), t_length + lv_synlog.Length + 1)
						Logging.Writelog("t_syn: " & t_syn)

						Dim t_name As String = lv_string.Substring(t_ininame, t_length)
						Logging.Writelog("t_name: " & t_name)

						' The name gets "_" plus the current file time, so each resolution yields
						' a distinct file. Creating the parent folder covers names that include
						' subfolders, such as "sub\inst", which needs GIStmp\sub.
						Dim t_logpath As String = IO.Path.Combine(lv_GIStmp, t_name & "_" & Now.ToFileTime.ToString)
						Logging.Writelog("t_logpath: " & t_logpath)
						lv_string = lv_string.Replace(t_syn, t_logpath)
						' crea la directory ove memorizzare il log
						Dim mydir As String = IO.Path.GetDirectoryName(t_logpath)
						If Not IO.Directory.Exists(mydir) Then
							Logging.Writelog("Create directory for log: " & mydir)
							IO.Directory.CreateDirectory(mydir)
						End If
					End If

				Else '.. else exit loop
					Exit Do
				End If
				lv_tmp += 1
				' The abort triggers on the 33rd pass that still finds "${".
				If lv_tmp > 32 Then
					Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Pathname con sinonimo sconosciuto: " & lv_string)
					Exit Do
				End If
			Loop

			' This runs after the loop so the restored ${GISTUDIO} is returned to the caller as
			' literal text and is not expanded.
			lv_string = lv_string.Replace("<NoReplace>", "${GISTUDIO}")
			' Environment variables are expanded after the tokens, so $[VAR] text that arrives
			' through a substituted value is also resolved.
			lv_string = SubstEnvVars(p_GlobalData, lv_string)
			' Two passes collapse runs of up to four backslashes into one. A leading pair, a network
			' share, stays a pair.
			lv_string = If(lv_string.StartsWith("\\") OrElse lv_string.StartsWith("//"), "\", "") & lv_string.Replace("/", "\").Replace("\\", "\").Replace("\\", "\")
			Logging.Writelog("resolved in: " & lv_string)
			Logging.PopLog()
			Return lv_string

		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
			Return Nothing
		End Try
	End Function
#End Region

#Region "SubstEnvVars"
	''' <summary>
	''' cerca e sostituisce le sys vars del tipo  $[MING]  se esistono in un path
	''' </summary>
	''' <param name="p_path">path da risolvere</param>
	''' <returns>path risolto</returns>
	''' <remarks></remarks>
	Private Function SubstEnvVars(ByVal p_GlobalData As GlobalData, ByVal p_path As String) As String
		' Copies the path one character at a time. At each "$[" it collects the name up to "]" and
		' appends that variable's value instead; a missing or blank variable aborts.
		Try
			Logging.PushLog()
			Logging.Writelog("SubstEnvVars")
			Logging.Writelog("p_path: " & p_path)
			If p_path.IndexOf("$[") < 0 Then
				Logging.Writelog("nothing to do")
				Logging.PopLog()
				Return p_path
			End If
			Dim outstring As String = String.Empty
			Dim i As Integer = 0
			Do
				' The shortest variable reference, "$[A]", needs 4 characters, so once fewer than
				' 4 remain the rest is copied as is. With length 10, reaching i = 7 copies
				' characters 7 to 9 and returns.
				If i > p_path.Length - 4 Then
					Dim tail As String = p_path.Substring(i, p_path.Length - i)
					Logging.Writelog("tail: " & tail)
					outstring += tail
					Logging.Writelog("after resolving sysvars: " & outstring)
					Logging.PopLog()
					Return outstring
				End If
				If p_path.Substring(i, 2) = "$[" Then
					Dim j As Integer = i + 2
					Dim envvar As String = String.Empty
					Dim envvalue As String = String.Empty
					Do
						' Reaching the end of the string without a "]" counts as a malformed path.
						If j > p_path.Length - 1 Then
							Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, "Pathname errato (env): " & p_path, Nothing)
						End If
						If p_path.Substring(j, 1) = "]" Then
							Logging.Writelog("envvar: " & envvar & " - value: " & System.Environment.GetEnvironmentVariable(envvar))
							envvalue = System.Environment.GetEnvironmentVariable(envvar)
							If envvalue Is Nothing Then
								Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, "SysVar errata: " & envvar, Nothing)
							End If
							If envvalue.Trim = String.Empty Then
								Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, "SysVar vuota: " & envvar, Nothing)
							End If
							outstring += envvalue
							Exit Do
						End If
						envvar += p_path.Substring(j, 1)
						j += 1
					Loop
					' This leaves i on the "]"; the increment below then steps past it, so the
					' bracket is not copied.
					i = j
				Else
					outstring += p_path.Substring(i, 1)
				End If
				i += 1
			Loop

		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
			Return Nothing
		End Try

	End Function
#End Region
#Region "SynResolver_Shell"
	''' <summary>
	''' Replaces only ${GISTUDIO}, from the local installer root or the ini root, and does no
	''' separator conversion. The loop keeps going while any "$" remains. Input with any other "$"
	''' therefore runs to the 33-pass cap and aborts, so callers must pass strings whose only "$"
	''' belongs to ${GISTUDIO}.
	''' </summary>
	Public Function SynResolver_Shell(ByVal p_string As String, ByRef p_GlobalData As GlobalData) As String
		Try
			Logging.PushLog()
			Logging.Writelog("SynResolver_Shell")
			Logging.Writelog(p_string)
			Dim lv_string As String = p_string
			Dim lv_tmp As Integer = 0

			Do
				If lv_string.IndexOf("$") >= 0 Then

					If p_GlobalData.Modes.UseLocalInstaller Then
						lv_string = lv_string.Replace("${GISTUDIO}", p_GlobalData.Paths.gisrootLocalpath)
					Else
						lv_string = lv_string.Replace("${GISTUDIO}", p_GlobalData.Ini.gisrootini.GisAppliRootPath)
					End If

				Else '.. else exit loop
					Exit Do
				End If
				lv_tmp += 1
				If lv_tmp > 32 Then
					Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Pathname con sinonimo shell sconosciuto: " & p_string)
					Exit Do
				End If
			Loop

			Logging.Writelog("return: " & lv_string)
			Logging.PopLog()
			Return lv_string

		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
			Return Nothing
		End Try
	End Function
#End Region

End Module

#End Region
