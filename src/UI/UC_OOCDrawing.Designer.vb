Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCDrawing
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
        Me.PAN_DistTop = New System.Windows.Forms.Panel
        Me.SPLIT_Main = New System.Windows.Forms.SplitContainer
        Me.LBL_DrawingInfo = New System.Windows.Forms.Label
        Me.PROPGRID_DrawingInfo = New System.Windows.Forms.PropertyGrid
        Me.LBL_DispReps = New System.Windows.Forms.Label
        Me.LST_DispReps = New System.Windows.Forms.CheckedListBox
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
        'SPLIT_Main
        '
        Me.SPLIT_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SPLIT_Main.Location = New System.Drawing.Point(0, 5)
        Me.SPLIT_Main.Name = "SPLIT_Main"
        Me.SPLIT_Main.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SPLIT_Main.Panel1
        '
        Me.SPLIT_Main.Panel1.Controls.Add(Me.PROPGRID_DrawingInfo)
        Me.SPLIT_Main.Panel1.Controls.Add(Me.LBL_DrawingInfo)
        '
        'SPLIT_Main.Panel2
        '
        Me.SPLIT_Main.Panel2.Controls.Add(Me.LST_DispReps)
        Me.SPLIT_Main.Panel2.Controls.Add(Me.LBL_DispReps)
        Me.SPLIT_Main.Size = New System.Drawing.Size(340, 623)
        Me.SPLIT_Main.SplitterDistance = 380
        Me.SPLIT_Main.TabIndex = 1
        '
        'LBL_DrawingInfo
        '
        Me.LBL_DrawingInfo.Dock = System.Windows.Forms.DockStyle.Top
        Me.LBL_DrawingInfo.Location = New System.Drawing.Point(0, 0)
        Me.LBL_DrawingInfo.Name = "LBL_DrawingInfo"
        Me.LBL_DrawingInfo.Size = New System.Drawing.Size(340, 18)
        Me.LBL_DrawingInfo.TabIndex = 0
        Me.LBL_DrawingInfo.Text = "Zeichnungseinstellungen:"
        '
        'PROPGRID_DrawingInfo
        '
        Me.PROPGRID_DrawingInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PROPGRID_DrawingInfo.Location = New System.Drawing.Point(0, 18)
        Me.PROPGRID_DrawingInfo.Name = "PROPGRID_DrawingInfo"
        Me.PROPGRID_DrawingInfo.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PROPGRID_DrawingInfo.Size = New System.Drawing.Size(340, 362)
        Me.PROPGRID_DrawingInfo.TabIndex = 1
        Me.PROPGRID_DrawingInfo.ToolbarVisible = False
        '
        'LBL_DispReps
        '
        Me.LBL_DispReps.Dock = System.Windows.Forms.DockStyle.Top
        Me.LBL_DispReps.Location = New System.Drawing.Point(0, 0)
        Me.LBL_DispReps.Name = "LBL_DispReps"
        Me.LBL_DispReps.Size = New System.Drawing.Size(340, 18)
        Me.LBL_DispReps.TabIndex = 0
        Me.LBL_DispReps.Text = "Aktive Darstellungen:"
        '
        'LST_DispReps
        '
        Me.LST_DispReps.CheckOnClick = True
        Me.LST_DispReps.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LST_DispReps.IntegralHeight = False
        Me.LST_DispReps.Location = New System.Drawing.Point(0, 18)
        Me.LST_DispReps.Name = "LST_DispReps"
        Me.LST_DispReps.Size = New System.Drawing.Size(340, 221)
        Me.LST_DispReps.TabIndex = 1
        '
        'UC_OOCDrawing
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SPLIT_Main)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Name = "UC_OOCDrawing"
        Me.Size = New System.Drawing.Size(340, 628)
        Me.SPLIT_Main.Panel1.ResumeLayout(False)
        Me.SPLIT_Main.Panel2.ResumeLayout(False)
        CType(Me.SPLIT_Main, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SPLIT_Main.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_DistTop As System.Windows.Forms.Panel
    Friend WithEvents SPLIT_Main As System.Windows.Forms.SplitContainer
    Friend WithEvents LBL_DrawingInfo As System.Windows.Forms.Label
    Friend WithEvents PROPGRID_DrawingInfo As System.Windows.Forms.PropertyGrid
    Friend WithEvents LBL_DispReps As System.Windows.Forms.Label
    Friend WithEvents LST_DispReps As System.Windows.Forms.CheckedListBox

End Class
End Namespace
