Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_Exchange_ShapeTORTERIO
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
        Me.LBL_SourceDir = New System.Windows.Forms.Label
        Me.TXT_SourceDir = New System.Windows.Forms.TextBox
        Me.LBL_DestDir = New System.Windows.Forms.Label
        Me.TXT_DestDir = New System.Windows.Forms.TextBox
        Me.CHK_OverwriteExistingFiles = New System.Windows.Forms.CheckBox
        Me.LBL_ShpNames = New System.Windows.Forms.Label
        Me.LST_ShpNames = New System.Windows.Forms.CheckedListBox
        Me.LBL_DispRep = New System.Windows.Forms.Label
        Me.CBO_DispRep = New System.Windows.Forms.ComboBox
        Me.CHK_DissolveBeforeExport = New System.Windows.Forms.CheckBox
        Me.CHK_DissolveIslandsBeforeExport = New System.Windows.Forms.CheckBox
        Me.LBL_ExportScaleFilter = New System.Windows.Forms.Label
        Me.NUM_ExportScaleFilter = New System.Windows.Forms.NumericUpDown
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        CType(Me.NUM_ExportScaleFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LBL_SourceDir
        '
        Me.LBL_SourceDir.AutoSize = True
        Me.LBL_SourceDir.Location = New System.Drawing.Point(9, 15)
        Me.LBL_SourceDir.Name = "LBL_SourceDir"
        Me.LBL_SourceDir.Size = New System.Drawing.Size(130, 13)
        Me.LBL_SourceDir.TabIndex = 0
        Me.LBL_SourceDir.Text = "Quellverzeichnis (SHP):"
        '
        'TXT_SourceDir
        '
        Me.TXT_SourceDir.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_SourceDir.Location = New System.Drawing.Point(150, 12)
        Me.TXT_SourceDir.Name = "TXT_SourceDir"
        Me.TXT_SourceDir.Size = New System.Drawing.Size(362, 20)
        Me.TXT_SourceDir.TabIndex = 1
        '
        'LBL_DestDir
        '
        Me.LBL_DestDir.AutoSize = True
        Me.LBL_DestDir.Location = New System.Drawing.Point(9, 43)
        Me.LBL_DestDir.Name = "LBL_DestDir"
        Me.LBL_DestDir.Size = New System.Drawing.Size(130, 13)
        Me.LBL_DestDir.TabIndex = 2
        Me.LBL_DestDir.Text = "Zielverzeichnis:"
        '
        'TXT_DestDir
        '
        Me.TXT_DestDir.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_DestDir.Location = New System.Drawing.Point(150, 40)
        Me.TXT_DestDir.Name = "TXT_DestDir"
        Me.TXT_DestDir.Size = New System.Drawing.Size(362, 20)
        Me.TXT_DestDir.TabIndex = 3
        '
        'CHK_OverwriteExistingFiles
        '
        Me.CHK_OverwriteExistingFiles.AutoSize = True
        Me.CHK_OverwriteExistingFiles.Location = New System.Drawing.Point(150, 66)
        Me.CHK_OverwriteExistingFiles.Name = "CHK_OverwriteExistingFiles"
        Me.CHK_OverwriteExistingFiles.Size = New System.Drawing.Size(180, 17)
        Me.CHK_OverwriteExistingFiles.TabIndex = 4
        Me.CHK_OverwriteExistingFiles.Text = "Vorhandene Dateien überschreiben"
        Me.CHK_OverwriteExistingFiles.UseVisualStyleBackColor = True
        '
        'LBL_ShpNames
        '
        Me.LBL_ShpNames.AutoSize = True
        Me.LBL_ShpNames.Location = New System.Drawing.Point(9, 92)
        Me.LBL_ShpNames.Name = "LBL_ShpNames"
        Me.LBL_ShpNames.Size = New System.Drawing.Size(130, 13)
        Me.LBL_ShpNames.TabIndex = 5
        Me.LBL_ShpNames.Text = "SHP-Dateien:"
        '
        'LST_ShpNames
        '
        Me.LST_ShpNames.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LST_ShpNames.CheckOnClick = True
        Me.LST_ShpNames.IntegralHeight = False
        Me.LST_ShpNames.Location = New System.Drawing.Point(150, 92)
        Me.LST_ShpNames.Name = "LST_ShpNames"
        Me.LST_ShpNames.Size = New System.Drawing.Size(362, 150)
        Me.LST_ShpNames.TabIndex = 6
        '
        'LBL_DispRep
        '
        Me.LBL_DispRep.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBL_DispRep.AutoSize = True
        Me.LBL_DispRep.Location = New System.Drawing.Point(9, 254)
        Me.LBL_DispRep.Name = "LBL_DispRep"
        Me.LBL_DispRep.Size = New System.Drawing.Size(130, 13)
        Me.LBL_DispRep.TabIndex = 7
        Me.LBL_DispRep.Text = "Darstellung:"
        '
        'CBO_DispRep
        '
        Me.CBO_DispRep.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CBO_DispRep.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBO_DispRep.Location = New System.Drawing.Point(150, 251)
        Me.CBO_DispRep.Name = "CBO_DispRep"
        Me.CBO_DispRep.Size = New System.Drawing.Size(362, 21)
        Me.CBO_DispRep.TabIndex = 8
        '
        'CHK_DissolveBeforeExport
        '
        Me.CHK_DissolveBeforeExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CHK_DissolveBeforeExport.AutoSize = True
        Me.CHK_DissolveBeforeExport.Location = New System.Drawing.Point(150, 280)
        Me.CHK_DissolveBeforeExport.Name = "CHK_DissolveBeforeExport"
        Me.CHK_DissolveBeforeExport.Size = New System.Drawing.Size(200, 17)
        Me.CHK_DissolveBeforeExport.TabIndex = 9
        Me.CHK_DissolveBeforeExport.Text = "Flächen vor dem Export vereinigen"
        Me.CHK_DissolveBeforeExport.UseVisualStyleBackColor = True
        '
        'CHK_DissolveIslandsBeforeExport
        '
        Me.CHK_DissolveIslandsBeforeExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CHK_DissolveIslandsBeforeExport.AutoSize = True
        Me.CHK_DissolveIslandsBeforeExport.Checked = True
        Me.CHK_DissolveIslandsBeforeExport.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CHK_DissolveIslandsBeforeExport.Location = New System.Drawing.Point(150, 303)
        Me.CHK_DissolveIslandsBeforeExport.Name = "CHK_DissolveIslandsBeforeExport"
        Me.CHK_DissolveIslandsBeforeExport.Size = New System.Drawing.Size(200, 17)
        Me.CHK_DissolveIslandsBeforeExport.TabIndex = 10
        Me.CHK_DissolveIslandsBeforeExport.Text = "Inseln vor dem Export auflösen"
        Me.CHK_DissolveIslandsBeforeExport.UseVisualStyleBackColor = True
        '
        'LBL_ExportScaleFilter
        '
        Me.LBL_ExportScaleFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBL_ExportScaleFilter.AutoSize = True
        Me.LBL_ExportScaleFilter.Location = New System.Drawing.Point(9, 331)
        Me.LBL_ExportScaleFilter.Name = "LBL_ExportScaleFilter"
        Me.LBL_ExportScaleFilter.Size = New System.Drawing.Size(130, 13)
        Me.LBL_ExportScaleFilter.TabIndex = 11
        Me.LBL_ExportScaleFilter.Text = "Maßstabfilter (0 = keiner):"
        '
        'NUM_ExportScaleFilter
        '
        Me.NUM_ExportScaleFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NUM_ExportScaleFilter.Location = New System.Drawing.Point(150, 328)
        Me.NUM_ExportScaleFilter.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.NUM_ExportScaleFilter.Name = "NUM_ExportScaleFilter"
        Me.NUM_ExportScaleFilter.Size = New System.Drawing.Size(100, 20)
        Me.NUM_ExportScaleFilter.TabIndex = 12
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.Location = New System.Drawing.Point(356, 362)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(75, 23)
        Me.CMD_OK.TabIndex = 13
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.Location = New System.Drawing.Point(437, 362)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.CMD_Cancel.TabIndex = 14
        Me.CMD_Cancel.Text = "Abbrechen"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_Exchange_ShapeTORTERIO
        '
        Me.AcceptButton = Me.CMD_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CMD_Cancel
        Me.ClientSize = New System.Drawing.Size(524, 397)
        Me.Controls.Add(Me.LBL_SourceDir)
        Me.Controls.Add(Me.TXT_SourceDir)
        Me.Controls.Add(Me.LBL_DestDir)
        Me.Controls.Add(Me.TXT_DestDir)
        Me.Controls.Add(Me.CHK_OverwriteExistingFiles)
        Me.Controls.Add(Me.LBL_ShpNames)
        Me.Controls.Add(Me.LST_ShpNames)
        Me.Controls.Add(Me.LBL_DispRep)
        Me.Controls.Add(Me.CBO_DispRep)
        Me.Controls.Add(Me.CHK_DissolveBeforeExport)
        Me.Controls.Add(Me.CHK_DissolveIslandsBeforeExport)
        Me.Controls.Add(Me.LBL_ExportScaleFilter)
        Me.Controls.Add(Me.NUM_ExportScaleFilter)
        Me.Controls.Add(Me.CMD_OK)
        Me.Controls.Add(Me.CMD_Cancel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 360)
        Me.Name = "F_Exchange_ShapeTORTERIO"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "OOC-Austausch SHP"
        CType(Me.NUM_ExportScaleFilter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LBL_SourceDir As System.Windows.Forms.Label
    Friend WithEvents TXT_SourceDir As System.Windows.Forms.TextBox
    Friend WithEvents LBL_DestDir As System.Windows.Forms.Label
    Friend WithEvents TXT_DestDir As System.Windows.Forms.TextBox
    Friend WithEvents CHK_OverwriteExistingFiles As System.Windows.Forms.CheckBox
    Friend WithEvents LBL_ShpNames As System.Windows.Forms.Label
    Friend WithEvents LST_ShpNames As System.Windows.Forms.CheckedListBox
    Friend WithEvents LBL_DispRep As System.Windows.Forms.Label
    Friend WithEvents CBO_DispRep As System.Windows.Forms.ComboBox
    Friend WithEvents CHK_DissolveBeforeExport As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_DissolveIslandsBeforeExport As System.Windows.Forms.CheckBox
    Friend WithEvents LBL_ExportScaleFilter As System.Windows.Forms.Label
    Friend WithEvents NUM_ExportScaleFilter As System.Windows.Forms.NumericUpDown
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
End Class
End Namespace
