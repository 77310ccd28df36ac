REM --- Classe statica che gestisce acuconnect
Public Module ACUhelper

#Region "Get_AcuConnectStatus"

	''' <summary>
	''' Fills the five ByRef flags from four probes: whether a service named "AcuConnect " plus the
	''' ini port is registered, whether it is running, and whether the active and updating
	''' AcuConnect folders exist. It then aborts when the service is registered but neither folder
	''' exists. On the normal path the caller gets every flag set; the flags are left untouched only
	''' if a probe throws.
	''' </summary>
	Public Sub Get_AcuConnectStatus(ByVal p_GlobalData As GlobalData, _
									ByRef p_isany As Boolean, _
									ByRef p_isactive As Boolean, _
									ByRef p_isupdating As Boolean, _
									ByRef p_isrunning As Boolean, _
									ByRef p_isservicereg As Boolean)

		Try
			Logging.PushLog()
			Logging.Writelog("Get_AcuConnectStatus")
			Dim lv_svc As New OServices
			Dim lv_acu_svcnome As String
			' The service name is derived from the configured port, so if PortaAthin were 5632
			' every lookup here uses "AcuConnect 5632"; IsAcuConnectRunning builds the same name
			' the same way.
			lv_acu_svcnome = "AcuConnect " & p_GlobalData.Ini.GISacuini.PortaAthin.ToString
			Logging.Writelog("tryservice: " & lv_acu_svcnome)
			Dim l_ret1 As Boolean = lv_svc.SearchServiceByName(p_GlobalData, lv_acu_svcnome)
			Logging.Writelog("service.result:" & l_ret1.ToString)
			Dim l_ret2 As Boolean = lv_svc.IsServiceRunning(p_GlobalData, lv_acu_svcnome)
			Logging.Writelog("running.result:" & l_ret2.ToString)
			Logging.Writelog("trydir: " & p_GlobalData.ActiveGIS.COBOL.AcuConnectDir)
			Dim l_ret3 As Boolean = System.IO.Directory.Exists(p_GlobalData.ActiveGIS.COBOL.AcuConnectDir)
			Logging.Writelog("activecoboldir.result:" & l_ret3.ToString)
			Logging.Writelog("trydir: " & p_GlobalData.UpdatingCOBOL.AcuConnectDir)
			Dim l_ret4 As Boolean = System.IO.Directory.Exists(p_GlobalData.UpdatingCOBOL.AcuConnectDir)
			Logging.Writelog("updatingcoboldir.result:" & l_ret4.ToString)

			' The running state does not count toward p_isany: a registered service or either
			' folder is enough. For example, only the updating folder present gives p_isany True,
			' p_isactive False and p_isupdating True.
			p_isany = l_ret3 Or l_ret4 Or l_ret1
			p_isactive = l_ret3
			p_isupdating = l_ret4
			p_isservicereg = l_ret1
			p_isrunning = l_ret2

			Logging.Writelog("AcuConnect anycase.......: " & p_isany.ToString)
			Logging.Writelog("AcuConnect activefolder..: " & p_isactive.ToString)
			Logging.Writelog("AcuConnect updatingfolder: " & p_isupdating.ToString)
			Logging.Writelog("AcuConnect running.......: " & p_isrunning.ToString)
			Logging.Writelog("AcuConnect service found.: " & p_isservicereg.ToString)

			' This is the one combination treated as inconsistent: service registered (l_ret1
			' True) while both folder flags are False. A folder without a registered service is
			' accepted.
			If l_ret1 And Not (p_isactive Or p_isupdating) Then
				Logging.Writelog("[>>>ERROR<<<]-AcuConnect, situazione inconsistente")
				Logging.Writelog("[>>>ERROR<<<]-AcuConnect, il servizio appare registrato ma non esistono i folders del prodotto")
				Logging.Writelog("[>>>ERROR<<<], controllore lo stato del servizio e le relative proprietà")
				Terminate.AbEnd(p_GlobalData, 1, Nothing, Nothing, Nothing, "Bad AcuConnect Status")
			End If
			' The log level is popped only on the normal path; the Catch hands over to AbEnd
			' without popping.
			Logging.PopLog()
		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Sub
#End Region

#Region "IsAcuConnectRunning"
	''' <summary>
	''' Checks only the running state of the port-named service, with no folder checks. If AbEnd
	''' returns from the Catch, the function ends without a Return and yields False, the Boolean
	''' default.
	''' </summary>
	Public Function IsAcuConnectRunning(ByVal p_GlobalData As GlobalData) As Boolean
		Try
			Logging.PushLog()
			Logging.Writelog("IsAcuConnectRunning")
			Dim lv_svc As New OServices
			Dim lv_acu_svcnome As String
			lv_acu_svcnome = "AcuConnect " & p_GlobalData.Ini.GISacuini.PortaAthin.ToString
			Dim l_res As Boolean = lv_svc.IsServiceRunning(p_GlobalData, lv_acu_svcnome)
			Logging.Writelog("service.result:" & l_res.ToString)
			Logging.PopLog()
			Return l_res
		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try
	End Function
