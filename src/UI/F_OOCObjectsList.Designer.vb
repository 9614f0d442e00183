<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCObjectsList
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
        Me.DGV_Objects = New System.Windows.Forms.DataGridView
        Me.PAN_Buttons = New System.Windows.Forms.Panel
        Me.CMD_Close = New System.Windows.Forms.Button
        CType(Me.DGV_Objects, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PAN_Buttons.SuspendLayout()
        Me.SuspendLayout()
        '
        'DGV_Objects
        '
        Me.DGV_Objects.AllowUserToAddRows = False
        Me.DGV_Objects.AllowUserToDeleteRows = False
        Me.DGV_Objects.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Objects.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Objects.Location = New System.Drawing.Point(0, 0)
        Me.DGV_Objects.Name = "DGV_Objects"
        Me.DGV_Objects.ReadOnly = True
        Me.DGV_Objects.Size = New System.Drawing.Size(584, 378)
        Me.DGV_Objects.TabIndex = 0
        '
        'PAN_Buttons
        '
        Me.PAN_Buttons.Controls.Add(Me.CMD_Close)
        Me.PAN_Buttons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_Buttons.Location = New System.Drawing.Point(0, 378)
        Me.PAN_Buttons.Name = "PAN_Buttons"
        Me.PAN_Buttons.Size = New System.Drawing.Size(584, 34)
        Me.PAN_Buttons.TabIndex = 1
        '
        'CMD_Close
        '
        Me.CMD_Close.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Close.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Close.Location = New System.Drawing.Point(500, 6)
        Me.CMD_Close.Name = "CMD_Close"
        Me.CMD_Close.Size = New System.Drawing.Size(75, 23)
        Me.CMD_Close.TabIndex = 0
        Me.CMD_Close.Text = "Schließen"
        Me.CMD_Close.UseVisualStyleBackColor = True
        '
        'F_OOCObjectsList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CMD_Close
        Me.ClientSize = New System.Drawing.Size(584, 412)
        Me.Controls.Add(Me.DGV_Objects)
        Me.Controls.Add(Me.PAN_Buttons)
        Me.MinimizeBox = False
        Me.Name = "F_OOCObjectsList"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC-Objekte"
        CType(Me.DGV_Objects, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PAN_Buttons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV_Objects As System.Windows.Forms.DataGridView
    Friend WithEvents PAN_Buttons As System.Windows.Forms.Panel
    Friend WithEvents CMD_Close As System.Windows.Forms.Button
End Class
