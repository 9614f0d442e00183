Namespace OOCAcad

''' <summary>
''' Asks for conditions on the attribute values of OOC objects; the objects whose attributes meet
''' them are then selected.
''' </summary>
Public Class F_OOCAttributesFilter

    Private pButtonPressed_OK As Boolean = False

    ' The object types offered in CBO_OOCObject, in its order, and the one chosen with OK.
    Private ReadOnly pObjectList As New List(Of Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
    Private pObjectChosen As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = Nothing

    ' The conditions taken with OK: attribute name, operator, value.
    Private ReadOnly pConditions As New List(Of String())

    ''' <summary>The object types offered (OOCObject keyed by the object ID string), when several occur.</summary>
    Public Property OOCObjects As Microsoft.VisualBasic.Collection

    ''' <summary>The one object type whose attributes are filtered.</summary>
    Public Property OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject

    ''' <summary>True when the dialog was closed with OK.</summary>
    Public ReadOnly Property ButtonPressed_OK As Boolean
        Get
            Return pButtonPressed_OK
        End Get
    End Property

    ''' <summary>
    ''' True when the attributes (of one object) meet the conditions entered: the object is of the
    ''' type chosen, and each attribute with an operator compares true with the value (as numbers
    ''' when both are numbers, else as texts without regard to case; "wie" with * and ? wildcards).
    ''' </summary>
    Public Function compareAsFilter(ByVal OOCAttributes As Microsoft.VisualBasic.Collection) As Boolean
        If pObjectChosen IsNot Nothing AndAlso pAttValue(OOCAttributes, "OOCObjectID") <> pObjectChosen.ID.ToString Then Return False
        For Each tCondition As String() In pConditions
            Dim tValue As String = pAttValue(OOCAttributes, tCondition(0))
            If tValue Is Nothing OrElse Not pCompare(tValue, tCondition(1), tCondition(2)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>The value of the attribute Name as text; Nothing if there is no such attribute.</summary>
    Private Shared Function pAttValue(ByVal OOCAttributes As Microsoft.VisualBasic.Collection, ByVal Name As String) As String
        If OOCAttributes Is Nothing OrElse Not OOCAttributes.Contains("TORTERIOKey_" & Name) Then Return Nothing
        Dim tValue As Object = CType(OOCAttributes("TORTERIOKey_" & Name), Global.TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value
        Return If(tValue Is Nothing, "", tValue.ToString)
    End Function

    Private Shared Function pCompare(ByVal Value As String, ByVal Operation As String, ByVal Wanted As String) As Boolean
        If Operation = "wie" Then Return Value.ToUpper Like Wanted.ToUpper
        Dim tValueNum, tWantedNum As Double
        Dim tCompare As Integer
        If Double.TryParse(Value.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tValueNum) AndAlso
           Double.TryParse(Wanted.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tWantedNum) Then
            tCompare = tValueNum.CompareTo(tWantedNum)
        Else
            tCompare = String.Compare(Value, Wanted, StringComparison.OrdinalIgnoreCase)
        End If
        Select Case Operation
            Case "=" : Return tCompare = 0
            Case "<>" : Return tCompare <> 0
            Case "<" : Return tCompare < 0
            Case ">" : Return tCompare > 0
            Case "<=" : Return tCompare <= 0
            Case ">=" : Return tCompare >= 0
        End Select
        Return True
    End Function

    ''' <summary>Shows the attributes of OOCObject (or of the types in OOCObjects) as condition rows.</summary>
    Private Sub F_OOCAttributesFilter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.COL_Operator.Items.AddRange("", "=", "<>", "<", ">", "<=", ">=", "wie")
        pObjectList.Clear()
        If OOCObjects IsNot Nothing Then
            For Each tObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In OOCObjects
                pObjectList.Add(tObj)
            Next
        ElseIf OOCObject IsNot Nothing Then
            pObjectList.Add(OOCObject)
        End If
        For Each tObj As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In pObjectList
            Me.CBO_OOCObject.Items.Add(tObj.Name)
        Next
        Me.CBO_OOCObject.Enabled = pObjectList.Count > 1
        If pObjectList.Count > 0 Then Me.CBO_OOCObject.SelectedIndex = 0
    End Sub

    ''' <summary>One condition row per attribute of the object type chosen.</summary>
    Private Sub CBO_OOCObject_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBO_OOCObject.SelectedIndexChanged
        Me.DGV_Conditions.Rows.Clear()
        For Each tAtt As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute In pObjectList(Me.CBO_OOCObject.SelectedIndex).OOCAttributeColl(False)
            Me.DGV_Conditions.Rows.Add(tAtt("Name").ToString, "", "")
        Next
    End Sub

    ''' <summary>Takes the conditions entered and closes the dialog.</summary>
    Private Sub CMD_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        Me.DGV_Conditions.EndEdit()
        pConditions.Clear()
        For Each tRow As System.Windows.Forms.DataGridViewRow In Me.DGV_Conditions.Rows
            Dim tOperation As String = If(CStr(tRow.Cells(Me.COL_Operator.Index).Value), "")
            If tOperation.Length > 0 Then pConditions.Add(New String() {CStr(tRow.Cells(Me.COL_Attribute.Index).Value), tOperation, If(CStr(tRow.Cells(Me.COL_Value.Index).Value), "")})
        Next
        If Me.CBO_OOCObject.SelectedIndex >= 0 Then pObjectChosen = pObjectList(Me.CBO_OOCObject.SelectedIndex)
        pButtonPressed_OK = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class

End Namespace
