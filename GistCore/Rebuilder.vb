' Regenerates the file at ListaSigleLocalPath, writing one Sigla per line for each active
' installation whose GiDesk client type is AcuCVM, and deletes the file when none qualify. It runs
' only when the giserverIniLocDir directory exists, and it returns True both when it skips and
' when it finishes.
Option Strict On
Option Explicit On

Imports System.IO

Module ReBuilder

    Public Function ReBuild_IniLocDir(ByVal p_GlobalData As GlobalData) As Boolean
        Dim nlocals As Integer = 0

        Try
            Logging.PushLog()
            Logging.Writelog("ReBuild_IniLocDir")

            ' When the directory is missing, any existing list file is left untouched.
            If Not Directory.Exists(p_GlobalData.Paths.giserver_P.giserverIniLocDir) Then
                Logging.Writelog("nothing to do, non trovo: " & p_GlobalData.Paths.giserver_P.giserverIniLocDir)
                Logging.Writelog(Boolean.TrueString)
                Logging.PopLog()
                Return True
            End If

            Logging.Writelog("creazione di: " & p_GlobalData.Paths.ListaSigleLocalPath)

            ' Opened without append, so an existing file is overwritten with this run's entries
            ' only.
            Dim wlist As New StreamWriter(p_GlobalData.Paths.ListaSigleLocalPath)

            Dim E As IDictionaryEnumerator = p_GlobalData.ActiveGIS.Installazioni.GetEnumerator
            Dim Installazione As GisTypeLib.Structures.s__Installation_SiglaIni
            While E.MoveNext
                Installazione = CType(E.Value, GisTypeLib.Structures.s__Installation_SiglaIni)
                If Installazione.GiDesk.ClientType = GisTypeLib.Enums.e__GideskConfig.AcuCVM Then
                    Logging.Writelog("add: " & Installazione.Sigla)
                    wlist.WriteLine(Installazione.Sigla)
                    nlocals = nlocals + 1
                End If
            End While

            wlist.Close()

            ' Example: three installations, none of them AcuCVM, leave nlocals at 0, so the empty
            ' file just written is removed.
            If nlocals = 0 Then
                Logging.Writelog("zero locals, cancellazione di: " & p_GlobalData.Paths.ListaSigleLocalPath)
                File.Delete(p_GlobalData.Paths.ListaSigleLocalPath)
            End If

            Logging.Writelog(Boolean.TrueString)
            Logging.PopLog()
            Return True
        Catch ex As Exception
            GistCore.Terminate.AbEnd(p_GlobalData, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Function


End Module
