''' <summary>
''' Form whose constructor only builds its designer-defined controls.
''' </summary>
Public Class frm_Infos

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
