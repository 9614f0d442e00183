Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCProperties
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container
        Me.PAN_DistTop = New System.Windows.Forms.Panel
        Me.GRP_ConfigDB = New System.Windows.Forms.GroupBox
        Me.LBL_ConfigDatabaseName = New System.Windows.Forms.Label
        Me.TXT_ConfigDatabaseName = New System.Windows.Forms.TextBox
        Me.LBL_ConfigMetaDatabaseName = New System.Windows.Forms.Label
        Me.TXT_ConfigMetaDatabaseName = New System.Windows.Forms.TextBox
        Me.CMD_OOCConfigStartUI = New System.Windows.Forms.Button
        Me.ToolTipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.GRP_ConfigDB.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_DistTop
        '
        Me.PAN_DistTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_DistTop.Location = New System.Drawing.Point(0, 0)
        Me.PAN_DistTop.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_DistTop.Name = "PAN_DistTop"
        Me.PAN_DistTop.Size = New System.Drawing.Size(340, 5)
        Me.PAN_DistTop.TabIndex = 0
        '
        'GRP_ConfigDB
        '
        Me.GRP_ConfigDB.Controls.Add(Me.LBL_ConfigDatabaseName)
        Me.GRP_ConfigDB.Controls.Add(Me.TXT_ConfigDatabaseName)
        Me.GRP_ConfigDB.Controls.Add(Me.LBL_ConfigMetaDatabaseName)
        Me.GRP_ConfigDB.Controls.Add(Me.TXT_ConfigMetaDatabaseName)
        Me.GRP_ConfigDB.Controls.Add(Me.CMD_OOCConfigStartUI)
        Me.GRP_ConfigDB.Dock = System.Windows.Forms.DockStyle.Top
        Me.GRP_ConfigDB.Location = New System.Drawing.Point(0, 5)
        Me.GRP_ConfigDB.Name = "GRP_ConfigDB"
        Me.GRP_ConfigDB.Size = New System.Drawing.Size(340, 140)
        Me.GRP_ConfigDB.TabIndex = 1
        Me.GRP_ConfigDB.TabStop = False
        Me.GRP_ConfigDB.Text = "Konfigurationsdatenbank"
        '
        'LBL_ConfigDatabaseName
        '
        Me.LBL_ConfigDatabaseName.AutoSize = True
        Me.LBL_ConfigDatabaseName.Location = New System.Drawing.Point(6, 18)
        Me.LBL_ConfigDatabaseName.Name = "LBL_ConfigDatabaseName"
        Me.LBL_ConfigDatabaseName.Size = New System.Drawing.Size(77, 13)
        Me.LBL_ConfigDatabaseName.TabIndex = 0
        Me.LBL_ConfigDatabaseName.Text = "Konfiguration:"
        '
        'TXT_ConfigDatabaseName
        '
        Me.TXT_ConfigDatabaseName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ConfigDatabaseName.Location = New System.Drawing.Point(6, 34)
        Me.TXT_ConfigDatabaseName.Name = "TXT_ConfigDatabaseName"
        Me.TXT_ConfigDatabaseName.ReadOnly = True
        Me.TXT_ConfigDatabaseName.Size = New System.Drawing.Size(328, 20)
        Me.TXT_ConfigDatabaseName.TabIndex = 1
        '
        'LBL_ConfigMetaDatabaseName
        '
        Me.LBL_ConfigMetaDatabaseName.AutoSize = True
        Me.LBL_ConfigMetaDatabaseName.Location = New System.Drawing.Point(6, 60)
        Me.LBL_ConfigMetaDatabaseName.Name = "LBL_ConfigMetaDatabaseName"
        Me.LBL_ConfigMetaDatabaseName.Size = New System.Drawing.Size(64, 13)
        Me.LBL_ConfigMetaDatabaseName.TabIndex = 2
        Me.LBL_ConfigMetaDatabaseName.Text = "Metadaten:"
        '
        'TXT_ConfigMetaDatabaseName
        '
        Me.TXT_ConfigMetaDatabaseName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ConfigMetaDatabaseName.Location = New System.Drawing.Point(6, 76)
        Me.TXT_ConfigMetaDatabaseName.Name = "TXT_ConfigMetaDatabaseName"
        Me.TXT_ConfigMetaDatabaseName.ReadOnly = True
        Me.TXT_ConfigMetaDatabaseName.Size = New System.Drawing.Size(328, 20)
        Me.TXT_ConfigMetaDatabaseName.TabIndex = 3
        '
        'CMD_OOCConfigStartUI
        '
        Me.CMD_OOCConfigStartUI.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OOCConfigStartUI.Location = New System.Drawing.Point(6, 106)
        Me.CMD_OOCConfigStartUI.Name = "CMD_OOCConfigStartUI"
        Me.CMD_OOCConfigStartUI.Size = New System.Drawing.Size(328, 22)
        Me.CMD_OOCConfigStartUI.TabIndex = 4
        Me.CMD_OOCConfigStartUI.Text = "Konfiguration bearbeiten ..."
        Me.ToolTipMain.SetToolTip(Me.CMD_OOCConfigStartUI, "Konfigurationseditor öffnen")
        Me.CMD_OOCConfigStartUI.UseVisualStyleBackColor = True
        '
        'UC_OOCProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GRP_ConfigDB)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Name = "UC_OOCProperties"
        Me.Size = New System.Drawing.Size(340, 628)
        Me.GRP_ConfigDB.ResumeLayout(False)
        Me.GRP_ConfigDB.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_DistTop As System.Windows.Forms.Panel
    Friend WithEvents GRP_ConfigDB As System.Windows.Forms.GroupBox
    Friend WithEvents LBL_ConfigDatabaseName As System.Windows.Forms.Label
    Friend WithEvents TXT_ConfigDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents LBL_ConfigMetaDatabaseName As System.Windows.Forms.Label
    Friend WithEvents TXT_ConfigMetaDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents CMD_OOCConfigStartUI As System.Windows.Forms.Button
    Friend WithEvents ToolTipMain As System.Windows.Forms.ToolTip

End Class
End Namespace
