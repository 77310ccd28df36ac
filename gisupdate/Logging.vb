Imports System.IO
Module Logging
    'Logging Procedures
    Sub PushLog() ' Ogni volta che iniziamo una procedura  incrementiamo il livello di log
        gv_pushlevel = gv_pushlevel + 1
        Writelog(">>>>>___________________________________________________________________________________________________")
    End Sub
    Sub PopLog() ' La decrementiamo alla fine delle procedure 
        ' Written before the decrement so it lines up with the matching PushLog marker.
        Writelog("<<<<<___________________________________________________________________________________________________")
        gv_pushlevel = gv_pushlevel - 1
        ' Keeps extra PopLog calls from making the indent negative.
        If gv_pushlevel < 0 Then gv_pushlevel = 0
    End Sub
    Function Writelog(ByVal p_msg As String) As Boolean
        'Scriviamo il messaggio con in testa l'ora e la vtb e come elemento delimitatore che rende il tutto più facile da leggere come dati lo scrive
        ' all'inizio del testo su file.
        Try

            If gv_IsLogReady = False Then Return True
            ' Level 3 gives "[ 3]" followed by 7 dots.
            Dim l_PushString As String = "[" & gv_pushlevel.ToString.PadLeft(2, " ") & "]" & StrDup(gv_pushlevel * 2 + 1, ".")
            ' The hour is not padded, for example 9.05.07.042.
            Dim l_timestamp As String = Now.Hour.ToString & "." & Now.Minute.ToString.PadLeft(2, "0") & "." & Now.Second.ToString.PadLeft(2, "0") + "." + Now.Millisecond.ToString.PadLeft(3, "0")
            Dim l_VTB As String = " - " & l_PushString
            Dim l_row As String = l_timestamp & l_VTB & p_msg
            LogWriter.WriteLine(l_row)
            gv_logcheckcount = gv_logcheckcount + 1
            If gv_logcheckcount > 32768 Then
                ' Reset before the recursive Writelog below, so that call does not re-enter this
                ' size check.
                gv_logcheckcount = 0
                LogWriter.Close()
                gv_IsLogReady = False
                ' Read after Close, so the length includes everything written so far.
                Dim l_logInfo As FileInfo = New FileInfo(gv_LogFilePath)
                LogWriter = New StreamWriter(gv_LogFilePath, True)
                gv_IsLogReady = True
                Writelog("CheckLogSize: " & l_logInfo.Length.ToString)
                LogWriter.AutoFlush = True
                If l_logInfo.Length > gv_logsizelimit Then
                    AbEnd(255, "File di log troppo grande, possibile malfunzionamento dell'installatore", "")
                End If
            End If

            Return True
        Catch ex As Exception
            Dumper(6002, "[>>>Function Writelog()<<<]" & vbCrLf & ex.Message, "")
        End Try

    End Function
End Module
