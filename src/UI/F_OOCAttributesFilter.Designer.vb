Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCAttributesFilter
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
        Me.PAN_Object = New System.Windows.Forms.Panel
        Me.LBL_OOCObject = New System.Windows.Forms.Label
        Me.CBO_OOCObject = New System.Windows.Forms.ComboBox
        Me.DGV_Conditions = New System.Windows.Forms.DataGridView
        Me.COL_Attribute = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.COL_Operator = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.COL_Value = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.PAN_Buttons = New System.Windows.Forms.Panel
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        Me.PAN_Object.SuspendLayout()
        CType(Me.DGV_Conditions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PAN_Buttons.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_Object
        '
        Me.PAN_Object.Controls.Add(Me.LBL_OOCObject)
        Me.PAN_Object.Controls.Add(Me.CBO_OOCObject)
        Me.PAN_Object.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_Object.Location = New System.Drawing.Point(0, 0)
        Me.PAN_Object.Name = "PAN_Object"
        Me.PAN_Object.Size = New System.Drawing.Size(484, 32)
        Me.PAN_Object.TabIndex = 0
        '
        'LBL_OOCObject
        '
        Me.LBL_OOCObject.AutoSize = True
        Me.LBL_OOCObject.Location = New System.Drawing.Point(6, 9)
        Me.LBL_OOCObject.Name = "LBL_OOCObject"
        Me.LBL_OOCObject.Size = New System.Drawing.Size(40, 13)
        Me.LBL_OOCObject.TabIndex = 0
        Me.LBL_OOCObject.Text = "Objekt:"
        '
        'CBO_OOCObject
        '
        Me.CBO_OOCObject.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CBO_OOCObject.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBO_OOCObject.Location = New System.Drawing.Point(60, 6)
        Me.CBO_OOCObject.Name = "CBO_OOCObject"
        Me.CBO_OOCObject.Size = New System.Drawing.Size(418, 21)
        Me.CBO_OOCObject.TabIndex = 1
        '
        'DGV_Conditions
        '
        Me.DGV_Conditions.AllowUserToAddRows = False
        Me.DGV_Conditions.AllowUserToDeleteRows = False
        Me.DGV_Conditions.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Conditions.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.COL_Attribute, Me.COL_Operator, Me.COL_Value})
        Me.DGV_Conditions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Conditions.Location = New System.Drawing.Point(0, 32)
        Me.DGV_Conditions.Name = "DGV_Conditions"
        Me.DGV_Conditions.Size = New System.Drawing.Size(484, 296)
        Me.DGV_Conditions.TabIndex = 1
        '
        'COL_Attribute
        '
        Me.COL_Attribute.HeaderText = "Attribut"
        Me.COL_Attribute.Name = "COL_Attribute"
        Me.COL_Attribute.ReadOnly = True
        Me.COL_Attribute.Width = 180
        '
        'COL_Operator
        '
        Me.COL_Operator.HeaderText = "Bedingung"
        Me.COL_Operator.Name = "COL_Operator"
        Me.COL_Operator.Width = 90
        '
        'COL_Value
        '
        Me.COL_Value.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.COL_Value.HeaderText = "Wert"
        Me.COL_Value.Name = "COL_Value"
        '
        'PAN_Buttons
        '
        Me.PAN_Buttons.Controls.Add(Me.CMD_OK)
        Me.PAN_Buttons.Controls.Add(Me.CMD_Cancel)
        Me.PAN_Buttons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_Buttons.Location = New System.Drawing.Point(0, 328)
        Me.PAN_Buttons.Name = "PAN_Buttons"
        Me.PAN_Buttons.Size = New System.Drawing.Size(484, 34)
        Me.PAN_Buttons.TabIndex = 2
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.Location = New System.Drawing.Point(316, 6)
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
        Me.CMD_Cancel.Location = New System.Drawing.Point(400, 6)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.CMD_Cancel.TabIndex = 1
        Me.CMD_Cancel.Text = "Abbrechen"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_OOCAttributesFilter
        '
        Me.AcceptButton = Me.CMD_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CMD_Cancel
        Me.ClientSize = New System.Drawing.Size(484, 362)
        Me.Controls.Add(Me.DGV_Conditions)
        Me.Controls.Add(Me.PAN_Object)
        Me.Controls.Add(Me.PAN_Buttons)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "F_OOCAttributesFilter"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC-Attributfilter"
        Me.PAN_Object.ResumeLayout(False)
        Me.PAN_Object.PerformLayout()
        CType(Me.DGV_Conditions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PAN_Buttons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_Object As System.Windows.Forms.Panel
    Friend WithEvents LBL_OOCObject As System.Windows.Forms.Label
    Friend WithEvents CBO_OOCObject As System.Windows.Forms.ComboBox
    Friend WithEvents DGV_Conditions As System.Windows.Forms.DataGridView
    Friend WithEvents COL_Attribute As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents COL_Operator As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents COL_Value As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PAN_Buttons As System.Windows.Forms.Panel
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
End Class
End Namespace
