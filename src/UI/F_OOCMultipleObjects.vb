Namespace OOCAcad

''' <summary>
''' Asks for the sub-objects (and their attribute values) of an OOC object that holds sub-objects,
''' before it is assigned.
''' </summary>
Public Class F_OOCMultipleObjects

    Private pButtonPressed_OK As Boolean = False

    ''' <summary>The object with sub-objects; it holds the chosen sub-objects and values after OK.</summary>
    Public Property OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject

    ''' <summary>True when the dialog was closed with OK.</summary>
    Public ReadOnly Property ButtonPressed_OK As Boolean
        Get
            Return pButtonPressed_OK
        End Get
    End Property

    ''' <summary>
    ''' Shows a copy of OOCObject with copies of its sub-objects (each checked, to be taken) and
    ''' waits for the user (modal, owned by Owner). A node picked in the tree shows the attribute
    ''' values of its object for input. On OK, OOCObject is the copy, holding the checked
    ''' sub-objects with the values entered; on cancel it stays as it was.
    ''' </summary>
    Public Sub myShowAsDialog(ByVal Owner As System.Windows.Forms.IWin32Window)
        Me.TREE_SubObjects.Nodes.Clear()
        Me.TREE_SubObjects.CheckBoxes = True
        If OOCObject IsNot Nothing Then
            Dim tCopy As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = OOCObject.Clone()
            Dim tRoot As TreeNode = Me.TREE_SubObjects.Nodes.Add(tCopy.Name)
            tRoot.Tag = tCopy
            tRoot.Checked = True
            If OOCObject.OOCSubObjects IsNot Nothing Then
                For Each tSubObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In OOCObject.OOCSubObjects
                    Dim tNode As TreeNode = tRoot.Nodes.Add(tSubObj.Name)
                    tNode.Tag = tSubObj.Clone()
                    tNode.Checked = True
                Next
            End If
            tRoot.Expand()
            Me.TREE_SubObjects.SelectedNode = tRoot
            pShowAttributes(tRoot)
        End If
        Me.ShowDialog(Owner)
    End Sub

    Private Sub TREE_SubObjects_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TREE_SubObjects.AfterSelect
        pShowAttributes(e.Node)
    End Sub

    ''' <summary>Shows the attributes of the node's object; their values are entered into it directly.</summary>
    Private Sub pShowAttributes(ByVal Node As TreeNode)
        Dim tObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = TryCast(Node.Tag, Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        If tObj Is Nothing Then Return
        Dim tAtts As Microsoft.VisualBasic.Collection = tObj.OOCAttributeColl(False)
        Dim tNames As New List(Of String)
        For Each tAtt As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute In tAtts
            tNames.Add(CStr(tAtt("Name")))
        Next
        Me.UC_OOCAttributes.PROPGRID_Attributes.SelectedObject = New Global.TORTERIO.OOC.OOCAttributeValueSet(tNames,
            Function(Name) If(CType(tAtts("TORTERIOKey_" & Name), Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute)("ValDefault"), "").ToString,
            Sub(Name, Value) CType(tAtts("TORTERIOKey_" & Name), Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute)("ValDefault") = Value)
    End Sub

    ''' <summary>Takes the copy with its checked sub-objects and closes the dialog.</summary>
    Private Sub CMD_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        If Me.TREE_SubObjects.Nodes.Count > 0 Then
            Dim tRoot As TreeNode = Me.TREE_SubObjects.Nodes(0)
            Dim tCopy As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = CType(tRoot.Tag, Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
            Dim tSubObjects As New Microsoft.VisualBasic.Collection
            For Each tNode As TreeNode In tRoot.Nodes
                If tNode.Checked Then tSubObjects.Add(tNode.Tag)
            Next
            tCopy.OOCSubObjects = If(tSubObjects.Count > 0, tSubObjects, Nothing)
            OOCObject = tCopy
        End If
        pButtonPressed_OK = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class

End Namespace
