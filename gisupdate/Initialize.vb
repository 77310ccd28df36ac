Imports System.IO
Imports GisHelperFx.CommonFX
Imports GisTypeLib.Enums

''' <summary>
''' Startup for gisupdate. InitGisUpdate prepares the lock and return files and opens the log
''' writer. GetParams decodes the command line into GlobalData fields.
''' </summary>
Module Initialize

    ''' <summary>
    ''' Each setup step has its own Try with its own AbEnd code: 4001 for the lock file, 4002 and
    ''' 4003 for the return files, 4004 for the log. This makes the failing step identifiable, while
    ''' 4005 covers anything outside those blocks.
    ''' </summary>
    Public Function InitGisUpdate() As Boolean
        Try

            'set ~gistlock

            Try
                ' The lock file is created only when absent, so an existing one is left untouched.
                ' A new lock file contains the single line "gisupdate".
                If Not System.IO.File.Exists(gisupdate.GlobalData.gv_gistlockpath) Then
                    Dim s_ini As New System.IO.StreamWriter(gisupdate.GlobalData.gv_gistlockpath)
                    s_ini.WriteLine("gisupdate")
                    s_ini.Close()
                End If
            Catch ex As Exception
                Terminate.AbEnd(4001, ex.Message, "")
            End Try

            '
            'Set gv_GISTx_rtnpath default fail
            '
            Try
                ' The return file is overwritten with "1" at startup. Unless something later
                ' replaces it, a caller reading it sees failure.
                Dim u_ini As New System.IO.StreamWriter(gisupdate.GlobalData.gv_GISTx_rtnpath)
                u_ini.WriteLine("1")
                u_ini.Close()
            Catch ex As Exception
                Terminate.AbEnd(4002, ex.Message, "")
            End Try

            '
            'Set gv_UPD_rtnpath default fail
            '
            Try
                ' Writes the same default-failure value to the update return file.
                Dim u_ini As New System.IO.StreamWriter(gisupdate.GlobalData.gv_UPD_rtnpath)
                u_ini.WriteLine("1")
                u_ini.Close()
            Catch ex As Exception
                Terminate.AbEnd(4003, ex.Message, "")
            End Try


            Try
                '
                'Malgrado la documentazione faccia intuire che la direttiva
                '
                '       .AutoFlush = False(default)
                '
                'faccia in modo che il writeline torni solo dopo che ha scritto sul file, ovvero la presenza di una direttiva
                'CRLF abbia lo stesso effetto di un flush, la verifica sperimentale fa supporre che sia falso
                'e che quindi si debba stare attenti.
                '

                Dim mytstmp As String = gisupdate.GlobalData.gv_LogFilePath.Replace(gisupdate.GlobalData.gv_GISTEMP, "<swap>")
                mytstmp = mytstmp.Trim.Replace(" ", "_").Replace(":", "_")
                mytstmp = mytstmp.Replace("<swap>", gisupdate.GlobalData.gv_GISTEMP)
                ' gv_LogFilePath is updated to the sanitized name so later references point at the
                ' file actually opened. AutoFlush makes every write reach the file at once, as the
                ' note above requires.
                gisupdate.GlobalData.LogWriter = New StreamWriter(mytstmp)
                gisupdate.GlobalData.LogWriter.AutoFlush = True
                ' The ready flag is set only after the writer exists.
                gisupdate.GlobalData.gv_IsLogReady = True
                gisupdate.GlobalData.gv_LogFilePath = mytstmp

                ' This PushLog is paired with the PopLog just before the method returns True.
                Logging.PushLog()
                Logging.Writelog("gisupdate logger started")
                Logging.Writelog("gv_gistlockpath............: " & gisupdate.GlobalData.gv_gistlockpath)
                Logging.Writelog("gv_GISTx_rtnpath set to bad: " & gisupdate.GlobalData.gv_GISTx_rtnpath)
                Logging.Writelog("gv_UPD_rtnpath   set to bad: " & gisupdate.GlobalData.gv_UPD_rtnpath)
            Catch ex As Exception
                Terminate.AbEnd(4004, ex.Message, "gv_LogFilePath-> " & gisupdate.GlobalData.gv_LogFilePath)
            End Try


            Try
                ' The assembly listing is diagnostic only. Its own Try logs any error and
                ' continues, so a failure here never aborts startup.
                Logging.Writelog("Get Active Assemblies...")
                Dim l_assemblies() As System.Reflection.Assembly = System.Threading.Thread.GetDomain.GetAssemblies
                For i As Int32 = 0 To l_assemblies.Length - 1
                    ' Each name is padded with dots to 28 characters before its version; for
                    ' example, "mscorlib" (8 characters) gets 20 dots.
                    Logging.Writelog(l_assemblies(i).GetName.Name.PadRight(28, "."c) & l_assemblies(i).GetName.Version.ToString)
                Next
            Catch ex As Exception
                Logging.Writelog(ex.Message)
            Finally
                Logging.Writelog("Try to continue ...")
            End Try

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(4005, ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Fills GlobalData according to the argument count and the function code. The count is the
    ''' upper bound of GetCommandLineArgs, whose element 0 is the executable path, so it equals the
    ''' number of real arguments. Only 6, 7 and 13 are accepted.
    ''' </summary>
    Public Function GetParams() As Boolean
        Try
            Logging.PushLog()
            Logging.Writelog("GetParams")
            Dim t_args As String() = System.Environment.GetCommandLineArgs

            Logging.Writelog("ini_argomenti ______________________________________________________________________________________")
            For i_arg As Int32 = 0 To t_args.GetUpperBound(0)
                Logging.Writelog("arg." & i_arg.ToString & ": " & t_args(i_arg).TrimEnd)
            Next
            Logging.Writelog("end_argomenti ______________________________________________________________________________________")

            Select Case t_args.GetUpperBound(0)

                ' Six arguments: indices 2 to 6 hold the mode, the new flag, the function code and
                ' the two version lines. Index 1 is not read.
                Case 6
                    Logging.Writelog("#6# ARGS")

                    GlobalData.arg_Mode = System.Environment.GetCommandLineArgs(2).TrimEnd
                    GlobalData.arg_IsNew = System.Environment.GetCommandLineArgs(3).TrimEnd
                    GlobalData.arg_function = System.Environment.GetCommandLineArgs(4).TrimEnd
                    GlobalData.arg_giserverVersionLine = System.Environment.GetCommandLineArgs(5).TrimEnd
                    GlobalData.arg_GideskVersionLine = System.Environment.GetCommandLineArgs(6).TrimEnd

                    ' Function codes must match exactly, including case; any other code aborts
                    ' with code 1.
                    Select Case GlobalData.arg_function
                        Case "f6X(ckver)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.CheckServerPatch
                        Case "f10X(ckvertecno)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.CheckServerTecnoPatch
                        Case "f6X(ckveruft)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.CheckServerPatchUseFT
                        Case "f6X(uzgdk)"
                            ' With only six arguments there is no local root argument, so the
                            ' unzip functions get the literal "rootlocalpath".
                            GlobalData.arg_LocalRootPath = "rootlocalpath"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.UnZipGiDeskMP
                        Case "f10X(uzgdkTECNO)"
                            GlobalData.arg_LocalRootPath = "rootlocalpath"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.UnZipGiDeskTECNOMP

                        Case Else
                            Terminate.AbEnd(1, "funzione sconosciuta: " & GlobalData.arg_function, "")
                    End Select


                ' Seven arguments: the same five values plus the local root path at index 7. Only
                ' the two unzip functions are valid in this form.
                Case 7
                    Logging.Writelog("#7# ARGS")

                    GlobalData.arg_Mode = System.Environment.GetCommandLineArgs(2).TrimEnd
                    GlobalData.arg_IsNew = System.Environment.GetCommandLineArgs(3).TrimEnd
                    GlobalData.arg_function = System.Environment.GetCommandLineArgs(4).TrimEnd
                    GlobalData.arg_giserverVersionLine = System.Environment.GetCommandLineArgs(5).TrimEnd
                    GlobalData.arg_GideskVersionLine = System.Environment.GetCommandLineArgs(6).TrimEnd
                    GlobalData.arg_LocalRootPath = System.Environment.GetCommandLineArgs(7).TrimEnd

                    Select Case GlobalData.arg_function
                        Case "f6X(uzgdk)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.UnZipGiDeskMP
                        Case "f10X(uzgdkTECNO)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.UnZipGiDeskTECNOMP

                        Case Else
                            Terminate.AbEnd(1, "funzione sconosciuta: " & GlobalData.arg_function, "")
                    End Select


                ' Thirteen arguments: indices 5 to 11 hold the product, code, setup, local and new
                ' root paths, package and last-module marker. Indices 12 and 13 are two switches.
                Case 13
                    Logging.Writelog("#13# ARGS")

                    GlobalData.arg_Mode = System.Environment.GetCommandLineArgs(2).TrimEnd
                    GlobalData.arg_IsNew = System.Environment.GetCommandLineArgs(3).TrimEnd
                    GlobalData.arg_function = System.Environment.GetCommandLineArgs(4).TrimEnd

                    GlobalData.arg_prod = System.Environment.GetCommandLineArgs(5).TrimEnd
                    GlobalData.arg_sigla = System.Environment.GetCommandLineArgs(6).TrimEnd
                    GlobalData.arg_setup = System.Environment.GetCommandLineArgs(7).TrimEnd
                    GlobalData.arg_LocalRootPath = System.Environment.GetCommandLineArgs(8).TrimEnd
                    GlobalData.arg_NewRootPath = System.Environment.GetCommandLineArgs(9).TrimEnd
                    GlobalData.arg_PackToInstall = System.Environment.GetCommandLineArgs(10).TrimEnd
                    GlobalData.arg_NoMoreModuleToInstall = System.Environment.GetCommandLineArgs(11).TrimEnd

                    ' The product check ignores case, so "GisTecno" also sets gv_IsTECNO. That
                    ' flag then switches "f6X(gsp)" to the TECNO patching function.
                    If GlobalData.arg_prod.ToUpper = "GISTECNO" Then
                        GlobalData.gv_IsTECNO = True
                    End If

                    Select Case GlobalData.arg_function
                        Case "f6X(gsp)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.giserverPatching
                            If GlobalData.gv_IsTECNO Then
                                GlobalData.gv_UpdateFunction = e__UpdateFunction.giservertecnoPatching
                            End If

                        Case "f6X(igm)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.InstallGisModule
                            ' Both flags become True only when the marker is exactly "C"
                            ' (uppercase, after TrimEnd). Any other value sets them False.
                            GlobalData.gv_IsLastGISModuleToInstall = (GlobalData.arg_NoMoreModuleToInstall = "C")
                            GlobalData.gv_NoMoreModuleToInstall = (GlobalData.arg_NoMoreModuleToInstall = "C")

                            Logging.Writelog("gv_IsLastGISModuleToInstall: " & GlobalData.gv_IsLastGISModuleToInstall.ToString)
                            Logging.Writelog("gv_NoMoreModuleToInstall...: " & GlobalData.gv_NoMoreModuleToInstall.ToString)

                        Case "f10X(tely)"
                            GlobalData.gv_UpdateFunction = e__UpdateFunction.giserverTely
                            ' This function always counts as the last module.
                            GlobalData.gv_IsLastGISModuleToInstall = True
                            GlobalData.gv_NoMoreModuleToInstall = True

                        Case Else
                            Terminate.AbEnd(1, "Funzione sconosciuta: " & GlobalData.arg_function, "")
                    End Select


                    ' Each switch is turned on by "s" in either case. Any other value leaves the
                    ' flag as it already was rather than setting it False.
                    Select Case System.Environment.GetCommandLineArgs(12).TrimEnd.ToLower
                        Case "s"
                            GlobalData.arg_UpdateDbpDisabled = True
                    End Select

                    Select Case System.Environment.GetCommandLineArgs(13).TrimEnd.ToLower
                        Case "s"
                            GlobalData.arg_ForceUpdateGiDesk = True
                    End Select


                ' Any other count aborts, with the actual count in the message.
                Case Else
                    Terminate.AbEnd(1, "numero argomenti errato (t_args.GetUpperBound(0)): " & t_args.GetUpperBound(0).ToString, "")
            End Select

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message, "")
        End Try

    End Function

End Module
