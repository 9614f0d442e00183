' Builds 3D extrusion geometry for one kernel geometry object and returns one geometry-info record
' for each entity it creates. The geometry is vertical wall meshes along the offset outlines and,
' for unsegmented polygon themes, horizontal top regions. All work runs only when the drawing info
' enables 3D display-rep updates. It then collects optional segmentation points from another
' theme, offsets the outer and island outlines, reads the bottom and height values, and can sample
' a terrain model for elevations. Each outline becomes a PolyFaceMesh whose vertices alternate
' between bottom and top points. Everything is appended to model space inside the caller's
' transaction, so committing or aborting that transaction decides whether the entities persist.
Option Explicit On

Imports HMap

Imports Bricscad.ApplicationServices

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.BoundaryRepresentation

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.OOC.OOCKernel

Partial Public Class OOCDrawFunc

    ' =========================================================================================
    '       Build Geoms of OOC-Single-Objects/OOC-DispReps (Ablaufgruppe) by OOCGeoms of Kernel
    ' =========================================================================================
    Private Shared Function OOCDrawObjectSingle_Extrude(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, _
                                                        ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                                        ByRef GisGeomInfo As TORTERIO.OOC.OOCAcad.OOCGeomInfo, _
                                                        ByRef KernelGeomObj As OOCGeom.OOCGeomBase, _
                                                        ByRef DispRepInfo As OOCAcad.LstItemDispRep, _
                                                        ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                                        ByVal DrawFuncID As Integer, _
                                                        ByRef BasePolys As Teigha.DatabaseServices.DBObjectCollection, _
                                                        ByRef BasePolysIslands As Teigha.DatabaseServices.DBObjectCollection, _
                                                        ByRef OffSetToOuterSign As Double, _
                                                        ByVal DispRepScale As Double) As Microsoft.VisualBasic.Collection
        ' Result collection, returned instead of Nothing; it stays empty when the update flag is
        ' off, segmentation yields no points, offset preparation fails, the height evaluates to
        ' zero, or an exception stops processing before the final loop.
        Dim retCollGeom As New Microsoft.VisualBasic.Collection

        ' The drawing-level flag gates all 3D work; this CBool conversion sits outside the Try
        ' below, so a stored value that cannot be converted to Boolean raises to the caller.
        If CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) Then
            Try

                ' === Koordinaten für Stützpunkte ermitteln
                Dim StretchPnts As Teigha.Geometry.Point3dCollection = Nothing
                ' Segmentation mode: with a segment base theme configured and a polygon geometry,
                ' that theme's arc vertices inside the polygon become StretchPnts, which later
                ' pull each wall's top vertex toward the nearest segmentation point.
                If OOCDrawFuncPropsA.SegBaseThemeID > 0 Then
                    ' === Falls geometrisches Segmentieren, dann Stützpunkte aus erstem Abschnitt verwenden
                    If GisGeomInfo.OOCThemeGeomType = OOCGeomTypes.GEOM_Polygon Then

                        ' The kernel returns the segmentation theme's arcs lying in this polygon;
                        ' the cast to OOCGeomPoly relies on the polygon check just above.
                        Dim ThemeArcs As TORTERIOArray = KernelConnDoc.Kernel_GetArcsInPolygon(CType(KernelGeomObj, OOCGeom.OOCGeomPoly), OOCDrawFuncPropsA.SegBaseThemeID, False)
                        If Not ThemeArcs Is Nothing AndAlso ThemeArcs.Count > 0 Then
                            StretchPnts = New Teigha.Geometry.Point3dCollection
                            For Each ThemeArc As OOCGeom.OOCGeomArc In ThemeArcs
                                If Not ThemeArc.Vertizes Is Nothing AndAlso ThemeArc.Vertizes.Count > 0 Then
                                    For Each ThemeArcVert As OOCGeom.OOCGeomBaseXYZR In ThemeArc.Vertizes
                                        Dim NewPnt As New Teigha.Geometry.Point3d(ThemeArcVert.X, ThemeArcVert.Y, 0)
                                        ' Points are flattened to Z = 0 and already collected
                                        ' points are skipped, so an endpoint shared by two arcs is
                                        ' stored once.
                                        If Not StretchPnts.Contains(NewPnt) Then StretchPnts.Add(NewPnt)
                                    Next
                                End If
                            Next
                            ' An empty result is normalized to Nothing so the check below treats
                            ' "no segmentation points" in one way.
                            If StretchPnts.Count = 0 Then StretchPnts = Nothing
                        End If
                    End If
                End If
                ' Geometry is built either without segmentation or with at least one segmentation
                ' point; a configured segmentation theme that yields no points, including any
                ' non-polygon geometry, produces nothing and returns an empty collection.
                If OOCDrawFuncPropsA.SegBaseThemeID <= 0 OrElse Not StretchPnts Is Nothing Then

                    ' === Offset
                    Dim OffSetDblToOuterSign As Double = OffSetToOuterSign
                    Dim PolysOffset1 As Teigha.DatabaseServices.DBObjectCollection = Nothing
                    Dim PolysOffset2 As Teigha.DatabaseServices.DBObjectCollection = Nothing
                    Dim PolysOffsetIslands As Teigha.DatabaseServices.DBObjectCollection = Nothing
                    Dim PolysOffsetIslandsCreated As Boolean = False
                    ' PrepareOffset is a running success flag: each later stage runs only while it
                    ' is still True, and a zero extrusion height also switches it off.
                    Dim PrepareOffset As Boolean = True

                    ' === Base polyline of the geometry
                    Dim BasePolyAsPline As Teigha.DatabaseServices.Polyline = createPLineFromVertArr(KernelGeomObj.Vertizes, KernelConnDoc.Tolerance)

                    ' The polyline from the kernel vertices is only used to confirm that a valid
                    ' outline exists and to sample terrain along it; the walls themselves come
                    ' from the offset polylines.
                    PrepareOffset = Not BasePolyAsPline Is Nothing
                    ' Outer outlines are offset with the configured sign into PolysOffset1; a
                    ' False return stops all further geometry for this object.
                    If PrepareOffset Then PrepareOffset = prepareOffsetPolys(KernelConnDoc, BasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, OffSetDblToOuterSign, PolysOffset1, 1.0#)
                    If PrepareOffset Then
                        ' Island outlines are offset with the negated sign, so they shift opposite
                        ' to the outer outline; without islands PolysOffset2 stays Nothing and the
                        ' second bodies set is skipped.
                        If Not BasePolysIslands Is Nothing AndAlso BasePolysIslands.Count > 0 Then PrepareOffset = prepareOffsetPolys(KernelConnDoc, BasePolysIslands, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, (-1.0#) * OffSetDblToOuterSign, PolysOffset2, 1.0#)
                    End If

                    Dim DgmID As Teigha.DatabaseServices.ObjectId
                    Dim DgmMinELev As Double = 0
                    Dim DgmMaxELev As Double = 0
                    Dim DgmPntsFound As Boolean = False
                    ' Terrain is consulted only when the document has terrain enabled and the base
                    ' height is not absolute, because absolute heights never use terrain
                    ' elevations.
                    Dim UseDgm As Boolean = KernelConnDoc.DgmEnabled AndAlso Not OOCDrawFuncPropsA.ThreeDBaseHeightType = OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HT_Abs
                    If PrepareOffset AndAlso UseDgm Then

                        Dim DgmName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString
                        If Not DgmName Is Nothing AndAlso DgmName.Length > 0 Then
                            ' The terrain used is the first one found in model space; the
                            ' configured name is only checked for being non-empty and is not
                            ' passed on.
                            DgmID = HMapDGM.getDgmFirstInModelspace(TrAct, KernelConnDoc.AcadDoc)
                            If DgmID.IsValid Then

                                Dim CurveWithDgmPnts As Teigha.Geometry.Point3dCollection = OOCDrawObjectSingle_getDgmPntsAlongPolyline(KernelConnDoc, TrAct, BasePolyAsPline, DgmID)
                                If Not CurveWithDgmPnts Is Nothing AndAlso CurveWithDgmPnts.Count > 0 Then

                                    ' Min and max start at opposite extremes so the first sample
                                    ' sets both; e.g. sampled Z values 101.2, 99.8 and 104.0 give
                                    ' DgmMinELev 99.8 and DgmMaxELev 104.0. If nothing is sampled
                                    ' both keep their initial 0, so min/mid/max heights start from
                                    ' a zero base.
                                    DgmMinELev = Double.MaxValue
                                    DgmMaxELev = Double.MinValue
                                    For Each DgmOrdObj As Object In CurveWithDgmPnts
                                        Dim DgmPtWithElev As Teigha.Geometry.Point3d = CType(DgmOrdObj, Teigha.Geometry.Point3d)
                                        If DgmPtWithElev.Z < DgmMinELev Then DgmMinELev = DgmPtWithElev.Z
                                        If DgmPtWithElev.Z > DgmMaxELev Then DgmMaxELev = DgmPtWithElev.Z
                                    Next
                                    DgmPntsFound = True

                                End If
                            Else
                                ' A missing terrain is reported as critical, but processing
                                ' continues: CreateExtrBodiesUsingDGM becomes False and
                                ' min/mid/max heights use the zero defaults.
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Gelände vorhanden)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False)
                            End If
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Geländename vorhanden)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.WarningLow, False)
                        End If
                    End If
                    ' DgmID is only assigned when a terrain name exists; otherwise it keeps its
                    ' default, invalid value, and per-section terrain sampling in the loop below
                    ' is disabled.
                    Dim CreateExtrBodiesUsingDGM As Boolean = UseDgm AndAlso DgmID.IsValid ' indicates, whether it is possible to create extrusion bodies

                    ' === Value of AddValue for BaseHeight
                    Dim PropExtrBottomAddValue As Double = 0
                    If PrepareOffset Then
                        ' Errors while reading the bottom add value are swallowed, leaving it at 0
                        ' so the body still gets built.
                        Try
                            Dim PropExtrBottomAddValueStr As String = OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr
                            ' A value containing "=" is a formula: everything from the first "="
                            ' on, the "=" included, goes to the kernel formula evaluator along
                            ' with the object's attributes and the display-rep scale.
                            If PropExtrBottomAddValueStr.IndexOf("=") >= 0 Then
                                Dim ZValueFormula As String = PropExtrBottomAddValueStr.Substring(PropExtrBottomAddValueStr.IndexOf("="))
                                ' The evaluator returns text; commas become dots before Val, so a
                                ' result of "1,25" yields 1.25 instead of stopping at the comma
                                ' and giving 1.
                                PropExtrBottomAddValue = Val(KernelConnDoc.Kernel_FormulaEval(ZValueFormula, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Replace(",", "."))
                            Else
                                ' Plain values accept a comma as the decimal separator; Val reads
                                ' only the leading numeric part, so "0,5 m" becomes 0.5 and
                                ' non-numeric text becomes 0.
                                PropExtrBottomAddValue = Val(PropExtrBottomAddValueStr.Replace(",", "."))
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    ' === Get Value for Extrusion-Height (from Attributes or by Formula)
                    Dim PropExtrHeightAddValue As Double = 0
                    If PrepareOffset Then
                        Dim PropExtrHeightAddValueStr As String = OOCDrawFuncPropsA.ThreeDExtrusionHeightStr
                        ' The extrusion height is read like the bottom add value but without a
                        ' local Try, so a failing formula here is caught by the outer handler and
                        ' ends processing of the whole object.
                        If PropExtrHeightAddValueStr.IndexOf("=") >= 0 Then
                            Dim ZValueFormula As String = PropExtrHeightAddValueStr.Substring(PropExtrHeightAddValueStr.IndexOf("="))
                            PropExtrHeightAddValue = Val(KernelConnDoc.Kernel_FormulaEval(ZValueFormula, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Replace(",", "."))
                        Else
                            PropExtrHeightAddValue = Val(PropExtrHeightAddValueStr.Replace(",", "."))
                        End If
                        ' A zero height would give flat walls, so it cancels all geometry for this
                        ' object; negative heights are kept and make the top lie below the bottom.
                        If PropExtrHeightAddValue = 0.0# Then PrepareOffset = False
                    End If

                    ' === INNERBODIES Daten für Extrusion erstellen
                    Dim BaseBodiesInnerDBColl As New Teigha.DatabaseServices.DBObjectCollection
                    If PrepareOffset AndAlso Not PolysOffset1 Is Nothing AndAlso PolysOffset1.Count > 0 Then
                        ' Model space is opened for write once and reused for every mesh and
                        ' region appended in both bodies sets.
                        Dim blkTblRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite) ' Schreibrechte ansonsten geht das Erstellen des UnionRegions nicht!
                        ' Set 0 walks the outer offset outlines and set 1 the island offset
                        ' outlines; both produce the same wall meshes, but only set 0 can get top
                        ' regions.
                        For BodiesSet As Integer = 0 To 1
                            ' === Bodiessets der beiden offsetpolys erstellen == Segmentation based on StretchPnts/GeomPoly
                            Dim CurPolys As Teigha.DatabaseServices.DBObjectCollection
                            Select Case BodiesSet
                                Case 0
                                    CurPolys = PolysOffset1
                                Case Else
                                    CurPolys = PolysOffset2
                            End Select
                            If Not CurPolys Is Nothing AndAlso CurPolys.Count > 0 Then
                                For Each CurPoly As Teigha.DatabaseServices.Polyline In CurPolys

                                    ' === Create PolyFaceMesh
                                    Dim BaseBodyPolyFaceInner As New Teigha.DatabaseServices.PolyFaceMesh
                                    ' The mesh goes into model space and the transaction before
                                    ' any vertex is appended, because PolyFaceMesh vertices and
                                    ' face records can only be appended to a mesh that is already
                                    ' in the database; the failure paths below erase it again.
                                    blkTblRec.AppendEntity(BaseBodyPolyFaceInner)
                                    ' === Add the object to the transaction
                                    TrAct.AddNewlyCreatedDBObject(BaseBodyPolyFaceInner, True)

                                    Try

                                        ' ===< BotomZElev of BaseBody
                                        Dim CurBaseBodyBottomZElev As Double
                                        Dim CurBaseBodyTopZElev As Double

                                        ' === If using the terrain and section-based heights
                                        ' then insert precalculated Z-Values of Dgm
                                        Dim PolyStretchPnts As Teigha.Geometry.Point3dCollection = New Teigha.Geometry.Point3dCollection
                                        ' For per-section terrain heights the outline is resampled
                                        ' against the terrain, so each point carries its own
                                        ' ground Z.
                                        If CreateExtrBodiesUsingDGM AndAlso OOCDrawFuncPropsA.ThreeDBaseHeightType = OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HTEval_Abschnitte Then
                                            PolyStretchPnts = OOCDrawObjectSingle_getDgmPntsAlongPolyline(KernelConnDoc, TrAct, CurPoly, DgmID)
                                        Else
                                            ' Otherwise the polyline's own stretch points are
                                            ' used; in the fixed-height modes their Z is ignored,
                                            ' while per-section mode without terrain uses it as
                                            ' the base.
                                            CurPoly.GetStretchPoints(PolyStretchPnts)
                                        End If

                                        If Not PolyStretchPnts Is Nothing AndAlso PolyStretchPnts.Count > 0 Then

                                            ' === Set Order of Points depending on Option, whether to return hte body at the inner- or outer-side
                                            If OffSetDblToOuterSign > 0 AndAlso BodiesSet = 0 Then
                                                ' Reversing the point order reverses the winding of
                                                ' every wall face and so flips the side the faces
                                                ' point to; the outer set is reversed for a positive
                                                ' sign.
                                                Dim PolyPnts As New Teigha.Geometry.Point3dCollection
                                                For idx As Integer = PolyStretchPnts.Count - 1 To 0 Step -1
                                                    PolyPnts.Add(PolyStretchPnts.Item(idx))
                                                Next
                                                PolyStretchPnts = PolyPnts
                                                ' === Important: Rueckwaertsrichtung nur fuer BaseBodyPolyFace beibehalten ==> NICHT fuer OffsetPolyFaceMesh!
                                            ElseIf OffSetDblToOuterSign < 0 AndAlso BodiesSet = 0 Then

                                            ElseIf OffSetDblToOuterSign > 0 AndAlso BodiesSet = 1 Then

                                            ElseIf OffSetDblToOuterSign < 0 AndAlso BodiesSet = 1 Then
                                                ' Island outlines are reversed for a negative sign,
                                                ' the mirror case of the outer set, because the
                                                ' islands were offset with the negated sign.
                                                Dim PolyPnts As New Teigha.Geometry.Point3dCollection
                                                For idx As Integer = PolyStretchPnts.Count - 1 To 0 Step -1
                                                    PolyPnts.Add(PolyStretchPnts.Item(idx))
                                                Next
                                                PolyStretchPnts = PolyPnts
                                            End If

                                            Dim CurPolyVert As Teigha.DatabaseServices.PolyFaceMeshVertex = Nothing
                                            Dim CurPolyFaceRecord As Teigha.DatabaseServices.FaceRecord = Nothing
                                            Dim CurPoint3d As New Teigha.Geometry.Point3d

                                            ' Dem Absolute zuweisen
                                            Select Case OOCDrawFuncPropsA.ThreeDBaseHeightType
                                                ' Fixed modes compute one bottom and top for the
                                                ' whole outline. Example with terrain min 100, max
                                                ' 110, bottom add 0.5 and height 3: Min gives 100.5
                                                ' to 103.5, Mid gives 105.5 to 108.5, Max gives
                                                ' 110.5 to 113.5.
                                                Case OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HT_Min
                                                    ' ===< BottomZElev of BaseBody
                                                    CurBaseBodyBottomZElev = DgmMinELev + PropExtrBottomAddValue
                                                    CurBaseBodyTopZElev = DgmMinELev + PropExtrBottomAddValue + PropExtrHeightAddValue
                                                Case OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HT_Mid
                                                    CurBaseBodyBottomZElev = (DgmMaxELev + DgmMinELev) / 2 + PropExtrBottomAddValue
                                                    CurBaseBodyTopZElev = (DgmMaxELev + DgmMinELev) / 2 + PropExtrBottomAddValue + PropExtrHeightAddValue
                                                Case OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HT_Max
                                                    CurBaseBodyBottomZElev = DgmMaxELev + PropExtrBottomAddValue
                                                    CurBaseBodyTopZElev = DgmMaxELev + PropExtrBottomAddValue + PropExtrHeightAddValue
                                                Case OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HT_Abs
                                                    ' Absolute mode ignores terrain and uses the add
                                                    ' value as the bottom itself, e.g. add 12 with
                                                    ' height 3 gives 12 to 15.
                                                    CurBaseBodyBottomZElev = PropExtrBottomAddValue
                                                    CurBaseBodyTopZElev = PropExtrBottomAddValue + PropExtrHeightAddValue
                                                ' Per-section mode sets the elevations for each
                                                ' point inside the loop below instead of here.
                                                Case OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HTEval_Abschnitte
                                                Case OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HTEval_HoehenBez
                                            End Select
                                            For StretchPntsIdx As Integer = 0 To PolyStretchPnts.Count - 1
                                                CurPoint3d = PolyStretchPnts.Item(StretchPntsIdx)
                                                ' === Z-Values if not fix
                                                If OOCDrawFuncPropsA.ThreeDBaseHeightType = OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HTEval_Abschnitte Then
                                                    ' Each point's own Z, from a terrain sample or the
                                                    ' polyline elevation, becomes its base; e.g. Z 98.4
                                                    ' with add 0.5 and height 3 gives bottom 98.9 and
                                                    ' top 101.9.
                                                    CurBaseBodyBottomZElev = CurPoint3d.Z + PropExtrBottomAddValue
                                                    CurBaseBodyTopZElev = CurPoint3d.Z + PropExtrBottomAddValue + PropExtrHeightAddValue
                                                End If

                                                ' === BaseBodyPolyFaceInner (Points with BottomElev of BaseBody)
                                                CurPolyVert = New PolyFaceMeshVertex(New Teigha.Geometry.Point3d(CurPoint3d.X, CurPoint3d.Y, CurBaseBodyBottomZElev))
                                                ' Vertices are appended in bottom/top pairs, so
                                                ' point i (0-based) owns mesh vertex 2i+1 (bottom)
                                                ' and 2i+2 (top); the face records below depend on
                                                ' this order.
                                                BaseBodyPolyFaceInner.AppendVertex(CurPolyVert)
                                                TrAct.AddNewlyCreatedDBObject(CurPolyVert, True)

                                                ' === BaseBodyOuterPolyFaceMesh (Points with TopElev of baseBody on each GeomPnt
                                                If StretchPnts Is Nothing Then
                                                    ' Without segmentation the top vertex sits directly
                                                    ' above the bottom one, giving a vertical wall of
                                                    ' the full height.
                                                    CurPolyVert = New PolyFaceMeshVertex(New Teigha.Geometry.Point3d(CurPoint3d.X, CurPoint3d.Y, CurBaseBodyTopZElev))
                                                Else
                                                    ' === The Height of the Wall must be taken into account only once used for the current Vertice
                                                    ' Top Line of the Body must be below the Top-Line of the Curve (the next segmented section)
                                                    Dim NearestPointOnStretchLine As Point3d = getNearestPointInCollection(CurPoint3d, StretchPnts)
                                                    ' With segmentation the top vertex moves to the
                                                    ' nearest segmentation point at top elevation, so
                                                    ' the wall slopes toward the segment line; a flat
                                                    ' line from the current point to that target tests
                                                    ' whether this move would cross an outline.
                                                    Dim LinePnt1 As New Teigha.Geometry.Point3d(CurPoint3d.X, CurPoint3d.Y, 0)
                                                    Dim LinePnt2 As New Teigha.Geometry.Point3d(NearestPointOnStretchLine.X, NearestPointOnStretchLine.Y, 0)

                                                    Dim LineOfExtrHeight As New Teigha.DatabaseServices.Line(LinePnt1, LinePnt2)
                                                    ' === if intersects is a curve is True
                                                    Dim IntersectsCurve As Boolean = False
                                                    ' Search inside the outer outline
                                                    For Each CURVE_A As Teigha.DatabaseServices.Curve In PolysOffset1
                                                        Dim Points_A As Teigha.Geometry.Point3dCollection = getIntersectPoints(LineOfExtrHeight, CURVE_A, Teigha.DatabaseServices.Intersect.OnBothOperands)
                                                        ' Only more than one intersection counts as a
                                                        ' crossing, since the test line starts on the
                                                        ' outline being extruded.
                                                        If Not Points_A Is Nothing AndAlso Points_A.Count > 1 Then IntersectsCurve = True
                                                        If IntersectsCurve = True Then Exit For
                                                    Next
                                                    ' Search inside the inner outline
                                                    If Not IntersectsCurve AndAlso Not PolysOffset2 Is Nothing Then
                                                        For Each CURVE_A As Teigha.DatabaseServices.Curve In PolysOffset2
                                                            Dim Points_A As Teigha.Geometry.Point3dCollection = getIntersectPoints(LineOfExtrHeight, CURVE_A, Teigha.DatabaseServices.Intersect.OnBothOperands)
                                                            If Not Points_A Is Nothing AndAlso Points_A.Count > 1 Then IntersectsCurve = True
                                                            If IntersectsCurve = True Then Exit For
                                                        Next
                                                    End If

                                                    ' If the path to the segmentation point stays clear
                                                    ' of the outlines, the top vertex moves there;
                                                    ' otherwise it collapses onto the bottom vertex, so
                                                    ' that point gets zero height instead of a face that
                                                    ' cuts across a boundary.
                                                    If Not IntersectsCurve Then
                                                        CurPolyVert = New PolyFaceMeshVertex(New Point3d(NearestPointOnStretchLine.X, NearestPointOnStretchLine.Y, CurBaseBodyTopZElev))
                                                    Else
                                                        CurPolyVert = New PolyFaceMeshVertex(New Teigha.Geometry.Point3d(CurPoint3d.X, CurPoint3d.Y, CurBaseBodyBottomZElev))
                                                    End If
                                                    ' The test line is never added to the database, so
                                                    ' it is disposed here directly.
                                                    LineOfExtrHeight.Dispose()
                                                    LineOfExtrHeight = Nothing
                                                End If
                                                BaseBodyPolyFaceInner.AppendVertex(CurPolyVert)
                                                TrAct.AddNewlyCreatedDBObject(CurPolyVert, True)

                                            Next

                                            ' ===< PolyFaceMesh-Surface Innerbody
                                            For CountStretchPnt As Integer = 0 To PolyStretchPnts.Count - 2
                                                ' Each quad joins point i and point i+1: vertices
                                                ' (2i+1, 2i+2, 2i+4, 2i+3) are bottom i, top i, top
                                                ' i+1 and bottom i+1. With 3 points the vertices are
                                                ' 1 to 6 and the faces are (1,2,4,3) and (3,4,6,5);
                                                ' face-record indices are 1-based.
                                                CurPolyFaceRecord = New Teigha.DatabaseServices.FaceRecord(
                                                    (CountStretchPnt * 2) + 1,
                                                    (CountStretchPnt * 2) + 2,
                                                    (CountStretchPnt * 2) + 4,
                                                    (CountStretchPnt * 2) + 3)
                                                BaseBodyPolyFaceInner.AppendFaceRecord(CurPolyFaceRecord)
                                                TrAct.AddNewlyCreatedDBObject(CurPolyFaceRecord, True)
                                            Next
                                            ' A closed outline gets one more quad from the last
                                            ' pair back to the first, with 3 points (5,6,2,1);
                                            ' open outlines leave the wall ends open.
                                            If CurPoly.Closed Then
                                                ' === Close Loop for the PolyFaceMesh
                                                CurPolyFaceRecord = New Teigha.DatabaseServices.FaceRecord(
                                                    ((PolyStretchPnts.Count - 1) * 2) + 1,
                                                    ((PolyStretchPnts.Count - 1) * 2) + 2,
                                                    2,
                                                    1)
                                                BaseBodyPolyFaceInner.AppendFaceRecord(CurPolyFaceRecord)
                                                TrAct.AddNewlyCreatedDBObject(CurPolyFaceRecord, True)
                                            End If

                                            ' The finished mesh is collected for styling and
                                            ' return; top regions created below join the same
                                            ' collection.
                                            BaseBodiesInnerDBColl.Add(BaseBodyPolyFaceInner)

                                            ' ===< Erstelle die PolyFaceMeshes für 3D-Segmentationsgeometrie
                                            '       und füge die Geometrien als Region zum UnionRegion hinzu, um 1. Bodies-Set alle Region zu erhalten (Obergrenze)
                                            If BodiesSet = 0 AndAlso OOCDrawFuncPropsA.ThreeDBaseHeightType <> OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HTEval_Abschnitte AndAlso KernelGeomObj.Theme.Type = AlteVio.KnowledgeServer.OEFeld.enumGeomTypes.Polygon AndAlso StretchPnts Is Nothing Then
                                                ' Top regions are made only for outer outlines of
                                                ' polygon themes with fixed heights and no
                                                ' segmentation, where the wall has one flat top at
                                                ' CurBaseBodyTopZElev; region errors are swallowed,
                                                ' so the walls are still returned without a top.
                                                Try
                                                    Dim BasePolyDBObj As New Teigha.DatabaseServices.DBObjectCollection
                                                    BasePolyDBObj.Add(CurPoly)
                                                    ' A region built from the single offset outline
                                                    ' gives the filled top face; any islands are cut out
                                                    ' of it next.
                                                    Dim BasePolyTopRegions As Teigha.DatabaseServices.DBObjectCollection = Teigha.DatabaseServices.Region.CreateFromCurves(BasePolyDBObj)

                                                    If Not BasePolyTopRegions Is Nothing AndAlso BasePolyTopRegions.Count > 0 Then

                                                        ' === Islands-Region create if not yet created
                                                        If Not PolysOffsetIslandsCreated Then
                                                            ' Island regions are built once from all island
                                                            ' offset outlines and reused for every outer
                                                            ' outline; PolysOffsetIslandsCreated keeps them from
                                                            ' being rebuilt even when the result is empty.
                                                            If Not PolysOffset2 Is Nothing AndAlso PolysOffset2.Count > 0 Then
                                                                PolysOffsetIslands = Teigha.DatabaseServices.Region.CreateFromCurves(PolysOffset2)
                                                            End If
                                                            PolysOffsetIslandsCreated = True
                                                        End If

                                                        ' === Subtract IslandsRegion from BasePolyRegions
                                                        If Not PolysOffsetIslands Is Nothing AndAlso PolysOffsetIslands.Count > 0 Then
                                                            For Each BasePolyTopRegion As Teigha.DatabaseServices.Region In BasePolyTopRegions
                                                                For Each BasePolyIslandRegion As Teigha.DatabaseServices.Region In PolysOffsetIslands
                                                                    ' Each subtraction uses a clone because the Boolean
                                                                    ' operation consumes the region passed to it; using
                                                                    ' the original would leave nothing to subtract from
                                                                    ' the next outer region.
                                                                    Dim IslandRegionCopy As Teigha.DatabaseServices.Region = CType(BasePolyIslandRegion.Clone(), Teigha.DatabaseServices.Region)
                                                                    BasePolyTopRegion.BooleanOperation(Teigha.DatabaseServices.BooleanOperationType.BoolSubtract, IslandRegionCopy)
                                                                    IslandRegionCopy.Dispose()
                                                                Next
                                                            Next
                                                        End If

                                                        ' === Add object and activate Transaction
                                                        For Each BasePolyTopRegion As Teigha.DatabaseServices.Region In BasePolyTopRegions
                                                            ' Regions lie at the elevation of their outline;
                                                            ' displacing by the top elevation lifts them onto
                                                            ' the wall tops, e.g. an outline at Z 0 with top
                                                            ' 108.5 ends at Z 108.5.
                                                            BasePolyTopRegion.TransformBy(Teigha.Geometry.Matrix3d.Displacement(New Teigha.Geometry.Vector3d(0, 0, CurBaseBodyTopZElev)))
                                                            blkTblRec.AppendEntity(BasePolyTopRegion)
                                                            TrAct.AddNewlyCreatedDBObject(BasePolyTopRegion, True)
                                                            BaseBodiesInnerDBColl.Add(BasePolyTopRegion)
                                                        Next
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If

                                        Else
                                            ' With no stretch points the mesh already in model
                                            ' space is erased so no empty mesh stays behind; the
                                            ' loop continues with the next outline.
                                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Extrusion einer Polylinie (Handle: &h" & Hex(GisGeomInfo.ExternalID) & ")", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False)
                                            If Not BaseBodyPolyFaceInner Is Nothing Then
                                                BaseBodyPolyFaceInner.Erase()
                                                BaseBodyPolyFaceInner.Dispose()
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' An exception for one outline is reported and erases only
                                        ' that outline's mesh; the other outlines are still
                                        ' processed.
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Extrusion einer Polylinie (Handle: &h" & Hex(GisGeomInfo.ExternalID) & ")", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False)
                                        If Not BaseBodyPolyFaceInner Is Nothing Then
                                            BaseBodyPolyFaceInner.Erase()
                                            BaseBodyPolyFaceInner.Dispose()
                                        End If
                                    End Try
                                Next
                            End If

                        Next
                    End If

                    ' === Beide Offsetplines zum Flaechennnetz der Basebodies (OuterNets) verbinden
                    '     Verbinden der beiden OffsetPolylinien zu den beiden PolyFaceMeshes
                    '     VOR: The created PolyFaceMesh of the OffsetPLine are not used in the first Realisation
                    '          because +it looks ugly at the end
                    If PrepareOffset AndAlso OOCDrawFuncPropsA.ThreeDBaseHeightType <> OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA.Base3DHeightTypes.EDT_3DBase_HTEval_Abschnitte AndAlso KernelGeomObj.Theme.Type = AlteVio.KnowledgeServer.OEFeld.enumGeomTypes.Polygon AndAlso Not PolysOffset1 Is Nothing AndAlso PolysOffset1.Count > 0 Then

                    End If

                    ' Walls and top regions are handled alike here: each gets default properties
                    ' and draw order, then becomes one result record.
                    If PrepareOffset AndAlso Not BaseBodiesInnerDBColl Is Nothing AndAlso BaseBodiesInnerDBColl.Count > 0 Then

                        ' === Colligate Outerbodies (Offset-Bodies) and Basebodies (Face-Bodies) to one geometry
                        ' === Colligate the final Extrusion
                        For Each RegionBody As Teigha.DatabaseServices.Entity In BaseBodiesInnerDBColl

                            ' === Set Properties of new created Entity
                            OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, RegionBody, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, RegionBody, OOCDrawFuncPropsA)

                            Dim PolyFaceMeshInserted As Boolean = False

                            ' ============================================================================================================
                            ' ============================================================================================================

                            ' === Abschliessende Definitionen des Geometrie-Elements
                            Dim ReturnGeomInfoCL As OOCAcad.OOCGeomInfo = GisGeomInfo.Clone
                            ' The caller's geometry info is cloned for each entity, so every
                            ' record keeps the source identifiers but points at its own entity and
                            ' at this display rep.
                            ReturnGeomInfoCL.AcadEnt = RegionBody
                            ReturnGeomInfoCL.OOCDispRepID = DispRepInfo.ID
                            ReturnGeomInfoCL.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                            ReturnGeomInfoCL.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal

                            If Not ReturnGeomInfoCL Is Nothing Then retCollGeom.Add(ReturnGeomInfoCL)
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Any failure after the gate ends up here; entities already appended stay in the
                ' transaction, and records added before the failure are still returned.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Extrusion, GisGeomHandle: &h'" & Hex(GisGeomInfo.ExternalID) & "')", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False)
            End Try
        End If
        Return retCollGeom
    End Function

End Class
