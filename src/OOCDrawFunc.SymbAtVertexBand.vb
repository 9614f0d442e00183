' Places block symbols at polyline vertices and draws offset band hatches for one GIS object in
' model space. Each routine returns a Collection of cloned geometry-info records, one per entity
' it draws. Both take the object's outer boundary polylines and its island polylines, offset them
' through helper routines (islands with the opposite sign to the outer ones), and write inside the
' caller's open transaction. Each drawn block reference or hatch gets default properties and a
' draw order. When exploding is configured, the drawn object is replaced by its exploded pieces,
' and those pieces are reported instead. Errors are suppressed with On Error Resume Next, so a
' failing statement is skipped and whatever has been collected is still returned.
Option Strict Off
Option Explicit On

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Runtime
Imports Teigha.Runtime
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports BrxDATASERVICES = Teigha.DatabaseServices
Imports TRXTOOLS = BricscadApp

Public Partial Class OOCDrawFunc


    ''' <summary>
    ''' Inserts a start symbol and/or an end symbol at qualifying vertices of the offset outer and
    ''' island polylines. The start symbol is aligned to the segment leaving the vertex and the end
    ''' symbol to the segment arriving at it. A vertex qualifies when the relevant segment is long
    ''' enough and the turn at the vertex is sharp enough. The result holds one geometry-info record
    ''' per inserted block reference, or per exploded piece of it.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_SymbAtVertex(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                ByRef TrAct As Transaction, ByRef GisGeomInfo As OOCAcad.OOCGeomInfo, ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                ByRef DispRepInfo As OOCAcad.LstItemDispRep, ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                ByRef BasePolys As DBObjectCollection, ByRef BasePolysIslands As DBObjectCollection,
                                ByRef OffSetToOuterSign As Double, ByRef PolyInsideStr As String) As Collection
        Dim ThisFuncErrorNo As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        ' Filled as symbols are drawn and returned even when nothing qualifies, so callers get an
        ' empty collection rather than Nothing.
        Dim ReturnCol As New Collection

        ' With errors resumed, a failed insert, explode or lookup does not abort the routine; the
        ' loop continues with the next vertex or segment.
        On Error Resume Next

        ' At least one of the two block names must be non-empty; otherwise the routine only logs a
        ' message and returns an empty collection.
        If (Not OOCDrawFuncPropsA.SymbVertexStart_BlockName Is Nothing AndAlso OOCDrawFuncPropsA.SymbVertexStart_BlockName.Length > 0) OrElse
           (Not OOCDrawFuncPropsA.SymbVertexEnd_BlockName Is Nothing AndAlso OOCDrawFuncPropsA.SymbVertexEnd_BlockName.Length > 0) Then

            Dim BasePolysArr As DBObjectCollection = Nothing
            Dim BasePolysIslandsArr As DBObjectCollection = Nothing
            ' Outer boundaries are offset with OffSetToOuterSign into BasePolysArr; if this
            ' preparation fails, no symbols are drawn at all, islands included.
            If prepareOffsetPolys(KernelConnDoc, BasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, OffSetToOuterSign, BasePolysArr, 1) Then
                Dim BasePolysTotal As New DBObjectCollection
                For Each ThisPoly As Polyline In BasePolysArr
                    BasePolysTotal.Add(ThisPoly)
                Next
                ' Islands are offset with the negated sign so their offset goes the opposite way
                ' from the outer ring, and they are merged into the same working list as the outer
                ' polylines.
                If Not BasePolysIslands Is Nothing AndAlso BasePolysIslands.Count > 0 AndAlso
                   prepareOffsetPolys(KernelConnDoc, BasePolysIslands, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, -1 * OffSetToOuterSign, BasePolysIslandsArr, 1) Then
                    For Each ThisPoly As Polyline In BasePolysIslandsArr
                        BasePolysTotal.Add(ThisPoly)
                    Next
                End If
                If BasePolysTotal.Count > 0 Then
                    ' The configured name may carry extra parts separated by "|||". Only the first
                    ' part is resolved to a block path here, while the whole array is handed to
                    ' the dynamic block insert.
                    Dim SymbVertexStart_BlockNameArr() As String = Split(OOCDrawFuncPropsA.SymbVertexStart_BlockName, "|||")
                    Dim SymbVertexStart_BlockFullPath As String = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, SymbVertexStart_BlockNameArr(0), OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                    ' Symbol scale is DrawScale/1000 times the configured factor; for example
                    ' DrawScale 500 with factor 2 gives a uniform scale of 0.5 * 2 = 1.
                    Dim SymbVertexStart_BlockScale As Scale3d = (New Scale3d(DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000) * OOCDrawFuncPropsA.SymbVertexStart_Scale)
                    ' A side is drawn only if its block path resolves to a non-empty string and
                    ' its configured scale is positive; a zero or negative scale disables that
                    ' side even when the block exists.
                    Dim SymbVertexStart_Valid As Boolean = (Not SymbVertexStart_BlockFullPath Is Nothing AndAlso SymbVertexStart_BlockFullPath.Length > 0 AndAlso OOCDrawFuncPropsA.SymbVertexStart_Scale > 0)
                    Dim SymbVertexStart_DistFromStart As Double = OOCDrawFuncPropsA.SymbVertexStart_DistFromStart * DispRepInfo.DrawScale / 1000
                    Dim SymbVertexEnd_BlockNameArr() As String = Split(OOCDrawFuncPropsA.SymbVertexEnd_BlockName, "|||")
                    Dim SymbVertexEnd_BlockFullPath As String = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, SymbVertexEnd_BlockNameArr(0), OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                    Dim SymbVertexEnd_BlockScale As Scale3d = (New Scale3d(DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000) * OOCDrawFuncPropsA.SymbVertexEnd_Scale)
                    Dim SymbVertexEnd_Valid As Boolean = (Not SymbVertexEnd_BlockFullPath Is Nothing AndAlso SymbVertexEnd_BlockFullPath.Length > 0 AndAlso OOCDrawFuncPropsA.SymbVertexEnd_Scale > 0)
                    Dim SymbVertexEnd_DistFromEnd As Double = OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd * DispRepInfo.DrawScale / 1000
                    ' If neither side is usable after resolution, a message is logged instead;
                    ' model space is opened for write only when something will be inserted.
                    If SymbVertexStart_Valid Or SymbVertexEnd_Valid Then
                        Dim ModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, BrxDATASERVICES.OpenMode.ForWrite)
                        For Each BasePoly As Polyline In BasePolysTotal
                            'Get all current polyline vertexes
                            Dim PolyVertexes As New Point3dCollection
                            ' Stretch points of a polyline are its vertices, in drawing order,
                            ' which the segment walk below relies on.
                            BasePoly.GetStretchPoints(PolyVertexes)
                            Dim IsInnerPoly As Boolean = Not BasePolysArr.Contains(BasePoly)
                            If Not PolyVertexes Is Nothing AndAlso PolyVertexes.Count > 0 Then
                                ' For lines the walk starts at vertex 1, so the first vertex never
                                ' gets a symbol; polygons start at vertex 0.
                                Dim SegStartInd As Integer = 0
                                If GisGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Line Then SegStartInd = 1
                                Dim SegEndInd As Integer = PolyVertexes.Count - 1
                                ' An open line also stops one vertex short of the end, so only
                                ' interior vertices with both an incoming and an outgoing segment
                                ' are visited. A closed line still skips vertex 0 but reaches the
                                ' last vertex and wraps to vertex 0 for its outgoing segment.
                                If GisGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Line AndAlso Not BasePoly.Closed Then SegEndInd = PolyVertexes.Count - 2
                                Dim LineSegment As LineSeg = Nothing
                                Dim LineSegmentNext As LineSeg = Nothing
                                ' Winding direction decides, for polygons, which alignment codes
                                ' flip the symbol by 180 degrees below.
                                Dim ClockWise As Boolean = getClockWise(PolyVertexes)
                                For SegCt As Integer = SegStartInd To SegEndInd
                                    If SegCt > 0 Then
                                        ' LineSegment is the incoming segment ending at the
                                        ' current vertex; at vertex 0 it wraps from vertex
                                        ' SegEndInd, closing the ring for polygons.
                                        LineSegment = New LineSeg(PolyVertexes(SegCt - 1), PolyVertexes(SegCt))
                                    Else
                                        LineSegment = New LineSeg(PolyVertexes(SegEndInd), PolyVertexes(SegCt))
                                    End If
                                    ' LineSegmentNext is the outgoing segment starting at the
                                    ' current vertex; at the last vertex it wraps back to vertex
                                    ' 0.
                                    If SegCt < PolyVertexes.Count - 1 Then
                                        LineSegmentNext = New LineSeg(PolyVertexes(SegCt), PolyVertexes(SegCt + 1))
                                    Else
                                        LineSegmentNext = New LineSeg(PolyVertexes(SegCt), PolyVertexes(0))
                                    End If

                                    'Symbol segstart
                                    If SymbVertexStart_Valid Then
                                        ' The outgoing segment must exceed the minimum segment
                                        ' size and also the scaled offset distance, so the shifted
                                        ' symbol still lies on the segment. The minimum size is
                                        ' compared unscaled, while the distance is scaled by
                                        ' DrawScale/1000.
                                        If LineSegmentNext.Length > OOCDrawFuncPropsA.SymbVertexStart_SegMinSize AndAlso
                                           LineSegmentNext.Length > OOCDrawFuncPropsA.SymbVertexStart_DistFromStart * DispRepInfo.DrawScale / 1000 Then
                                            ' The minimum turn angle is configured in degrees and
                                            ' converted to radians; for example 10 degrees becomes
                                            ' about 0.1745, and straighter vertices are skipped.
                                            If LineSegment.AngleDiff2(LineSegmentNext) >= OOCDrawFuncPropsA.SymbVertexStart_SegMinAngle * Math.PI / 180 Then
                                                'Get symbol angle
                                                Dim SymbolAngle As Double = 0
                                                ' Angle type 0 follows the outgoing segment
                                                ' direction, type 1 uses half the turn between the
                                                ' two segments added to the outgoing direction, and
                                                ' type 2 starts from zero.
                                                Select Case OOCDrawFuncPropsA.SymbVertexStart_AngleType
                                                    Case 0 'Fixed
                                                        Dim AngleOffset As Double = 0
                                                        If GisGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Polygon Then
                                                            ' For polygons, alignment 4 flips the symbol on
                                                            ' clockwise rings and alignment 3 on
                                                            ' counter-clockwise rings; for lines, alignment 1
                                                            ' flips it.
                                                            If ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = 4 Then AngleOffset = Math.PI
                                                            If Not ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = 3 Then AngleOffset = Math.PI
                                                        Else
                                                            If OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = 1 Then AngleOffset = Math.PI
                                                        End If
                                                        SymbolAngle = LineSegmentNext.Angle + AngleOffset
                                                    Case 1 'Rotational
                                                        ' Rotational starts flipped by pi; alignment 0 keeps
                                                        ' that flip, while the listed alignment and winding
                                                        ' combinations drop it to 0.
                                                        Dim AngleOffset As Double = Math.PI
                                                        If OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment <> 0 Then
                                                            If GisGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Polygon Then
                                                                If ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = 3 Then AngleOffset = 0
                                                                If Not ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = 4 Then AngleOffset = 0
                                                            Else
                                                                If OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = 2 Then AngleOffset = 0
                                                            End If
                                                        End If
                                                        ' Adds half of the turn reported by AngleDiff to the
                                                        ' outgoing direction to orient the symbol between
                                                        ' the two segments.
                                                        SymbolAngle = LineSegmentNext.Angle + LineSegment.AngleDiff(LineSegmentNext) / 2 + AngleOffset
                                                    Case 2 'Zero
                                                        SymbolAngle = 0
                                                End Select
                                                ' The configured extra angle in degrees is added
                                                ' together with a further pi for start symbols. For
                                                ' example, type Zero with 90 degrees gives 0 + pi/2
                                                ' + pi = 3pi/2. End symbols do not get this extra
                                                ' pi.
                                                SymbolAngle += OOCDrawFuncPropsA.SymbVertexStart_Angle * Math.PI / 180 + Math.PI
                                                'Get symbol vertex
                                                Dim SymbolVertex As Point3d
                                                SymbolVertex = PolyVertexes(SegCt)
                                                ' A non-zero distance moves the insertion point
                                                ' forward along the outgoing segment. For example,
                                                ' distance 2 at DrawScale 500 moves it 1 drawing
                                                ' unit from the vertex.
                                                If OOCDrawFuncPropsA.SymbVertexStart_DistFromStart <> 0 Then
                                                    SymbolVertex =
                                                        TORTERIOAcadConn.TORTERIOAcTools.getPolarPoint(SymbolVertex, OOCDrawFuncPropsA.SymbVertexStart_DistFromStart * DispRepInfo.DrawScale / 1000, LineSegmentNext.Angle)
                                                End If
                                                Dim TmpBlIns As BlockReference
                                                ' The block reference is created in model space at
                                                ' the computed point, scale and rotation; the full
                                                ' name array is passed so the insert can use the
                                                ' parts after the first.
                                                TmpBlIns = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, ModelSpace, SymbolVertex, SymbVertexStart_BlockScale, SymbolAngle, DispRepInfo.DrawScale, SymbVertexStart_BlockNameArr)
                                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, TmpBlIns, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                                ' When exploding is off, the block reference itself
                                                ' is the only entity reported; otherwise its
                                                ' exploded pieces take its place.
                                                Dim ExplodedEntCol As New DBObjectCollection
                                                If OOCDrawFuncPropsA.EntExplode Then
                                                    ExplodedEntCol = TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, TmpBlIns)
                                                Else
                                                    ExplodedEntCol.Add(TmpBlIns)
                                                End If
                                                If Not ExplodedEntCol Is Nothing AndAlso ExplodedEntCol.Count > 0 Then
                                                    Dim ObjGeomInfo As OOCAcad.OOCGeomInfo = Nothing
                                                    ' Each reported entity gets its own clone of the
                                                    ' object's geometry info, so records do not share
                                                    ' state. Each record is marked as a geometry display
                                                    ' with the configured final draw order.
                                                    For Each AcadObj As DBObject In ExplodedEntCol
                                                        OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, AcadObj, OOCDrawFuncPropsA)
                                                        ObjGeomInfo = GisGeomInfo.Clone
                                                        ObjGeomInfo.AcadEnt = AcadObj
                                                        ObjGeomInfo.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                                        ObjGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                                        ' Base handles are only overwritten when a
                                                        ' PolyInsideStr was supplied; otherwise the value
                                                        ' cloned from GisGeomInfo is kept.
                                                        If Not PolyInsideStr Is Nothing Then ObjGeomInfo.DispRepBaseHandles = PolyInsideStr
                                                        ReturnCol.Add(ObjGeomInfo)
                                                    Next
                                                End If
                                                ' After exploding, the original block reference is
                                                ' erased so only the pieces remain in the drawing.
                                                If Not TmpBlIns Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                                                    TmpBlIns.Erase()
                                                    TmpBlIns.Dispose()
                                                End If
                                            End If
                                        End If
                                    End If

                                    'Symbol segend
                                    If SymbVertexEnd_Valid Then
                                        ' End symbols test the incoming segment instead, since
                                        ' they sit before the vertex along the segment that
                                        ' arrives at it.
                                        If LineSegment.Length > OOCDrawFuncPropsA.SymbVertexEnd_SegMinSize AndAlso
                                           LineSegment.Length > OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd * DispRepInfo.DrawScale / 1000 Then
                                            ' Same turn test as for start symbols, using the end
                                            ' symbol's own minimum angle.
                                            If LineSegment.AngleDiff2(LineSegmentNext) >= OOCDrawFuncPropsA.SymbVertexEnd_SegMinAngle * Math.PI / 180 Then
                                                'Get symbol angle
                                                Dim SymbolAngle As Double = 0
                                                Select Case OOCDrawFuncPropsA.SymbVertexEnd_AngleType
                                                    Case 0 'Fixed
                                                        Dim AngleOffset As Double = 0
                                                        If GisGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Polygon Then
                                                            ' For fixed end symbols the flip rules mirror the
                                                            ' start side. On polygons, alignment 3 flips
                                                            ' clockwise rings and alignment 4 counter-clockwise
                                                            ' ones; on lines, alignment 2 flips. The base
                                                            ' direction is the incoming segment.
                                                            If ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = 3 Then AngleOffset = Math.PI
                                                            If Not ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = 4 Then AngleOffset = Math.PI
                                                        Else
                                                            If OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = 2 Then AngleOffset = Math.PI
                                                        End If
                                                        SymbolAngle = LineSegment.Angle + AngleOffset
                                                    Case 1 'Rotational
                                                        ' Rotational end symbols use the same drop-to-zero
                                                        ' rules as the start side, but the half-turn comes
                                                        ' from AngleDiff taken from the outgoing segment
                                                        ' toward the incoming one.
                                                        Dim AngleOffset As Double = Math.PI
                                                        If OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment <> 0 Then
                                                            If GisGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Polygon Then
                                                                If ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = 3 Then AngleOffset = 0
                                                                If Not ClockWise AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = 4 Then AngleOffset = 0
                                                            Else
                                                                If OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = 2 Then AngleOffset = 0
                                                            End If
                                                        End If
                                                        SymbolAngle = LineSegment.Angle + LineSegmentNext.AngleDiff(LineSegment) / 2 + AngleOffset
                                                    Case 2 'Zero
                                                        SymbolAngle = 0
                                                End Select
                                                ' Only the configured angle in degrees is added
                                                ' here, without the extra pi that start symbols
                                                ' receive.
                                                SymbolAngle += OOCDrawFuncPropsA.SymbVertexEnd_Angle * Math.PI / 180
                                                'Get symbol vertex
                                                Dim SymbolVertex As Point3d
                                                SymbolVertex = PolyVertexes(SegCt)
                                                ' The negative distance moves the insertion point
                                                ' backwards along the incoming segment, placing the
                                                ' symbol before the vertex rather than after it.
                                                If OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd <> 0 Then
                                                    SymbolVertex =
                                                        TORTERIOAcadConn.TORTERIOAcTools.getPolarPoint(SymbolVertex, -1 * OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd * DispRepInfo.DrawScale / 1000, LineSegment.Angle)
                                                End If
                                                Dim TmpBlIns As BlockReference
                                                ' End symbols use their own block name array and
                                                ' scale but otherwise follow the same insert,
                                                ' property, explode and report steps as start
                                                ' symbols.
                                                TmpBlIns = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, ModelSpace, SymbolVertex, SymbVertexEnd_BlockScale, SymbolAngle, DispRepInfo.DrawScale, SymbVertexEnd_BlockNameArr)
                                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, TmpBlIns, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                                Dim ExplodedEntCol As New DBObjectCollection
                                                If OOCDrawFuncPropsA.EntExplode Then
                                                    ExplodedEntCol = TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, TmpBlIns)
                                                Else
                                                    ExplodedEntCol.Add(TmpBlIns)
                                                End If
                                                If Not ExplodedEntCol Is Nothing AndAlso ExplodedEntCol.Count > 0 Then
                                                    Dim ObjGeomInfo As OOCAcad.OOCGeomInfo = Nothing
                                                    For Each AcadObj As DBObject In ExplodedEntCol
                                                        OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, AcadObj, OOCDrawFuncPropsA)
                                                        ObjGeomInfo = GisGeomInfo.Clone
                                                        ObjGeomInfo.AcadEnt = AcadObj
                                                        ObjGeomInfo.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                                        ObjGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                                        If Not PolyInsideStr Is Nothing Then ObjGeomInfo.DispRepBaseHandles = PolyInsideStr
                                                        ReturnCol.Add(ObjGeomInfo)
                                                    Next
                                                End If
                                                ' As on the start side, the unexploded reference is
                                                ' removed once its pieces have been reported.
                                                If Not TmpBlIns Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                                                    TmpBlIns.Erase()
                                                    TmpBlIns.Dispose()
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' Reached when names were given but neither block resolved to a path with
                        ' a positive scale; both configured names are logged.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockname not found or not defined (BlockName on SegStart:'" & OOCDrawFuncPropsA.SymbVertexStart_BlockName & "', on SegEnd:'" & OOCDrawFuncPropsA.SymbVertexEnd_BlockName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            End If
        Else
            ' Reached when both block names are empty or Nothing.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockname not found or not defined (BlockName on SegStart:'" & OOCDrawFuncPropsA.SymbVertexStart_BlockName & "', on SegEnd:'" & OOCDrawFuncPropsA.SymbVertexEnd_BlockName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        ' Returns every record gathered so far, including any collected before a suppressed error.
        Return ReturnCol

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Draws hatched bands along the offset outer boundaries and islands and returns one
    ''' geometry-info record per hatch, or per exploded piece of a hatch. Nothing is drawn unless a
    ''' positive band width is configured.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_Band(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                ByRef TrAct As Transaction, ByRef GisGeomInfo As OOCAcad.OOCGeomInfo, ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                ByRef DispRepInfo As OOCAcad.LstItemDispRep, ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                ByRef BasePolys As DBObjectCollection, ByRef BasePolysIslands As DBObjectCollection,
                                ByRef OffSetToOuterSign As Double, ByRef PolyInsideStr As String) As Collection
        Dim ReturnCol As New Collection

        On Error Resume Next

        ' A zero or negative width skips all drawing and returns an empty collection.
        If OOCDrawFuncPropsA.Width > 0 Then
            ' The first pass uses the outer sign; the second pass negates it so island bands are
            ' offset in the opposite direction.
            Dim BandOffset As Double = OffSetToOuterSign
            Dim BandOuter As Boolean = True
            Dim ModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, BrxDATASERVICES.OpenMode.ForWrite)
            ' The loop runs exactly two passes, first over BasePolys and then over
            ' BasePolysIslands, with the flag switched at the bottom.
            Do
                Dim ThisBasePolys As DBObjectCollection = Nothing
                If BandOuter Then
                    ThisBasePolys = BasePolys
                Else
                    ThisBasePolys = BasePolysIslands
                    BandOffset = -1 * OffSetToOuterSign
                End If
                ' A missing or empty polyline set for a pass simply skips that pass.
                If Not ThisBasePolys Is Nothing AndAlso ThisBasePolys.Count > 0 Then
                    Dim BandOffsetHatches As DBObjectCollection = Nothing
                    ' The helper builds the band hatches for this pass's polylines; a False result
                    ' leaves the pass without output.
                    If prepareOffsetBandHatches(KernelConnDoc, TrAct, ModelSpace, ThisBasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, BandOffset, BandOffsetHatches) Then
                        If Not BandOffsetHatches Is Nothing AndAlso BandOffsetHatches.Count > 0 Then
                            For Each ThisBandOffsetHatch As Hatch In BandOffsetHatches
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, ThisBandOffsetHatch, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                ' The error state is cleared immediately before appending, so the
                                ' check below reflects only this append under resumed errors.
                                Err.Clear()
                                Dim DODwg As ObjectId = ModelSpace.AppendEntity(ThisBandOffsetHatch)
                                ' The hatch is registered with the transaction only when it
                                ' actually landed in model space with a valid id.
                                If DODwg.IsValid AndAlso Err.Number = 0 Then
                                    TrAct.AddNewlyCreatedDBObject(ThisBandOffsetHatch, True)
                                    Dim ExplodedEntCol As New DBObjectCollection
                                    ' Solid hatches are never exploded, even with exploding on;
                                    ' other patterns are broken into their pieces when exploding
                                    ' is configured.
                                    If OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                                        ExplodedEntCol = TORTERIOAcadConn.TORTERIOAcTools.HatchExplode(TrAct, KernelConnDoc.AcadDocDB, ThisBandOffsetHatch)
                                    Else
                                        ExplodedEntCol.Add(ThisBandOffsetHatch)
                                    End If
                                    If Not ExplodedEntCol Is Nothing AndAlso ExplodedEntCol.Count > 0 Then
                                        Dim ObjGeomInfo As OOCAcad.OOCGeomInfo = Nothing
                                        For Each AcadObj As DBObject In ExplodedEntCol
                                            ' A display order of 0 is replaced by 1, so every band
                                            ' entity gets an explicit draw order.
                                            Dim DispOrder As Integer = IIf(OOCDrawFuncPropsA.DispOrder = 0, 1, OOCDrawFuncPropsA.DispOrder)
                                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, AcadObj, DispOrder)
                                            ' Each entity gets its own cloned record, marked as a
                                            ' geometry display with the final draw order and, when
                                            ' supplied, the inside-polygon handles.
                                            ObjGeomInfo = GisGeomInfo.Clone
                                            ObjGeomInfo.AcadEnt = AcadObj
                                            ObjGeomInfo.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                            ObjGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                            If Not PolyInsideStr Is Nothing Then ObjGeomInfo.DispRepBaseHandles = PolyInsideStr
                                            ReturnCol.Add(ObjGeomInfo)
                                        Next
                                    End If
                                    ' The same condition as the explode decision, so only an
                                    ' exploded hatch is erased and a solid or unexploded hatch
                                    ' stays in the drawing.
                                    If Not ThisBandOffsetHatch Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                                        ThisBandOffsetHatch.Erase()
                                        ThisBandOffsetHatch.Dispose()
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                ' After the outer pass the flag switches to islands; after the island pass the
                ' loop ends.
                If BandOuter Then
                    BandOuter = False
                Else
                    Exit Do
                End If
            Loop
        End If
        ' Returns all records gathered across both passes, empty when the width is not positive or
        ' nothing could be drawn.
        Return ReturnCol

        On Error GoTo 0
    End Function

End Class
