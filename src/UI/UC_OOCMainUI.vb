Namespace OOCAcad

''' <summary>
''' The main menu tab of the palette ("OOC-Hauptmenü"): the tree of themes and object types of the
''' configuration (dragged onto the drawing to assign or create objects), the selection type and the
''' attributes of the selected objects.
''' </summary>
Public Class UC_OOCMainUI

    ' The palette set the tab is shown in; handed over by setOwnCombos.
    Private pOwnPaletteSet As Bricscad.Windows.PaletteSet = Nothing

    ' The tree nodes marked by TREE_SetNodeColorsByOOCObject, reset by TREE_ClearMarkedNodes.
    Private ReadOnly pMarkedNodes As New List(Of System.Windows.Forms.TreeNode)

    ' The actions a drop can run (OOCKernelConnDoc.OOCObjectDropped), in the order of the combo box.
    Private Shared ReadOnly pActionTypes As OOCKernelConnDoc.OOCActionType() = {
        OOCKernelConnDoc.OOCActionType.AssignCAD,
        OOCKernelConnDoc.OOCActionType.AssignCADmultipleByLayer,
        OOCKernelConnDoc.OOCActionType.AssignCADmultipleBySelect,
        OOCKernelConnDoc.OOCActionType.AssignOOC,
        OOCKernelConnDoc.OOCActionType.AssignOOCFromConfig,
        OOCKernelConnDoc.OOCActionType.AssignFDOmultipleBySelect,
        OOCKernelConnDoc.OOCActionType.Split,
        OOCKernelConnDoc.OOCActionType.SplitMultipleByLayer,
        OOCKernelConnDoc.OOCActionType.SplitMultipleBySelect,
        OOCKernelConnDoc.OOCActionType.Join}
    Private Shared ReadOnly pActionTypeTexts As String() = {
        "Zuweisen (CAD-Objekt)",
        "Zuweisen mehrfach (nach Layer)",
        "Zuweisen mehrfach (Auswahl)",
        "Umwidmen (OOC-Objekt)",
        "Zuweisen aus Konfigurationsdatei",
        "Zuweisen mehrfach FDO (Auswahl)",
        "Teilen",
        "Teilen mehrfach (nach Layer)",
        "Teilen mehrfach (Auswahl)",
        "Vereinigen"}

    ' The menu: menu text, item text and the OOCDocCommands Sub the item queues.
    Private Shared ReadOnly pMenuItems As String(,) = {
        {"Objekte", "Beschriftung erstellen", "OOCAnnotation_Create"},
        {"Objekte", "Insel erstellen", "OOCGisIsland"},
        {"Objekte", "Entwidmen", "OOCGisEntwidmen"},
        {"Objekte", "Stützpunkt einfügen", "OOCGeomPedit_VertexAdd"},
        {"Objekte", "Linie brechen", "OOCGeomPedit_PlineBreak"},
        {"Objekte", "Linienrichtung umkehren", "OOCGeomPedit_PlineReverse"},
        {"Objekte", "Attribut verschieben", "AttMove"},
        {"Thema", "Objekte hervorheben", "OOCGeom_Highlight"},
        {"Thema", "Objekte auswählen (Attributfilter)", "OOCGeom_Grip"},
        {"Thema", "Grenzen auflösen", "OOCGeom_Dissolve"},
        {"Thema", "Löcher und Überlagerungen suchen", "OOCFindIslands"},
        {"Thema", "Darstellungsreihenfolge neu rechnen", "DrawOrderRegen"},
        {"Hilfsgeometrie", "Umgrenzung erstellen", "OOCTempGeomGPoly"},
        {"Hilfsgeometrie", "Geschlossene Polylinie", "OOCTempGeomClosedPoly"},
        {"Hilfsgeometrie", "Linie verfolgen", "OOCTempGeomFollowLine"},
        {"Hilfsgeometrie", "Mittellinie erstellen", "OOCTempGeomCenterLine"},
        {"Hilfsgeometrie", "Puffer erstellen", "OOCTempGeomBufferCreate"},
        {"Hilfsgeometrie", "Hilfslayer setzen", "OOCTempLayerSet"},
        {"Hilfsgeometrie", "Objekte auf Hilfslayer verschieben", "OOCTempLayerMoveObjectsTo"},
        {"Hilfsgeometrie", "Objekte des Hilfslayers hervorheben", "OOCTempLayerObjectsHighlight"},
        {"Hilfsgeometrie", "Objekte des Hilfslayers löschen", "OOCTempLayerObjectsErase"},
        {"Abfrage", "Objekte an Punkt auswählen", "OOCGeomSelAtPoint"},
        {"Abfrage", "Objektinfo an Punkt", "OOCGeomInfoAtPoint"},
        {"Abfrage", "Flächenbilanz aktualisieren", "OOCAreaReport_Update"},
        {"Austausch", "DWG-Export (Bereiche)", "OOCExchange_DwgExport"},
        {"Austausch", "Shape-Export", "OOCExchange_ShapeExport"},
        {"Austausch", "Shape-Export (ISH)", "OOCExchange_ShapeExportToISHSHP"},
        {"Austausch", "Shape-Export (FDO)", "OOCExchange_ShapeExportToFDO"},
        {"Austausch", "Shape-Import (ISH)", "OOCExchange_ShapeImportFromISHSHP"},
        {"Austausch", "Shape-Import (FDO)", "OOCExchange_ShapeImportFromFDO"}}

    Public Sub New()
        InitializeComponent()
        Me.CBO_ActionType.Items.AddRange(pActionTypeTexts)
        Me.CBO_ActionType.SelectedIndex = 0
        For i As Integer = 0 To pMenuItems.GetUpperBound(0)
            Dim tMenu As System.Windows.Forms.ToolStripMenuItem = Nothing
            For Each tTop As System.Windows.Forms.ToolStripMenuItem In Me.MNU_Main.Items
                If tTop.Text = pMenuItems(i, 0) Then tMenu = tTop
            Next
            If tMenu Is Nothing Then
                tMenu = New System.Windows.Forms.ToolStripMenuItem(pMenuItems(i, 0))
                Me.MNU_Main.Items.Add(tMenu)
            End If
            Dim tItem As New System.Windows.Forms.ToolStripMenuItem(pMenuItems(i, 1))
            tItem.Name = "MNU_" & pMenuItems(i, 2)
            tItem.Tag = pMenuItems(i, 2)
            AddHandler tItem.Click, AddressOf MNU_Command_Click
            tMenu.DropDownItems.Add(tItem)
        Next
    End Sub

    ''' <summary>
    ''' The kernel connection of the drawing the palette works on. OOCKernelConnApp sets it when a
    ''' drawing becomes the active one.
    ''' </summary>
    Public Property OOCKernelConnDoc As OOCKernelConnDoc

    ''' <summary>
    ''' The action that a drop of an object from the tree onto the drawing runs
    ''' (OOCKernelConnDoc.OOCObjectDropped reads it): the entry chosen in CBO_ActionType.
    ''' </summary>
    Public Property ActionType As Global.TORTERIO.OOC.OOCAcad.OOCKernelConnDoc.OOCActionType
        Get
            Return pActionTypes(Math.Max(0, Me.CBO_ActionType.SelectedIndex))
        End Get
        Set(ByVal value As Global.TORTERIO.OOC.OOCAcad.OOCKernelConnDoc.OOCActionType)
            Me.CBO_ActionType.SelectedIndex = Array.IndexOf(pActionTypes, value)
        End Set
    End Property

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
    ''' Recalculates the splitter positions of the split containers in Ctrls (and below): each
    ''' splitter goes to the middle of its container.
    ''' </summary>
    Public Sub SplitPosRecalc(ByVal Ctrls As System.Windows.Forms.Control.ControlCollection, ByVal Recursive As Boolean)
        For Each tCtrl As System.Windows.Forms.Control In Ctrls
            If TypeOf tCtrl Is System.Windows.Forms.SplitContainer Then
                Dim tSplit As System.Windows.Forms.SplitContainer = CType(tCtrl, System.Windows.Forms.SplitContainer)
                Dim tSize As Integer = If(tSplit.Orientation = System.Windows.Forms.Orientation.Horizontal, tSplit.Height, tSplit.Width) - tSplit.SplitterWidth
                Dim tDist As Integer = tSize \ 2
                If tDist >= tSplit.Panel1MinSize AndAlso tSize - tDist >= tSplit.Panel2MinSize Then tSplit.SplitterDistance = tDist
            End If
            If Recursive Then SplitPosRecalc(tCtrl.Controls, True)
        Next
    End Sub

    ''' <summary>
    ''' Resets the colour markings of all nodes of the object tree.
    ''' </summary>
    Public Sub TREE_ClearMarkedNodes()
        For Each tNode As System.Windows.Forms.TreeNode In pMarkedNodes
            tNode.ForeColor = System.Drawing.Color.Empty
        Next
        pMarkedNodes.Clear()
    End Sub

    ''' <summary>
    ''' Marks the tree nodes of the given OOCObjects (a collection of OOCObject keyed by the object ID
    ''' string) in colour.
    ''' </summary>
    Public Sub TREE_SetNodeColorsByOOCObject(ByVal OOCObjectColl As Microsoft.VisualBasic.Collection)
        For Each tObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In OOCObjectColl
            If tObj.Node IsNot Nothing Then
                tObj.Node.ForeColor = System.Drawing.Color.Red
                pMarkedNodes.Add(tObj.Node)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects the tree node of the given OOCObject.
    ''' </summary>
    Public Sub TREE_SetNodeByOOCObject(ByVal OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        If OOCObject IsNot Nothing AndAlso OOCObject.Node IsNot Nothing Then
            Me.TREE_OOCObjectStructure.SelectedNode = OOCObject.Node
            OOCObject.Node.EnsureVisible()
        End If
    End Sub

    ''' <summary>
    ''' The theme and the object type of the selected tree node: an object node gives both, a theme
    ''' node (or a node below a theme) the theme only; Nothing where none is selected.
    ''' </summary>
    Private Sub TREE_getSelectedThemeObject(ByRef OOCTheme As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme, ByRef OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        Dim tConfig As Global.TORTERIO.OOC.OOCConfig.OOCConfigData = OOC_UiMain.OOCConfigData
        Dim tNode As System.Windows.Forms.TreeNode = Me.TREE_OOCObjectStructure.SelectedNode
        If tConfig Is Nothing Then Exit Sub
        For Each tObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In tConfig.OOCObjectColl
            If tNode IsNot Nothing AndAlso tObj.Node Is tNode Then
                OOCObject = tObj
                OOCTheme = tObj.OOCTheme
            End If
        Next
        Do While OOCTheme Is Nothing AndAlso tNode IsNot Nothing
            For Each tTheme As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme In tConfig.OOCThemeColl
                If tTheme.Node Is tNode Then OOCTheme = tTheme
            Next
            tNode = tNode.Parent
        Loop
    End Sub

    ''' <summary>
    ''' Queues the OOCDocCommands Sub named by the item's Tag; the Subs that work on a theme or an
    ''' object type get it from the selected tree node first (-1 where none is selected).
    ''' </summary>
    Private Sub MNU_Command_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tName As String = CStr(CType(sender, System.Windows.Forms.ToolStripItem).Tag)
        Dim tTheme As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme = Nothing
        Dim tObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = Nothing
        TREE_getSelectedThemeObject(tTheme, tObj)
        Dim tThemeID As Integer = If(tTheme Is Nothing, -1, tTheme.ID)
        Dim tObjID As Integer = If(tObj Is Nothing, -1, tObj.ID)
        Select Case tName
            Case "OOCGeom_Highlight"
                OOCDocCommands.OOCGeom_Highlight_OOCThemeID = tThemeID
                OOCDocCommands.OOCGeom_Highlight_OOCObjectID = tObjID
            Case "OOCGeom_Grip"
                OOCDocCommands.OOCGeom_Grip_OOCThemeID = tThemeID
                OOCDocCommands.OOCGeom_Grip_OOCObjectID = tObjID
            Case "OOCGeom_Dissolve"
                OOCDocCommands.OOCGeom_Dissolve_ThemeID = tThemeID
            Case "OOCFindIslands"
                OOCDocCommands.OOCGeom_FindIslands_ThemeID = tThemeID
        End Select
        OOCDocCommands.OOCCommandStartFromInternal(tName)
    End Sub

    ''' <summary>
    ''' Starts dragging the OOCObject of the dragged tree node onto the drawing: the host's
    ''' DoDragDrop hands it to an OOCDropTarget, whose OnDrop queues the drop's action.
    ''' </summary>
    Private Sub TREE_OOCObjectStructure_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TREE_OOCObjectStructure.ItemDrag
        Dim tConfig As Global.TORTERIO.OOC.OOCConfig.OOCConfigData = OOC_UiMain.OOCConfigData
        If tConfig Is Nothing Then Exit Sub
        For Each tObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In tConfig.OOCObjectColl
            If tObj.Node IsNot Nothing AndAlso tObj.Node Is e.Item Then
                Bricscad.ApplicationServices.Application.DoDragDrop(Me, New System.Windows.Forms.DataObject(tObj), System.Windows.Forms.DragDropEffects.All, New OOCDropTarget)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub myFinalize()
        MyBase.Dispose()
    End Sub

End Class

End Namespace
