' Stand-in for the CAD host's members that only the stand-ins of the maker's libraries call (bringing
' entities to the front, materials, raster image definitions, layouts made and cloned): kept apart from
' the host's other files as parts of the same classes. Layer properties, transparency and attribute
' definitions are in the host's own files.
Namespace Teigha.DatabaseServices

    Partial Public Class DrawOrderTable
        Public Sub MoveToTop(objectIds As ObjectIdCollection)
            AssertWriteEnabled()
            Dim full = FullOrder()
            Dim moved As New List(Of ObjectId)
            For Each id As ObjectId In objectIds
                If Not full.Contains(id) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "object not in the block")
                If Not moved.Contains(id) Then moved.Add(id)
            Next
            full.RemoveAll(Function(id) moved.Contains(id))
            full.AddRange(moved)
            _order = full
        End Sub
    End Class

End Namespace

Namespace Teigha.Geometry

    Partial Public Structure CoordinateSystem3d
        ''' <summary>The system with the origin and the X and Y axes (Z is their cross product).</summary>
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.New(origin, xAxis, yAxis, xAxis.Cross(yAxis))
        End Sub
    End Structure

End Namespace

Namespace Teigha.DatabaseServices

    Partial Public NotInheritable Class Database
        ''' <summary>The dictionary of the drawing's materials ("ACAD_MATERIAL" in the named objects
        ''' dictionary; made when first asked for).</summary>
        Public ReadOnly Property MaterialDictionaryId As ObjectId
            Get
                Dim nodId = NamedObjectsDictionaryId
                If nodId.IsNull Then Return ObjectId.Null
                Dim nod = DirectCast(nodId.Target, DBDictionary)
                If Not nod.Contains("ACAD_MATERIAL") Then
                    DBObject.RunInternal(Sub() nod.SetAt("ACAD_MATERIAL", New DBDictionary()))
                End If
                Return nod.GetAt("ACAD_MATERIAL")
            End Get
        End Property
    End Class

    ''' <summary>A material of the drawing (its name, description and diffuse colour).</summary>
    Public Class Material
        Inherits DBObject

        Private _name As String = ""
        Private _description As String = ""
        Private _diffuseColor As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)

        Public Sub New()
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _name = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _description = value
            End Set
        End Property

        ''' <summary>The colour of the lit surface (by layer: the entity's colour).</summary>
        Public Property DiffuseColor As Teigha.Colors.Color
            Get
                Return _diffuseColor
            End Get
            Set(value As Teigha.Colors.Color)
                AssertWriteEnabled()
                _diffuseColor = value
            End Set
        End Property
    End Class

    Partial Public Class Entity
        Private _materialId As ObjectId

        ''' <summary>The entity's material (Null: by layer).</summary>
        Public Property MaterialId As ObjectId
            Get
                Return _materialId
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                If Not value.IsNull AndAlso Not TypeOf value.Target Is Material Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "no material")
                _materialId = value
            End Set
        End Property
    End Class

    ''' <summary>The definition of a raster image: the image file, shared by its placed references.</summary>
    Public Class RasterImageDef
        Inherits DBObject

        Private _sourceFileName As String = ""

        Public Sub New()
        End Sub

        Public Property SourceFileName As String
            Get
                Return _sourceFileName
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _sourceFileName = value
            End Set
        End Property

        ''' <summary>The drawing's image dictionary ("ACAD_IMAGE_DICT"); Null when it has none yet.</summary>
        Public Shared Function GetImageDictionary(database As Database) As ObjectId
            Dim nod = DirectCast(database.NamedObjectsDictionaryId.Target, DBDictionary)
            If Not nod.Contains("ACAD_IMAGE_DICT") Then Return ObjectId.Null
            Return nod.GetAt("ACAD_IMAGE_DICT")
        End Function

        Public Shared Function CreateImageDictionary(database As Database) As ObjectId
            Dim id = GetImageDictionary(database)
            If Not id.IsNull Then Return id
            Dim nod = DirectCast(database.NamedObjectsDictionaryId.Target, DBDictionary)
            DBObject.RunInternal(Sub() nod.SetAt("ACAD_IMAGE_DICT", New DBDictionary()))
            Return nod.GetAt("ACAD_IMAGE_DICT")
        End Function
    End Class

    Partial Public Class RasterImage
        Private _imageDefId As ObjectId

        Public Property ImageDefId As ObjectId
            Get
                Return _imageDefId
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                _imageDefId = value
            End Set
        End Property

        ''' <summary>Places the image: the lower left corner, the vector along its bottom edge (its width)
        ''' and the one along its left edge (its height). Of these the stand-in keeps the height vector.</summary>
        Public WriteOnly Property Orientation As Teigha.Geometry.CoordinateSystem3d
            Set(value As Teigha.Geometry.CoordinateSystem3d)
                AssertWriteEnabled()
                _v = value.Yaxis
            End Set
        End Property
    End Class

