<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmToolDock
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lblLevel As System.Windows.Forms.Label
    Friend WithEvents aLabel As System.Windows.Forms.Label
    Friend WithEvents lblZoom As System.Windows.Forms.Label
    Friend WithEvents aSizeLabel As System.Windows.Forms.Label
    Friend WithEvents pnlImages As System.Windows.Forms.FlowLayoutPanel
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblLevel = New System.Windows.Forms.Label()
        Me.aLabel = New System.Windows.Forms.Label()
        Me.lblZoom = New System.Windows.Forms.Label()
        Me.aSizeLabel = New System.Windows.Forms.Label()
        Me.pnlImages = New System.Windows.Forms.FlowLayoutPanel()
        Me.SuspendLayout()
        '
        'lblLevel
        '
        Me.lblLevel.Location = New System.Drawing.Point(4, 4)
        Me.lblLevel.Name = "lblLevel"
        Me.lblLevel.Size = New System.Drawing.Size(40, 16)
        Me.lblLevel.Text = "Level:"
        '
        'aLabel
        '
        Me.aLabel.Location = New System.Drawing.Point(44, 4)
        Me.aLabel.Name = "aLabel"
        Me.aLabel.Size = New System.Drawing.Size(40, 16)
        '
        'lblZoom
        '
        Me.lblZoom.Location = New System.Drawing.Point(4, 22)
        Me.lblZoom.Name = "lblZoom"
        Me.lblZoom.Size = New System.Drawing.Size(40, 16)
        Me.lblZoom.Text = "Zoom:"
        '
        'aSizeLabel
        '
        Me.aSizeLabel.Location = New System.Drawing.Point(44, 22)
        Me.aSizeLabel.Name = "aSizeLabel"
        Me.aSizeLabel.Size = New System.Drawing.Size(60, 16)
        '
        'pnlImages
        '
        Me.pnlImages.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlImages.AutoScroll = True
        Me.pnlImages.Location = New System.Drawing.Point(0, 44)
        Me.pnlImages.Name = "pnlImages"
        Me.pnlImages.Size = New System.Drawing.Size(140, 356)
        '
        'frmToolDock
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(140, 400)
        Me.Controls.Add(Me.pnlImages)
        Me.Controls.Add(Me.aSizeLabel)
        Me.Controls.Add(Me.lblZoom)
        Me.Controls.Add(Me.aLabel)
        Me.Controls.Add(Me.lblLevel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmToolDock"
        Me.Text = "Toolbox"
        Me.ResumeLayout(False)

    End Sub

End Class
