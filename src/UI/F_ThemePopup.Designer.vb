Namespace OOCAcad
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_ThemePopup
    Inherits System.Windows.Forms.Form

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
        Me.LST_Themes = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'LST_Themes
        '
        Me.LST_Themes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LST_Themes.IntegralHeight = False
        Me.LST_Themes.Location = New System.Drawing.Point(0, 0)
        Me.LST_Themes.Name = "LST_Themes"
        Me.LST_Themes.Size = New System.Drawing.Size(220, 140)
        Me.LST_Themes.TabIndex = 0
        '
        'F_ThemePopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(220, 140)
        Me.Controls.Add(Me.LST_Themes)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "F_ThemePopup"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Thema wählen"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LST_Themes As System.Windows.Forms.ListBox
End Class
End Namespace
