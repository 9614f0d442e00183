Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCCopyPaste
    Inherits Global.TORTERIO.OOC.OOCHostDialog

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
        Me.LBL_TemplateFileName = New System.Windows.Forms.Label
        Me.TXT_TemplateFileName = New System.Windows.Forms.TextBox
        Me.GRP_Clip = New System.Windows.Forms.GroupBox
        Me.CHK_ClipPolygons = New System.Windows.Forms.CheckBox
        Me.CHK_ClipArcs = New System.Windows.Forms.CheckBox
        Me.CHK_ClipPoints = New System.Windows.Forms.CheckBox
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        Me.GRP_Clip.SuspendLayout()
        Me.SuspendLayout()
        '
        'LBL_TemplateFileName
        '
        Me.LBL_TemplateFileName.AutoSize = True
        Me.LBL_TemplateFileName.Location = New System.Drawing.Point(9, 12)
        Me.LBL_TemplateFileName.Name = "LBL_TemplateFileName"
        Me.LBL_TemplateFileName.Size = New System.Drawing.Size(118, 13)
        Me.LBL_TemplateFileName.TabIndex = 0
        Me.LBL_TemplateFileName.Text = "Vorlagezeichnung (DWG):"
        '
        'TXT_TemplateFileName
        '
        Me.TXT_TemplateFileName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateFileName.Location = New System.Drawing.Point(12, 28)
        Me.TXT_TemplateFileName.Name = "TXT_TemplateFileName"
        Me.TXT_TemplateFileName.Size = New System.Drawing.Size(400, 20)
        Me.TXT_TemplateFileName.TabIndex = 1
        '
        'GRP_Clip
        '
        Me.GRP_Clip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GRP_Clip.Controls.Add(Me.CHK_ClipPolygons)
        Me.GRP_Clip.Controls.Add(Me.CHK_ClipArcs)
        Me.GRP_Clip.Controls.Add(Me.CHK_ClipPoints)
        Me.GRP_Clip.Location = New System.Drawing.Point(12, 58)
        Me.GRP_Clip.Name = "GRP_Clip"
        Me.GRP_Clip.Size = New System.Drawing.Size(400, 90)
        Me.GRP_Clip.TabIndex = 2
        Me.GRP_Clip.TabStop = False
        Me.GRP_Clip.Text = "An der Bereichsumgrenzung zuschneiden"
        '
        'CHK_ClipPolygons
        '
        Me.CHK_ClipPolygons.AutoSize = True
        Me.CHK_ClipPolygons.Location = New System.Drawing.Point(10, 20)
        Me.CHK_ClipPolygons.Name = "CHK_ClipPolygons"
        Me.CHK_ClipPolygons.Size = New System.Drawing.Size(66, 17)
        Me.CHK_ClipPolygons.TabIndex = 0
        Me.CHK_ClipPolygons.Text = "Flächen"
        Me.CHK_ClipPolygons.UseVisualStyleBackColor = True
        '
        'CHK_ClipArcs
        '
        Me.CHK_ClipArcs.AutoSize = True
        Me.CHK_ClipArcs.Location = New System.Drawing.Point(10, 43)
        Me.CHK_ClipArcs.Name = "CHK_ClipArcs"
        Me.CHK_ClipArcs.Size = New System.Drawing.Size(55, 17)
        Me.CHK_ClipArcs.TabIndex = 1
        Me.CHK_ClipArcs.Text = "Linien"
        Me.CHK_ClipArcs.UseVisualStyleBackColor = True
        '
        'CHK_ClipPoints
        '
        Me.CHK_ClipPoints.AutoSize = True
        Me.CHK_ClipPoints.Location = New System.Drawing.Point(10, 66)
        Me.CHK_ClipPoints.Name = "CHK_ClipPoints"
        Me.CHK_ClipPoints.Size = New System.Drawing.Size(57, 17)
        Me.CHK_ClipPoints.TabIndex = 2
        Me.CHK_ClipPoints.Text = "Punkte"
        Me.CHK_ClipPoints.UseVisualStyleBackColor = True
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.Location = New System.Drawing.Point(256, 160)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(75, 23)
        Me.CMD_OK.TabIndex = 3
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.Location = New System.Drawing.Point(337, 160)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.CMD_Cancel.TabIndex = 4
        Me.CMD_Cancel.Text = "Abbrechen"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_OOCCopyPaste
        '
        Me.AcceptButton = Me.CMD_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CMD_Cancel
        Me.ClientSize = New System.Drawing.Size(424, 195)
        Me.Controls.Add(Me.LBL_TemplateFileName)
        Me.Controls.Add(Me.TXT_TemplateFileName)
        Me.Controls.Add(Me.GRP_Clip)
        Me.Controls.Add(Me.CMD_OK)
        Me.Controls.Add(Me.CMD_Cancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "F_OOCCopyPaste"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC-Bereich in neue Zeichnung kopieren"
        Me.GRP_Clip.ResumeLayout(False)
        Me.GRP_Clip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LBL_TemplateFileName As System.Windows.Forms.Label
    Friend WithEvents TXT_TemplateFileName As System.Windows.Forms.TextBox
    Friend WithEvents GRP_Clip As System.Windows.Forms.GroupBox
    Friend WithEvents CHK_ClipPolygons As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_ClipArcs As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_ClipPoints As System.Windows.Forms.CheckBox
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
End Class
End Namespace
