Partial Class frm_Client
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lbl_Archivio As System.Windows.Forms.Label
    Friend WithEvents lbl_Pacco As System.Windows.Forms.Label
    Friend WithEvents pbar_Archive As System.Windows.Forms.ProgressBar
    Friend WithEvents pbar_ClientProgress As System.Windows.Forms.ProgressBar

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Public Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Client))
        Me.lbl_Archivio = New System.Windows.Forms.Label
        Me.lbl_Pacco = New System.Windows.Forms.Label
        Me.pbar_Archive = New System.Windows.Forms.ProgressBar
        Me.pbar_ClientProgress = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'lbl_Archivio
        '
        Me.lbl_Archivio.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Archivio.Location = New System.Drawing.Point(12, 74)
        Me.lbl_Archivio.Name = "lbl_Archivio"
        Me.lbl_Archivio.Size = New System.Drawing.Size(360, 16)
        Me.lbl_Archivio.TabIndex = 8
        Me.lbl_Archivio.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_Pacco
        '
        Me.lbl_Pacco.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Pacco.Location = New System.Drawing.Point(15, 10)
        Me.lbl_Pacco.Name = "lbl_Pacco"
        Me.lbl_Pacco.Size = New System.Drawing.Size(360, 16)
        Me.lbl_Pacco.TabIndex = 7
        Me.lbl_Pacco.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pbar_Archive
        '
        Me.pbar_Archive.Location = New System.Drawing.Point(12, 98)
        Me.pbar_Archive.Name = "pbar_Archive"
        Me.pbar_Archive.Size = New System.Drawing.Size(360, 16)
        Me.pbar_Archive.TabIndex = 6
        '
        'pbar_ClientProgress
        '
        Me.pbar_ClientProgress.Location = New System.Drawing.Point(12, 34)
        Me.pbar_ClientProgress.Name = "pbar_ClientProgress"
        Me.pbar_ClientProgress.Size = New System.Drawing.Size(360, 16)
        Me.pbar_ClientProgress.TabIndex = 5
        '
        'frm_Client
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(386, 125)
        Me.Controls.Add(Me.lbl_Archivio)
        Me.Controls.Add(Me.lbl_Pacco)
        Me.Controls.Add(Me.pbar_Archive)
        Me.Controls.Add(Me.pbar_ClientProgress)
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Client"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GIS"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class
