Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCAttributes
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
        Me.PROPGRID_Attributes = New System.Windows.Forms.PropertyGrid
        Me.SuspendLayout()
        '
        'PROPGRID_Attributes
        '
        Me.PROPGRID_Attributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PROPGRID_Attributes.HelpVisible = True
        Me.PROPGRID_Attributes.Location = New System.Drawing.Point(0, 0)
        Me.PROPGRID_Attributes.Name = "PROPGRID_Attributes"
        Me.PROPGRID_Attributes.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PROPGRID_Attributes.Size = New System.Drawing.Size(340, 255)
        Me.PROPGRID_Attributes.TabIndex = 0
        Me.PROPGRID_Attributes.ToolbarVisible = False
        '
        'UC_OOCAttributes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PROPGRID_Attributes)
        Me.Name = "UC_OOCAttributes"
        Me.Size = New System.Drawing.Size(340, 255)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PROPGRID_Attributes As System.Windows.Forms.PropertyGrid

End Class
End Namespace
