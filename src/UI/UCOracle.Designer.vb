Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UCOracle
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
        Me.LBL_SpatialInfo = New System.Windows.Forms.Label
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
        'LBL_SpatialInfo
        '
        Me.LBL_SpatialInfo.Dock = System.Windows.Forms.DockStyle.Top
        Me.LBL_SpatialInfo.Location = New System.Drawing.Point(0, 5)
        Me.LBL_SpatialInfo.Name = "LBL_SpatialInfo"
        Me.LBL_SpatialInfo.Padding = New System.Windows.Forms.Padding(4)
        Me.LBL_SpatialInfo.Size = New System.Drawing.Size(340, 40)
        Me.LBL_SpatialInfo.TabIndex = 1
        Me.LBL_SpatialInfo.Text = "Oracle Spatial (OO4O - Oracle Objects for OLE)"
        '
        'UCOracle
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LBL_SpatialInfo)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Name = "UCOracle"
        Me.Size = New System.Drawing.Size(340, 628)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_DistTop As System.Windows.Forms.Panel
    Friend WithEvents LBL_SpatialInfo As System.Windows.Forms.Label

End Class
End Namespace
