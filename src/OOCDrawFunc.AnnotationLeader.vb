' Draws an annotation leader for a kernel geometry object and returns the drawing entities it
' creates as geometry-info records. The main function may first move the leader start onto the
' nearest border of the single area element found at the start point. It then shortens the
' leader's far end where it meets the background block or text, appends the line to model space
' and inserts optional blocks at either end. needsToBeExploded picks how a block reference is
' tested: its bounding rectangle when it holds real geometry, otherwise its exploded pieces and
' attribute borders. All database access goes through the transaction the caller passes in.
Imports System.Drawing
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOMath
Imports TORTERIO.TORTERIOTools.TORTERIOConversion
Imports TORTERIO.TORTERIOTools.TORTERIODataBase
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports Bricscad.ApplicationServices
Imports Bricscad.DatabaseServices
Imports Bricscad.EditorInput
Imports Bricscad.Runtime
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Returns a Collection of OOCGeomInfo clones: the leader line first, then the entities of
    ''' block A and block B. The collection stays empty when there is neither a background block nor
    ''' an AcadEnt, or when the trimmed leader is not longer than AnnoLineMinDist plus the
    ''' tolerance. BackGroundBlock, when given, replaces GeomInfo.AcadEnt as the object the leader
    ''' end is trimmed against.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AnnotationVerweislinie(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef TrAct As Transaction, ByRef ModelSpace As BlockTableRecord, ByRef GeomInfo As OOCAcad.OOCGeomInfo,
                                                           ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, PntStart As Point3d, PntEnd As Point3d,
                                                           ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA, ByRef DispRepInfo As OOCAcad.LstItemDispRep,
                                                           Optional ByVal BackGroundBlock As BlockReference = Nothing) As Collection
        'ermittelt die Elemente die beschnitten werden (muss es nur ein Element geben)
        'verlängert die Vormerker auf den Bereich und erzeugt die Anmerkung

        OOCDrawObjectSingle_AnnotationVerweislinie = New Collection
        ' PntVerweis is the leader start; only the border search below may move it away from
        ' PntStart.
        Dim PntVerweis As Point3d = PntStart
        Dim ObjectForBorder As Entity = GeomInfo.AcadEnt
        If Not BackGroundBlock Is Nothing Then ObjectForBorder = BackGroundBlock
        If Not ObjectForBorder Is Nothing Then
            'Verweislinie zum Rand bis zur Kante
            If OOCDrawFuncPropsA.AnnoLineToBorder Then
                ' Line-type themes have no area to snap to, so the border search is skipped for
                ' them and the leader starts at PntStart.
                If Not GeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Line Then
                    Dim colElementChild As OOCKernel.TORTERIOArray = Nothing
                    ' A border theme ID of zero or less means the search uses the object's own
                    ' theme.
                    If OOCDrawFuncPropsA.AnnoLineToBorderThemeID <= 0 Then
                        colElementChild = KernelConnDoc.Kernel_GetElementsByPoint(GeomInfo.OOCThemeID, New OOCGeomBaseXYZR(PntVerweis.X, PntVerweis.Y, PntVerweis.Z))
                    Else
                        colElementChild = KernelConnDoc.Kernel_GetElementsByPoint(OOCDrawFuncPropsA.AnnoLineToBorderThemeID, New OOCGeomBaseXYZR(PntVerweis.X, PntVerweis.Y, PntVerweis.Z))
                    End If
                    Dim lineTemp As Line
                    Dim PntEndToIntersect As Point3d
                    ' If start and end lie within tolerance of each other, the temporary line
                    ' would have no direction. It is given a 0.1-unit horizontal direction
                    ' instead; Z is set to 0.
                    If PntVerweis.DistanceTo(PntEnd) < KernelConnDoc.Tolerance Then
                        PntEndToIntersect = New Point3d(PntVerweis.X + 0.1, PntVerweis.Y, 0)
                    Else
                        PntEndToIntersect = PntEnd
                    End If
                    ' lineTemp only supplies the direction for the border intersection and is
                    ' disposed once the search is done.
                    lineTemp = New Line(PntVerweis, PntEndToIntersect)
                    'assume there can be only one (area) element
                    If Not colElementChild Is Nothing AndAlso colElementChild.Count = 1 Then
                        ' Counts the rings to test: index 0 is the found polygon itself, and
                        ' indexes 1..n are its child objects. The loop runs 0 To n inclusive, so 2
                        ' children give 3 passes.
                        Dim lngIndexPoly As Integer = 0
                        Dim PntNearestFromIntersects As Point3d = New Point3d
                        Dim dblDistance As Double = Double.MaxValue
                        Dim polyLine As OOCGeomPoly = colElementChild.Item(0)
                        If Not polyLine.ChildObjects Is Nothing Then lngIndexPoly += polyLine.ChildObjects.Count
                        For i As Integer = 0 To lngIndexPoly Step 1
                            If i = 0 Then
                                polyLine = colElementChild.Item(0)
                            Else
                                ' For i >= 1 the child at i - 1 is used, which lines child k up
                                ' with pass k + 1.
                                polyLine = CType(CType(colElementChild.Item(0), OOCKernel.OOCGeom.OOCGeomPoly).ChildObjects.Item(i - 1), OOCKernel.OOCGeom.OOCGeomPoly)
                            End If
                            If Not polyLine Is Nothing Then
                                Dim PlineArr As OOCKernel.TORTERIOArray = polyLine.Vertizes.ClonePAr
                                Dim plTemp As Polyline = createPLineFromVertArr(PlineArr, KernelConnDoc.Tolerance)
                                ' ExtendArgument is used, not OnBothOperands, so a border crossing
                                ' is found even if it lies outside the short temporary segment.
                                Dim lstIntersects As Point3dCollection = getIntersectPoints(CType(plTemp, Curve), CType(lineTemp, Curve), Teigha.DatabaseServices.Intersect.ExtendArgument)
                                If Not lstIntersects Is Nothing AndAlso lstIntersects.Count > 0 Then
                                    ' For each ring, the crossing nearest the leader end is kept.
                                    ' Across rings, the smallest distance wins, so the start snaps
                                    ' to the border point closest to PntEnd.
                                    Dim PntNearest As Point3d = getNearestPointInCollection(PntEndToIntersect, lstIntersects)
                                    Dim dblDistTemp As Double = PntEndToIntersect.DistanceTo(PntNearest)
                                    If dblDistTemp < dblDistance Then
                                        PntNearestFromIntersects = PntNearest
                                        dblDistance = PntEndToIntersect.DistanceTo(PntNearest)
                                    End If
                                End If
                                ' The polyline built from the vertex array is a temporary object,
                                ' so it is disposed after each pass.
                                If Not plTemp Is Nothing Then plTemp.Dispose() : plTemp = Nothing
                            End If
                        Next
                        ' dblDistance keeps Double.MaxValue when no ring produced an intersection;
                        ' PntVerweis then stays at PntStart.
                        If dblDistance < Double.MaxValue Then
                            PntVerweis = PntNearestFromIntersects
                        End If
                    Else
                        ' Reached when the point query returns nothing, or more than one element,
                        ' since the snap needs exactly one area.
                        MessageAdd2("Keine Fläche für 'AnnoLineToBorder' gefunden")

                    End If
                    ' lineTemp is disposed on both branches, whether or not a border element was
                    ' found.
                    If Not lineTemp Is Nothing Then lineTemp.Dispose() : lineTemp = Nothing
                End If
            End If
            'zeichne Verweislinie
            If PntVerweis.DistanceTo(PntEnd) > OOCDrawFuncPropsA.AnnoLineMinDist + KernelConnDoc.Tolerance Then
                Dim pintIntersectPattern As Point3d = Point3d.Origin
                ' lineAnno runs from the (possibly snapped) start to PntEnd. The branches below
                ' can only move its EndPoint closer to the start.
                Dim lineAnno As Line = New Line(PntVerweis, PntEnd)
                Dim lstIntersects As Point3dCollection = New Point3dCollection
                'Schnittpunkte zum Block finden
                If TypeOf ObjectForBorder Is BlockReference AndAlso Not needsToBeExploded(TrAct, CType(ObjectForBorder, BlockReference)) Then
                    ' A block with real geometry is reduced to its bounding rectangle in the XY
                    ' plane, built from the base and extent corners returned by
                    ' getBlockRefExtents.
                    Dim PntBase As Point3d = Nothing
                    Dim pntExtent As Point3d = Nothing
                    getBlockRefExtents(TrAct, CType(ObjectForBorder, BlockReference), True, PntBase, pntExtent, True) 'alle zusammenfassen
                    Dim plTemp As Polyline = New Polyline
                    plTemp.AddVertexAt(0, New Point2d(PntBase.X, PntBase.Y), 0, 0, 0)
                    plTemp.AddVertexAt(1, New Point2d(pntExtent.X, PntBase.Y), 0, 0, 0)
                    plTemp.AddVertexAt(2, New Point2d(pntExtent.X, pntExtent.Y), 0, 0, 0)
                    plTemp.AddVertexAt(3, New Point2d(PntBase.X, pntExtent.Y), 0, 0, 0)
                    plTemp.Closed = True
                    lstIntersects = New Point3dCollection
                    ' OnBothOperands keeps only crossings that lie on both the rectangle and the
                    ' leader segment. The end is therefore cut where the leader enters the block's
                    ' box.
                    lstIntersects = getIntersectPoints(CType(plTemp, Curve), CType(lineAnno, Curve), Teigha.DatabaseServices.Intersect.OnBothOperands)
                    If Not lstIntersects Is Nothing AndAlso lstIntersects.Count > 0 Then
                        Dim pntTemp As Point3d = getNearestPointInCollection(PntVerweis, lstIntersects)
                        ' The end moves only if the crossing is nearer than the current end. A
                        ' result equal to the origin is ignored as no-hit.
                        If pntTemp <> Point3d.Origin AndAlso PntVerweis.DistanceTo(pntTemp) < PntVerweis.DistanceTo(lineAnno.EndPoint) Then
                            lineAnno.EndPoint = pntTemp
                        End If
                    End If
                    plTemp.Dispose()

                ElseIf TypeOf ObjectForBorder Is BlockReference AndAlso needsToBeExploded(TrAct, CType(ObjectForBorder, BlockReference)) Then
                    'Package to Explode
                    Dim lstSingleElements As New DBObjectCollection
                    ' An explode failure is reported only when nothing was collected; a partial
                    ' result is still used.
                    Try
                        CType(ObjectForBorder, BlockReference).Explode(lstSingleElements)

                    Catch ex As Exception
                        If lstSingleElements Is Nothing OrElse lstSingleElements.Count = 0 Then
                            MessageAdd2("Fehler bei Explode von Blockreferenz (Handle: &h" & Hex(CType(ObjectForBorder, BlockReference).Handle.Value) & ")", ex)
                        End If

                    End Try
                    ' Clones of the attribute references are added so they are disposed with the
                    ' other pieces. The loop below yields no intersections for them, since
                    ' attributes are handled separately afterwards.
                    If CType(ObjectForBorder, BlockReference).AttributeCollection.Count > 0 Then
                        For Each AttId As ObjectId In CType(ObjectForBorder, BlockReference).AttributeCollection
                            Dim acAttRef As AttributeReference = TrAct.GetObject(AttId, OpenMode.ForRead)
                            'added the cloned attribs to the list of objects
                            lstSingleElements.Add(CType(acAttRef.Clone, DBObject))
                        Next
                    End If
                    If lstSingleElements.Count > 0 Then
                        'remove all attributeDefinitions
                        For i = lstSingleElements.Count - 1 To 0 Step -1
                            If lstSingleElements.Item(i).GetType.Equals(GetType(AttributeDefinition)) Then
                                lstSingleElements.RemoveAt(i)
                            End If
                        Next
                    End If
                    If Not lstSingleElements Is Nothing AndAlso lstSingleElements.Count > 0 Then
                        ' Set when an exploded piece shortens the leader.
                        Dim blnCheckDist As Boolean = False 'kein Kontakt im Text -> Alternative, Anschlusspunkt verwenden
                        For Each anmerkung As Entity In lstSingleElements
                            If Not anmerkung.GetType.Equals(GetType(AttributeDefinition)) Then
                                Dim lstSubIntersects As Point3dCollection = Nothing
                                Try
                                    ' Text, lines and other pieces are intersected with the extend
                                    ' mode. Failures from any single piece are swallowed so that
                                    ' one bad piece does not stop the loop.
                                    If anmerkung.GetType.Equals(GetType(DBText)) Then
                                        lstSubIntersects = getIntersectPoints(anmerkung, CType(lineAnno, Entity), Teigha.DatabaseServices.Intersect.ExtendArgument)
                                    ElseIf anmerkung.GetType.Equals(GetType(AttributeReference)) Then
                                        ' Attribute references overlap each other, so intersecting
                                        ' them here would give false hits.
                                        lstSubIntersects = Nothing  'attributereferences always overlay each other (werden sonst fehlerhaft erkannt)
                                    ElseIf anmerkung.GetType.Equals(GetType(Hatch)) Then
                                        ' Solid fills are skipped because they cover the block
                                        ' area; only patterned hatches can shorten the leader.
                                        If Not CType(anmerkung, Hatch).PatternName.ToUpper Like "*SOLID" Then
                                            lstSubIntersects = getIntersectPoints(anmerkung, CType(lineAnno, Entity), Teigha.DatabaseServices.Intersect.ExtendArgument)
                                        End If
                                    Else
                                        lstSubIntersects = getIntersectPoints(anmerkung, CType(lineAnno, Entity), Teigha.DatabaseServices.Intersect.ExtendArgument)
                                    End If
                                Catch ex2 As Exception

                                End Try
                                If Not lstSubIntersects Is Nothing AndAlso lstSubIntersects.Count > 0 Then
                                    Dim PntTemp As Point3d = getNearestPointInCollection(PntVerweis, lstSubIntersects)
                                    ' Among all pieces, the crossing nearest the leader start
                                    ' wins, because each hit must be closer than the current end.
                                    If PntTemp <> Point3d.Origin AndAlso PntVerweis.DistanceTo(PntTemp) < PntVerweis.DistanceTo(lineAnno.EndPoint) Then
                                        lineAnno.EndPoint = PntTemp
                                        blnCheckDist = True
                                    End If
                                End If
                            End If
                            ' Exploded pieces and attribute clones are never added to the
                            ' database, so each one is disposed right after it is tested.
                            If Not anmerkung Is Nothing Then anmerkung.Dispose() : anmerkung = Nothing
                        Next
                        'wenn es Attribute gibt, dann die auch prüfen
                        If Not CType(ObjectForBorder, BlockReference).AttributeCollection Is Nothing AndAlso CType(ObjectForBorder, BlockReference).AttributeCollection.Count > 0 Then
                            ' Attributes are tested against the outline from getStringBorder
                            ' rather than their geometry. This gives a box around the text.
                            For Each AttId As ObjectId In CType(ObjectForBorder, BlockReference).AttributeCollection
                                Try
                                    Dim acAttRef As Entity = TrAct.GetObject(AttId, OpenMode.ForRead)
                                    Dim pnt1 As Point3d, pnt2 As Point3d
                                    getBlockRefExtents(TrAct, CType(ObjectForBorder, BlockReference), True, pnt1, pnt2, True)
                                    Dim plTemp As Curve = getStringBorder(CType(acAttRef, AttributeReference))
                                    Dim dblTextHeight As Double = CType(acAttRef, AttributeReference).Height
                                    ' A tenth of the text height is used as the gap left between
                                    ' the leader end and the attribute text.
                                    Dim dblTextHeightDiv10 As Double = dblTextHeight / 10
                                    If Not plTemp Is Nothing Then
                                        Dim lstSubIntersects As Point3dCollection = getIntersectPoints(plTemp, CType(lineAnno, Curve), Teigha.DatabaseServices.Intersect.ExtendArgument)
                                        If Not lstSubIntersects Is Nothing AndAlso lstSubIntersects.Count > 0 Then
                                            Dim PntTemp As Point3d = getNearestPointInCollection(PntVerweis, lstSubIntersects)
                                            If PntTemp <> Point3d.Origin AndAlso PntVerweis.DistanceTo(PntTemp) < PntVerweis.DistanceTo(lineAnno.EndPoint) Then
                                                lineAnno.EndPoint = PntTemp
                                                ' The gap is applied only when the leader is longer
                                                ' than three tenths of the text height. The comment
                                                ' notes a shorter line could be too short for a 3D
                                                ' poly mesh.
                                                If lineAnno.Length > dblTextHeightDiv10 * 3 Then  'sonst kann es sein, dass zu kurz für ein PolyMesh im 3D
                                                    ' Scaling about the start point by (L - h/10) / L
                                                    ' shortens the line by exactly h/10. Example: L = 10
                                                    ' and h = 2.5 give a factor of 0.975, so the new
                                                    ' length is 9.75.
                                                    Dim dblFak As Double = (lineAnno.Length - dblTextHeightDiv10) / lineAnno.Length
                                                    Dim scale As Matrix3d = Matrix3d.Scaling(dblFak, lineAnno.StartPoint)
                                                    CType(lineAnno, Entity).TransformBy(scale)
                                                End If
                                            End If
                                        End If
                                        ' getStringBorder creates a new curve, which is disposed
                                        ' after the test.
                                        plTemp.Dispose()
                                    End If

                                Catch ex3 As Exception

                                End Try
                            Next
                        End If
                    End If
                    ' The collection is disposed as well; its members have already been disposed
                    ' in the loop.
                    If Not lstSingleElements Is Nothing Then lstSingleElements.Dispose() : lstSingleElements = Nothing
                ElseIf TypeOf ObjectForBorder Is DBText Then
                    ' A background text is tested directly with getIntersectPointsWithText, with
                    ' no explode.
                    lstIntersects = getIntersectPointsWithText(ObjectForBorder, CType(lineAnno, Curve), Teigha.DatabaseServices.Intersect.ExtendArgument)
                    If Not lstIntersects Is Nothing AndAlso lstIntersects.Count > 0 Then
                        Dim pointTemp As Point3d = getNearestPointInCollection(PntVerweis, lstIntersects)
                        ' Same rule as for blocks: only a nearer, non-origin crossing shortens the
                        ' leader.
                        If pointTemp <> Point3d.Origin AndAlso PntVerweis.DistanceTo(pointTemp) < PntVerweis.DistanceTo(lineAnno.EndPoint) Then
                            lineAnno.EndPoint = pointTemp
                        End If
                    End If
                End If
                ' Trimming can leave a stub shorter than the minimum; such a line is disposed at
                ' the end instead of being drawn.
                If lineAnno.StartPoint.DistanceTo(lineAnno.EndPoint) > OOCDrawFuncPropsA.AnnoLineMinDist + KernelConnDoc.Tolerance Then

                    ' Default properties are set before the line is appended, so it enters model
                    ' space with its final layer and style.
                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(lineAnno, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 5)
                    ModelSpace.AppendEntity(lineAnno)
                    TrAct.AddNewlyCreatedDBObject(lineAnno, True)
                    Dim blnLayerIsAlreadyCorrect As Boolean = False

                    ' The clone keeps the source object's info; only the entity and the draw order
                    ' differ.
                    Dim GeomInfo_Anno As OOCAcad.OOCGeomInfo = GeomInfo.Clone
                    GeomInfo_Anno.AcadEnt = lineAnno
                    GeomInfo_Anno.OOCGisDispType = GeomInfo.OOCGisDispType
                    ' The leader is placed two steps below DrawOrderFinal so it stays under the
                    ' annotation text. The result is narrowed to Short.
                    GeomInfo_Anno.DispRepDrawOrderFinal = CType(OOCDrawFuncPropsA.DrawOrderFinal - 2, Short)    'der entsprechende dynamische Layer liegt immer noch unter dem Text
                    GeomInfo_Anno.setOOCGeomInfo_OOCInfoAll(TrAct)
                    ' The leader record is added first, so it comes before any block entities in
                    ' the result.
                    OOCDrawObjectSingle_AnnotationVerweislinie.Add(GeomInfo_Anno)
                    'Text und BlockreferenZ einfügen
                    Dim scale As New Scale3d(DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000)
                    ' The direction runs from leader start to leader end. Block B at the end uses
                    ' this angle, and block A at the start uses it turned by pi.
                    Dim dblAngle As Double = getAngle(PntVerweis, lineAnno.EndPoint)
                    ' An empty block name means no block is placed at the start.
                    If OOCDrawFuncPropsA.AnnoBlockNameA.Length > 0 Then
                        ' The name is resolved to a full path using the configured block paths,
                        ' optionally searching all directories. An empty result means the block
                        ' was not found.
                        Dim strWithPath As String = BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, OOCDrawFuncPropsA.AnnoBlockNameA, OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                        If strWithPath.Length > 0 Then
                            ' The block scale is DrawScale / 1000 times AnnoBlockScaleA. For
                            ' example, a DrawScale of 500 and a block scale of 2 give 1. The block
                            ' goes on the leader's layer.
                            Dim objIDBlockreuse As ObjectId = BlockRefInsert(TrAct, ModelSpace, strWithPath, PntVerweis, CType(lineAnno, Entity).LayerId,
                                                                         scale * OOCDrawFuncPropsA.AnnoBlockScaleA, dblAngle + Math.PI, True)
                            If objIDBlockreuse.IsValid Then
                                Dim Blockreuse As BlockReference = TrAct.GetObject(objIDBlockreuse, OpenMode.ForWrite)
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(Blockreuse, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 5)
                                Dim lstSingleElements As New DBObjectCollection
                                ' With EntExplode, the exploded pieces replace the block in the
                                ' result and the block itself is erased below. Otherwise the block
                                ' reference itself is returned.
                                If OOCDrawFuncPropsA.EntExplode Then
                                    lstSingleElements = BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, Blockreuse)
                                Else
                                    lstSingleElements.Add(Blockreuse)
                                End If
                                If Not lstSingleElements Is Nothing AndAlso lstSingleElements.Count > 0 Then
                                    ' Each entity gets its own clone of the leader's record, so it
                                    ' shares the leader's draw order.
                                    For Each ent As DBObject In lstSingleElements
                                        Dim GeomInfo_T As OOCAcad.OOCGeomInfo = GeomInfo_Anno.Clone
                                        GeomInfo_T.AcadEnt = CType(ent, Entity)
                                        OOCDrawObjectSingle_AnnotationVerweislinie.Add(GeomInfo_T)
                                    Next
                                End If
                                ' The block is erased only in the explode case, after its pieces
                                ' have been collected.
                                If Not Blockreuse Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then Blockreuse.Erase() : Blockreuse.Dispose() : Blockreuse = Nothing
                            Else
                                MessageAdd2("Blockinsertion failed ('" & OOCDrawFuncPropsA.AnnoBlockNameA & "')", , MsgTypes.Error)
                            End If
                        Else
                            MessageAdd2("Blockname not found ('" & OOCDrawFuncPropsA.AnnoBlockNameA & "')", , MsgTypes.Error)

                        End If
                    End If
                    ' Block B is handled like block A, but it is inserted at the trimmed leader
                    ' end, rotated by dblAngle and scaled with AnnoBlockScaleB.
                    If OOCDrawFuncPropsA.AnnoBlockNameB.Length > 0 Then
                        Dim strWithPath As String = BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, OOCDrawFuncPropsA.AnnoBlockNameB, OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                        If strWithPath.Length > 0 Then
                            Dim objIDBlockreuse As ObjectId = BlockRefInsert(TrAct, KernelConnDoc.AcadDoc, ModelSpace, strWithPath, lineAnno.EndPoint, CType(lineAnno, Entity).LayerId,
                                                                         scale * OOCDrawFuncPropsA.AnnoBlockScaleB, dblAngle, True)
                            If objIDBlockreuse.IsValid Then
                                Dim Blockreuse As BlockReference = TrAct.GetObject(objIDBlockreuse, OpenMode.ForWrite)
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(Blockreuse, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 5)

                                Dim lstSingleElements As New DBObjectCollection
                                If OOCDrawFuncPropsA.EntExplode Then
                                    lstSingleElements = BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, Blockreuse)
                                Else
                                    lstSingleElements.Add(Blockreuse)
                                End If
                                If Not lstSingleElements Is Nothing AndAlso lstSingleElements.Count > 0 Then
                                    For Each ent As DBObject In lstSingleElements
                                        Dim GeomInfo_T As OOCAcad.OOCGeomInfo = GeomInfo_Anno.Clone
                                        GeomInfo_T.AcadEnt = CType(ent, Entity)
                                        OOCDrawObjectSingle_AnnotationVerweislinie.Add(GeomInfo_T)
                                    Next
                                End If
                                If Not Blockreuse Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then Blockreuse.Erase() : Blockreuse.Dispose() : Blockreuse = Nothing
                            Else
                                MessageAdd2("Blockinsertion failed ('" & OOCDrawFuncPropsA.AnnoBlockNameB & "')", , MsgTypes.Error)
                            End If
                        Else
                            MessageAdd2("Blockname not found ('" & OOCDrawFuncPropsA.AnnoBlockNameB & "')", , MsgTypes.Error)

                        End If
                    End If
                Else
                    ' The untrimmed or too-short line was never appended to the database, so it is
                    ' only disposed.
                    lineAnno.Dispose() : lineAnno = Nothing

                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns False as soon as the block definition holds one valid, non-erased entity that is
    ''' neither a point nor an attribute definition. Such blocks are tested by their bounding
    ''' rectangle. An empty definition, or one holding only points and attribute definitions,
    ''' returns True and takes the explode path.
    ''' </summary>
    Private Shared Function needsToBeExploded(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As Boolean

        needsToBeExploded = True
        Dim blTbR As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)

        For Each ObjId As ObjectId In blTbR
            If ObjId.IsValid AndAlso Not ObjId.IsErased Then
                ' The DXF class name is upper-cased so the comparison ignores case.
                Dim strDXF As String = ObjId.ObjectClass.DxfName.ToUpper
                ' Points and attribute definitions do not count as border geometry, so they never
                ' decide the result.
                If strDXF = "POINT" OrElse strDXF = "ATTDEF" Then Continue For
                needsToBeExploded = False
                Exit For
            End If
        Next

    End Function


End Class
