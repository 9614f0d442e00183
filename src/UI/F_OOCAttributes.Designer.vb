<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCAttributes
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
        Me.UC_OOCAttributes = New Global.TORTERIO.OOC.OOCAcad.UC_OOCAttributes
        Me.PAN_Buttons = New System.Windows.Forms.Panel
        Me.CMD_getDataFromExistingObject = New System.Windows.Forms.Button
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        Me.PAN_Buttons.SuspendLayout()
        Me.SuspendLayout()
        '
        'UC_OOCAttributes
        '
        Me.UC_OOCAttributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_OOCAttributes.Location = New System.Drawing.Point(0, 0)
        Me.UC_OOCAttributes.Name = "UC_OOCAttributes"
        Me.UC_OOCAttributes.Size = New System.Drawing.Size(384, 412)
        Me.UC_OOCAttributes.TabIndex = 0
        '
        'PAN_Buttons
        '
        Me.PAN_Buttons.Controls.Add(Me.CMD_getDataFromExistingObject)
        Me.PAN_Buttons.Controls.Add(Me.CMD_OK)
        Me.PAN_Buttons.Controls.Add(Me.CMD_Cancel)
        Me.PAN_Buttons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_Buttons.Location = New System.Drawing.Point(0, 412)
        Me.PAN_Buttons.Name = "PAN_Buttons"
        Me.PAN_Buttons.Size = New System.Drawing.Size(384, 34)
        Me.PAN_Buttons.TabIndex = 1
        '
        'CMD_getDataFromExistingObject
        '
        Me.CMD_getDataFromExistingObject.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CMD_getDataFromExistingObject.Location = New System.Drawing.Point(6, 6)
        Me.CMD_getDataFromExistingObject.Name = "CMD_getDataFromExistingObject"
        Me.CMD_getDataFromExistingObject.Size = New System.Drawing.Size(150, 23)
        Me.CMD_getDataFromExistingObject.TabIndex = 0
        Me.CMD_getDataFromExistingObject.Text = "Werte von Objekt ..."
        Me.CMD_getDataFromExistingObject.UseVisualStyleBackColor = True
        Me.CMD_getDataFromExistingObject.Visible = False
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.Location = New System.Drawing.Point(216, 6)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(75, 23)
        Me.CMD_OK.TabIndex = 1
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.Location = New System.Drawing.Point(300, 6)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.CMD_Cancel.TabIndex = 2
        Me.CMD_Cancel.Text = "Abbrechen"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_OOCAttributes
        '
        Me.AcceptButton = Me.CMD_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CMD_Cancel
        Me.ClientSize = New System.Drawing.Size(384, 446)
        Me.Controls.Add(Me.UC_OOCAttributes)
        Me.Controls.Add(Me.PAN_Buttons)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(300, 250)
        Me.Name = "F_OOCAttributes"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC-Attribute"
        Me.PAN_Buttons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UC_OOCAttributes As Global.TORTERIO.OOC.OOCAcad.UC_OOCAttributes
    Friend WithEvents PAN_Buttons As System.Windows.Forms.Panel
    Friend WithEvents CMD_getDataFromExistingObject As System.Windows.Forms.Button
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
End Class
