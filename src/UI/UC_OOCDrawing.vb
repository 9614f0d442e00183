Namespace OOCAcad

''' <summary>
''' The drawing settings tab of the palette ("OOC-DwgEinstellungen"): the settings stored in the
''' active drawing (OOCDrawingInfo) and its display representations.
''' </summary>
Public Class UC_OOCDrawing

    ''' <summary>The share of a split container's height (or width) given to its first panel.</summary>
    Private Const SplitShare As Double = 0.6

    Private pOOCKernelConnDoc As OOCKernelConnDoc
    Private pFilling As Boolean

    ''' <summary>
    ''' The kernel connection of the drawing whose settings the tab shows. OOCKernelConnApp sets it
    ''' when a drawing becomes the active one, and clears it when the last drawing closes.
    ''' </summary>
    Public Property OOCKernelConnDoc As OOCKernelConnDoc
        Get
            Return pOOCKernelConnDoc
        End Get
        Set(value As OOCKernelConnDoc)
            pOOCKernelConnDoc = value
            DispRepsShow()
        End Set
    End Property

    ''' <summary>
    ''' The spatial tab ("OOC-Spatial") of the same palette.
    ''' </summary>
    Public Property UCOracle As UCOracle

    ''' <summary>
    ''' Recalculates the splitter positions of the split containers in Ctrls (and below).
    ''' </summary>
    Public Sub SplitPosRecalc(ByVal Ctrls As System.Windows.Forms.Control.ControlCollection, ByVal Recursive As Boolean)
        For Each Ctrl As System.Windows.Forms.Control In Ctrls
            If TypeOf Ctrl Is System.Windows.Forms.SplitContainer Then
                Dim Split As System.Windows.Forms.SplitContainer = CType(Ctrl, System.Windows.Forms.SplitContainer)
                Dim Size As Integer = If(Split.Orientation = System.Windows.Forms.Orientation.Horizontal, Split.Height, Split.Width)
                If Size > Split.Panel1MinSize + Split.Panel2MinSize + Split.SplitterWidth Then
                    Split.SplitterDistance = Math.Max(Split.Panel1MinSize, Math.Min(CInt(Size * SplitShare), Size - Split.Panel2MinSize - Split.SplitterWidth))
                End If
            End If
            If Recursive Then SplitPosRecalc(Ctrl.Controls, True)
        Next
    End Sub

    ''' <summary>
    ''' Shows the drawing's settings in the grid and its display representations (checked when
    ''' active, with their scale) in the list; those only for exchange have nothing to draw.
    ''' </summary>
    Private Sub DispRepsShow()
        pFilling = True
        LST_DispReps.Items.Clear()
        PROPGRID_DrawingInfo.SelectedObject = Nothing
        If pOOCKernelConnDoc IsNot Nothing AndAlso pOOCKernelConnDoc.OOCDrawingInfo IsNot Nothing Then
            PROPGRID_DrawingInfo.SelectedObject = New DrawingInfoView(pOOCKernelConnDoc.OOCDrawingInfo)
            For Each Item As LstItemDispRep In pOOCKernelConnDoc.OOCDrawingInfo.OOCDispRepColl
                If Not Item.IsForExchange Then LST_DispReps.Items.Add(New DispRepEntry(Item), Item.Active = 1)
            Next
        End If
        LBL_DrawingInfo.Text = "Zeichnungseinstellungen:"
        pFilling = False
    End Sub

    ''' <summary>
    ''' Switching a representation on draws it for all objects, switching it off erases its
    ''' entities.
    ''' </summary>
    Private Sub LST_DispReps_ItemCheck(sender As Object, e As System.Windows.Forms.ItemCheckEventArgs) Handles LST_DispReps.ItemCheck
        If pFilling OrElse pOOCKernelConnDoc Is Nothing Then Exit Sub
        Dim Item As LstItemDispRep = CType(LST_DispReps.Items(e.Index), DispRepEntry).Item
        Item.Active = If(e.NewValue = System.Windows.Forms.CheckState.Checked, 1, 0)
        DispRepRegen(Item)
    End Sub

    ''' <summary>
    ''' The selected representation is shown in the grid, where its scale (M2) can be changed;
    ''' without a selection the grid shows the drawing's settings.
    ''' </summary>
    Private Sub LST_DispReps_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LST_DispReps.SelectedIndexChanged
        If pFilling OrElse pOOCKernelConnDoc Is Nothing Then Exit Sub
        If LST_DispReps.SelectedItem Is Nothing Then
            PROPGRID_DrawingInfo.SelectedObject = New DrawingInfoView(pOOCKernelConnDoc.OOCDrawingInfo)
            LBL_DrawingInfo.Text = "Zeichnungseinstellungen:"
        Else
            PROPGRID_DrawingInfo.SelectedObject = CType(LST_DispReps.SelectedItem, DispRepEntry).Item
            LBL_DrawingInfo.Text = "Darstellung '" & CType(LST_DispReps.SelectedItem, DispRepEntry).Item.Name & "':"
        End If
    End Sub

    ''' <summary>
    ''' A changed scale of an active representation redraws it.
    ''' </summary>
    Private Sub PROPGRID_DrawingInfo_PropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles PROPGRID_DrawingInfo.PropertyValueChanged
        If TypeOf PROPGRID_DrawingInfo.SelectedObject Is LstItemDispRep Then
            Dim Item As LstItemDispRep = CType(PROPGRID_DrawingInfo.SelectedObject, LstItemDispRep)
            If Item.Active = 1 Then DispRepRegen(Item)
            LST_DispReps.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the representations' flags and scales in the drawing, erases the entities of all
    ''' representations and draws the active ones again (the draw functions draw every active one).
    ''' </summary>
    Private Sub DispRepRegen(ByVal Item As LstItemDispRep)
        pOOCKernelConnDoc.OOCDrawingInfo.Save()
        Dim DispRepIDs() As Integer = {-1}
        Dim DocLock As Bricscad.ApplicationServices.DocumentLock = pOOCKernelConnDoc.AcadDoc.LockDocument()
        Try
            pOOCKernelConnDoc.OOCDispRepObjectsRemove(DispRepIDs)
            pOOCKernelConnDoc.OOCDispRepObjectsCreate(DispRepIDs)
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Neugenerieren der Darstellung '" & Item.Name & "'", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
        Finally
            DocLock.Dispose()
        End Try
    End Sub

    ''' <summary>A list entry: the representation's name with its scale.</summary>
    Private Class DispRepEntry
        Public ReadOnly Item As LstItemDispRep
        Public Sub New(ByVal Item As LstItemDispRep)
            Me.Item = Item
        End Sub
        Public Overrides Function ToString() As String
            Return Item.Name & " (1:" & Item.DrawScale.ToString() & ")"
        End Function
    End Class

    ''' <summary>
    ''' The drawing's settings as properties for the grid, one a key of the configuration's defaults;
    ''' a value changed in the grid is kept in the drawing.
    ''' </summary>
    Private Class DrawingInfoView
        Inherits System.ComponentModel.CustomTypeDescriptor

        Private ReadOnly pInfo As OOCDrawingInfo

        Public Sub New(ByVal Info As OOCDrawingInfo)
            pInfo = Info
        End Sub

        Public Overrides Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection
            Dim Props As New System.ComponentModel.PropertyDescriptorCollection(Nothing)
            For Each Key As String In OOC_UiMain.OOCConfigData.OOCDrawingInfoDefaults.Keys
                Props.Add(New SettingDescriptor(pInfo, Key))
            Next
            Return Props
        End Function

        Public Overrides Function GetProperties(ByVal attributes() As Attribute) As System.ComponentModel.PropertyDescriptorCollection
            Return GetProperties()
        End Function

        Public Overrides Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object
            Return Me
        End Function
    End Class

    ''' <summary>One setting of the drawing, typed as its value.</summary>
    Private Class SettingDescriptor
        Inherits System.ComponentModel.PropertyDescriptor

        Private ReadOnly pInfo As OOCDrawingInfo
        Private ReadOnly pType As Type

        Public Sub New(ByVal Info As OOCDrawingInfo, ByVal Key As String)
            MyBase.New(Key, Nothing)
            pInfo = Info
            pType = If(Info(Key) Is Nothing, GetType(String), Info(Key).GetType())
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(DrawingInfoView)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return pType
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return pInfo(Name)
        End Function

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            pInfo(Name) = value
            OnValueChanged(component, EventArgs.Empty)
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

End Namespace
