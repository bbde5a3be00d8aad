<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WarningForm
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListViewVolumes = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.ListViewParams = New System.Windows.Forms.ListView()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.DriveColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ListViewVolumes
        '
        Me.ListViewVolumes.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.DriveColumnHeader, Me.ColumnHeader4, Me.ColumnHeader5})
        Me.ListViewVolumes.FullRowSelect = True
        Me.ListViewVolumes.Location = New System.Drawing.Point(34, 238)
        Me.ListViewVolumes.Name = "ListViewVolumes"
        Me.ListViewVolumes.Size = New System.Drawing.Size(364, 127)
        Me.ListViewVolumes.TabIndex = 0
        Me.ListViewVolumes.TabStop = False
        Me.ListViewVolumes.UseCompatibleStateImageBehavior = False
        Me.ListViewVolumes.View = System.Windows.Forms.View.Details
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(34, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(364, 45)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "The following devices will be low level formatted. Are you sure that you are doin" & _
        "g the right selection?"
        '
        'BtnOk
        '
        Me.BtnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnOk.Location = New System.Drawing.Point(34, 379)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(108, 23)
        Me.BtnOk.TabIndex = 0
        Me.BtnOk.Text = "Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'ListViewParams
        '
        Me.ListViewParams.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.ListViewParams.FullRowSelect = True
        Me.ListViewParams.Location = New System.Drawing.Point(34, 113)
        Me.ListViewParams.Name = "ListViewParams"
        Me.ListViewParams.Size = New System.Drawing.Size(364, 94)
        Me.ListViewParams.TabIndex = 3
        Me.ListViewParams.TabStop = False
        Me.ListViewParams.UseCompatibleStateImageBehavior = False
        Me.ListViewParams.View = System.Windows.Forms.View.Details
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(290, 379)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(108, 23)
        Me.BtnCancel.TabIndex = 1
        Me.BtnCancel.Text = "Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = ""
        Me.ColumnHeader1.Width = 150
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = ""
        Me.ColumnHeader2.Width = 150
        '
        'DriveColumnHeader
        '
        Me.DriveColumnHeader.Text = "Size(GB)"
        Me.DriveColumnHeader.Width = 120
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Number (S)"
        Me.ColumnHeader4.Width = 100
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Value"
        Me.ColumnHeader5.Width = 80
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(34, 210)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(364, 25)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "The followings volumes will be erased:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(34, 92)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(364, 18)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "The following test parameters have been selected:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(34, 9)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(364, 19)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Warning"
        '
        'WarningForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(433, 415)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.ListViewParams)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ListViewVolumes)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WarningForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Low Level Format Warning"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListViewVolumes As System.Windows.Forms.ListView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents ListViewParams As System.Windows.Forms.ListView
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents DriveColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
End Class
