<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Applicativo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lbl_Infos As System.Windows.Forms.Label
    Friend WithEvents pbar_ClientProgress As System.Windows.Forms.ProgressBar
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Applicativo))
        Me.lbl_Infos = New System.Windows.Forms.Label
        Me.pbar_ClientProgress = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'lbl_Infos
        '
        Me.lbl_Infos.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl_Infos.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_Infos.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Infos.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lbl_Infos.Location = New System.Drawing.Point(6, 14)
        Me.lbl_Infos.Name = "lbl_Infos"
        Me.lbl_Infos.Size = New System.Drawing.Size(469, 40)
        Me.lbl_Infos.TabIndex = 8
        Me.lbl_Infos.Text = "..."
        Me.lbl_Infos.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_Infos.UseMnemonic = False
        Me.lbl_Infos.UseWaitCursor = True
        '
        'pbar_ClientProgress
        '
        Me.pbar_ClientProgress.Location = New System.Drawing.Point(9, 70)
        Me.pbar_ClientProgress.Name = "pbar_ClientProgress"
        Me.pbar_ClientProgress.Size = New System.Drawing.Size(463, 16)
        Me.pbar_ClientProgress.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.pbar_ClientProgress.TabIndex = 7
        Me.pbar_ClientProgress.UseWaitCursor = True
        '
        'frm_Applicativo
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(481, 101)
        Me.Controls.Add(Me.lbl_Infos)
        Me.Controls.Add(Me.pbar_ClientProgress)
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frm_Applicativo"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GIS"
        Me.UseWaitCursor = True
        Me.ResumeLayout(False)

    End Sub

End Class
