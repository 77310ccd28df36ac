Partial Class frm_Infos
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txt_Info As System.Windows.Forms.TextBox

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nella finestra di modifica del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Infos))
        Me.txt_Info = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'txt_Info
        '
        Me.txt_Info.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txt_Info.CausesValidation = False
        Me.txt_Info.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_Info.Location = New System.Drawing.Point(12, 20)
        Me.txt_Info.MaxLength = 512
        Me.txt_Info.Name = "txt_Info"
        Me.txt_Info.ReadOnly = True
        Me.txt_Info.Size = New System.Drawing.Size(280, 15)
        Me.txt_Info.TabIndex = 0
        Me.txt_Info.TabStop = False
        Me.txt_Info.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'frm_Infos
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(304, 54)
        Me.Controls.Add(Me.txt_Info)
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Infos"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GIS"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
