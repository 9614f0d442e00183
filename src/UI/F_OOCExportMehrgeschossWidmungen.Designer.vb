Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCExportMehrgeschossWidmungen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LBL_TemplateFile = New System.Windows.Forms.Label
        Me.TXT_TemplateFile = New System.Windows.Forms.TextBox
        Me.LBL_TemplateLayout = New System.Windows.Forms.Label
        Me.TXT_TemplateLayout = New System.Windows.Forms.TextBox
        Me.LBL_TemplateBlockName_GeschossBlatt = New System.Windows.Forms.Label
        Me.TXT_TemplateBlockName_GeschossBlatt = New System.Windows.Forms.TextBox
        Me.LBL_DestDirName = New System.Windows.Forms.Label
        Me.TXT_DestDirName = New System.Windows.Forms.TextBox
        Me.LBL_FileNamePrefix = New System.Windows.Forms.Label
        Me.TXT_FileNamePrefix = New System.Windows.Forms.TextBox
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'LBL_TemplateFile
        '
        Me.LBL_TemplateFile.AutoSize = True
        Me.LBL_TemplateFile.Location = New System.Drawing.Point(9, 15)
        Me.LBL_TemplateFile.Name = "LBL_TemplateFile"
        Me.LBL_TemplateFile.Size = New System.Drawing.Size(130, 13)
        Me.LBL_TemplateFile.TabIndex = 0
        Me.LBL_TemplateFile.Text = "Vorlagezeichnung (DWG):"
        '
        'TXT_TemplateFile
        '
        Me.TXT_TemplateFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateFile.Location = New System.Drawing.Point(150, 12)
        Me.TXT_TemplateFile.Name = "TXT_TemplateFile"
        Me.TXT_TemplateFile.Size = New System.Drawing.Size(362, 20)
        Me.TXT_TemplateFile.TabIndex = 1
        '
        'LBL_TemplateLayout
        '
        Me.LBL_TemplateLayout.AutoSize = True
        Me.LBL_TemplateLayout.Location = New System.Drawing.Point(9, 43)
        Me.LBL_TemplateLayout.Name = "LBL_TemplateLayout"
        Me.LBL_TemplateLayout.Size = New System.Drawing.Size(130, 13)
        Me.LBL_TemplateLayout.TabIndex = 2
        Me.LBL_TemplateLayout.Text = "Layout der Vorlage:"
        '
        'TXT_TemplateLayout
        '
        Me.TXT_TemplateLayout.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateLayout.Location = New System.Drawing.Point(150, 40)
        Me.TXT_TemplateLayout.Name = "TXT_TemplateLayout"
        Me.TXT_TemplateLayout.Size = New System.Drawing.Size(362, 20)
        Me.TXT_TemplateLayout.TabIndex = 3
        '
        'LBL_TemplateBlockName_GeschossBlatt
        '
        Me.LBL_TemplateBlockName_GeschossBlatt.AutoSize = True
        Me.LBL_TemplateBlockName_GeschossBlatt.Location = New System.Drawing.Point(9, 71)
        Me.LBL_TemplateBlockName_GeschossBlatt.Name = "LBL_TemplateBlockName_GeschossBlatt"
        Me.LBL_TemplateBlockName_GeschossBlatt.Size = New System.Drawing.Size(130, 13)
        Me.LBL_TemplateBlockName_GeschossBlatt.TabIndex = 4
        Me.LBL_TemplateBlockName_GeschossBlatt.Text = "Blockname Geschossblatt:"
        '
        'TXT_TemplateBlockName_GeschossBlatt
        '
        Me.TXT_TemplateBlockName_GeschossBlatt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateBlockName_GeschossBlatt.Location = New System.Drawing.Point(150, 68)
        Me.TXT_TemplateBlockName_GeschossBlatt.Name = "TXT_TemplateBlockName_GeschossBlatt"
        Me.TXT_TemplateBlockName_GeschossBlatt.Size = New System.Drawing.Size(362, 20)
        Me.TXT_TemplateBlockName_GeschossBlatt.TabIndex = 5
        '
        'LBL_DestDirName
        '
        Me.LBL_DestDirName.AutoSize = True
        Me.LBL_DestDirName.Location = New System.Drawing.Point(9, 99)
        Me.LBL_DestDirName.Name = "LBL_DestDirName"
        Me.LBL_DestDirName.Size = New System.Drawing.Size(130, 13)
        Me.LBL_DestDirName.TabIndex = 6
        Me.LBL_DestDirName.Text = "Zielverzeichnis:"
        '
        'TXT_DestDirName
        '
        Me.TXT_DestDirName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_DestDirName.Location = New System.Drawing.Point(150, 96)
        Me.TXT_DestDirName.Name = "TXT_DestDirName"
        Me.TXT_DestDirName.Size = New System.Drawing.Size(362, 20)
        Me.TXT_DestDirName.TabIndex = 7
        '
        'LBL_FileNamePrefix
        '
        Me.LBL_FileNamePrefix.AutoSize = True
        Me.LBL_FileNamePrefix.Location = New System.Drawing.Point(9, 127)
        Me.LBL_FileNamePrefix.Name = "LBL_FileNamePrefix"
        Me.LBL_FileNamePrefix.Size = New System.Drawing.Size(130, 13)
        Me.LBL_FileNamePrefix.TabIndex = 8
        Me.LBL_FileNamePrefix.Text = "Präfix der Dateinamen:"
        '
        'TXT_FileNamePrefix
        '
        Me.TXT_FileNamePrefix.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_FileNamePrefix.Location = New System.Drawing.Point(150, 124)
        Me.TXT_FileNamePrefix.Name = "TXT_FileNamePrefix"
        Me.TXT_FileNamePrefix.Size = New System.Drawing.Size(362, 20)
        Me.TXT_FileNamePrefix.TabIndex = 9
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.Location = New System.Drawing.Point(356, 160)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(75, 23)
        Me.CMD_OK.TabIndex = 10
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.Location = New System.Drawing.Point(437, 160)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.CMD_Cancel.TabIndex = 11
        Me.CMD_Cancel.Text = "Abbrechen"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_OOCExportMehrgeschossWidmungen
        '
        Me.AcceptButton = Me.CMD_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CMD_Cancel
        Me.ClientSize = New System.Drawing.Size(524, 195)
        Me.Controls.Add(Me.LBL_TemplateFile)
        Me.Controls.Add(Me.TXT_TemplateFile)
        Me.Controls.Add(Me.LBL_TemplateLayout)
        Me.Controls.Add(Me.TXT_TemplateLayout)
        Me.Controls.Add(Me.LBL_TemplateBlockName_GeschossBlatt)
        Me.Controls.Add(Me.TXT_TemplateBlockName_GeschossBlatt)
        Me.Controls.Add(Me.LBL_DestDirName)
        Me.Controls.Add(Me.TXT_DestDirName)
        Me.Controls.Add(Me.LBL_FileNamePrefix)
        Me.Controls.Add(Me.TXT_FileNamePrefix)
        Me.Controls.Add(Me.CMD_OK)
        Me.Controls.Add(Me.CMD_Cancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "F_OOCExportMehrgeschossWidmungen"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Layouts aus mehrgeschossigen Widmungen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LBL_TemplateFile As System.Windows.Forms.Label
    Friend WithEvents TXT_TemplateFile As System.Windows.Forms.TextBox
    Friend WithEvents LBL_TemplateLayout As System.Windows.Forms.Label
    Friend WithEvents TXT_TemplateLayout As System.Windows.Forms.TextBox
    Friend WithEvents LBL_TemplateBlockName_GeschossBlatt As System.Windows.Forms.Label
    Friend WithEvents TXT_TemplateBlockName_GeschossBlatt As System.Windows.Forms.TextBox
    Friend WithEvents LBL_DestDirName As System.Windows.Forms.Label
    Friend WithEvents TXT_DestDirName As System.Windows.Forms.TextBox
    Friend WithEvents LBL_FileNamePrefix As System.Windows.Forms.Label
    Friend WithEvents TXT_FileNamePrefix As System.Windows.Forms.TextBox
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
End Class
End Namespace
