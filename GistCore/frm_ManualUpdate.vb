''' <summary>
''' Form with an exit button that closes it, and an exception while closing goes to Terminate.AbEnd.
''' </summary>
Public Class frm_ManualUpdate

    Private Sub but_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Exit.Click
        Try
            Me.Close()
        Catch ex As Exception
            GistCore.Terminate.AbEnd(Nothing, 1, Nothing, GistCore.Terminate.GetTraceInfos(ex), ex.Message, Nothing)
        End Try
    End Sub

End Class
