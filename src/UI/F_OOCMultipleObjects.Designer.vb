Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCMultipleObjects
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
        Me.SPLIT_Main = New System.Windows.Forms.SplitContainer
        Me.TREE_SubObjects = New System.Windows.Forms.TreeView
        Me.UC_OOCAttributes = New Global.TORTERIO.OOC.OOCAcad.UC_OOCAttributes
        Me.PAN_Buttons = New System.Windows.Forms.Panel
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        CType(Me.SPLIT_Main, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SPLIT_Main.Panel1.SuspendLayout()
        Me.SPLIT_Main.Panel2.SuspendLayout()
        Me.SPLIT_Main.SuspendLayout()
        Me.PAN_Buttons.SuspendLayout()
        Me.SuspendLayout()
        '
        'SPLIT_Main
        '
        Me.SPLIT_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SPLIT_Main.Location = New System.Drawing.Point(0, 0)
        Me.SPLIT_Main.Name = "SPLIT_Main"
        '
        'SPLIT_Main.Panel1
        '
        Me.SPLIT_Main.Panel1.Controls.Add(Me.TREE_SubObjects)
        '
        'SPLIT_Main.Panel2
        '
        Me.SPLIT_Main.Panel2.Controls.Add(Me.UC_OOCAttributes)
        Me.SPLIT_Main.Size = New System.Drawing.Size(584, 378)
        Me.SPLIT_Main.SplitterDistance = 220
        Me.SPLIT_Main.TabIndex = 0
        '
        'TREE_SubObjects
        '
        Me.TREE_SubObjects.CheckBoxes = True
        Me.TREE_SubObjects.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TREE_SubObjects.HideSelection = False
        Me.TREE_SubObjects.Location = New System.Drawing.Point(0, 0)
        Me.TREE_SubObjects.Name = "TREE_SubObjects"
        Me.TREE_SubObjects.Size = New System.Drawing.Size(220, 378)
        Me.TREE_SubObjects.TabIndex = 0
        '
        'UC_OOCAttributes
        '
        Me.UC_OOCAttributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_OOCAttributes.Location = New System.Drawing.Point(0, 0)
        Me.UC_OOCAttributes.Name = "UC_OOCAttributes"
        Me.UC_OOCAttributes.Size = New System.Drawing.Size(360, 378)
        Me.UC_OOCAttributes.TabIndex = 0
        '
        'PAN_Buttons
        '
        Me.PAN_Buttons.Controls.Add(Me.CMD_OK)
        Me.PAN_Buttons.Controls.Add(Me.CMD_Cancel)
        Me.PAN_Buttons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_Buttons.Location = New System.Drawing.Point(0, 378)
        Me.PAN_Buttons.Name = "PAN_Buttons"
        Me.PAN_Buttons.Size = New System.Drawing.Size(584, 34)
        Me.PAN_Buttons.TabIndex = 1
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.Location = New System.Drawing.Point(416, 6)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(75, 23)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.Location = New System.Drawing.Point(500, 6)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.CMD_Cancel.TabIndex = 1
        Me.CMD_Cancel.Text = "Abbrechen"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_OOCMultipleObjects
        '
        Me.AcceptButton = Me.CMD_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CMD_Cancel
        Me.ClientSize = New System.Drawing.Size(584, 412)
        Me.Controls.Add(Me.SPLIT_Main)
        Me.Controls.Add(Me.PAN_Buttons)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "F_OOCMultipleObjects"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC-Objekt mit Unterobjekten"
        Me.SPLIT_Main.Panel1.ResumeLayout(False)
        Me.SPLIT_Main.Panel2.ResumeLayout(False)
        CType(Me.SPLIT_Main, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SPLIT_Main.ResumeLayout(False)
        Me.PAN_Buttons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SPLIT_Main As System.Windows.Forms.SplitContainer
    Friend WithEvents TREE_SubObjects As System.Windows.Forms.TreeView
    Friend WithEvents UC_OOCAttributes As Global.TORTERIO.OOC.OOCAcad.UC_OOCAttributes
    Friend WithEvents PAN_Buttons As System.Windows.Forms.Panel
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
End Class
End Namespace
