' Stand-in for the maker's GIS dataset library (TORTERIO.TORTERIOGisDataset): a GIS table in memory (one
' record per geometry, the attribute fields as a DataTable) that is read from and written to ESRI
' shapefiles (SHP, SHX, DBF, and the PRJ kept as it was read) with the NetTopologySuite.IO.Esri.Shapefile
' package.
Namespace TORTERIO

    Public Class TORTERIOGisDataset

        ''' <summary>The geometry type of a dataset.</summary>
        Public Enum GisType
            Kein = 0
            Punkt = 1
            Linie = 2
            Fläche = 3
        End Enum

        ''' <summary>The sub-type of a dataset.</summary>
        Public Enum GisSubType
            übrig = 0
        End Enum

        ''' <summary>The longest field name a DBF file holds.</summary>
        Private Const DbfFieldNameMax As Integer = 10

        Private ReadOnly pTable As DataTable
        Private ReadOnly pGeoms As New Dictionary(Of DataRow, TORTERIOGisGeom.GisGeomBase)
        Private pType As GisType
        Private pProjection As String

        ''' <summary>An empty dataset named Name (the table name of its records) of the geometry type
        ''' Type. Nothing reads the sub-type, so it is not kept.</summary>
        Public Sub New(Name As String, Type As GisType, SubType As GisSubType)
            pTable = New DataTable(Name)
            pType = Type
        End Sub

        ''' <summary>
        ''' Reads the shapefile (SHP with its DBF and, if there, PRJ) into a dataset named after the
        ''' file; Nothing when the SHP file does not exist. The meaning of the flag is not known; it
        ''' has no effect here.
        ''' </summary>
        Public Shared Function getDatasetFromSHP(FileName As String, b2 As Boolean) As TORTERIOGisDataset
            FileName = ExistingFile(FileName)
            If Not IO.File.Exists(FileName) Then Return Nothing
            Dim ds As TORTERIOGisDataset = Nothing
            Using shp As IO.Stream = IO.File.OpenRead(FileName), dbf As IO.Stream = IO.File.OpenRead(SiblingFile(FileName, "DBF"))
                Using reader = NetTopologySuite.IO.Esri.Shapefile.OpenRead(shp, dbf)
                    ds = New TORTERIOGisDataset(IO.Path.GetFileNameWithoutExtension(FileName), GisTypeOf(reader.ShapeType), GisSubType.übrig)
                    For Each f As NetTopologySuite.IO.Esri.Dbf.Fields.DbfField In reader.Fields
                        ds.addField(f.Name, FieldTypeOf(f), f.Length, f.NumericScale)
                    Next
                    Dim deleted As Boolean
                    While reader.Read(deleted)
                        If deleted Then Continue While
                        Dim row As DataRow = ds.addRecord(GisGeomOf(reader.Geometry))
                        For Each f As NetTopologySuite.IO.Esri.Dbf.Fields.DbfField In reader.Fields
                            ds.setFieldVal(row, f.Name, f.Value)
                        Next
                    End While
                End Using
            End Using
            Dim prj As String = SiblingFile(FileName, "PRJ")
            If IO.File.Exists(prj) Then ds.pProjection = IO.File.ReadAllText(prj)
            Return ds
        End Function

        ''' <summary>
        ''' Writes the dataset as a shapefile (SHP, SHX, DBF, and the PRJ read with it); True on
        ''' success. The files beside FileName take its extension's case (NAME.SHP: NAME.DBF). Field
        ''' names are cut to the 10 characters a DBF file holds (a number at the end keeps them apart). The meaning of the flags and the
        ''' text is not known; they have no effect here.
        ''' </summary>
        Public Function saveDatasetToSHP(FileName As String, b2 As Boolean, b3 As Boolean, b4 As Boolean, b5 As Boolean, s6 As String) As Boolean
            Dim shapeType As NetTopologySuite.IO.Esri.ShapeType
            Select Case pType
                Case GisType.Punkt : shapeType = NetTopologySuite.IO.Esri.ShapeType.Point
                Case GisType.Linie : shapeType = NetTopologySuite.IO.Esri.ShapeType.PolyLine
                Case GisType.Fläche : shapeType = NetTopologySuite.IO.Esri.ShapeType.Polygon
                Case Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("SHP '" & FileName & "': Geometrietyp unbekannt")
                    Return False
            End Select
            Dim fields As New List(Of NetTopologySuite.IO.Esri.Dbf.Fields.DbfField)
            For Each col As DataColumn In pTable.Columns
                Dim fieldName As String = Left(col.ColumnName, DbfFieldNameMax)
                Dim n As Integer = 1
                While fields.Exists(Function(f) String.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase))
                    fieldName = Left(col.ColumnName, DbfFieldNameMax - n.ToString().Length) & n.ToString()
                    n += 1
                End While
                fields.Add(DbfFieldOf(col, fieldName))
            Next
            Dim options As New NetTopologySuite.IO.Esri.Shapefiles.Writers.ShapefileWriterOptions(shapeType, fields.ToArray())
            options.Projection = pProjection
            FileName = ExistingFile(FileName)
            Try
                Using shp As IO.Stream = IO.File.Create(FileName), shx As IO.Stream = IO.File.Create(SiblingFile(FileName, "SHX")),
                      dbf As IO.Stream = IO.File.Create(SiblingFile(FileName, "DBF")),
                      prj As IO.Stream = If(pProjection Is Nothing, Nothing, IO.File.Create(SiblingFile(FileName, "PRJ")))
                    Using writer = NetTopologySuite.IO.Esri.Shapefile.OpenWrite(shp, shx, dbf, prj, options)
                        For Each row As DataRow In pTable.Rows
                            writer.Geometry = NtsGeometryOf(pGeoms(row))
                            For i As Integer = 0 To fields.Count - 1
                                fields(i).Value = DbfValueOf(row(i), fields(i))
                            Next
                            writer.Write()
                        Next
                    End Using
                End Using
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Schreiben von '" & FileName & "'", ex)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>The dataset's name (the table name of its records).</summary>
        Public ReadOnly Property Name As String
            Get
                Return pTable.TableName
            End Get
        End Property

        ''' <summary>The number of records.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return pTable.Rows.Count
            End Get
        End Property

        ''' <summary>The records; each row's Table.TableName is the dataset's name.</summary>
        Public ReadOnly Property Rows As DataRowCollection
            Get
                Return pTable.Rows
            End Get
        End Property

        ''' <summary>The geometry of the record.</summary>
        Public Function getGeom(Row As DataRow) As TORTERIOGisGeom.GisGeomBase
            Dim g As TORTERIOGisGeom.GisGeomBase = Nothing
            If Row IsNot Nothing AndAlso pGeoms.TryGetValue(Row, g) Then Return g
            Return Nothing
        End Function

        ''' <summary>Adds a record with the geometry; its fields are empty (or their default values).</summary>
        Public Function addRecord(Geom As TORTERIOGisGeom.GisGeomBase) As DataRow
            Dim row As DataRow = pTable.NewRow()
            pTable.Rows.Add(row)
            pGeoms(row) = Geom
            Return row
        End Function

        ''' <summary>True when the dataset has a field of that name.</summary>
        Public Function containsField(Name As String) As Boolean
            Return pTable.Columns.Contains(Name)
        End Function

        ''' <summary>
        ''' Adds a field of the type; Width and Decimals are its size in the DBF file (-1: the type's
        ''' default), DefaultValue the value of new records.
        ''' </summary>
        Public Sub addField(Name As String, FieldType As Type, Width As Integer, Optional Decimals As Integer = -1, Optional DefaultValue As Object = Nothing, Optional AllowNull As Boolean = True)
            Dim col As New DataColumn(Name, FieldType)
            If FieldType Is GetType(String) AndAlso Width > 0 Then col.MaxLength = Width
            If DefaultValue IsNot Nothing Then col.DefaultValue = DefaultValue
            col.AllowDBNull = AllowNull
            col.ExtendedProperties("Width") = Width
            col.ExtendedProperties("Decimals") = Decimals
            pTable.Columns.Add(col)
        End Sub

        ''' <summary>The value of the field in the record; Nothing when it is empty.</summary>
        Public Function getFieldVal(Row As DataRow, Name As String) As Object
            Dim v As Object = Row(Name)
            If v Is DBNull.Value Then Return Nothing
            Return v
        End Function

        ''' <summary>
        ''' Sets the value of the field in the record (Nothing empties it). The meaning of the flag is not
        ''' known; it has no effect here.
        ''' </summary>
        Public Sub setFieldVal(Row As DataRow, Name As String, Value As Object, Optional b4 As Boolean = False)
            Row(Name) = If(Value, DBNull.Value)
        End Sub

