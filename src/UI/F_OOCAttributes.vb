''' <summary>
''' Asks for the attribute values of an OOC object before it is assigned, or for the values of the
''' manually entered attributes of an export.
''' </summary>
Public Class F_OOCAttributes

    ''' <summary>How the attributes are offered.</summary>
    Public Enum ShowAsFilterEnum
        None = 0
    End Enum

    Private pButtonPressed_OK As Boolean = False
    Private pCMDVisible_getDataFromExistingObject As Boolean = False

    ''' <summary>The object whose attribute values are asked for; it holds the values after OK.</summary>
    Public Property OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject

    ''' <summary>The definitions of the manually entered attributes; they hold the values after OK.</summary>
    Public Property ManualAttributes As Global.TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc

    ''' <summary>How the attributes are offered (None: as values to enter).</summary>
    Public Property ShowAsFilter As ShowAsFilterEnum = ShowAsFilterEnum.None

    ''' <summary>Whether the button that takes the values from an object of the drawing is shown.</summary>
    Public Property CMDVisible_getDataFromExistingObject As Boolean
        Get
            Return pCMDVisible_getDataFromExistingObject
        End Get
        Set(ByVal value As Boolean)
            pCMDVisible_getDataFromExistingObject = value
            Me.CMD_getDataFromExistingObject.Visible = value
        End Set
    End Property

    ''' <summary>True when the dialog was closed with OK.</summary>
    Public ReadOnly Property ButtonPressed_OK As Boolean
        Get
            Return pButtonPressed_OK
        End Get
    End Property

    ''' <summary>Gives the dialog the stored size.</summary>
    Public Sub setSize(ByVal FormSize As System.Drawing.Size)
        Me.Size = FormSize
    End Sub

    ''' <summary>The values entered, by attribute name (taken over on OK only).</summary>
    Private ReadOnly pValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly pNames As New List(Of String)

    ''' <summary>
    ''' Shows the attributes of OOCObject (their current values, ValDefault) or of
    ''' ManualAttributes for input; OOCObjectID is shown to read only.
    ''' </summary>
    Private Sub F_OOCAttributes_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        pValues.Clear()
        pNames.Clear()
        If OOCObject IsNot Nothing Then
            Me.Text = "OOC-Attribute: " & OOCObject.Name
            For Each tAtt As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute In OOCObject.OOCAttributeColl(False)
                Dim tName As String = CStr(tAtt("Name"))
                If pValues.ContainsKey(tName) Then Continue For
                pNames.Add(tName)
                pValues(tName) = If(tAtt("ValDefault") Is Nothing, "", tAtt("ValDefault").ToString)
            Next
        ElseIf ManualAttributes IsNot Nothing Then
            For Each tName As String In ManualAttributes.Keys
                pNames.Add(tName)
                pValues(tName) = If(ManualAttributes(tName) Is Nothing, "", ManualAttributes(tName).ToString)
            Next
        End If
        Me.UC_OOCAttributes.PROPGRID_Attributes.SelectedObject = New OOCAttributeValueSet(pNames, Function(Name) pValues(Name), Sub(Name, Value) pValues(Name) = Value)
    End Sub

    ''' <summary>Takes the values entered into the object and closes the dialog.</summary>
    Private Sub CMD_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        If OOCObject IsNot Nothing Then
            For Each tAtt As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute In OOCObject.OOCAttributeColl(False)
                If pValues.ContainsKey(CStr(tAtt("Name"))) Then tAtt("ValDefault") = pValues(CStr(tAtt("Name")))
            Next
        ElseIf ManualAttributes IsNot Nothing Then
            For Each tName As String In pNames
                ManualAttributes(tName) = pValues(tName)
            Next
        End If
        pButtonPressed_OK = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Steps aside while the editor asks for a GIS object (a display element stands for its GIS
    ''' object, as on the attribute panel) and takes its attribute values into the values of the
    ''' attributes of the same name; a miss or ESC leaves them as they were.
    ''' </summary>
    Private Sub CMD_getDataFromExistingObject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_getDataFromExistingObject.Click
        Dim tDoc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim tRes As Bricscad.EditorInput.PromptEntityResult
        Using tInteraction As Bricscad.EditorInput.EditorUserInteraction = tDoc.Editor.StartUserInteraction(Me)
            tRes = tDoc.Editor.GetEntity("OOC-Objekt wählen: ")
        End Using
        If tRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Dim tConn As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
            Dim tInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tConn, tRes.ObjectId, Nothing)
            If tInfo IsNot Nothing AndAlso tInfo.IsDispGeom Then tInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tConn, Global.TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(tDoc.Database, tInfo.GisGeomHandle), Nothing)
            If tInfo IsNot Nothing AndAlso tInfo.OOCAttributes IsNot Nothing Then
                For Each tAtt As Global.TORTERIO.OOC.OOCKernel.TORTERIOAttribute In tInfo.OOCAttributes
                    If pValues.ContainsKey(tAtt.Name) Then pValues(tAtt.Name) = If(tAtt.Value Is Nothing, "", tAtt.Value.ToString)
                Next
            End If
        End If
        Me.UC_OOCAttributes.PROPGRID_Attributes.Refresh()
    End Sub

End Class

''' <summary>
''' The attributes of one or more objects as text properties of a property grid (this form's and the
''' main tab's UC_OOCAttributes): values read and written through the given functions; OOCObjectID, or
''' with AllReadOnly every attribute, only to read.
''' </summary>
Friend Class OOCAttributeValueSet
    Inherits System.ComponentModel.CustomTypeDescriptor

    Private ReadOnly pProps As New System.ComponentModel.PropertyDescriptorCollection(Nothing)

    Public Sub New(ByVal Names As IEnumerable(Of String), ByVal Getter As Func(Of String, String), ByVal Setter As Action(Of String, String), Optional ByVal AllReadOnly As Boolean = False)
        For Each tName As String In Names
            pProps.Add(New ValueProperty(tName, Getter, Setter, AllReadOnly OrElse tName = "OOCObjectID"))
        Next
    End Sub

    Public Overrides Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection
        Return pProps
    End Function

    Public Overrides Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
        Return pProps
    End Function

    Public Overrides Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object
        Return Me
    End Function

    Private Class ValueProperty
        Inherits System.ComponentModel.PropertyDescriptor

        Private ReadOnly pGetter As Func(Of String, String)
        Private ReadOnly pSetter As Action(Of String, String)
        Private ReadOnly pReadOnly As Boolean

        Public Sub New(ByVal Name As String, ByVal Getter As Func(Of String, String), ByVal Setter As Action(Of String, String), ByVal IsReadOnly As Boolean)
            MyBase.New(Name, New System.Attribute() {New System.ComponentModel.CategoryAttribute("OOC-Attribute")})
            pGetter = Getter
            pSetter = Setter
            pReadOnly = IsReadOnly
        End Sub

        Public Overrides ReadOnly Property ComponentType As System.Type
            Get
                Return GetType(OOCAttributeValueSet)
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As System.Type
            Get
                Return GetType(String)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return pReadOnly
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return pGetter(Me.Name)
        End Function

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            pSetter(Me.Name, If(value Is Nothing, "", value.ToString))
        End Sub

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function
    End Class

End Class
