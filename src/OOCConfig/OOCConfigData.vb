Namespace OOCConfig

    ''' <summary>
    ''' The product's configuration: themes, object types with their attributes and draw
    ''' functions, display representations and display scales, read from the configuration
    ''' database and its meta database (value lists). The collections are keyed by the ID
    ''' as a string.
    ''' </summary>
    Partial Public Class OOCConfigData

        ''' <summary>
        ''' Geometry type of a theme as the palette's tools name it (1 point, 2 line, 3 area).
        ''' </summary>
        Public Enum OOCGeomType As Integer
            ''' <summary>
            ''' The values 1 to 3 are the same as in OOCThemeGeomTypes, so either enum can be
            ''' compared with a theme's DefThemeTypeVID after conversion to Integer.
            ''' </summary>
            Punkt = 1
            Linie = 2
            Fläche = 3
        End Enum

        ''' <summary>
        ''' Geometry type of a theme (the values of OOCTheme.DefThemeTypeVID).
        ''' </summary>
        Public Enum OOCThemeGeomTypes As Integer
            Point = 1
            Line = 2
            Polygon = 3
        End Enum

        ''' <summary>
        ''' Set only in the constructor and cleared by myFinalize, so after myFinalize the
        ''' properties DBConn_Config and DBConn_Meta return Nothing.
        ''' </summary>
        Private pDBConn_Config As System.Data.Common.DbConnection
        Private pDBConn_Meta As System.Data.Common.DbConnection

        ''' <summary>
        ''' Themes keyed by their ID as text; Collection keeps insertion order, so enumeration
        ''' follows the query's SortOrder, ID order, and OOCObjectsToTree adds the tree nodes in
        ''' that order.
        ''' </summary>
        Private ReadOnly pOOCThemeColl As New Microsoft.VisualBasic.Collection
        ''' <summary>
        ''' Only objects whose theme was found are added, so every item here has OOCTheme set;
        ''' sub-objects, attributes and draw functions all look their object up in this collection.
        ''' </summary>
        Private ReadOnly pOOCObjectColl As New Microsoft.VisualBasic.Collection
        ''' <summary>
        ''' Draw functions are created only for representations present here, as the check before a
        ''' draw function is linked requires its DispReprVID key.
        ''' </summary>
        Private ReadOnly pOOCDispRepColl As New Microsoft.VisualBasic.Collection
        Private ReadOnly pOOCDispScaleColl As New Microsoft.VisualBasic.Collection
        ''' <summary>
        ''' Keys are compared ignoring case, so two OOCDrawingInfo names differing only in case end
        ''' as one entry, and the row read last wins.
        ''' </summary>
        Private ReadOnly pOOCDrawingInfoDefaults As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Loads the whole configuration from the configuration database and the meta database.
        ''' </summary>
        Public Sub New(ByVal DBConn_Config As System.Data.Common.DbConnection, ByVal DBConn_Meta As System.Data.Common.DbConnection)
            ' Stored before the Try, so the connection properties still return them when reading
            ' fails part way.
            pDBConn_Config = DBConn_Config
            pDBConn_Meta = DBConn_Meta
            ' Errors are logged as messages (the caller checks them); the collections then hold
            ' what was read up to the error.
            Try
                ' The value lists of the meta database: definition rows by ID, list values by name
                Dim DefThemeTypes As Dictionary(Of Integer, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) = ReadTypeDescs(pDBConn_Meta, "DefThemeType")
                ' Each dictionary maps a definition row's ID to a descriptor holding all of that
                ' row's columns; a repeated ID makes Dictionary.Add throw, and the load ends at
                ' the Catch.
                Dim DefDrawFuncs As Dictionary(Of Integer, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) = ReadTypeDescs(pDBConn_Meta, "DefDrawFunc")
                Dim DefAttTypes As Dictionary(Of Integer, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) = ReadTypeDescs(pDBConn_Meta, "DefAttType")
                ' Case-insensitive, so an attribute finds its list whatever the case of its
                ' ValListName.
                Dim ValueLists As New Dictionary(Of String, System.Collections.ArrayList)(StringComparer.OrdinalIgnoreCase)
                ' The ORDER BY keeps each list's values in SortOrder, then Value order; CStr turns
                ' numeric values into text.
                For Each Row As DataRow In ReadTable(pDBConn_Meta, "SELECT * FROM ValueList ORDER BY ListName, SortOrder, Value").Rows
                    If Not ValueLists.ContainsKey(CStr(Row("ListName"))) Then ValueLists.Add(CStr(Row("ListName")), New System.Collections.ArrayList)
                    ValueLists(CStr(Row("ListName"))).Add(CStr(Row("Value")))
                Next

                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCDispScale ORDER BY ID").Rows
                    Dim DispScale As New OOCDispScale
                    For Each Col As DataColumn In Row.Table.Columns
                        DispScale(Col.ColumnName) = DBValue(Row(Col))
                    Next
                    ' DBValue has turned a 64-bit integer into Integer, so the scale is written
                    ' again as Double; for example a stored 500 arrives as Long, DBValue gives
                    ' Integer 500, and this line stores 500.0.
                    DispScale("DispScale") = CDbl(Row("DispScale"))
                    ' Keyed by the ID text; a repeated ID makes Collection.Add throw, and the
                    ' collections keep only what was read before it.
                    pOOCDispScaleColl.Add(DispScale, CStr(Row("ID")))
                Next

                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT Name, Value FROM OOCDrawingInfo").Rows
                    ' A later row with the same name, ignoring case, overwrites the earlier value
                    ' instead of throwing.
                    pOOCDrawingInfoDefaults(CStr(Row("Name"))) = DBValue(Row("Value"))
                Next

                ' The display representations are OOCObjectDispRep, as the draw functions refer to them
                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCDispRep ORDER BY SortOrder, ID").Rows
                    ' Active stays an Integer, as getActiveScales compares it with 1;
                    ' IsForExchange goes through CBool, so 0 gives False and any other number
                    ' True.
                    Dim DispRep As New OOCObjectDispRep With {.ID = CInt(Row("ID")), .Name = CStr(Row("Name")), .Description = CStr(Row("Description")),
                                                              .DispScaleVID = CInt(Row("DispScaleVID")), .Active = CInt(Row("Active")), .IsForExchange = CBool(Row("IsForExchange"))}
                    pOOCDispRepColl.Add(DispRep, DispRep.ID.ToString)
                Next

                ' Themes are read before objects because each object looks up its theme in
                ' pOOCThemeColl.
                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCTheme ORDER BY SortOrder, ID").Rows
                    Dim Theme As New OOCTheme With {.ID = CInt(Row("ID")), .Name = CStr(Row("Name")), .Description = CStr(Row("Description")),
                                                    .DefThemeTypeVID = CInt(Row("DefThemeTypeVID")), .OOCLayerName = CStr(Row("OOCLayerName")),
                                                    .DefaultObjectVID = CInt(Row("DefaultObjectVID"))}
                    ' An unknown theme type is reported, but the theme is still added, with
                    ' OOCDefThemeType left unset.
                    If DefThemeTypes.ContainsKey(Theme.DefThemeTypeVID) Then
                        Theme.OOCDefThemeType = DefThemeTypes(Theme.DefThemeTypeVID)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Thema '" & Theme.Name & "': Thementyp " & Theme.DefThemeTypeVID.ToString & " unbekannt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                    End If
                    pOOCThemeColl.Add(Theme, Theme.ID.ToString)
                Next

                ' Ordering by ThemeVID keeps each theme's objects together and in SortOrder within
                ' pOOCObjectColl.
                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCObject ORDER BY ThemeVID, SortOrder, ID").Rows
                    Dim OOCObj As New OOCObject With {.ID = CInt(Row("ID")), .Name = CStr(Row("Name")), .Description = CStr(Row("Description")),
                                                      .ThemeVID = CInt(Row("ThemeVID")), .OOCConfigData = Me}
                    ' An object with an unknown theme is reported and not added, so sub-objects,
                    ' attributes and draw functions that refer to its ID are treated as unknown
                    ' too.
                    If pOOCThemeColl.Contains(OOCObj.ThemeVID.ToString) Then
                        OOCObj.OOCTheme = CType(pOOCThemeColl(OOCObj.ThemeVID.ToString), OOCTheme)
                        pOOCObjectColl.Add(OOCObj, OOCObj.ID.ToString)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objekt '" & OOCObj.Name & "': Thema " & OOCObj.ThemeVID.ToString & " unbekannt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                    End If
                Next
                ' Default objects can only be linked once all objects exist; a DefaultObjectVID
                ' without a matching object leaves DefaultObject unset, without a message.
                For Each Theme As OOCTheme In pOOCThemeColl
                    If pOOCObjectColl.Contains(Theme.DefaultObjectVID.ToString) Then Theme.DefaultObject = CType(pOOCObjectColl(Theme.DefaultObjectVID.ToString), OOCObject)
                Next

                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCSubObject ORDER BY ObjectVID, SortOrder").Rows
                    ' Both ends must be loaded objects. The sub-object collection is created on
                    ' the first link only, so an object without sub-objects keeps OOCSubObjects as
                    ' Nothing.
                    If pOOCObjectColl.Contains(CStr(Row("ObjectVID"))) AndAlso pOOCObjectColl.Contains(CStr(Row("SubObjectVID"))) Then
                        Dim OOCObj As OOCObject = CType(pOOCObjectColl(CStr(Row("ObjectVID"))), OOCObject)
                        Dim SubObj As OOCObject = CType(pOOCObjectColl(CStr(Row("SubObjectVID"))), OOCObject)
                        If OOCObj.OOCSubObjects Is Nothing Then OOCObj.OOCSubObjects = New Microsoft.VisualBasic.Collection
                        OOCObj.OOCSubObjects.Add(SubObj)
                        ' The two flags are set independently, so both end True when an object has
                        ' sub-objects of its own theme and of other themes.
                        If SubObj.ThemeVID = OOCObj.ThemeVID Then OOCObj.HoldsSubObjectsSameTheme = True Else OOCObj.HoldsSubObjectsOtherThemes = True
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unterobjekt " & CStr(Row("SubObjectVID")) & " von Objekt " & CStr(Row("ObjectVID")) & ": Objekt unbekannt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                    End If
                Next

                ' An attribute of an object, or of a theme (global: every object of the theme has it)
                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCAttribute ORDER BY SortOrder, ID").Rows
                    Dim Att As New OOCObjectAttribute
                    For Each Col As DataColumn In Row.Table.Columns
                        ' All columns are copied first; the derived entries IsGlobal, AttType,
                        ' ValList and ValDefaultConfig are set afterwards.
                        Att(Col.ColumnName) = DBValue(Row(Col))
                    Next
                    Att("IsGlobal") = IsDBNull(Row("ObjectVID"))
                    ' AttType receives only the Name of the definition row, not the descriptor; an
                    ' unknown AttTypeVID or list name leaves that entry as copied from the
                    ' columns.
                    If DefAttTypes.ContainsKey(CInt(Row("AttTypeVID"))) Then Att("AttType") = DefAttTypes(CInt(Row("AttTypeVID")))("Name")
                    If ValueLists.ContainsKey(CStr(Row("ValListName"))) Then Att("ValList") = ValueLists(CStr(Row("ValListName")))
                    ' ValDefaultConfig keeps the default as read from the database beside the
                    ' ValDefault entry.
                    Att.ValDefaultConfig = Att("ValDefault")
                    Dim AttObjects As New List(Of OOCObject)
                    For Each OOCObj As OOCObject In pOOCObjectColl
                        ' For a global attribute every object of the row's theme matches,
                        ' otherwise only the object with the row's ObjectVID. Equals compares
                        ' Integer with Integer because DBValue narrows the Long; for example a
                        ' ThemeVID of 3 read as Long 3 becomes Integer 3 and matches an object
                        ' with ThemeVID 3.
                        If If(CBool(Att("IsGlobal")), OOCObj.ThemeVID.Equals(DBValue(Row("ThemeVID"))), OOCObj.ID.Equals(DBValue(Row("ObjectVID")))) Then AttObjects.Add(OOCObj)
                    Next
                    ' A row that matches no object is reported once and otherwise ignored.
                    If AttObjects.Count = 0 Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Attribut '" & CStr(Row("Name")) & "': Objekt oder Thema unbekannt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                    For Each OOCObj As OOCObject In AttObjects
                        ' Keys are TORTERIOKey_ plus the attribute name. Rows come in SortOrder,
                        ' ID order, so the first row of a name wins for each object, whether it is
                        ' global or object-specific, and later rows are reported as duplicates.
                        If OOCObj.pOOCAttributeColl.Contains("TORTERIOKey_" & CStr(Row("Name"))) Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objekt '" & OOCObj.Name & "': Attribut '" & CStr(Row("Name")) & "' doppelt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                        Else
                            ' Each object receives its own Clone of the row's attribute, not the
                            ' shared instance built above.
                            OOCObj.pOOCAttributeColl.Add(Att.Clone(), "TORTERIOKey_" & CStr(Row("Name")))
                        End If
                    Next
                Next

                ' The draw functions with their settings (one row per property)
                Dim PropRows As New Dictionary(Of Integer, List(Of DataRow))
                ' Property rows are grouped by ObjectDrawFuncVID in one query, so each draw
                ' function below takes its rows from the dictionary instead of running a query of
                ' its own.
                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCObjectDrawFuncProp ORDER BY ObjectDrawFuncVID, Name").Rows
                    If Not PropRows.ContainsKey(CInt(Row("ObjectDrawFuncVID"))) Then PropRows.Add(CInt(Row("ObjectDrawFuncVID")), New List(Of DataRow))
                    PropRows(CInt(Row("ObjectDrawFuncVID"))).Add(Row)
                Next
                For Each Row As DataRow In ReadTable(pDBConn_Config, "SELECT * FROM OOCObjectDrawFunc ORDER BY ObjectVID, SortOrder, ID").Rows
                    Dim DrawFunc As New OOCObjectDrawFunc With {.ID = CInt(Row("ID")), .DispReprVID = CInt(Row("DispReprVID")), .GridTxt = CStr(Row("GridTxt")),
                                                                .IsErased = CBool(Row("IsErased")), .isNeighbourDepending = CBool(Row("isNeighbourDepending"))}
                    ' A draw function is kept only when its object, display representation and
                    ' definition are all loaded; otherwise it is reported and skipped, and the
                    ' loop goes on.
                    If Not pOOCObjectColl.Contains(CStr(Row("ObjectVID"))) OrElse Not pOOCDispRepColl.Contains(DrawFunc.DispReprVID.ToString) OrElse Not DefDrawFuncs.ContainsKey(CInt(Row("DefDrawFuncVID"))) Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zeichenfunktion " & DrawFunc.ID.ToString & ": Objekt, Darstellung oder Zeichenfunktionstyp unbekannt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                        Continue For
                    End If
                    DrawFunc.OOCObject = CType(pOOCObjectColl(CStr(Row("ObjectVID"))), OOCObject)
                    DrawFunc.OOCDispRep = CType(pOOCDispRepColl(DrawFunc.DispReprVID.ToString), OOCDispRep)
                    DrawFunc.OOCDefDrawFunc = DefDrawFuncs(CInt(Row("DefDrawFuncVID")))
                    ' The definition's DrawFuncPropsSubType text chooses the sub-type object built
                    ' by NewDrawFuncPropsSubType.
                    DrawFunc.OOCDrawFuncPropsSubType = NewDrawFuncPropsSubType(CStr(DefDrawFuncs(CInt(Row("DefDrawFuncVID")))("DrawFuncPropsSubType")))
                    ' A draw function without property rows gets an empty list, so
                    ' OOCDrawFuncPropsA is created for every draw function that is kept.
                    DrawFunc.OOCDrawFuncPropsA = New OOCObjectDrawFuncPropA(Me, If(PropRows.ContainsKey(DrawFunc.ID), PropRows(DrawFunc.ID), New List(Of DataRow)))
                    ' The back-reference lets the properties object reach its draw function.
                    DrawFunc.OOCDrawFuncPropsA.OOCObjectDrawFunc = DrawFunc
                    ' Stored on the owning object, keyed by ID; rows come in ObjectVID, SortOrder,
                    ' ID order, so each object's draw functions are added in SortOrder.
                    DrawFunc.OOCObject.pOOCDrawFuncColl.Add(DrawFunc, DrawFunc.ID.ToString)
                Next
            Catch ex As System.Exception
                ' Any exception, including a duplicate key in a collection, ends the whole load
                ' here; everything added before it stays in the collections.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Lesen der Konfigurationsdatenbank", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
            End Try
        End Sub

        ''' <summary>
        ''' The rows that Sql selects (Sql holds no values); a closed connection is opened for the
        ''' read and closed again.
        ''' </summary>
        Private Shared Function ReadTable(ByVal Conn As System.Data.Common.DbConnection, ByVal Sql As String) As DataTable
            ' The connection is closed afterwards only if this call opened it, so a connection the
            ' caller holds open stays open.
            Dim WasClosed As Boolean = (Conn.State = ConnectionState.Closed)
            If WasClosed Then Conn.Open()
            Try
                Using Cmd As System.Data.Common.DbCommand = Conn.CreateCommand()
                    Cmd.CommandText = Sql
                    Using Reader As System.Data.Common.DbDataReader = Cmd.ExecuteReader()
                        ' Columns of type Object, without the constraints of the database's schema
                        Dim Table As New DataTable
                        ' Every column is typed Object, so values keep the provider's own types,
                        ' which is why callers pass them through DBValue, and NULLs arrive as
                        ' DBNull.
                        For i As Integer = 0 To Reader.FieldCount - 1
                            Table.Columns.Add(Reader.GetName(i), GetType(Object))
                        Next
                        While Reader.Read()
                            Dim Values(Reader.FieldCount - 1) As Object
                            Reader.GetValues(Values)
                            Table.Rows.Add(Values)
                        End While
                        ' Returning inside the Using blocks and the Try still disposes the reader
                        ' and the command and runs the Finally.
                        Return Table
                    End Using
                End Using
            Finally
                If WasClosed Then Conn.Close()
            End Try
        End Function

        ''' <summary>The rows of a definition table of the meta database as type descriptors, by ID.</summary>
        Private Shared Function ReadTypeDescs(ByVal Conn As System.Data.Common.DbConnection, ByVal TableName As String) As Dictionary(Of Integer, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)
            Dim TypeDescs As New Dictionary(Of Integer, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)
            ' Each row becomes a descriptor holding every column by name; the ID column also keys
            ' the dictionary.
            For Each Row As DataRow In ReadTable(Conn, "SELECT * FROM " & TableName & " ORDER BY ID").Rows
                Dim TypeDesc As New TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc
                For Each Col As DataColumn In Row.Table.Columns
                    TypeDesc(Col.ColumnName) = DBValue(Row(Col))
                Next
                TypeDescs.Add(CInt(Row("ID")), TypeDesc)
            Next
            Return TypeDescs
        End Function

        ''' <summary>A column's value: NULL gives Nothing, an integer (SQLite's are 64-bit) an Integer.</summary>
        Private Shared Function DBValue(ByVal Value As Object) As Object
            If IsDBNull(Value) Then Return Nothing
            ' Only Long is narrowed, so for example Long 7 becomes Integer 7 while a Double 2.5 is
            ' returned unchanged; CInt throws OverflowException for a Long outside the Integer
            ' range.
            If TypeOf Value Is Long Then Return CInt(Value)
            Return Value
        End Function

        ''' <summary>
        ''' The sub-type marker of a draw function as its definition names it (DefDrawFunc.DrawFuncPropsSubType);
        ''' a plain object for a draw function without sub-type.
        ''' </summary>
        Private Shared Function NewDrawFuncPropsSubType(ByVal SubTypeName As String) As Object
            ' Matching ignores surrounding blanks and case, so " pLine " selects the PLINE case.
            Select Case SubTypeName.Trim.ToUpper
                Case "PLINE" : Return New OOCObjectDrawFuncProps_PLine
                Case "PLINEDISSOLVED" : Return New OOCObjectDrawFuncProps_PLineDissolved
                Case "HATCH" : Return New OOCObjectDrawFuncProps_Hatch
                Case "HATCHSEGMENTED" : Return New OOCObjectDrawFuncProps_HatchSegmented
                Case "TEXTANNO" : Return New OOCObjectDrawFuncProps_TextAnno
                Case "BLOCKREFANNO" : Return New OOCObjectDrawFuncProps_BlockRefAnno
                Case "IMPORTGEOM" : Return New OOCObjectExchangeFunc_ImportGeom
                Case "IMPORTANNOTATION" : Return New OOCObjectExchangeFunc_ImportAnnotation
                ' An unknown or empty name gives a plain Object, so every kept draw function gets
                ' a sub-type object that is not Nothing.
                Case Else : Return New Object
            End Select
        End Function

        ''' <summary>Connection to the configuration database.</summary>
        Public ReadOnly Property DBConn_Config() As System.Data.Common.DbConnection
            Get
                Return pDBConn_Config
            End Get
        End Property

        ''' <summary>Connection to the meta database (value lists).</summary>
        Public ReadOnly Property DBConn_Meta() As System.Data.Common.DbConnection
            Get
                Return pDBConn_Meta
            End Get
        End Property

        ''' <summary>OOCTheme items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCThemeColl() As Microsoft.VisualBasic.Collection
            Get
                ' The live collection is returned, not a copy; lookups by ID, such as the theme
                ' lookup of the document commands, read it directly, and myFinalize empties it in
                ' place.
                Return pOOCThemeColl
            End Get
        End Property

        ''' <summary>OOCObject items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCObjectColl() As Microsoft.VisualBasic.Collection
            Get
                Return pOOCObjectColl
            End Get
        End Property

        ''' <summary>OOCDispRep items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCDispRepColl() As Microsoft.VisualBasic.Collection
            Get
                Return pOOCDispRepColl
            End Get
        End Property

        ''' <summary>OOCDispScale items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCDispScaleColl() As Microsoft.VisualBasic.Collection
            Get
                Return pOOCDispScaleColl
            End Get
        End Property

        ''' <summary>The defaults of a drawing's settings (OOCAcad.OOCDrawingInfo) by key.</summary>
        Public ReadOnly Property OOCDrawingInfoDefaults() As Dictionary(Of String, Object)
            Get
                ' Lookups ignore case, as the dictionary was built with OrdinalIgnoreCase.
                Return pOOCDrawingInfoDefaults
            End Get
        End Property

        ''' <summary>
        ''' Fills the palette's object tree with the themes and their objects.
        ''' </summary>
        Public Sub OOCObjectsToTree(ByVal Nodes As System.Windows.Forms.TreeNodeCollection,
                                    ByVal Option1 As Boolean, ByVal Option2 As Boolean, ByVal Option3 As Boolean,
                                    ByVal Option4 As Boolean, ByVal Option5 As Boolean)
            ' Each node's Tag is its OOCTheme or OOCObject, whose Node is the node; the node's Name is the ID.
            For Each Theme As OOCTheme In pOOCThemeColl
                ' Nodes.Add(key, text) makes the ID the node's Name; a theme with an empty
                ' Description shows its Name instead.
                Dim ThemeNode As System.Windows.Forms.TreeNode = Nodes.Add(Theme.ID.ToString, If(Theme.Description.Length > 0, Theme.Description, Theme.Name))
                ThemeNode.Tag = Theme
                Theme.Node = ThemeNode
                ' All objects are scanned once per theme; the reference comparison puts each
                ' object under the very theme instance it was linked to while loading.
                For Each OOCObj As OOCObject In pOOCObjectColl
                    If OOCObj.OOCTheme Is Theme Then
                        Dim ObjectNode As System.Windows.Forms.TreeNode = ThemeNode.Nodes.Add(OOCObj.ID.ToString, If(OOCObj.Description.Length > 0, OOCObj.Description, OOCObj.Name))
                        ObjectNode.Tag = OOCObj
                        OOCObj.Node = ObjectNode
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Releases the configuration: empties the collections and drops the references to the
        ''' connections (they belong to the program-settings tab, which closes them).
        ''' </summary>
        Public Sub myFinalize()
            ' The collections are emptied in place, so references taken earlier through the
            ' properties also see them empty.
            pOOCThemeColl.Clear()
            pOOCObjectColl.Clear()
            pOOCDispRepColl.Clear()
            pOOCDispScaleColl.Clear()
            pOOCDrawingInfoDefaults.Clear()
            ' The connections are only released here, not closed.
            pDBConn_Config = Nothing
            pDBConn_Meta = Nothing
        End Sub

    End Class

End Namespace
