Namespace OOCAcad

''' <summary>
''' The main menu tab of the palette ("OOC-Hauptmenü"): the tree of themes and object types of the
''' configuration (dragged onto the drawing to assign or create objects), the selection type and the
''' attributes of the selected objects.
''' </summary>
Public Class UC_OOCMainUI

    ' The palette set the tab is shown in; handed over by setOwnCombos.
    Private pOwnPaletteSet As Bricscad.Windows.PaletteSet = Nothing

    ''' <summary>
    ''' The kernel connection of the drawing the palette works on. OOCKernelConnApp sets it when a
    ''' drawing becomes the active one.
    ''' </summary>
    Public Property OOCKernelConnDoc As OOCKernelConnDoc

    ''' <summary>
    ''' The action that a drop of an object from the tree onto the drawing runs
    ''' (OOCKernelConnDoc.OOCObjectDropped reads it).
    ''' </summary>
    Public Property ActionType As Global.TORTERIO.OOC.OOCAcad.OOCKernelConnDoc.OOCActionType

    ''' <summary>
    ''' True when picked display elements are to be selected as their GIS objects. It is the state of
    ''' the checkbox CHK_DrawEdit_SelectType (the command C toggles it).
    ''' </summary>
    Public Property SelectAsGIS As Boolean
        Get
            Return Me.CHK_DrawEdit_SelectType.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CHK_DrawEdit_SelectType.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Hands over the palette set the tab is shown in, for the combo boxes of the tab.
    ''' </summary>
    Public Sub setOwnCombos(ByVal OwnPaletteSet As Bricscad.Windows.PaletteSet)
        pOwnPaletteSet = OwnPaletteSet
    End Sub

    ''' <summary>
    ''' Recalculates the splitter positions of the split containers in Ctrls (and below).
    ''' </summary>
    Public Sub SplitPosRecalc(ByVal Ctrls As System.Windows.Forms.Control.ControlCollection, ByVal Recursive As Boolean)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Resets the colour markings of all nodes of the object tree.
    ''' </summary>
    Public Sub TREE_ClearMarkedNodes()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Marks the tree nodes of the given OOCObjects (a collection of OOCObject keyed by the object ID
    ''' string) in colour.
    ''' </summary>
    Public Sub TREE_SetNodeColorsByOOCObject(ByVal OOCObjectColl As Microsoft.VisualBasic.Collection)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Selects the tree node of the given OOCObject.
    ''' </summary>
    Public Sub TREE_SetNodeByOOCObject(ByVal OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Starts dragging the OOCObject of the dragged tree node onto the drawing.
    ''' </summary>
    Private Sub TREE_OOCObjectStructure_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TREE_OOCObjectStructure.ItemDrag
        Throw New NotImplementedException()
    End Sub

    Public Sub myFinalize()
        MyBase.Dispose()
    End Sub

End Class

End Namespace
