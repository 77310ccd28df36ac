Public Class frm_Client

    ''' <summary>
    ''' Builds the labels and progress bars from the designer code before the form is used.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

End Class
