' Stand-in for the maker's GIS dataset library (TORTERIO.TORTERIOGisDataset): a GIS table in memory (one
' record per geometry, the attribute fields as a DataTable) that is read from and written to shapefiles.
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

        Private ReadOnly pTable As DataTable
        Private ReadOnly pGeoms As New Dictionary(Of DataRow, TORTERIOGisGeom.GisGeomBase)

        ''' <summary>An empty dataset named Name (the table name of its records). Nothing reads the
        ''' geometry type and sub-type yet, so they are not kept.</summary>
        Public Sub New(Name As String, Type As GisType, SubType As GisSubType)
            pTable = New DataTable(Name)
        End Sub

        ''' <summary>Reads the shapefile (SHP with its DBF) into a dataset named after the file.</summary>
        Public Shared Function getDatasetFromSHP(FileName As String, b2 As Boolean) As TORTERIOGisDataset
            Throw New NotImplementedException()
        End Function

        ''' <summary>Writes the dataset as a shapefile (SHP, SHX, DBF); True on success.</summary>
        Public Function saveDatasetToSHP(FileName As String, b2 As Boolean, b3 As Boolean, b4 As Boolean, b5 As Boolean, s6 As String) As Boolean
            Throw New NotImplementedException()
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

    End Class

End Namespace
