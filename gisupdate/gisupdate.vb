' Entry point of gisupdate: takes the temp root from the first command-line argument, loads
' configuration, runs the one action named by gv_UpdateFunction and reports a result string
' through Terminate.SignalReturnBack. Get_GISTALLERSYS, AssignVar, InitGisUpdate and GetParams all
' run before the function is known. The check functions stop right after GetParams, before
' gisroot.ini or the product parameter file are read. The others load gisroot.ini and, except for
' four of them, the product parameter file, then validate arg_IsNew and dispatch. Each failure
' path calls Terminate.AbEnd or Terminate.Dumper with its own code or message tag, and success
' ends in AbEnd with 0.
Imports System.Environment
Imports GisTypeLib
Module GisUpdateMain

    Public Sub Main()
        Try

            'inizializzo variabili
            Try
                Dim myargs() As String
                'prende la cartella ..Gistaller.boot\.. 
                myargs = System.Environment.GetCommandLineArgs()
                ' TrimEnd drops trailing whitespace only, so a leading space would remain part of
                ' the path.
                gv_GISTEMP = myargs(1).TrimEnd()
                If System.IO.Directory.Exists(gv_GISTEMP) = False Then
                    Terminate.Dumper(5001, "Impossibile accedere a: " & gv_GISTEMP)
                End If
            Catch ex As Exception
                Terminate.AbEnd(5002, ex.Message)
            End Try

            ' Failure here ends with code 5003, before any path is derived.
            If Storage.Get_GISTALLERSYS() = False Then
                Terminate.Dumper(5003, "Not Storage.Get_GISTALLERSYS()")
            End If
            ' AssignVar needs gv_GISTEMP set above, and runs before InitGisUpdate and GetParams so
            ' the derived paths exist when they execute.
            AssignVar()
            Initialize.InitGisUpdate()

            'Lettura Parametri
            If Initialize.GetParams() = False Then
                Terminate.Dumper(5004, "Not Initialize.GetParams()")
            End If


            'caso CheckSerbverPatch Zero separatamente, si ferma qui
            If gv_UpdateFunction = Enums.e__UpdateFunction.CheckServerPatch Then
                Dim uresponse As String
                Writelog("CheckServerPatch...")
                ' A Nothing response ends with code 1; any other string, empty included, is
                ' signalled back and the run closes with code 0.
                uresponse = GiServerStandardPatching.IfServerDeskRequiresSomePatches
                If uresponse Is Nothing Then
                    Terminate.AbEnd(1, "Bad t_UpdateResponse value.")
                End If
                Terminate.SignalReturnBack(uresponse)
                Terminate.AbEnd(0, "gisupdate: controllo versione completato, response is: " & uresponse)
            End If

            'caso CheckSerbverPatch Zero separatamente, si ferma qui
            If gv_UpdateFunction = Enums.e__UpdateFunction.CheckServerTecnoPatch Then
                Dim uresponse As String
                Writelog("CheckServerTecnoPatch...")
                ' Same contract as the standard check, using the TECNO patching module.
                uresponse = GiServerTecnoPatching.IfServerDeskRequiresSomePatches
                If uresponse Is Nothing Then
                    Terminate.AbEnd(1, "Bad t_UpdateResponse value.")
                End If
                Terminate.SignalReturnBack(uresponse)
                Terminate.AbEnd(0, "gisupdate: controllo versione TECNO completato, response is: " & uresponse)
            End If

            '------------------------------------------------------------------
            'test, se necessario sviluppare una patch per FileTime
            'si ferma qui, restituendo un numero > 255
            '------------------------------------------------------------------
            If gv_UpdateFunction = Enums.e__UpdateFunction.CheckServerPatchUseFT Then
                ' This function is refused: it only logs and then ends with
                ' k__TERMINATE_CriticalError.
                Writelog("CheckServerPatch, Use FileTime...")
                'questa funzionalita' non serve piu
                Terminate.AbEnd(Konstants.k__TERMINATE_CriticalError, "fx not implemented in this version, FileTime is only commentary")
            End If


            ' Only the non-check functions reach this point, so gisroot.ini is loaded for them
            ' alone; failure is code 5005.
            If Storage.Get_gisrootini() = False Then
                Terminate.Dumper(5005, "Not Storage.Get_gisrootini()")
            End If

            Writelog("gv_UpdateFunction............: " & gv_UpdateFunction.ToString)
            Writelog("gv_IsLastGISModuleToInstall..: " & gv_IsLastGISModuleToInstall.ToString)
            Writelog("gv_IsLastADDONModuleToInstall: " & gv_IsLastADDONModuleToInstall.ToString)
            Writelog("gv_NoMoreModuleToInstall.....: " & gv_NoMoreModuleToInstall.ToString)

            Select Case gv_UpdateFunction
                ' These functions do not read the product parameter file.
                ' giservertecnoPatching is not in this list, so it does read it.
                Case Enums.e__UpdateFunction.giserverPatching, _
                    Enums.e__UpdateFunction.UnZipGiDeskMP, _
                    Enums.e__UpdateFunction.UnZipGiDeskTECNOMP, _
                    Enums.e__UpdateFunction.giserverTely
                    '--------------------------------------------------
                    'non serve dump se non e' giserver o giupdate
                    '--------------------------------------------------
                    'caso InstallModulo, dump gisproductsfinals.ini
                Case Else
                    ' Reached by every other function, InstallGisModule and giservertecnoPatching
                    ' included; failure is code 5006.
                    If Storage.Get_GISPRODparmfile() = False Then
                        Terminate.Dumper(5006, "Not Storage.Get_GISPRODparmfile()")
                    End If
            End Select

            ' Checked after all loading, and required by every function below, the patching ones
            ' too: only N or S pass.
            Select Case arg_IsNew
                Case "N"
                    arg_SiglaNuova = False
                Case "S"
                    arg_SiglaNuova = True
                Case Else
                    Terminate.AbEnd(1, "Parametro p_isnew errato: " & arg_IsNew)
            End Select

            '**********************************************
            ' Selezione caso
            '**********************************************
            Select Case gv_UpdateFunction

                ' Each branch aborts with code 1 and its own #n# tag, so the tag in the log tells
                ' which step failed.
                Case Enums.e__UpdateFunction.UnZipGiDeskMP
                    'controllo dovrebbe essere INUTILE
                    If Not GiServerStandardPatching.UnzipGiDeskMP() Then
                        Terminate.AbEnd(1, "gisupdate: installazione incompleta #2#")
                    End If

                Case Enums.e__UpdateFunction.UnZipGiDeskTECNOMP
                    'controllo dovrebbe essere INUTILE
                    If Not GiServerTecnoPatching.UnzipGiDeskMP() Then
                        Terminate.AbEnd(1, "gisupdate: installazione incompleta #3#")
                    End If

                Case Enums.e__UpdateFunction.giserverPatching
                    'controllo dovrebbe essere INUTILE
                    If Not GiServerStandardPatching.ApplyUpdates() Then
                        Terminate.AbEnd(1, "gisupdate: installazione incompleta #4#")
                    End If

                Case Enums.e__UpdateFunction.giservertecnoPatching
                    'controllo dovrebbe essere INUTILE
                    If Not GiServerTecnoPatching.ApplyUpdates() Then
                        Terminate.AbEnd(1, "gisupdateTECNO: installazione incompleta #5#")
                    End If

                Case Enums.e__UpdateFunction.InstallGisModule
                    'installazione applicativo
                    If Not ApplInstaller.Installa_Applicativo() Then
                        Terminate.AbEnd(1, "gisupdate: installazione incompleta #6#")
                    End If
                    If Not SaveInstalIni() Then
                        Terminate.AbEnd(1, "gisupdate: installazione incompleta #7#")
                    End If

                    If gv_IsLastGISModuleToInstall Then
                    End If
                    ' Cleanup, history pruning and SetWindowsInfo run only when this flag is True;
                    ' otherwise all three are skipped and the staging folder stays.
                    If gv_NoMoreModuleToInstall Then
                        '//
                        '// Solo dopo l'ultimo pacchetto
                        '//
                        If DeleteTempFiles() = False Then
                            Terminate.AbEnd(1, "gisupdate: installazione incompleta #8#")
                        End If
                        If RefreshHistory() = False Then
                            Terminate.AbEnd(1, "gisupdate: installazione incompleta #9#")
                        End If
                        If SetWindowsInfo() = False Then
                            Terminate.AbEnd(1, "gisupdate: installazione incompleta #10#")
                        End If
                    End If
                Case Enums.e__UpdateFunction.giserverTely
                    ' The result of fx10tely is not checked, so this branch always falls through
                    ' to the success path.
                    fx10tely()

                Case Else
                    ' Unknown and any function without its own branch end here with code 1.
                    Terminate.AbEnd(1, "gisupdate: updatefunction sconosciuta: " & gv_UpdateFunction.ToString)

            End Select

            ' The result is built as a sum of flags: 0 normally, 2048 when prerequisites require a
            ' manual server update, so the caller receives the text 0 or 2048 before the final
            ' AbEnd with code 0.
            Dim ret As Integer = 0

            If gv_MustUpdateServerManually_PREREQ Then
                '//--------------------------------------------
                '// riservato al caso richieste da PREREQUISITI
                '//--------------------------------------------
                Writelog("TRUE -> gv_MustUpdateServerManually_PREREQ")
                ret += 2048
            End If
            'terminazione tardiva, solo se necessario

            Terminate.SignalReturnBack(ret.ToString)
            Terminate.AbEnd(0, "gisupdate: installazione completata senza errori.")

        Catch ex As Exception
            ' Anything escaping the steps above ends as code 5008, with the exception text after a
            ' CR LF.
            Terminate.Dumper(5008, "[>>>Sub Main()<<<]" & Chr(13) & Chr(10) & ex.Message)
        End Try
    End Sub
End Module
