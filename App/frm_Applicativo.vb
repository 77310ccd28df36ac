' Blocks closing the form whenever the public bCanClose flag is False.
Option Strict On
Option Explicit On 
Imports System.ComponentModel

Public Class frm_Applicativo

    ''' <summary>
    ''' Defaults to True, so the form closes normally unless other code clears it.
    ''' </summary>
    Public bCanClose As Boolean = True

    Private Sub frm_Applicativo_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If bCanClose = False Then e.Cancel = True
    End Sub
End Class
