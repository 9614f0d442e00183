Namespace OOCAcad

''' <summary>
''' The drawing settings tab of the palette ("OOC-DwgEinstellungen"): the settings stored in the
''' active drawing (OOCDrawingInfo) and its display representations.
''' </summary>
Public Class UC_OOCDrawing

    ''' <summary>
    ''' The kernel connection of the drawing whose settings the tab shows. OOCKernelConnApp sets it
    ''' when a drawing becomes the active one, and clears it when the last drawing closes.
    ''' </summary>
    Public Property OOCKernelConnDoc As OOCKernelConnDoc

    ''' <summary>
    ''' The spatial tab ("OOC-Spatial") of the same palette.
    ''' </summary>
    Public Property UCOracle As UCOracle

    ''' <summary>
    ''' Recalculates the splitter positions of the split containers in Ctrls (and below).
    ''' </summary>
    Public Sub SplitPosRecalc(ByVal Ctrls As System.Windows.Forms.Control.ControlCollection, ByVal Recursive As Boolean)
        Throw New NotImplementedException()
    End Sub

End Class

End Namespace
