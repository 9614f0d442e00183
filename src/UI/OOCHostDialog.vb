''' <summary>
''' A dialog of the plug-in that is shown over the host's main window.
''' </summary>
Public Class OOCHostDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>Places the dialog in the middle of the host's window.</summary>
    Public Sub setLocation(ByVal AcadWindow As Bricscad.Windows.Window)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Location = New System.Drawing.Point(AcadWindow.Location.X + (AcadWindow.Size.Width - Me.Width) \ 2, AcadWindow.Location.Y + (AcadWindow.Size.Height - Me.Height) \ 2)
    End Sub

End Class
