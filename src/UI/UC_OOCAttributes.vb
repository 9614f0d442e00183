Namespace OOCAcad

''' <summary>
''' Shows and edits the attributes of OOC objects in a property grid: of the objects selected in the
''' drawing (on the main menu tab) and of an object about to be assigned (in F_OOCAttributes).
''' </summary>
Public Class UC_OOCAttributes

    Private Const pFlags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Public

    ' The infos of the objects whose attributes the grid shows.
    Private pOOCGeomInfoColl As OOCGeomInfo() = {}

    ''' <summary>
    ''' True when the attributes shown may not be edited (e.g. when display components were picked).
    ''' </summary>
    Public Property ShowReadOnly As Boolean

    ''' <summary>
    ''' The infos of the selected GIS objects whose attributes are shown (an empty array shows none):
    ''' the attributes all of them have, each with the value they share (empty where they differ).
    ''' </summary>
    Public WriteOnly Property OOCGeomInfoColl As OOCGeomInfo()
        Set(ByVal value As OOCGeomInfo())
            pOOCGeomInfoColl = If(value, New OOCGeomInfo() {})
            If pOOCGeomInfoColl.Length = 0 Then
                Me.PROPGRID_Attributes.SelectedObject = Nothing
            Else
                Me.PROPGRID_Attributes.SelectedObject = New OOCAttributeValueSet(pAttNamesInAll(), AddressOf pAttValueGet, AddressOf pAttValueSet, ShowReadOnly)
            End If
        End Set
    End Property

    Private Sub UC_OOCAttributes_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        restorePropGridColWidthPercent()
    End Sub

    ''' <summary>
    ''' Sets the column widths of the property grid to the share stored in the settings.
    ''' </summary>
    Public Sub restorePropGridColWidthPercent()
        Dim tView As Object = pPropGridView()
        Dim tPercent As System.Reflection.PropertyInfo = tView.GetType.GetProperty("SplitterPercent", pFlags)
        If tPercent IsNot Nothing Then
            tPercent.SetValue(tView, My.Settings.OOCAttPropGrid_ColWidthPercent / 100.0, Nothing)
        Else
            tView.GetType.GetMethod("MoveSplitterTo", pFlags).Invoke(tView, New Object() {CInt(Me.PROPGRID_Attributes.Width * My.Settings.OOCAttPropGrid_ColWidthPercent / 100)})
        End If
        Me.PROPGRID_Attributes.Refresh()
    End Sub

    ''' <summary>
    ''' Stores the share of the property grid's name column in the settings.
    ''' </summary>
    Public Sub savePropGidColWidthPercent()
        Dim tView As Object = pPropGridView()
        Dim tPercent As System.Reflection.PropertyInfo = tView.GetType.GetProperty("SplitterPercent", pFlags)
        If tPercent IsNot Nothing Then
            My.Settings.OOCAttPropGrid_ColWidthPercent = CInt(CDbl(tPercent.GetValue(tView, Nothing)) * 100)
        Else
            My.Settings.OOCAttPropGrid_ColWidthPercent = CInt(CInt(tView.GetType.GetProperty("InternalLabelWidth", pFlags).GetValue(tView, Nothing)) * 100 / Math.Max(1, Me.PROPGRID_Attributes.Width))
        End If
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' The inner grid of the property grid, which holds the column split (its field is named
    ''' gridView in .NET, property_grid_view in Mono).
    ''' </summary>
    Private Function pPropGridView() As Object
        Dim tField As System.Reflection.FieldInfo = GetType(System.Windows.Forms.PropertyGrid).GetField("gridView", pFlags)
        If tField Is Nothing Then tField = GetType(System.Windows.Forms.PropertyGrid).GetField("property_grid_view", pFlags)
        Return tField.GetValue(Me.PROPGRID_Attributes)
    End Function

    ''' <summary>The attribute of Info named Name; Nothing if it has none.</summary>
    Private Shared Function pAttGet(ByVal Info As OOCGeomInfo, ByVal Name As String) As Global.TORTERIO.OOC.OOCKernel.TORTERIOAttribute
        If Info.OOCAttributes IsNot Nothing Then
            For Each tAtt As Global.TORTERIO.OOC.OOCKernel.TORTERIOAttribute In Info.OOCAttributes
                If tAtt.Name = Name Then Return tAtt
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>The value the objects shown share for the attribute Name; "" where they differ.</summary>
    Private Function pAttValueGet(ByVal Name As String) As String
        Dim tValue As String = Nothing
        For Each tInfo As OOCGeomInfo In pOOCGeomInfoColl
            Dim tAtt As Global.TORTERIO.OOC.OOCKernel.TORTERIOAttribute = pAttGet(tInfo, Name)
            Dim tInfoValue As String = If(tAtt.Value Is Nothing, "", tAtt.Value.ToString)
            If tValue Is Nothing Then
                tValue = tInfoValue
            ElseIf tValue <> tInfoValue Then
                Return ""
            End If
        Next
        Return tValue
    End Function

    ''' <summary>
    ''' Gives the attribute Name of all objects shown the value entered, and writes them back into
    ''' the drawing and the kernel (OOCGeomInfo.AttChanged, for several objects AttChangedMultiple).
    ''' </summary>
    Private Sub pAttValueSet(ByVal Name As String, ByVal Value As String)
        Dim tInfos As New Microsoft.VisualBasic.Collection
        For Each tInfo As OOCGeomInfo In pOOCGeomInfoColl
            pAttGet(tInfo, Name).Value = Value
            tInfos.Add(tInfo)
        Next
        If pOOCGeomInfoColl.Length = 1 Then
            pOOCGeomInfoColl(0).AttChanged()
        Else
            OOCGeomInfo.AttChangedMultiple(tInfos, True)
        End If
    End Sub

    ''' <summary>The names of the attributes that all objects shown have.</summary>
    Private Function pAttNamesInAll() As List(Of String)
        Dim tNames As New List(Of String)
        For Each tAtt As Global.TORTERIO.OOC.OOCKernel.TORTERIOAttribute In pOOCGeomInfoColl(0).OOCAttributes
            If pOOCGeomInfoColl.All(Function(tInfo) pAttGet(tInfo, tAtt.Name) IsNot Nothing) Then tNames.Add(tAtt.Name)
        Next
        Return tNames
    End Function

End Class

End Namespace