#Region "Files and types"

        ''' <summary>The file beside FileName with the extension Ext (in the case of FileName's extension,
        ''' or of an existing file's).</summary>
        Private Shared Function SiblingFile(FileName As String, Ext As String) As String
            Dim ownExt As String = IO.Path.GetExtension(FileName)
            Return ExistingFile(IO.Path.ChangeExtension(FileName, If(ownExt = ownExt.ToLowerInvariant(), Ext.ToLowerInvariant(), Ext)))
        End Function

        ''' <summary>The file of that name in any case of its letters, as Windows finds it; the name
        ''' itself when there is none.</summary>
        Private Shared Function ExistingFile(FileName As String) As String
            Dim full As String = IO.Path.GetFullPath(FileName)
            Dim folder As String = IO.Path.GetDirectoryName(full)
            If IO.File.Exists(full) OrElse Not IO.Directory.Exists(folder) Then Return full
            Return If(IO.Directory.GetFiles(folder).FirstOrDefault(Function(f) String.Equals(f, full, StringComparison.OrdinalIgnoreCase)), full)
        End Function

        Private Shared Function GisTypeOf(ShapeType As NetTopologySuite.IO.Esri.ShapeType) As GisType
            Select Case ShapeType
                Case NetTopologySuite.IO.Esri.ShapeType.Point, NetTopologySuite.IO.Esri.ShapeType.PointM, NetTopologySuite.IO.Esri.ShapeType.PointZM,
                     NetTopologySuite.IO.Esri.ShapeType.MultiPoint, NetTopologySuite.IO.Esri.ShapeType.MultiPointM, NetTopologySuite.IO.Esri.ShapeType.MultiPointZM
                    Return GisType.Punkt
                Case NetTopologySuite.IO.Esri.ShapeType.PolyLine, NetTopologySuite.IO.Esri.ShapeType.PolyLineM, NetTopologySuite.IO.Esri.ShapeType.PolyLineZM
                    Return GisType.Linie
                Case NetTopologySuite.IO.Esri.ShapeType.Polygon, NetTopologySuite.IO.Esri.ShapeType.PolygonM, NetTopologySuite.IO.Esri.ShapeType.PolygonZM
                    Return GisType.Fläche
            End Select
            Return GisType.Kein
        End Function

        ''' <summary>The column type of a DBF field: text, whole numbers, decimal numbers, yes/no, dates.</summary>
        Private Shared Function FieldTypeOf(f As NetTopologySuite.IO.Esri.Dbf.Fields.DbfField) As Type
            Select Case f.FieldType
                Case NetTopologySuite.IO.Esri.Dbf.DbfType.Numeric, NetTopologySuite.IO.Esri.Dbf.DbfType.Float
                    If f.NumericScale > 0 OrElse f.FieldType = NetTopologySuite.IO.Esri.Dbf.DbfType.Float Then Return GetType(Double)
                    Return If(f.Length <= 9, GetType(Integer), GetType(Long))
                Case NetTopologySuite.IO.Esri.Dbf.DbfType.Logical
                    Return GetType(Boolean)
                Case NetTopologySuite.IO.Esri.Dbf.DbfType.Date
                    Return GetType(DateTime)
            End Select
            Return GetType(String)
        End Function

        ''' <summary>The DBF field Name of a column, of the column's width and decimals where they are set.</summary>
        Private Shared Function DbfFieldOf(col As DataColumn, name As String) As NetTopologySuite.IO.Esri.Dbf.Fields.DbfField
            Dim width As Integer = If(col.ExtendedProperties("Width") Is Nothing, -1, CInt(col.ExtendedProperties("Width")))
            Dim decimals As Integer = If(col.ExtendedProperties("Decimals") Is Nothing, -1, CInt(col.ExtendedProperties("Decimals")))
            Select Case Type.GetTypeCode(col.DataType)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    Return If(width > 0, New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt32Field(name, width), New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt32Field(name))
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    Return If(width > 0, New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt64Field(name, Math.Min(width, 19)), New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt64Field(name))
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    If width > 0 AndAlso decimals >= 0 Then Return New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericDoubleField(name, width, decimals)
                    Return New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericDoubleField(name)
                Case TypeCode.Boolean
                    Return New NetTopologySuite.IO.Esri.Dbf.Fields.DbfLogicalField(name)
                Case TypeCode.DateTime
                    Return New NetTopologySuite.IO.Esri.Dbf.Fields.DbfDateField(name)
            End Select
            Return New NetTopologySuite.IO.Esri.Dbf.Fields.DbfCharacterField(name, If(width > 0, Math.Min(width, 254), 254))
        End Function

        ''' <summary>A record value in the .NET type of its DBF field (Nothing for an empty value).</summary>
        Private Shared Function DbfValueOf(Value As Object, f As NetTopologySuite.IO.Esri.Dbf.Fields.DbfField) As Object
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return Nothing
            If TypeOf f Is NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt32Field Then Return CInt(Value)
            If TypeOf f Is NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt64Field Then Return CLng(Value)
            If TypeOf f Is NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericDoubleField Then Return CDbl(Value)
            If TypeOf f Is NetTopologySuite.IO.Esri.Dbf.Fields.DbfCharacterField Then Return Value.ToString()
            Return Value
        End Function

#End Region

#Region "Geometry"

        ''' <summary>The GIS geometry of a shapefile geometry: points, lines of one or more parts,
        ''' areas with outer rings and islands.</summary>
        Private Shared Function GisGeomOf(g As NetTopologySuite.Geometries.Geometry) As TORTERIOGisGeom.GisGeomBase
            If g Is Nothing OrElse g.IsEmpty Then Return Nothing
            If TypeOf g Is NetTopologySuite.Geometries.Point OrElse TypeOf g Is NetTopologySuite.Geometries.MultiPoint Then
                Dim c As NetTopologySuite.Geometries.Coordinate = g.Coordinates(0)
                Return New TORTERIOGisGeom.GisPoint(c.X, c.Y, If(Double.IsNaN(c.Z), 0, c.Z))
            End If
            If TypeOf g Is NetTopologySuite.Geometries.Polygon OrElse TypeOf g Is NetTopologySuite.Geometries.MultiPolygon Then
                Dim area As TORTERIOGisGeom.GisPolygon = Nothing
                For i As Integer = 0 To g.NumGeometries - 1
                    Dim p As NetTopologySuite.Geometries.Polygon = CType(g.GetGeometryN(i), NetTopologySuite.Geometries.Polygon)
                    Dim outline As New TORTERIOGisGeom.GisPolylineItem(PolylineOf(p.Shell.Coordinates, True))
                    Dim islands As New List(Of TORTERIOGisGeom.GisPolylineItem)
                    For Each hole As NetTopologySuite.Geometries.LinearRing In p.Holes
                        islands.Add(New TORTERIOGisGeom.GisPolylineItem(PolylineOf(hole.Coordinates, True)))
                    Next
                    If area Is Nothing Then
                        area = New TORTERIOGisGeom.GisPolygon(outline, islands)
                    Else
                        area.PolygonOutLines.Add(outline)
                        area.PolygonIslands.AddRange(islands)
                    End If
                Next
                Return area
            End If
            Dim line As TORTERIOGisGeom.GisPolyline = Nothing
            For i As Integer = 0 To g.NumGeometries - 1
                Dim part As Teigha.DatabaseServices.Polyline = PolylineOf(g.GetGeometryN(i).Coordinates, False)
                If line Is Nothing Then
                    line = New TORTERIOGisGeom.GisPolyline(part)
                Else
                    line.PolylineItems.Add(New TORTERIOGisGeom.GisPolylineItem(part))
                End If
            Next
            Return line
        End Function

        ''' <summary>A polyline (not in a drawing) through the coordinates; a ring becomes a closed
        ''' polyline without its repeated end point.</summary>
        Private Shared Function PolylineOf(Coords As NetTopologySuite.Geometries.Coordinate(), IsRing As Boolean) As Teigha.DatabaseServices.Polyline
            Dim pl As New Teigha.DatabaseServices.Polyline()
            Dim n As Integer = Coords.Length
            If IsRing AndAlso n > 1 AndAlso Coords(0).Equals2D(Coords(n - 1)) Then n -= 1
            For i As Integer = 0 To n - 1
                pl.AddVertexAt(i, New Teigha.Geometry.Point2d(Coords(i).X, Coords(i).Y), 0, 0, 0)
            Next
            If n > 0 AndAlso Not Double.IsNaN(Coords(0).Z) Then pl.Elevation = Coords(0).Z
            pl.Closed = IsRing
            Return pl
        End Function

        ''' <summary>The shapefile geometry of a GIS geometry.</summary>
        Private Shared Function NtsGeometryOf(g As TORTERIOGisGeom.GisGeomBase) As NetTopologySuite.Geometries.Geometry
            Dim factory As NetTopologySuite.Geometries.GeometryFactory = NetTopologySuite.NtsGeometryServices.Instance.CreateGeometryFactory()
            If TypeOf g Is TORTERIOGisGeom.GisPoint Then
                Dim p As TORTERIOGisGeom.GisPoint = CType(g, TORTERIOGisGeom.GisPoint)
                Return factory.CreatePoint(New NetTopologySuite.Geometries.Coordinate(p.X, p.Y))
            End If
            If TypeOf g Is TORTERIOGisGeom.GisPolyline Then
                Dim parts = CType(g, TORTERIOGisGeom.GisPolyline).PolylineItems.Select(Function(item) factory.CreateLineString(CoordinatesOf(item, False))).ToArray()
                Return factory.CreateMultiLineString(parts)
            End If
            If TypeOf g Is TORTERIOGisGeom.GisPolygon Then
                Dim area As TORTERIOGisGeom.GisPolygon = CType(g, TORTERIOGisGeom.GisPolygon)
                Dim shells = area.PolygonOutLines.Select(Function(item) factory.CreateLinearRing(CoordinatesOf(item, True))).ToList()
                Dim holes = shells.Select(Function(s) New List(Of NetTopologySuite.Geometries.LinearRing)).ToList()
                For Each island As TORTERIOGisGeom.GisPolylineItem In area.PolygonIslands
                    Dim ring As NetTopologySuite.Geometries.LinearRing = factory.CreateLinearRing(CoordinatesOf(island, True))
                    ' an island belongs to the outer ring around it (the first one when none is)
                    Dim owner As Integer = shells.FindIndex(Function(s) factory.CreatePolygon(s).Contains(factory.CreatePoint(ring.Coordinate)))
                    holes(Math.Max(owner, 0)).Add(ring)
                Next
                Return factory.CreateMultiPolygon(shells.Select(Function(s, i) factory.CreatePolygon(s, holes(i).ToArray())).ToArray())
            End If
            Return Nothing
        End Function

        ''' <summary>The coordinates of a line part (its vertices, arcs followed in short steps); a ring
        ''' ends in its start point.</summary>
        Private Shared Function CoordinatesOf(Item As TORTERIOGisGeom.GisPolylineItem, IsRing As Boolean) As NetTopologySuite.Geometries.Coordinate()
            Dim coords As List(Of NetTopologySuite.Geometries.Coordinate) = Item.Vertices.Select(Function(p) New NetTopologySuite.Geometries.Coordinate(p.X, p.Y)).ToList()
            If IsRing AndAlso coords.Count > 0 AndAlso Not coords(0).Equals2D(coords(coords.Count - 1)) Then coords.Add(coords(0).Copy())
            Return coords.ToArray()
        End Function

#End Region

    End Class

End Namespace
