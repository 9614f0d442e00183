Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCMainUI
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
        Me.MNU_Main = New System.Windows.Forms.MenuStrip
        Me.PAN_DrawEdit = New System.Windows.Forms.Panel
        Me.CHK_DrawEdit_SelectType = New System.Windows.Forms.CheckBox
        Me.LBL_ActionType = New System.Windows.Forms.Label
        Me.CBO_ActionType = New System.Windows.Forms.ComboBox
        Me.SPLIT_Main = New System.Windows.Forms.SplitContainer
        Me.TREE_OOCObjectStructure = New System.Windows.Forms.TreeView
        Me.UC_OOCAttributes = New Global.TORTERIO.OOC.OOCAcad.UC_OOCAttributes
        Me.ToolTipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.PAN_DrawEdit.SuspendLayout()
        CType(Me.SPLIT_Main, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SPLIT_Main.Panel1.SuspendLayout()
        Me.SPLIT_Main.Panel2.SuspendLayout()
        Me.SPLIT_Main.SuspendLayout()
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
        'MNU_Main
        '
        Me.MNU_Main.Dock = System.Windows.Forms.DockStyle.Top
        Me.MNU_Main.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.MNU_Main.Location = New System.Drawing.Point(0, 5)
        Me.MNU_Main.Name = "MNU_Main"
        Me.MNU_Main.Size = New System.Drawing.Size(340, 24)
        Me.MNU_Main.TabIndex = 1
        '
        'PAN_DrawEdit
        '
        Me.PAN_DrawEdit.Controls.Add(Me.CHK_DrawEdit_SelectType)
        Me.PAN_DrawEdit.Controls.Add(Me.LBL_ActionType)
        Me.PAN_DrawEdit.Controls.Add(Me.CBO_ActionType)
        Me.PAN_DrawEdit.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_DrawEdit.Location = New System.Drawing.Point(0, 29)
        Me.PAN_DrawEdit.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_DrawEdit.Name = "PAN_DrawEdit"
        Me.PAN_DrawEdit.Size = New System.Drawing.Size(340, 50)
        Me.PAN_DrawEdit.TabIndex = 2
        '
        'CHK_DrawEdit_SelectType
        '
        Me.CHK_DrawEdit_SelectType.AutoSize = True
        Me.CHK_DrawEdit_SelectType.Location = New System.Drawing.Point(4, 4)
        Me.CHK_DrawEdit_SelectType.Name = "CHK_DrawEdit_SelectType"
        Me.CHK_DrawEdit_SelectType.Size = New System.Drawing.Size(150, 17)
        Me.CHK_DrawEdit_SelectType.TabIndex = 0
        Me.CHK_DrawEdit_SelectType.Text = "Auswahl als GIS-Objekte"
        Me.ToolTipMain.SetToolTip(Me.CHK_DrawEdit_SelectType, "Ausgewählte Darstellungselemente als ihre GIS-Objekte auswählen (Befehl C schaltet um)")
        Me.CHK_DrawEdit_SelectType.UseVisualStyleBackColor = True
        '
        'LBL_ActionType
        '
        Me.LBL_ActionType.AutoSize = True
        Me.LBL_ActionType.Location = New System.Drawing.Point(4, 29)
        Me.LBL_ActionType.Name = "LBL_ActionType"
        Me.LBL_ActionType.Size = New System.Drawing.Size(60, 13)
        Me.LBL_ActionType.TabIndex = 1
        Me.LBL_ActionType.Text = "Beim Ziehen:"
        '
        'CBO_ActionType
        '
        Me.CBO_ActionType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CBO_ActionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBO_ActionType.Location = New System.Drawing.Point(80, 26)
        Me.CBO_ActionType.Name = "CBO_ActionType"
        Me.CBO_ActionType.Size = New System.Drawing.Size(256, 21)
        Me.CBO_ActionType.TabIndex = 2
        Me.ToolTipMain.SetToolTip(Me.CBO_ActionType, "Was ein in die Zeichnung gezogenes Objekt bewirkt")
        '
        'SPLIT_Main
        '
        Me.SPLIT_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SPLIT_Main.Location = New System.Drawing.Point(0, 79)
        Me.SPLIT_Main.Name = "SPLIT_Main"
        Me.SPLIT_Main.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SPLIT_Main.Panel1
        '
        Me.SPLIT_Main.Panel1.Controls.Add(Me.TREE_OOCObjectStructure)
        '
        'SPLIT_Main.Panel2
        '
        Me.SPLIT_Main.Panel2.Controls.Add(Me.UC_OOCAttributes)
        Me.SPLIT_Main.Size = New System.Drawing.Size(340, 549)
        Me.SPLIT_Main.SplitterDistance = 300
        Me.SPLIT_Main.TabIndex = 3
        '
        'TREE_OOCObjectStructure
        '
        Me.TREE_OOCObjectStructure.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TREE_OOCObjectStructure.HideSelection = False
        Me.TREE_OOCObjectStructure.Location = New System.Drawing.Point(0, 0)
        Me.TREE_OOCObjectStructure.Name = "TREE_OOCObjectStructure"
        Me.TREE_OOCObjectStructure.Size = New System.Drawing.Size(340, 340)
        Me.TREE_OOCObjectStructure.TabIndex = 0
        Me.ToolTipMain.SetToolTip(Me.TREE_OOCObjectStructure, "Objekt in die Zeichnung ziehen, um es zuzuweisen")
        '
        'UC_OOCAttributes
        '
        Me.UC_OOCAttributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_OOCAttributes.Location = New System.Drawing.Point(0, 0)
        Me.UC_OOCAttributes.Name = "UC_OOCAttributes"
        Me.UC_OOCAttributes.Size = New System.Drawing.Size(340, 255)
        Me.UC_OOCAttributes.TabIndex = 0
        '
        'UC_OOCMainUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SPLIT_Main)
        Me.Controls.Add(Me.PAN_DrawEdit)
        Me.Controls.Add(Me.MNU_Main)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Name = "UC_OOCMainUI"
        Me.Size = New System.Drawing.Size(340, 628)
        Me.PAN_DrawEdit.ResumeLayout(False)
        Me.PAN_DrawEdit.PerformLayout()
        Me.SPLIT_Main.Panel1.ResumeLayout(False)
        Me.SPLIT_Main.Panel2.ResumeLayout(False)
        CType(Me.SPLIT_Main, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SPLIT_Main.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_DistTop As System.Windows.Forms.Panel
    Friend WithEvents MNU_Main As System.Windows.Forms.MenuStrip
    Friend WithEvents PAN_DrawEdit As System.Windows.Forms.Panel
    Friend WithEvents CHK_DrawEdit_SelectType As System.Windows.Forms.CheckBox
    Friend WithEvents LBL_ActionType As System.Windows.Forms.Label
    Friend WithEvents CBO_ActionType As System.Windows.Forms.ComboBox
    Friend WithEvents SPLIT_Main As System.Windows.Forms.SplitContainer
    Friend WithEvents TREE_OOCObjectStructure As System.Windows.Forms.TreeView
    Friend WithEvents UC_OOCAttributes As Global.TORTERIO.OOC.OOCAcad.UC_OOCAttributes
    Friend WithEvents ToolTipMain As System.Windows.Forms.ToolTip

End Class
End Namespace