End Namespace
Namespace Teigha.DatabaseServices

    Partial Public MustInherit Class PlotSettings
        ''' <summary>Takes the plot settings of the other layout or plot settings.</summary>
        Public Sub CopyFrom(otherObject As DBObject)
            AssertWriteEnabled()
            _plotConfigurationName = DirectCast(otherObject, PlotSettings)._plotConfigurationName
        End Sub
    End Class

    ''' <summary>The layouts of the working database: made, cloned and deleted with their paper space blocks.</summary>
    Public NotInheritable Class LayoutManager
        Private Shared ReadOnly s_current As New LayoutManager()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return s_current
            End Get
        End Property

        Private Shared ReadOnly Property Db As Database
            Get
                Dim d = HostApplicationServices.WorkingDatabase
                If d Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase, "no working database")
                Return d
            End Get
        End Property

        ''' <summary>Makes a layout with a paper space block of its own; the layout's id.</summary>
        Public Function CreateLayout(newLayoutName As String) As ObjectId
            Dim d = Db
            Dim layouts = DirectCast(d.LayoutDictionaryId.Target, DBDictionary)
            If String.IsNullOrEmpty(newLayoutName) OrElse layouts.Contains(newLayoutName) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.DuplicateRecordName, newLayoutName)
            Dim bt = DirectCast(d.BlockTableId.Target, BlockTable)
            Dim n = 0
            Do While bt.Has(BlockTableRecord.PaperSpace & n.ToString())
                n += 1
            Loop
            Dim btr As New BlockTableRecord() With {.Name = BlockTableRecord.PaperSpace & n.ToString()}
            Dim layout As New Layout() With {.LayoutName = newLayoutName}
            DBObject.RunInternal(
                Sub()
                    bt.Add(btr)
                    layouts.SetAt(newLayoutName, layout)
                End Sub)
            layout.BlockTableRecordId = btr.ObjectId
            btr._layoutId = layout.ObjectId
            Return layout.ObjectId
        End Function

        ''' <summary>Copies the layout with its entities and plot settings as newName.</summary>
        Public Sub CloneLayout(layout As Layout, newName As String, tabOrder As Integer)
            Dim newLayout = DirectCast(CreateLayout(newName).Target, Layout)
            DBObject.RunInternal(Sub() newLayout.CopyFrom(layout))
            Dim target = DirectCast(newLayout.BlockTableRecordId.Target, BlockTableRecord)
            ' copied with what they own (a block reference's attributes)
            DbCloner.CloneEntities(layout.Database, DirectCast(layout.BlockTableRecordId.Target, BlockTableRecord).Cast(Of ObjectId)(), layout.Database, target, DuplicateRecordCloning.Ignore, Nothing, Nothing)
        End Sub

        ''' <summary>Erases the layout and its paper space block with its entities.</summary>
        Public Sub DeleteLayout(layoutName As String)
            Dim layouts = DirectCast(Db.LayoutDictionaryId.Target, DBDictionary)
            Dim layout = DirectCast(layouts.GetAt(layoutName).Target, Layout)
            Dim btr = DirectCast(layout.BlockTableRecordId.Target, BlockTableRecord)
            DBObject.RunInternal(
                Sub()
                    For Each id As ObjectId In btr
                        id.Target.Erase()
                    Next
                    btr.Erase()
                    layout.Erase()
                End Sub)
        End Sub
    End Class

End Namespace