#End Region

#Region "ExistAcuCVMlicense"

	''' <summary>
	''' Reports whether any of three runtime license file names exists in the updating COBOL runtime
	''' bin folder. The active installation is not examined.
	''' </summary>
	Public Function ExistAcuCVMlicense(ByVal p_GlobalData As GlobalData) As Boolean
		Try
			Logging.PushLog()
			Logging.Writelog("ExistAcuCVMlicense")
			Dim dir_bin As String = System.IO.Path.Combine(p_GlobalData.UpdatingCOBOL.AcuRunBinDir, "wrun32.alc")
			Dim dir_bin_V4 As String = System.IO.Path.Combine(p_GlobalData.UpdatingCOBOL.AcuRunBinDir, "wrun32.3lc")
			Dim dir_bin_V9 As String = System.IO.Path.Combine(p_GlobalData.UpdatingCOBOL.AcuRunBinDir, "wrun32.alc.alias")
			Logging.Writelog("path licenzaV3path_alc: " & dir_bin)
			Logging.Writelog("path licenzaV3path_3lc: " & dir_bin_V4)
			Logging.Writelog("path licenzaV3path_V9.: " & dir_bin_V9)

			' VB "Or" does not short-circuit, so all three File.Exists probes run and are logged
			' even after one matches. The result is True when at least one file is there.
			If System.IO.File.Exists(dir_bin) Or System.IO.File.Exists(dir_bin_V4) Or System.IO.File.Exists(dir_bin_V9) Then
				Logging.Writelog("trovata licenza runtime acu")
				Logging.Writelog(Boolean.TrueString)
				Logging.PopLog()
				Return True
			Else
				Logging.Writelog("non trovo licenze per AcuCVM")
				Logging.Writelog(Boolean.FalseString)
				Logging.PopLog()
				Return False
			End If
		Catch ex As Exception
			' Aborts with a different code from the 1 used by the other routines in this module.
			' If AbEnd returns, the function yields False.
			Terminate.AbEnd(p_GlobalData, 2147483615, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function
#End Region

#Region "ExistAcuconnectLicense"
	''' <summary>
	''' verifica la presenza della licenza di acuconnect
	''' </summary>
	''' <param name="p_GlobalData"></param>
	''' <returns>True se trova la licenza di developer di acuconnect</returns>
	''' <remarks></remarks>
	Public Function ExistAcuconnectLicense(ByVal p_GlobalData As GlobalData) As Boolean
		Try
			Logging.PushLog()
			Logging.Writelog("ExistAcuconnectLicense")
			' The bin folder is joined with the Konstants.k__dsp separator by plain concatenation
			' rather than Path.Combine, giving AcuConnectDir + separator + "bin" under the
			' updating COBOL tree.
			Dim mydir As String = p_GlobalData.UpdatingCOBOL.AcuConnectDir + GisTypeLib.Konstants.k__dsp + "bin"
			Dim dir_bin As String = System.IO.Path.Combine(mydir, "acurcl.alc")
			Dim dir_bin_V4 As String = System.IO.Path.Combine(mydir, "acurcl.3lc")
			Dim dir_bin_V9 As String = System.IO.Path.Combine(mydir, "acurcl.alc.alias")

			Logging.Writelog("path licenzaV3path_alc: " & dir_bin)
			Logging.Writelog("path licenzaV3path_3lc: " & dir_bin_V4)
			Logging.Writelog("path licenzaV3path_V9.: " & dir_bin_V9)

			' Same three-name probe as ExistAcuCVMlicense, but for the acurcl license files in the
			' AcuConnect bin folder.
			If System.IO.File.Exists(dir_bin) Or System.IO.File.Exists(dir_bin_V4) Or System.IO.File.Exists(dir_bin_V9) Then
				Logging.Writelog("trovata licenza AcuConnect")
				Logging.Writelog(Boolean.TrueString)
				Logging.PopLog()
				Return True
			Else
				Logging.Writelog("non trovo licenze per AcuConnect")
				Logging.Writelog(Boolean.FalseString)
				Logging.PopLog()
				Return False
			End If
		Catch ex As Exception
			Terminate.AbEnd(p_GlobalData, 2147483615, Nothing, Terminate.GetTraceInfos(ex), ex.Message, Nothing)
		End Try

	End Function

#End Region

End Module
