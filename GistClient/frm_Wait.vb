''' <summary>
''' The busy window of the client install: one read-only line, txt_InfoRem, telling the step.
''' </summary>
Public Class frm_Wait
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Read-only, borderless and out of the tab order, so the box reads like a label.
    ''' </summary>
    Friend WithEvents txt_InfoRem As System.Windows.Forms.TextBox

    Public Sub New()
        Me.txt_InfoRem = New System.Windows.Forms.TextBox
        ' Layout is suspended during setup and resumed once at the end.
        Me.SuspendLayout()
        Me.txt_InfoRem.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txt_InfoRem.Location = New System.Drawing.Point(12, 20)
        Me.txt_InfoRem.Name = "txt_InfoRem"
        Me.txt_InfoRem.ReadOnly = True
        Me.txt_InfoRem.Size = New System.Drawing.Size(280, 15)
        Me.txt_InfoRem.TabStop = False
        Me.txt_InfoRem.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        ' The width leaves a 12-pixel margin each side of the box: 12 + 280 + 12 = 304.
        Me.ClientSize = New System.Drawing.Size(304, 54)
        Me.Controls.Add(Me.txt_InfoRem)
        ' The box sets no font of its own, so it takes this one from the form.
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Wait"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GIS"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
