' Keeps the installer's text log in one shared StreamWriter that StartLog opens and StopLog
' closes. In between, Writelog stamps each line with the time and a nesting depth that PushLog and
' PopLog raise and lower around traced routines. Writelog periodically reopens the file to measure
' it and calls AbEnd once it exceeds the size limit. Failures while opening, closing or writing
' show message boxes and exit the process with code 1.
Option Strict On
Option Explicit On

Public Module Logging

    Public GistallerLogFile As System.IO.StreamWriter = Nothing
    ''' <summary>
    ''' StartLog replaces this TEMP-based default unless it is given "default" in any letter case.
    ''' </summary>
    Public GistallerLogFilePath As String = Environment.GetEnvironmentVariable("TEMP") & GisTypeLib.Konstants.k__dsp & "Gistaller.logs\logclient\Gistaller.log"
    Private pushlevel As Integer = 0
    Private checksizecount As Integer = 0
    Private sizelimit As Integer = 8388608 ' 8MByte
    ''' <summary>
    ''' Re-entry guard: while it is set, Writelog drops further calls instead of nesting them.
    ''' </summary>
    Private PendingWrite As Boolean = False

    ''' <summary>
    ''' Needs a writer already opened by StartLog. Reopening in append mode continues the same file,
    ''' and any failure goes to AbEnd.
    ''' </summary>
    Public Sub ForceFlush()
        Try
            With GistallerLogFile
                .Flush()
                .Close()
            End With
            GistallerLogFile = New IO.StreamWriter(GistallerLogFilePath, True)
            GistallerLogFile.AutoFlush = True
        Catch ex As Exception
            Terminate.AbEnd(Nothing, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Sub

    Public Sub PushLog()
        Try
            ' The marker is written before the increment, so it shows the outer depth. PopLog's
            ' marker is written before the decrement, so a pair starting from depth 0 reads [ 0]
            ' and then [ 1].
            Writelog(">>>>>___________________________________________________________________________________________________")
            pushlevel += 1
        Catch ex As Exception
            Terminate.AbEnd(Nothing, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Sub

    Public Sub PopLog()
        Try
            Writelog("<<<<<___________________________________________________________________________________________________")
            pushlevel -= 1
            ' A negative depth would make Writelog's dot count negative, and the String
            ' constructor would throw.
            If pushlevel < 0 Then pushlevel = 0
        Catch ex As Exception
            Terminate.AbEnd(Nothing, 1, Nothing, Terminate.GetTraceInfos(ex), ex.Message)
        End Try
    End Sub

    Public Function StartLog(ByVal p_TLogFilePath As String) As Boolean
        Try
            If p_TLogFilePath.ToLower <> "default" Then GistallerLogFilePath = p_TLogFilePath
            ' Deleting first gives a fresh log and lets File.Copy, which does not overwrite, bring
            ' in the pre-log file as the log's opening content.
            If System.IO.File.Exists(GistallerLogFilePath) Then System.IO.File.Delete(GistallerLogFilePath)
            If System.IO.File.Exists(GistCoreGlobal.gsys__prelogpath) Then System.IO.File.Copy(GistCoreGlobal.gsys__prelogpath, GistallerLogFilePath)
            GistallerLogFile = New System.IO.StreamWriter(GistallerLogFilePath, True)
            With GistallerLogFile
                .AutoFlush = True
                ' The header goes straight to the writer, so it has no time or depth prefix.
                .WriteLine(">>>>>___________________________________________________________________________________________________")
                .WriteLine("Apertura LogFile Gistaller: " & GistCoreGlobal.GistallerVersion)
                .WriteLine(System.DateTime.Today.ToLongDateString)
                .WriteLine(System.DateTime.Now.ToLongTimeString)
                .WriteLine(">>>>>___________________________________________________________________________________________________")
            End With
            ' The catch below exits the process on any failure, so False is never returned.
            StartLog = True
        Catch ex As Exception
            MsgBox("(StartLog).Possibile errore sul file: " & GistallerLogFilePath, MsgBoxStyle.Critical)
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Environment.Exit(1)
        End Try
    End Function

    Public Function StopLog() As Boolean

        Try
            If GistallerLogFile Is Nothing Then
                StopLog = False
                Exit Function
            End If

            With GistallerLogFile
                .WriteLine("<<<<<___________________________________________________________________________________________________")
                .WriteLine("Chiusura Logfile Gistaller: " & GistCoreGlobal.GistallerVersion)
                .WriteLine(System.DateTime.Today.ToLongDateString)
                .WriteLine(System.DateTime.Now.ToLongTimeString)
                .WriteLine("<<<<<___________________________________________________________________________________________________")
                .Close()
            End With
            ' Cleared so that later Writelog calls return at once.
            GistallerLogFile = Nothing
            StopLog = True
        Catch ex As Exception
            MsgBox("(StopLog).Possibile errore sul file: " & GistallerLogFilePath, MsgBoxStyle.Critical)
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Environment.Exit(1)
        End Try

    End Function

    Public Sub Writelog(ByVal p_Line As String)

        Try
            If GistallerLogFile Is Nothing Then Exit Sub
            If PendingWrite Then Exit Sub
            PendingWrite = True

            Dim Tail As String = "[" & pushlevel.ToString.PadLeft(2) & "]" & (New String("."c, pushlevel * 2 + 1))

            GistallerLogFile.WriteLine(Now.Hour.ToString.PadLeft(2, "0"c) & "." & Now.Minute.ToString.PadLeft(2, "0"c) & "." & Now.Second.ToString.PadLeft(2, "0"c) & "." & Now.Millisecond.ToString.PadLeft(3, "0"c) & " - " & Tail & p_Line)

            checksizecount = checksizecount + 1
            ' Runs on the 16385th line after each reset. Closing first lets FileInfo see every
            ' written byte before the file is reopened for append.
            If checksizecount > 16384 Then
                checksizecount = 0
                GistallerLogFile.Close()
                Dim finfo As New System.IO.FileInfo(GistallerLogFilePath)
                GistallerLogFile = New IO.StreamWriter(GistallerLogFilePath, True)
                ' Cleared so that the two lines below are written by this nested Writelog.
                PendingWrite = False
                Writelog("CheckLogSize: " & finfo.Length.ToString)
                GistallerLogFile.AutoFlush = True
                If finfo.Length > sizelimit Then
                    Writelog("File di log troppo grande, possibile malfunzionamento dell'installatore")
                    ' Clears the guard before AbEnd so that Writelog accepts calls again from this
                    ' point.
                    PendingWrite = False
                    Terminate.AbEnd(Nothing, GisTypeLib.Konstants.k__TERMINATE_CriticalError)
                End If
            End If

            PendingWrite = False
        Catch ex As Exception
            MsgBox("(WriteLog).Possibile errore sul file: " & GistallerLogFilePath, MsgBoxStyle.Critical)
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            ' No abend qui, possibile loop
            Environment.Exit(1)
        End Try

    End Sub

End Module
