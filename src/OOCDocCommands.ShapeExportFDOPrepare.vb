' Builds the rows of an export DataSet from the kernel's themed geometry, one table per shape
' file, as the preparation step of an FDO shape export. For each geometry it finds the draw
' functions of the chosen display representation, checks that the target table exists and that the
' draw filter passes, and then builds a point, polyline or polygon entity. Annotation and node
' entities are read through a short-lived drawing transaction. Each row's attribute columns are
' then filled by expanding placeholders in the draw function's output attribute list and
' evaluating the resulting formula. Rows are added to the caller's DataSet as they are completed.
Imports Bricscad.ApplicationServices
Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Class OOCDocCommands

#Region "Private Procedures"
#Region "DataImport/Export"

    ''' <summary>compile Layer/Rule attributes and text strings</summary>
    ''' -----------------------------------------------------------------------------
    ''' <date>09.01.2018, 10:29:52</date>
    ''' -----------------------------------------------------------------------------
    Private Shared Function prepareEntsForExportToFDO(ByRef AcadDoc As Document,
                                             ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                             ByRef OOCExportDispRep As OOCConfig.OOCConfigData.OOCDispRep,
                                             ByRef DS As DataSet,
                                             ByVal DissolveBeforeExport As Boolean,
                                             ByVal DissolveIslandsBeforeExport As Boolean,
                                             ByVal ExportScaleFilter As Integer,
                                             ByRef ManualInputs As TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) As Boolean

        ' Stays False unless at least one row is added to a table, so a run without errors but
        ' with nothing to export also returns False.
        Dim bRet As Boolean = False
        ' One transaction variable serves the annotation and node branches and the final cleanup.
        ' Each branch disposes it and sets it back to Nothing, so the outer Finally only has work
        ' to do when an exception escapes while a transaction is still open.
        Dim myTA As Teigha.DatabaseServices.Transaction = Nothing
        ' An exception that reaches the outer Catch stops the whole export, but rows already added
        ' to DS stay in their tables.
        Try
            ' All five preconditions must hold. If any fails, a single message is logged and the
            ' function returns False without touching DS.
            If (Not AcadDoc Is Nothing) _
                AndAlso (Not KernelConnDoc Is Nothing) _
                AndAlso (Not KernelConnDoc.OOCKernel Is Nothing) _
                AndAlso (Not KernelConnDoc.OOCKernel.Themes Is Nothing) AndAlso (KernelConnDoc.OOCKernel.Themes.Count > 0) _
                AndAlso (Not OOCExportDispRep Is Nothing) Then

                ' A fresh empty collection is placed on the shared document object for each call,
                ' so handles stored there by an earlier export do not carry over into this one.
                KernelConnDoc.pCalcedDissolvedBaseHandles = New Collection

                ' Themes are handled in their kernel order. A theme with no geometry objects is
                ' skipped without logging anything.
                For Each myOOCTheme As OOCKernel.cOOCTheme In KernelConnDoc.OOCKernel.Themes
                    If (Not myOOCTheme.GeomObjects Is Nothing) AndAlso (myOOCTheme.GeomObjects.Count > 0) Then
                        'Alle Geometrie-Objekte ermitteln, die mit der oocDispRep gezeichnet werden
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Geometrieaufbereitung Thema '" & myOOCTheme.Name & "'", True, True, True)
                        ' The geometry's configured object type decides which draw functions
                        ' apply. Everything below runs once for each geometry and matching draw
                        ' function.
                        For Each myOOCGeom As OOCKernel.OOCGeom.OOCGeomBase In myOOCTheme.GeomObjects
                            ' Every geometry must carry the TORTERIOKey_OOCObjectID attribute with
                            ' a numeric value. Otherwise the exception reaches the outer Catch and
                            ' the whole export stops.
                            Dim myOOCObjectID As Integer = CInt(CType(myOOCGeom.Attributes.Item("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value)
                            ' The object configuration is keyed by the object ID as a string, so
                            ' ID 17 is looked up under "17".
                            Dim myOOCObject As OOCConfig.OOCConfigData.OOCObject = CType(KernelConnDoc.pOOCConfigData.OOCObjectColl.Item(myOOCObjectID.ToString), OOCConfig.OOCConfigData.OOCObject)

                            ' Only draw functions bound to the export display representation
                            ' produce rows. A geometry whose object has no such function
                            ' contributes nothing.
                            For Each myDrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc In myOOCObject.OOCDrawFuncColl(False)
                                If myDrawFunc.OOCDispRep.ID = OOCExportDispRep.ID Then
                                    ' This flag gates each later stage. It starts True, becomes
                                    ' False when the target table is missing, and can then be set
                                    ' either way by the filter.
                                    Dim blnFDOobjectValid As Boolean = True

                                    Dim ShapeFileMainName As String = ""
                                    If blnFDOobjectValid Then
                                        ' The shape file name is upper-cased and any ".SHP" suffix
                                        ' is removed to get the table name. For example
                                        ' "roads.shp" becomes "ROADS.SHP" and then "ROADS".
                                        ShapeFileMainName = myDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName.ToUpper
                                        If ShapeFileMainName.EndsWith(".SHP") Then
                                            ShapeFileMainName = Left(ShapeFileMainName, ShapeFileMainName.Length - 4)
                                        End If
                                        ' If DS has no table of that name, this draw function is
                                        ' skipped silently for this geometry, with no message.
                                        blnFDOobjectValid = DS.Tables.Contains(ShapeFileMainName)
                                    End If

                                    Dim Filtered As String
                                    If blnFDOobjectValid Then
                                        ' An empty or missing filter leaves the flag as it is, so
                                        ' every geometry passes.
                                        If (Not myDrawFunc.OOCDrawFuncPropsA.DrawFilterEval Is Nothing) AndAlso (myDrawFunc.OOCDrawFuncPropsA.DrawFilterEval.Length > 0) Then

                                            ' The filter formula is evaluated against this
                                            ' geometry's attributes. Only the prefix of the result
                                            ' matters, compared case-insensitively.
                                            Filtered = KernelConnDoc.Kernel_FormulaEval(myDrawFunc.OOCDrawFuncPropsA.DrawFilterEval, myOOCGeom.Attributes, Nothing, 0, Nothing)
                                            ' A result starting with "ERROR" is logged but still
                                            ' lets the geometry through. A result starting with
                                            ' "TRUE" accepts it. Anything else, such as "False" or
                                            ' an empty string, rejects it.
                                            If Filtered.ToUpper.StartsWith("ERROR") Then
                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Formelauswertung des Filters '" & myDrawFunc.OOCDrawFuncPropsA.DrawFilterEval & "'" & vbNewLine & Filtered, Nothing)
                                                blnFDOobjectValid = True 'True, wenn die Evaluierung immer Error hat (z.B. die dem Filter zugrunde liegende Funktion ist aktuell nicht verfügbar)
                                            ElseIf Filtered.ToUpper.StartsWith("TRUE") Then
                                                blnFDOobjectValid = True
                                            Else
                                                blnFDOobjectValid = False
                                            End If
                                        End If
                                    End If

                                    If blnFDOobjectValid Then
                                        ' A draw function yields either one row in myOOCDBEnt
                                        ' (node, line, polygon) or several rows in MyOOCDBEntArr
                                        ' (annotations). Both are merged into one list below.
                                        Dim myOOCDBEnt As DataRow = Nothing
                                        Dim MyOOCDBEntArr(-1) As DataRow
                                        ' The exact runtime type is compared, so a subclass of the
                                        ' annotation import function does not take this branch.
                                        If myDrawFunc.OOCDrawFuncPropsSubType.GetType.Equals(GetType(OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportAnnotation)) Then
                                            ' Annotations are fetched for this theme and geometry.
                                            ' If none exist, no row is produced for this draw
                                            ' function.
                                            Dim myOOCAnnotationObjArray As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetAnnotations(myOOCTheme.ID, myOOCGeom.ExternalID)
                                            If (Not myOOCAnnotationObjArray Is Nothing) AndAlso (myOOCAnnotationObjArray.Count > 0) Then
                                                Try
                                                    ' The transaction is only used to read drawing
                                                    ' objects. It is disposed in the Finally without a
                                                    ' commit.
                                                    myTA = AcadDoc.TransactionManager.StartTransaction

                                                    For Each myOOCAnnotationObj As OOCKernel.OOCGeom.OOCGeomAnnotation In myOOCAnnotationObjArray
                                                        Dim Show As Boolean = True
                                                        ' The geometry's external ID is turned into a
                                                        ' hexadecimal handle string to find the matching
                                                        ' drawing object.
                                                        Dim myAcadObjID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(CType(myOOCAnnotationObj, OOCKernel.OOCGeom.OOCGeomBase).ExternalID))
                                                        Dim myAcadObj As DBObject = myTA.GetObject(myAcadObjID, OpenMode.ForRead)
                                                        'transform ---------------------------------------------------------
                                                        Dim myGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, myAcadObj.ObjectId, myTA)
                                                        ' The scale filter applies only when the object has
                                                        ' scales to show and a positive filter is passed. An
                                                        ' ExportScaleFilter of 0 exports every annotation.
                                                        If (myGeomInfo.ScalesToShow.Trim.Length > 0) AndAlso (ExportScaleFilter > 0) Then
                                                            Show = myGeomInfo.getShowByScale(ExportScaleFilter)
                                                        End If
                                                        If Show Then
                                                            ' The annotation's first vertex is its insertion
                                                            ' point. The new DBPoint is built from it and is not
                                                            ' added to the drawing database.
                                                            Dim myInsertPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = myOOCAnnotationObj.Vertizes.Item(0)
                                                            Dim myOOCDBPoint As New Teigha.DatabaseServices.DBPoint(New Geometry.Point3d(myInsertPoint.X, myInsertPoint.Y, myInsertPoint.Z))
                                                            ' NewRow only creates a row with the table's schema.
                                                            ' The row joins the table later, after its
                                                            ' attributes are filled.
                                                            Dim myNewDR As DataRow = DS.Tables.Item(ShapeFileMainName).NewRow
                                                            myNewDR("DBEnt") = myOOCDBPoint
                                                            ' The stored position is the insertion point shifted
                                                            ' by the annotation offset of the geometry info. For
                                                            ' example X 1000 with AnnoMoveX 2.5 gives 1002.5.
                                                            myNewDR("AnnoPosX") = myInsertPoint.X + myGeomInfo.AnnoMoveX
                                                            myNewDR("AnnoPosY") = myInsertPoint.Y + myGeomInfo.AnnoMoveY
                                                            ' Each annotation object must be a BlockReference. A
                                                            ' failed cast ends the loop through the Catch, which
                                                            ' logs it, and rows collected before it are kept.
                                                            myNewDR("AnnoRotRad") = CType(myAcadObj, BlockReference).Rotation
                                                            ' Grows the array by one while keeping its contents.
                                                            ' With a current length n, the new upper bound is n.
                                                            ' An empty array (length 0) becomes one slot at
                                                            ' index 0.
                                                            ReDim Preserve MyOOCDBEntArr(-1 + MyOOCDBEntArr.GetLength(0) + 1)
                                                            MyOOCDBEntArr(UBound(MyOOCDBEntArr)) = myNewDR
                                                        End If
                                                    Next
                                                Catch ex As System.Exception
                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(myOOCGeom.ExternalID) & ")", ex)
                                                Finally
                                                    If Not myTA Is Nothing Then
                                                        myTA.Dispose()
                                                        myTA = Nothing
                                                    End If
                                                End Try
                                            End If
                                        Else


                                            ' For the node, line and polygon cases below, any
                                            ' exception logs the handle and drops this draw
                                            ' function's row.
                                            Try
                                                Select Case myOOCTheme.Type
                                                    Case OOCKernel.cOOCTheme.OOCThemeType.Node
                                                        Try
                                                            ' Same read-only pattern as annotations, but for the
                                                            ' geometry's own drawing object, producing at most
                                                            ' one row.
                                                            myTA = AcadDoc.TransactionManager.StartTransaction
                                                            Dim Show As Boolean = True
                                                            Dim myAcadObjID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(myOOCGeom.ExternalID))
                                                            Dim myAcadObj As DBObject = myTA.GetObject(myAcadObjID, OpenMode.ForRead)
                                                            'transform ---------------------------------------------------------
                                                            Dim myGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, myAcadObj.ObjectId, myTA)
                                                            If (myGeomInfo.ScalesToShow.Trim.Length > 0) AndAlso (ExportScaleFilter > 0) Then
                                                                Show = myGeomInfo.getShowByScale(ExportScaleFilter)
                                                            End If
                                                            If Show Then
                                                                Dim myInsertPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = myOOCGeom.Vertizes.Item(0)
                                                                Dim myOOCDBPoint As New Teigha.DatabaseServices.DBPoint(New Geometry.Point3d(myInsertPoint.X, myInsertPoint.Y, myInsertPoint.Z))
                                                                myOOCDBEnt = DS.Tables.Item(ShapeFileMainName).NewRow
                                                                myOOCDBEnt("DBEnt") = myOOCDBPoint
                                                                ' Nodes use the symbol offsets, not the annotation
                                                                ' offsets, so the stored position is the insertion
                                                                ' point plus SymbMoveX and SymbMoveY.
                                                                myOOCDBEnt("AnnoPosX") = myInsertPoint.X + myGeomInfo.SymbMoveX
                                                                myOOCDBEnt("AnnoPosY") = myInsertPoint.Y + myGeomInfo.SymbMoveY
                                                                ' The block reference's rotation is stored in
                                                                ' radians. The <<OOCEntRot>> handling below converts
                                                                ' it to degrees for nodes.
                                                                myOOCDBEnt("AnnoRotRad") = CType(myAcadObj, BlockReference).Rotation
                                                            End If
                                                        Catch ex As System.Exception
                                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(myOOCGeom.ExternalID) & ")", ex)
                                                        Finally
                                                            If Not myTA Is Nothing Then
                                                                myTA.Dispose()
                                                                myTA = Nothing
                                                            End If
                                                        End Try
                                                    Case OOCKernel.cOOCTheme.OOCThemeType.Line
                                                        ' Line geometry becomes a polyline from the kernel
                                                        ' vertices, using the document tolerance. No
                                                        ' transaction is needed because nothing is read from
                                                        ' the drawing.
                                                        Dim myOOCDBObjectLine As Polyline = OOC.OOCDrawFunc.createPLineFromVertArr(myOOCGeom.Vertizes, KernelConnDoc.Tolerance)
                                                        'ACHTUNG: da ist noch der komische kreisbogen im Muster_Pl_NIC.dwg
                                                        If myOOCDBObjectLine.Closed Then
                                                            ' A closed polyline is reopened, and its first point
                                                            ' is appended as the last vertex, with zero bulge
                                                            ' and widths. The exported line then ends explicitly
                                                            ' where it starts instead of relying on the closed
                                                            ' flag.
                                                            myOOCDBObjectLine.Closed = False
                                                            myOOCDBObjectLine.AddVertexAt(myOOCDBObjectLine.NumberOfVertices, myOOCDBObjectLine.GetPoint2dAt(0), 0, 0, 0)
                                                        End If
                                                        myOOCDBEnt = DS.Tables.Item(ShapeFileMainName).NewRow
                                                        myOOCDBEnt("DBEnt") = myOOCDBObjectLine

                                                    Case OOCKernel.cOOCTheme.OOCThemeType.Polygon
                                                        Dim MyOOCDBObjectBasePoly As Polyline = Nothing
                                                        Dim myOOCDBObjectBasePolyArr As New DBObjectCollection
                                                        Dim myOOCDBObjectIslandPolyArr As New DBObjectCollection
                                                        ' The three modes are exclusive and checked in
                                                        ' order. Full dissolve wins over island dissolve,
                                                        ' and neither gives the plain outline built from the
                                                        ' kernel vertices.
                                                        If DissolveBeforeExport Then
                                                            ' In both dissolve helpers the first base polygon of
                                                            ' the returned collection becomes the exported
                                                            ' outline. Any further base polygons are not
                                                            ' exported.
                                                            If OOC.OOCDrawFunc.prepareBasePolyDissolved(KernelConnDoc, myOOCGeom, myDrawFunc, Nothing, myOOCDBObjectBasePolyArr, myOOCDBObjectIslandPolyArr, "", True, 0, False, True, True) Then
                                                                MyOOCDBObjectBasePoly = myOOCDBObjectBasePolyArr.Item(0)
                                                            End If
                                                        ElseIf DissolveIslandsBeforeExport Then
                                                            If OOC.OOCDrawFunc.prepareBasePoly(KernelConnDoc, myOOCGeom, myDrawFunc, myOOCDBObjectBasePolyArr, myOOCDBObjectIslandPolyArr, True, 0, False) Then
                                                                MyOOCDBObjectBasePoly = myOOCDBObjectBasePolyArr.Item(0)
                                                            End If
                                                        Else
                                                            MyOOCDBObjectBasePoly = OOC.OOCDrawFunc.createPLineFromVertArr(myOOCGeom.Vertizes, KernelConnDoc.Tolerance)
                                                        End If

                                                        ' A Nothing base polygon means building it failed.
                                                        ' That case is handled at the end of this block.
                                                        If Not MyOOCDBObjectBasePoly Is Nothing Then
                                                            If DissolveBeforeExport Then
                                                                'Don't collect Islands so Merge with MasterPoly will work in all cases
                                                                If Not myOOCDBObjectIslandPolyArr Is Nothing AndAlso myOOCDBObjectIslandPolyArr.Count > 0 Then
                                                                    'prepareBasePolyDissolved : there should be no island polygons after a successfull dissolve step
                                                                End If
                                                            Else
                                                                ' Island polygons are collected from the geometry's
                                                                ' children only when no dissolve mode is active. In
                                                                ' both dissolve modes the island collection is left
                                                                ' as the helper filled it.
                                                                If Not myOOCGeom.ChildObjects Is Nothing AndAlso myOOCGeom.ChildObjects.Count > 0 Then
                                                                    If DissolveIslandsBeforeExport Then
                                                                        'prepareBasePolyWithIslands : there should be no island polygons after a successfull prepareBasePolyWithIslands step
                                                                    Else 'Get IslandPolys only if the next is not called
                                                                        ' Each child is turned into a polyline, and children
                                                                        ' that yield Nothing are skipped. The islands
                                                                        ' therefore keep the order of ChildObjects.
                                                                        For Each myPolygonIsland As OOCKernel.OOCGeom.OOCGeomPoly In myOOCGeom.ChildObjects
                                                                            Dim myOOCDBObjectIslandPoly As Polyline = OOC.OOCDrawFunc.createPLineFromVertArr(myPolygonIsland.Vertizes, KernelConnDoc.Tolerance)
                                                                            If Not myOOCDBObjectIslandPoly Is Nothing Then
                                                                                myOOCDBObjectIslandPolyArr.Add(myOOCDBObjectIslandPoly)
                                                                            End If
                                                                        Next
                                                                    End If
                                                                End If
                                                            End If

                                                            If Not MyOOCDBObjectBasePoly Is Nothing Then
                                                                'Changed because of access Exeption if FData wuth rollback. Invalid access to an undefined dbobject slot.
                                                                myOOCDBEnt = DS.Tables.Item(ShapeFileMainName).NewRow
                                                                ' Only polygon rows get the external ID and draw
                                                                ' function ID. The SubObject placeholders below read
                                                                ' OOCExternalID back from the row.
                                                                myOOCDBEnt("OOCExternalID") = myOOCGeom.ExternalID
                                                                myOOCDBEnt("OOCDrawFuncID") = myDrawFunc.ID
                                                                myOOCDBEnt("DBEnt") = MyOOCDBObjectBasePoly
                                                                ' The island collection is stored even when empty,
                                                                ' so each polygon row carries a collection in
                                                                ' DBIslandEnts.
                                                                myOOCDBEnt("DBIslandEnts") = myOOCDBObjectIslandPolyArr


                                                            Else
                                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(myOOCGeom.ExternalID) & ")", Nothing)
                                                            End If
                                                        Else
                                                            ' When full dissolve is on, a missing base polygon
                                                            ' is not logged here. Other modes log the handle of
                                                            ' the failed geometry.
                                                            If Not DissolveBeforeExport Then
                                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(myOOCGeom.ExternalID) & ")", Nothing)
                                                            Else
                                                                'Alle Auswertefehler beim Dissolve werden später geloggt
                                                            End If
                                                        End If


                                                End Select
                                            Catch ex As System.Exception
                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(myOOCGeom.ExternalID) & ")", ex)
                                                ' Clears any row partly built before the exception,
                                                ' so a half-filled row never reaches the table.
                                                myOOCDBEnt = Nothing 'Nothing = noDBEnt
                                            End Try
                                        End If

                                        ' Starts empty, so a draw function that produced nothing
                                        ' runs the loop below zero times and adds no row.
                                        Dim myOOCDBEntCntArr(-1) As DataRow
                                        If Not myOOCDBEnt Is Nothing Then
                                            ReDim myOOCDBEntCntArr(0)
                                            myOOCDBEntCntArr(0) = myOOCDBEnt
                                        Else
                                            ' A single row takes precedence. The annotation rows
                                            ' are used only when no single row was built.
                                            If myOOCDBEnt Is Nothing AndAlso Not MyOOCDBEntArr Is Nothing AndAlso MyOOCDBEntArr.GetLength(0) > 0 Then
                                                myOOCDBEntCntArr = MyOOCDBEntArr
                                            End If
                                        End If
                                        ' Every row is filled from the same attribute list.
                                        ' Several annotations of one geometry therefore get the
                                        ' same formulas but their own position and rotation
                                        ' values.
                                        For Each myOOCDBEntCnt As DataRow In myOOCDBEntCntArr
                                            If Not myOOCDBEntCnt Is Nothing Then
                                                If Not myDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval Is Nothing AndAlso myDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval.Length > 0 Then
                                                    ' The attribute list holds entries separated by
                                                    ' "|||". Each entry is a column part and a formula,
                                                    ' separated by ':'. Placeholders are replaced in the
                                                    ' whole entry before it is split.
                                                    Dim ShpOut_AttributesArr() As String = Split(myDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")
                                                    If Not ShpOut_AttributesArr Is Nothing AndAlso Not ShpOut_AttributesArr.GetUpperBound(0) < 0 Then
                                                        For Each ShpOut_AttributesArrEntry As String In ShpOut_AttributesArr
                                                            Dim Col1Name As String = ShpOut_AttributesArrEntry
                                                            ' The manual input is looked up under the entry's
                                                            ' text before its first comma. The placeholder
                                                            ' becomes that value as a string, or an empty string
                                                            ' when no input is set.
                                                            If Col1Name.Contains("<<OOCManualInput") Then
                                                                Dim RepValue As String = ""
                                                                If ManualInputs.Item(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Col1Name, 0, ",")) IsNot Nothing Then
                                                                    RepValue = ManualInputs.Item(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Col1Name, 0, ",")).ToString
                                                                End If
                                                                Col1Name = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringReplace(Col1Name, "<<OOCManualInput>>", RepValue, True, 1, -1, CompareMethod.Binary)
                                                            End If
                                                            ' '<<OOCEntArea>>' replaced by value of geometry
                                                            If Col1Name.Contains("<<OOCEntArea") AndAlso TypeOf myOOCGeom Is OOCKernel.OOCGeom.OOCGeomPoly Then
                                                                Dim myPolyArea As Double = 0
                                                                myPolyArea = CType(CType(myOOCGeom, OOCKernel.OOCGeom.OOCGeomPoly), OOCKernel.OOCGeom.OOCGeomBase).AreaNetto
                                                                If Col1Name.Contains("<<OOCEntArea>>") Then
                                                                    ' The plain form inserts the net area with any
                                                                    ' decimal comma turned into a dot. For example
                                                                    ' "12,5" from a German culture becomes "12.5".
                                                                    Col1Name = Col1Name.Replace("<<OOCEntArea>>", myPolyArea.ToString.Replace(",", "."))
                                                                ElseIf Col1Name.Contains("<<OOCEntArea;") Then
                                                                    ' The parameterized form "<<OOCEntArea;fmt>>"
                                                                    ' formats the area with fmt. For example fmt "0.00"
                                                                    ' with area 123.456 gives "123.46", with a comma
                                                                    ' turned into a dot.
                                                                    Dim myRepString As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(Col1Name, 0, "<<OOCEntArea;", ">>", False)
                                                                    Try
                                                                        Dim myRepStringValue As String = Format(myPolyArea, myRepString)
                                                                        Col1Name = Col1Name.Replace("<<OOCEntArea;" & myRepString & ">>", myRepStringValue.Replace(",", "."))
                                                                    Catch ex As System.Exception
                                                                        ' A format string that makes Format throw is logged,
                                                                        ' and the placeholder stays in the text.
                                                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error within <<EntArea>> formula: " & Col1Name, ex)
                                                                    End Try
                                                                End If
                                                            End If

                                                            ' '<<OOCEntLength>>' replaced by value of geometry
                                                            If Col1Name.Contains("<<OOCEntLength>>") AndAlso TypeOf myOOCGeom Is OOCKernel.OOCGeom.OOCGeomArc Then
                                                                Dim myPolyLength As Double = 0
                                                                myPolyLength = CType(CType(myOOCGeom, OOCKernel.OOCGeom.OOCGeomArc), OOCKernel.OOCGeom.OOCGeomBase).Length2D
                                                                Col1Name = Col1Name.Replace("<<OOCEntLength>>", myPolyLength.ToString.Replace(",", "."))
                                                            End If

                                                            ' '<<OOCEntRot>>' replaced by rotation value of attached symbol
                                                            ' 'Wenn Geo keine Annotation hat, gibt es keinen anderen Weg zu
                                                            ' 'der Drehung dieses Symbols
                                                            If Col1Name.Contains("<<OOCEntRot>>") Then
                                                                Dim EntRot As Double = 0
                                                                ' For nodes the block rotation stored in the row is
                                                                ' converted from radians to degrees. For example
                                                                ' 1.5708 becomes about 90. Without a stored
                                                                ' rotation, the first vertex's own rotation is used.
                                                                If TypeOf myOOCGeom Is OOCKernel.OOCGeom.OOCGeomNode Then
                                                                    'Using symbol insertion
                                                                    If Not IsDBNull(myOOCDBEntCnt.Item("AnnoRotRad")) Then 'must be a Node Geo if a memberEnt is found and IsDBNull = true the ID of a Node has been stored
                                                                        EntRot = CDbl(myOOCDBEntCnt.Item("AnnoRotRad")) * 180 / Math.PI
                                                                    Else
                                                                        EntRot = CType(CType(myOOCGeom, OOCKernel.OOCGeom.OOCGeomNode).Vertizes.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                                                    End If
                                                                ElseIf Not MyOOCDBEntArr Is Nothing AndAlso MyOOCDBEntArr.GetLength(0) > 0 Then
                                                                    If Not IsDBNull(myOOCDBEntCnt.Item("AnnoRotRad")) Then
                                                                        EntRot = myOOCDBEntCnt.Item("AnnoRotRad")
                                                                    Else
                                                                        EntRot = 0
                                                                    End If

                                                                ElseIf TypeOf myOOCGeom Is OOCKernel.OOCGeom.OOCGeomPoly Then
                                                                    'Using RotationGridDraw

                                                                    'bei Flächensymbolen ist ein Auslesen der Rotation aus dem ITF des Polybereiches möglich
                                                                    'da ein (verstecktes) Annotationsobjekt direkt an den Polygonbereich gehängt wird.
                                                                    'dieses Annotationsobjekt hat einen Rotationsgrid (von 0-180°) und die Information einen 
                                                                    'Flächensymbolpolygon zu sein.
                                                                    Dim MyOOCGeomPoly As OOCKernel.OOCGeom.OOCGeomPoly = myOOCGeom
                                                                    ' For polygons the rotation of the first label's
                                                                    ' first vertex is used. A polygon without labels
                                                                    ' gets 0.
                                                                    If Not MyOOCGeomPoly.LabelObjects Is Nothing AndAlso MyOOCGeomPoly.LabelObjects.Count > 0 Then
                                                                        Dim myFirstLabel As OOCKernel.OOCGeom.OOCGeomAnnotation = MyOOCGeomPoly.LabelObjects(0)
                                                                        EntRot = CType(myFirstLabel.Vertizes.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                                                    Else
                                                                        EntRot = 0
                                                                    End If
                                                                End If
                                                                ' The rotation value goes in with a dot as decimal
                                                                ' separator, so later numeric parsing sees "90.5"
                                                                ' and not "90,5".
                                                                Col1Name = Col1Name.Replace("<<OOCEntRot>>", EntRot.ToString.Replace(",", "."))

                                                            ElseIf Col1Name.Contains("<<OOCEntRot") AndAlso TypeOf myOOCGeom Is OOCKernel.OOCGeom.OOCGeomPoly Then
                                                                Dim EntRot As Double = 0

                                                                Dim myParam As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(Col1Name, 0, "<<OOCEntRot;", ">>", False)
                                                                Dim myPointObjectID As Integer = Val(myParam)
                                                                If myPointObjectID > 0 Then
                                                                    ' The kernel returns points of object ID N inside
                                                                    ' this polygon. Only the first result counts, and
                                                                    ' only if it is a node. Otherwise the rotation stays
                                                                    ' 0.
                                                                    Dim myPointsArr As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetPointsInPolygon(CType(myOOCGeom, OOCKernel.OOCGeom.OOCGeomPoly), myPointObjectID)
                                                                    If Not myPointsArr Is Nothing AndAlso myPointsArr.Count > 0 Then
                                                                        Dim myFirstPoint As OOCKernel.OOCGeom.OOCGeomBase = myPointsArr.Item(0)
                                                                        'Return the Rotation for the first (Maybe only) Node Symbol of
                                                                        'the Final result collection myPointsArr
                                                                        If TypeOf myFirstPoint Is OOCKernel.OOCGeom.OOCGeomNode Then
                                                                            EntRot = CType(CType(myFirstPoint, OOCKernel.OOCGeom.OOCGeomNode).Vertizes.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                                                        End If
                                                                    End If
                                                                End If
                                                                Col1Name = Col1Name.Replace("<<OOCEntRot;" & myParam & ">>", EntRot.ToString.Replace(",", "."))

                                                            End If
                                                            If Col1Name.Contains("<<SubObjectAnnotations") Then
                                                                ' Needs at least two ';' separators, as in
                                                                ' "<<SubObjectAnnotations;12;NAME>>". With fewer, a
                                                                ' syntax message is logged and the placeholder
                                                                ' stays.
                                                                If TORTERIOTools.TORTERIOString.TORTERIO_CharCount(Col1Name, ";") >= 2 Then
                                                                    Dim ColNamePartsArr() As String = Split(Col1Name, ";")
                                                                    Dim myExportAttrName As String = ColNamePartsArr(2)
                                                                    Dim myCommentLine As Boolean = False
                                                                    ' A trailing apostrophe on the third part marks a
                                                                    ' comment line. It is removed together with any
                                                                    ' trailing ">>" and any text from the first comma
                                                                    ' onward, which leaves the bare export attribute
                                                                    ' name.
                                                                    If myExportAttrName.EndsWith("'") Then
                                                                        myExportAttrName = Left(myExportAttrName, myExportAttrName.Length - 1)
                                                                        myCommentLine = True
                                                                    End If
                                                                    If myExportAttrName.EndsWith(">>") Then
                                                                        myExportAttrName = Left(myExportAttrName, myExportAttrName.Length - 2)
                                                                    End If
                                                                    If myExportAttrName.Contains(",") Then
                                                                        myExportAttrName = Split(myExportAttrName, ",")(0)
                                                                    End If
                                                                    Dim myGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(myOOCDBEntCnt("OOCExternalID"))), myTA)
                                                                    Dim myAnnoStr As String = getSubObjectsInfo(KernelConnDoc, KernelConnDoc.pOOCConfigData.OOCObjectColl, OOCExportDispRep, myGeomInfo, ColNamePartsArr(1), myExportAttrName, 0)
                                                                    ' When the helper returns nothing, the placeholder
                                                                    ' is left in the text.
                                                                    If Not myAnnoStr Is Nothing AndAlso myAnnoStr.Length > 0 Then
                                                                        ' The first part is rebuilt so that the joined parts
                                                                        ' match the placeholder text exactly. For example
                                                                        ' "TXT:<<SubObjectAnnotations;12;NAME>>" gives back
                                                                        ' "<<SubObjectAnnotations;12;NAME>>", and that text
                                                                        ' is what gets replaced.
                                                                        ColNamePartsArr(0) = "<<SubObjectAnnotations"
                                                                        If myCommentLine Then
                                                                            ColNamePartsArr(0) = "'" & ColNamePartsArr(0)
                                                                        End If
                                                                        Dim repString As String = Join(ColNamePartsArr, ";")
                                                                        Col1Name = Col1Name.Replace(repString, myAnnoStr)
                                                                    End If
                                                                Else
                                                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler in Syntax von 'SubObjectAnnotations' ('" & Col1Name & "')", Nothing)
                                                                End If
                                                            End If
                                                            If Col1Name.Contains("<<SubObjectInfoEval;") Then
                                                                If TORTERIOTools.TORTERIOString.TORTERIO_CharCount(Col1Name, ";") >= 2 Then
                                                                    Dim ColNamePartsArr() As String = Split(Col1Name, ";")
                                                                    Dim myGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(myOOCDBEntCnt("OOCExternalID"))), myTA)
                                                                    'remove the last '>>' from myExportAttrName in ColNamePartsArr(2)
                                                                    Dim Param2 As String = ColNamePartsArr(2).Replace(">>", "")
                                                                    Dim repString As String = getSubObjectExportEvalStr(KernelConnDoc, myOOCObject, myGeomInfo, OOCExportDispRep.ID, ColNamePartsArr(1), Param2)
                                                                    ColNamePartsArr(0) = "<<SubObjectInfoEval" 'Replace this part to avoid failing Replace with ';' in repString
                                                                    Dim replaceStr As String = Join(ColNamePartsArr, ";")
                                                                    ' Rebuilding the search text from the parts, and not
                                                                    ' searching for the result, keeps the replace
                                                                    ' working even when repString itself contains ';'.
                                                                    Col1Name = Col1Name.Replace(replaceStr, repString)
                                                                Else
                                                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler in Syntax von 'SubObjectInfoEval' ('" & Col1Name & "')", Nothing)
                                                                End If
                                                            End If
                                                            If Col1Name.Contains("<<OOCPntAbsX>>") Then
                                                                ' Position placeholders use the stored annotation or
                                                                ' symbol position. Line and polygon rows have none,
                                                                ' so they get an empty string.
                                                                Col1Name = Col1Name.Replace("<<OOCPntAbsX>>", If(IsDBNull(myOOCDBEntCnt.Item("AnnoPosX")), "", CDbl(myOOCDBEntCnt.Item("AnnoPosX")).ToString.Replace(",", ".")))
                                                            End If
                                                            If Col1Name.Contains("<<OOCPntAbsY>>") Then
                                                                Col1Name = Col1Name.Replace("<<OOCPntAbsY>>", If(IsDBNull(myOOCDBEntCnt.Item("AnnoPosY")), "", CDbl(myOOCDBEntCnt.Item("AnnoPosY")).ToString.Replace(",", ".")))
                                                            End If

                                                            ' The column part is the text before ':'. Its text
                                                            ' before the first comma, upper-cased, is the column
                                                            ' name. For example "name,20:formula" gives column
                                                            ' "NAME".
                                                            Dim Col1Name_Full As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Col1Name, 0, ":")
                                                            Dim Col1Name_Pure As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Col1Name_Full, 0, ",").ToUpper
                                                            ' An entry whose column does not exist in the target
                                                            ' table is ignored without a message.
                                                            If myOOCDBEntCnt.Table.Columns.Contains(Col1Name_Pure) Then
                                                                ' The formula starts two characters past the column
                                                                ' part, which skips the ':'. For "NAME,20:attr" the
                                                                ' column part has 7 characters, so Mid starts at
                                                                ' position 9 and yields "attr".
                                                                Dim evalStr As String = Mid(Col1Name, Col1Name_Full.Length + 2)
                                                                Dim myFormulaEval As String = ""
                                                                ' The formula is evaluated against the geometry's
                                                                ' attributes after all placeholders are substituted,
                                                                ' so the substituted values enter the formula as
                                                                ' literal text.
                                                                myFormulaEval = KernelConnDoc.OOCKernel.OOCFormulaEvalJS(evalStr, myOOCGeom.Attributes, Nothing, 0)
                                                                Try
                                                                    ' The column's declared type decides how the formula
                                                                    ' result is converted. Boolean and DateTime columns
                                                                    ' are only reported and never written.
                                                                    Select Case myOOCDBEntCnt.Table.Columns(Col1Name_Pure).DataType.Name
                                                                        Case GetType(Boolean).Name
                                                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Nicht umgesetzter Datentyp <Boolean> '" & myOOCDBEntCnt.Table.Columns(Col1Name_Pure).DataType.Name & "'", Nothing)
                                                                        Case GetType(Byte).Name
                                                                            ' Val parses the dot-normalized result. A value that
                                                                            ' does not fit the column type, such as "300" for a
                                                                            ' Byte, throws, and the Catch below logs it. A zero
                                                                            ' result is not written, so the column keeps its
                                                                            ' default.
                                                                            Dim toAdd As Byte = Val(myFormulaEval.Replace(",", "."))
                                                                            If Not toAdd = 0 Then
                                                                                myOOCDBEntCnt.Item(Col1Name_Pure) = toAdd
                                                                            End If
                                                                        Case GetType(DateTime).Name
                                                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Nicht umgesetzter Datentyp <DateTime> '" & myOOCDBEntCnt.Table.Columns(Col1Name_Pure).DataType.Name & "'", Nothing)
                                                                        Case GetType(Single).Name
                                                                            Dim toAdd As Single = Val(myFormulaEval.Replace(",", "."))
                                                                            If Not toAdd = 0 Then
                                                                                myOOCDBEntCnt.Item(Col1Name_Pure) = toAdd
                                                                            End If
                                                                        Case GetType(Double).Name
                                                                            Dim toAdd As Double = Val(myFormulaEval.Replace(",", "."))
                                                                            ' Unlike the other numeric types, a Double column
                                                                            ' also receives 0, but only when the formula
                                                                            ' returned exactly "0".
                                                                            If toAdd <> 0 OrElse myFormulaEval = "0" Then myOOCDBEntCnt.Item(Col1Name_Pure) = toAdd
                                                                        Case GetType(Short).Name
                                                                            Dim toAdd As Short = Val(myFormulaEval.Replace(",", "."))
                                                                            If Not toAdd = 0 Then
                                                                                myOOCDBEntCnt.Item(Col1Name_Pure) = toAdd
                                                                            End If
                                                                        Case GetType(Integer).Name 'System.Int32
                                                                            ' Val returns a Double, which is rounded when
                                                                            ' assigned to an Integer. For example "3.7" is
                                                                            ' stored as 4.
                                                                            Dim toAdd As Integer = Val(myFormulaEval.Replace(",", "."))
                                                                            If Not toAdd = 0 Then
                                                                                myOOCDBEntCnt.Item(Col1Name_Pure) = toAdd
                                                                            End If
                                                                        Case GetType(Long).Name
                                                                            Dim toAdd As Long = Val(myFormulaEval.Replace(",", "."))
                                                                            If Not toAdd = 0 Then
                                                                                myOOCDBEntCnt.Item(Col1Name_Pure) = toAdd
                                                                            End If
                                                                        Case GetType(String).Name
                                                                            'Für Text-Multizeilen werden  die Zeilenumbrüche "\n" eingebaut
                                                                            'Persistente Multizeilen-Duplicates und auch führende
                                                                            'multiple "\n" werden entfernt
                                                                            Dim myAddString As String = myFormulaEval
                                                                            ' Repeated literal "\n" line-break markers are
                                                                            ' collapsed until none are left. For example
                                                                            ' "a\n\n\nb" becomes "a\nb".
                                                                            Do While myAddString.IndexOf("\n\n") >= 0
                                                                                myAddString = myAddString.Replace("\n\n", "\n")
                                                                            Loop
                                                                            myAddString = myAddString.Trim
                                                                            If myAddString.EndsWith("\n") Then
                                                                                ' A trailing marker is two characters, a backslash
                                                                                ' and an n, which is why two characters are cut. A
                                                                                ' result that is empty after trimming is not
                                                                                ' written.
                                                                                myAddString = Left(myAddString, myAddString.Length - 2)
                                                                            End If
                                                                            If myAddString = "\n" Then myAddString = ""
                                                                            If myAddString.Trim.Length > 0 Then
                                                                                myOOCDBEntCnt.Item(Col1Name_Pure) = myAddString
                                                                            End If
                                                                        Case GetType(Entity).Name
                                                                            'Do nothing
                                                                        Case GetType(Object).Name
                                                                            'Do nothing
                                                                        Case Else
                                                                            ' Columns of unknown type are only warned about, and
                                                                            ' the entry is skipped.
                                                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Nicht definierter Datentyp '" & myOOCDBEntCnt.Table.Columns(Col1Name_Pure).DataType.Name & "'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)

                                                                    End Select
                                                                Catch ex As System.Exception
                                                                    ' The message names the column type and the raw
                                                                    ' formula result that could not be stored. Other
                                                                    ' entries of the same row are still processed.
                                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Daten/Datentyp '" & myOOCDBEntCnt.Table.Columns(Col1Name_Pure).DataType.Name & "' und Wert:'" & myFormulaEval & "'", ex)
                                                                End Try
                                                            End If

                                                        Next
                                                    End If
                                                End If
                                                ' The row joins its table only after all entries
                                                ' have been applied. An exception escaping before
                                                ' this point leaves the row out of the table.
                                                DS.Tables.Item(ShapeFileMainName).Rows.Add(myOOCDBEntCnt)
                                                bRet = True
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unzureichende Übergabeparameter bei Funktionsaufruf", Nothing)
            End If
        Catch ex As System.Exception
            ' The exception itself is not passed to the log, so only this generic message is
            ' recorded, and the function returns False.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler", Nothing)
            bRet = False
        Finally
            ' Disposes a transaction left open by an exception that escaped an inner block before
            ' its own Finally ran.
            If Not myTA Is Nothing Then
                myTA.Dispose()
                myTA = Nothing
            End If
        End Try

        ' True means at least one row was added to DS in this call, even if errors were logged for
        ' other geometries.
        Return bRet
    End Function

#End Region 'DataImport/Export
#End Region 'Private Procedures
End Class
