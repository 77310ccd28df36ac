' Maintains the per-product install history under <root>\GiStorico\<gProDir> after a module
' install, and clears the temporary work areas. SaveInstalIni copies the product ini out of the
' staging folder named by gStoDir into the Install.ini history folder. DeleteTempFiles then
' removes that staging folder and empties giserver\tmp, and RefreshHistory prunes history ini
' files older than 90 days. All three build their paths from gv_GisRootPath, gProDir and gStoDir
' in GlobalData, so those must be set first. SaveInstalIni must run before DeleteTempFiles, since
' the file it copies lives inside the folder DeleteTempFiles deletes; any unexpected exception
' goes to Terminate.AbEnd with code 1.
Imports System.Environment
Imports GisTypeLib
Friend Module GiStoricoHelper

    ''' <summary>
    ''' Returns True when cleanup is done or skipped by debug level, and False only when the staging
    ''' folder is missing; Main treats False as failure #8.
    ''' </summary>
    Public Function DeleteTempFiles() As Boolean
        Try
            PushLog()
            Writelog("DeleteTempFiles()")

            ' The current directory is set before any deletion and is left pointing at gv_GISTEMP
            ' after return.
            Environment.CurrentDirectory = gv_GISTEMP
            Writelog("Environment.CurrentDirectory: " + gv_GISTEMP)

            ' With the NoTempFilesRemove debug level nothing is deleted, yet True is returned, so
            ' Main carries on exactly as after a real cleanup.
            If gv_GSYS.GetGistallerSysData.DebugLevel = Enums.e__DebugLevel.NoTempFilesRemove Then
                Writelog("NOdelete, debuglelvel is e__DebugLevel.NoTempFilesRemove")
                Writelog(Boolean.TrueString)
                PopLog()
                Return True
            End If


            ' Staging folder: <root>\GiStorico\<gProDir>\<gStoDir>. If gStoDir were empty the path
            ' would end at the product folder itself, and the recursive delete below would take
            ' the Install.ini history with it.
            Dim _stodir As String =
                gv_GisRootPath +
                Konstants.k__dsp + "GiStorico" + Konstants.k__dsp + gProDir +
                Konstants.k__dsp + gStoDir

            ' A missing staging folder is the only case that returns False.
            If IO.Directory.Exists(_stodir) = False Then
                Writelog("[>>>ERROR<<<], Non trovo: " & _stodir)
                Writelog(Boolean.FalseString)
                PopLog()
                Return False
            End If

            Writelog("Try Deleting: " & _stodir)
            If IO.Directory.Exists(_stodir) Then
                Writelog("Deleting: " & _stodir)
                ' Recursive, so the staging folder goes with everything in it, including the ini
                ' that SaveInstalIni copied out beforehand.
                IO.Directory.Delete(_stodir, True)
            End If

            ' The inner Try turns any failure around giserver\tmp into a logged warning only, so
            ' the function still returns True.
            Try
                Dim _tmpdir As String = SupportFx.Fx_ComposeBTdir() & "giserver" & Konstants.k__dsp & "tmp"
                Writelog("Try Deleting: " & _tmpdir)
                If System.IO.Directory.Exists(_tmpdir) Then
                    ' Both lists are taken once, before any deletion; the tmp folder itself is
                    ' kept and only its contents are removed.
                    Dim _files As String() = System.IO.Directory.GetFiles(_tmpdir)
                    Dim _dirs As String() = System.IO.Directory.GetDirectories(_tmpdir)
                    Dim _fileinzone As String = String.Empty
                    Writelog("Try Deleting files...")
                    For indx As Integer = 0 To _files.Length - 1 Step 1
                        ' A file that cannot be deleted is logged and skipped, and the loop goes
                        ' on with the next one.
                        Try
                            ' GetFiles yields full paths, so Combine returns the entry unchanged.
                            _fileinzone = System.IO.Path.Combine(_tmpdir, _files(indx))
                            System.IO.File.Delete(_fileinzone)
                        Catch ex As Exception
                            Writelog("[>>>WARNING<<<], Impossibile cancellare il file: " & _fileinzone)
                            Writelog("[>>>EXCEPTION<<<]" + Chr(13) + Chr(10) + ex.Message + Chr(13) + Chr(10))
                        Finally
                            Writelog("[>>>CONTINUE<<<]")
                        End Try
                    Next
                    Writelog("Try Deleting dirs...")
                    For indx As Integer = 0 To _dirs.Length - 1 Step 1
                        Try
                            ' Each subdirectory is removed with its whole tree; a failure is
                            ' logged and the remaining ones are still tried.
                            System.IO.Directory.Delete(_dirs(indx), True)
                        Catch ex As Exception
                            Writelog("[>>>WARNING<<<], Impossibile cancellare la directory: " & _dirs(indx))
                            Writelog("[>>>EXCEPTION<<<]" + Chr(13) + Chr(10) + ex.Message + Chr(13) + Chr(10))
                        Finally
                            Writelog("[>>>CONTINUE<<<]")
                        End Try
                    Next
                End If

            Catch ex As Exception
                Writelog("[>>>WARNING<<<], Impossibile cancellare la tmp di giserver")
                Writelog("[>>>EXCEPTION<<<]" + Chr(13) + Chr(10) + ex.Message + Chr(13) + Chr(10))
            Finally
                Writelog("[>>>CONTINUE<<<]")
            End Try

            Writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function
    Public Function SaveInstalIni() As Boolean
        Try
            PushLog()

            Writelog("SaveInstalIni()")
            ' Source: the product ini inside the staging folder,
            ' <root>\GiStorico\<gProDir>\<gStoDir>\<gProDir>\ini\<gProDir>.ini; if it is absent
            ' File.Copy throws and the run aborts with code 1.
            Dim _createdinifile As String = _
                gv_GisRootPath + _
                Konstants.k__dsp + "GiStorico" + Konstants.k__dsp + gProDir + _
                Konstants.k__dsp + gStoDir + Konstants.k__dsp + gProDir + _
                Konstants.k__dsp + "ini" + Konstants.k__dsp + gProDir & ".ini"
            ' Install.ini is a directory, despite its name, collecting one ini per install named
            ' after gStoDir.
            Dim _installhistorydir As String = _
                gv_GisRootPath + _
                Konstants.k__dsp + "GiStorico" + Konstants.k__dsp + gProDir + _
                Konstants.k__dsp + "Install.ini"
            Dim _historyinifile As String = _
                _installhistorydir + Konstants.k__dsp + gStoDir & ".ini"

            If IO.Directory.Exists(_installhistorydir) = False Then
                Writelog("NewDir, Non trovo: " & _installhistorydir)
                IO.Directory.CreateDirectory(_installhistorydir)
            End If

            Writelog("Saving: " + _createdinifile + " -->  " + _historyinifile)
            ' Overwrite is allowed, so installing again with the same gStoDir replaces the earlier
            ' history copy.
            IO.File.Copy(_createdinifile, _historyinifile, True)

            Writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes history ini files whose creation time is more than 90 whole days ago; returns False
    ''' only when the Install.ini history folder does not exist.
    ''' </summary>
    Public Function RefreshHistory() As Boolean
        Try
            PushLog()
            Writelog("RefreshHistory()")

            ' Uses the platform separator here, while the other methods of this module use
            ' Konstants.k__dsp.
            Dim currentdirseparator As String _
                = System.IO.Path.DirectorySeparatorChar

            Dim _installhistorydir As String = _
                gv_GisRootPath + _
                currentdirseparator + "GiStorico" + currentdirseparator + gProDir + _
                currentdirseparator + "Install.ini"

            If IO.Directory.Exists(_installhistorydir) = False Then
                Writelog("!!Bad, Non trovo: " & _installhistorydir)
                PopLog()
                Return False
            End If

            ' Only the top level is scanned; subfolders of the history folder are left alone.
            Dim inifilelist As String() = _
                IO.Directory.GetFiles(_installhistorydir, "*.ini", IO.SearchOption.TopDirectoryOnly)

            For Each filein As String In inifilelist
                Dim fileinfo As New IO.FileInfo(IO.Path.Combine(_installhistorydir, filein))

                Writelog("Checking: " & fileinfo.FullName)
                Writelog("Creation time: " & fileinfo.CreationTime.ToString)

                ' Age is measured from creation time, not last write time.
                Dim _AgeTimeSpan As TimeSpan = Now.Subtract(fileinfo.CreationTime)

                ' TimeSpan.Days counts whole days, truncating: a file created 91 days 2 hours ago
                ' gives 91 and is deleted, one created 90 days 23 hours ago gives 90 and is kept.
                If _AgeTimeSpan.Days > 90 Then
                    Writelog("Deleting, age is: " & _AgeTimeSpan.Days.ToString)
                    IO.File.Delete(fileinfo.FullName)
                Else
                    Writelog("nop, age is only: " & _AgeTimeSpan.Days.ToString)
                End If
            Next

            Writelog(Boolean.TrueString)
            PopLog()
            Return True
        Catch ex As Exception
            Terminate.AbEnd(1, ex.Message)
        End Try
    End Function
End Module
