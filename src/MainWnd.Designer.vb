<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWnd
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWnd))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.LabelStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ComboDisks = New System.Windows.Forms.ToolStripComboBox()
        Me.BtnStart = New System.Windows.Forms.ToolStripButton()
        Me.BtnStop = New System.Windows.Forms.ToolStripButton()
        Me.BtnHelp = New System.Windows.Forms.ToolStripButton()
        Me.DiskMap = New System.Windows.Forms.PictureBox()
        Me.ProgressTimer = New System.Windows.Forms.Timer(Me.components)
        Me.BrushImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.SplashTimer = New System.Windows.Forms.Timer(Me.components)
        Me.StatusStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.DiskMap, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LabelStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 523)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(711, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'LabelStatus
        '
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(76, 17)
        Me.LabelStatus.Text = "Please select "
        '
        'ToolStrip1
        '
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(48, 48)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ComboDisks, Me.BtnStart, Me.BtnStop, Me.BtnHelp})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(711, 70)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ComboDisks
        '
        Me.ComboDisks.AutoSize = False
        Me.ComboDisks.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboDisks.Name = "ComboDisks"
        Me.ComboDisks.Size = New System.Drawing.Size(121, 23)
        '
        'BtnStart
        '
        Me.BtnStart.Enabled = False
        Me.BtnStart.Image = CType(resources.GetObject("BtnStart.Image"), System.Drawing.Image)
        Me.BtnStart.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnStart.Name = "BtnStart"
        Me.BtnStart.Size = New System.Drawing.Size(52, 67)
        Me.BtnStart.Text = "Start !"
        Me.BtnStart.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'BtnStop
        '
        Me.BtnStop.Enabled = False
        Me.BtnStop.Image = CType(resources.GetObject("BtnStop.Image"), System.Drawing.Image)
        Me.BtnStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnStop.Name = "BtnStop"
        Me.BtnStop.Size = New System.Drawing.Size(52, 67)
        Me.BtnStop.Text = "Stop !"
        Me.BtnStop.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'BtnHelp
        '
        Me.BtnHelp.Image = CType(resources.GetObject("BtnHelp.Image"), System.Drawing.Image)
        Me.BtnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnHelp.Name = "BtnHelp"
        Me.BtnHelp.Size = New System.Drawing.Size(52, 67)
        Me.BtnHelp.Text = "Help"
        Me.BtnHelp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'DiskMap
        '
        Me.DiskMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DiskMap.Location = New System.Drawing.Point(0, 70)
        Me.DiskMap.Name = "DiskMap"
        Me.DiskMap.Size = New System.Drawing.Size(711, 453)
        Me.DiskMap.TabIndex = 2
        Me.DiskMap.TabStop = False
        '
        'ProgressTimer
        '
        Me.ProgressTimer.Interval = 1000
        '
        'BrushImageList
        '
        Me.BrushImageList.ImageStream = CType(resources.GetObject("BrushImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.BrushImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.BrushImageList.Images.SetKeyName(0, "brush05.png")
        Me.BrushImageList.Images.SetKeyName(1, "brush04b.png")
        Me.BrushImageList.Images.SetKeyName(2, "brush04a.png")
        Me.BrushImageList.Images.SetKeyName(3, "brush04c.png")
        Me.BrushImageList.Images.SetKeyName(4, "brush04.png")
        '
        'MainWnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(711, 545)
        Me.Controls.Add(Me.DiskMap)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainWnd"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Galsavio Format Tool"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.DiskMap, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ComboDisks As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents BtnStart As System.Windows.Forms.ToolStripButton
    Friend WithEvents BtnStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents BtnHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents DiskMap As System.Windows.Forms.PictureBox
    Friend WithEvents ProgressTimer As System.Windows.Forms.Timer
    Friend WithEvents BrushImageList As System.Windows.Forms.ImageList
    Friend WithEvents LabelStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents SplashTimer As System.Windows.Forms.Timer
End Class
