' Places repeated block references along offset copies of a geometry object's boundary and returns
' the drawn entities wrapped in OOCGeomInfo records. The one function first derives a general
' scale and a spacing pattern from formula strings evaluated against the object's attributes. It
' then gets offset polylines from prepareOffsetPolys and has the kernel divide each polyline into
' positions. For each position it works out rotation, scale, optional terrain height and random
' variation, then inserts the block through OOCDrawObjectSingle_DynBlockInsert. Attribute filling,
' attribute moving, default properties, draw order and optional exploding follow each insert, all
' inside the caller's transaction.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCDeclarations
Imports TORTERIO.OOCTypeDescriptor

Partial Public Class OOCDrawFunc

#Region "  Symbols, Objects/Blocks & Symb Follow Line"

    ''' <summary>
    ''' Draws one object's follow-line symbols. SetStartOnly or SetEndOnly puts a single block at
    ''' the first or last vertex instead of dividing the line, and SetStartOnly wins when both are
    ''' set. is3D switches to terrain heights and an absolute block scale. OffSetToOuterSign sets
    ''' the offset direction for outer rings, and islands get the opposite sign. PolyInsideStr is
    ''' copied into each result record. The returned Collection holds one OOCGeomInfo per drawn
    ''' entity, or per exploded part.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_SymbFollowLine(ByRef KernelConnDoc As OOCKernelConnDoc, ByRef TrAct As Transaction, ByRef GisGeomInfo As OOCGeomInfo, ByRef KernelGeomObj As OOCGeomBase, ByRef DispRepInfo As LstItemDispRep, ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA, ByRef BasePolys As DBObjectCollection, ByRef BasePolysIslands As DBObjectCollection, ByRef OffSetToOuterSign As Double, ByRef PolyInsideStr As String, SetStartOnly As Boolean, SetEndOnly As Boolean, is3D As Boolean) As Collection
        Dim DrawnObject As BlockReference
        Dim f As Boolean
        Dim tmpStr As String
        Dim DrawnDBObjects As Collection
        Dim StartMsg As Long

        StartMsg = TORTERIOMessaging.MessagesLastID()
        ' Created before any check, so a Collection is returned even when a gate fails or nothing
        ' is drawn. In that case it is empty, not Nothing.
        DrawnDBObjects = New Collection

        Dim HMapDgmId As ObjectId
        Dim GeneralScale As Double
        Dim tmpFormulaText As String
        Dim tmpFormula As String

        ' With Resume Next a failing statement is skipped and execution continues. The insert step
        ' further down clears Err and reads Err.Number to detect its own failure.
        On Error Resume Next
        ' AndAlso binds tighter than OrElse, so 2D drawing always goes ahead. 3D drawing needs
        ' both the OOCUpdate3DDispReps drawing flag and DgmEnabled.
        If is3D = False OrElse CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) = True AndAlso KernelConnDoc.DgmEnabled = True Then

            ' HMapDgmId stays Null unless a terrain is found. The unit 3D scale is replaced only
            ' in the 3D branch.
            HMapDgmId = ObjectId.Null
            Dim BlockArrScale_3D As Scale3d = New Teigha.Geometry.Scale3d(1.0#, 1.0#, 1.0#)

            'get name of Dgm if SymbFollowLine3D
            If is3D = True Then
                ' Only whether a terrain name is set matters here. The terrain actually used is
                ' the first one found in model space, not one looked up by this name.
                tmpStr = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString

                If Not tmpStr Is Nothing AndAlso tmpStr.Length > 0 Then
                    HMapDgmId = HMap.HMapDGM.getDgmFirstInModelspace(TrAct, KernelConnDoc.AcadDoc)
                    ' Without a valid terrain a message is added and 3D blocks keep z = 0, because
                    ' the height query further down is skipped.
                    If Not HMapDgmId.IsValid Then
                        TORTERIOMessaging.MessageAdd2("Kein Gelände für SymbFollowLine3D angegeben")
                    End If
                End If

                ' 3D blocks use the absolute BlockScale with no DrawScale factor, so a negative
                ' BlockScale becomes positive here, unlike the 2D scale.
                BlockArrScale_3D = New Scale3d(Math.Abs(OOCDrawFuncPropsA.BlockScale), Math.Abs(OOCDrawFuncPropsA.BlockScale), Math.Abs(OOCDrawFuncPropsA.BlockScale))
            End If

            ' GeneralScale multiplies the spacing, the start/end clearance, the 2D and 3D block
            ' scales and the type-2 minimum segment length.
            GeneralScale = 1.0#
            'if GlobalScaleAttribute_Multiplicator is not empty -> recalc GeneralScale
            If Not OOCDrawFuncPropsA.GlobalScaleAttribute_Multiplicator Is Nothing AndAlso OOCDrawFuncPropsA.GlobalScaleAttribute_Multiplicator.Trim.Length > 0 Then
                tmpFormulaText = OOCDrawFuncPropsA.GlobalScaleAttribute_Multiplicator.Trim
                If Not tmpFormulaText.IndexOf(":"c) < 0 Then
                    ' Text up to the first colon is treated as a label and dropped. For "Scale:
                    ' 2*x", IndexOf gives 5 and the 1-based Mid$ starts at 7, leaving " 2*x",
                    ' which trims to "2*x". BlockDistStr and the three Varia strings use the same
                    ' pattern.
                    tmpFormulaText = Mid$(tmpFormulaText, tmpFormulaText.IndexOf(":"c) + 2).Trim
                End If

                ' The formula is evaluated against the object's attributes and DrawScale, and the
                ' result is trimmed before parsing.
                tmpFormula = KernelConnDoc.Kernel_FormulaEval(tmpFormulaText, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Trim
                If tmpFormula.Length > 0 Then
                    ' Val only reads a period as the decimal separator, so commas are replaced
                    ' first: "1,5" becomes 1.5. Val returns 0 for non-numeric text, and a zero
                    ' result keeps GeneralScale at 1.
                    Dim tmpGeneralScale As Double = Val(tmpFormula.Replace(",", "."))
                    If tmpGeneralScale <> 0.0# Then
                        GeneralScale = tmpGeneralScale
                    End If
                End If
            End If

            'OOCDrawFuncPropsA : FollowLineDistA
            'check if definition to draw
            If Math.Abs(OOCDrawFuncPropsA.FollowLineDistA) > KernelConnDoc.Tolerance AndAlso Not OOCDrawFuncPropsA.BlockName Is Nothing AndAlso OOCDrawFuncPropsA.BlockName.Length > 0 Then

                ' DashArr carries the spacing pattern to Kernel_GetArcDividePositions. Element 0
                ' is the main distance; for type 2, elements 1 and 2 are the secondary distance
                ' and its count.
                Dim DashArr As New OOCKernel.TORTERIOArray
                Dim OffsetBasePolys As DBObjectCollection = Nothing
                Dim OffsetBasePolysIsland As DBObjectCollection = Nothing

                ' A False result leads to the message at the end of this branch. Islands are
                ' offset further down with the sign inverted.
                If prepareOffsetPolys(KernelConnDoc, BasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, OffSetToOuterSign, OffsetBasePolys, GeneralScale) = True Then

                    Dim tmpSymbFollowLinePolys As New DBObjectCollection
                    ' Outer offsets are collected first. Membership in OffsetBasePolys is later
                    ' used to tell outer polylines from island polylines.
                    For Each co As Polyline In OffsetBasePolys
                        tmpSymbFollowLinePolys.Add(co)
                    Next
                    ' Island offsets are added only when islands exist and their offset succeeds.
                    ' A failure there leaves the outer offsets to be drawn alone.
                    If Not BasePolysIslands Is Nothing AndAlso BasePolysIslands.Count > 0 AndAlso prepareOffsetPolys(KernelConnDoc, BasePolysIslands, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, -1.0# * OffSetToOuterSign, OffsetBasePolysIsland, GeneralScale) Then
                        For Each co As Polyline In OffsetBasePolysIsland
                            tmpSymbFollowLinePolys.Add(co)
                        Next
                    End If

                    If tmpSymbFollowLinePolys.Count > 0 Then
                        ' FollowLineArcType starts at 1, becomes 2 when a secondary distance
                        ' exists, and gains 10 or 110 for the count-based distance types. The
                        ' possible values are 1, 2, 11, 12, 111 and 112.
                        Dim FollowLineArcType As Integer = 1

                        Dim BlocksInArc_FollowLineDist As Double = OOCDrawFuncPropsA.FollowLineDistA

                        'recalc with FollowLineDistAMultiplierAtt
                        Dim tmpMultiplier As Double
                        If OOCDrawFuncPropsA.FollowLineDistAMultiplierAtt.Trim.Length > 0 Then
                            ' The multiplier formula is evaluated without stripping a label, and
                            ' only a positive result is applied. For example, FollowLineDistA 5
                            ' with multiplier 2 gives 10.
                            tmpMultiplier = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.FollowLineDistAMultiplierAtt, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))

                            If tmpMultiplier > 0.0# Then
                                BlocksInArc_FollowLineDist = BlocksInArc_FollowLineDist * tmpMultiplier
                            End If
                        End If

                        'recalc with distance BlockDist
                        If OOCDrawFuncPropsA.BlockDistStr.Trim.Length > 0 Then
                            ' A positive BlockDistStr result replaces the distance outright, so
                            ' any multiplier applied above is discarded.
                            tmpFormulaText = OOCDrawFuncPropsA.BlockDistStr.Trim
                            If Not tmpFormulaText.IndexOf(":"c) < 0 Then
                                tmpFormulaText = Mid$(tmpFormulaText, tmpFormulaText.IndexOf(":"c) + 2).Trim
                            End If

                            tmpFormula = KernelConnDoc.Kernel_FormulaEval(tmpFormulaText, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Trim
                            If tmpFormula.Length > 0 Then
                                Dim tmpBlocksInArc_FollowLineDist As Double = Val(tmpFormula.Replace(",", "."))
                                If tmpBlocksInArc_FollowLineDist > 0.0# Then
                                    BlocksInArc_FollowLineDist = tmpBlocksInArc_FollowLineDist
                                End If
                            End If
                        End If

                        ' GeneralScale is applied last, so it scales whichever distance won. For
                        ' example, 10 with GeneralScale 1.5 gives 15.
                        BlocksInArc_FollowLineDist = BlocksInArc_FollowLineDist * GeneralScale

                        'FollowLineArcType 1: FollowLineDistA
                        If OOCDrawFuncPropsA.BlockDistIsAbsolute Then
                            ' Absolute distances are passed as drawing units. Otherwise they are
                            ' converted by DrawScale/1000, so 10 at DrawScale 500 becomes 5.
                            DashArr.Add(BlocksInArc_FollowLineDist)
                        Else
                            DashArr.Add(BlocksInArc_FollowLineDist * DispRepInfo.DrawScale / 1000.0#)
                        End If

                        'FollowLineArcType 2: FollowLineDistA - FollowLineDistB - FollowLineCountB
                        'check if definition to draw
                        If Math.Abs(OOCDrawFuncPropsA.FollowLineDistB) > KernelConnDoc.Tolerance AndAlso OOCDrawFuncPropsA.FollowLineCountB > 0.0# Then
                            ' Type 2 needs a secondary distance beyond tolerance and a positive
                            ' count. Its multiplier follows the same positive-only rule, while
                            ' BlockDistStr does not affect it.
                            FollowLineArcType = 2
                            Dim BlocksInArc_FollowLineDistB As Double = OOCDrawFuncPropsA.FollowLineDistB
                            'recalc with FollowLineDistBMultiplierAtt
                            If OOCDrawFuncPropsA.FollowLineDistBMultiplierAtt.Trim.Length > 0 Then
                                Dim tmpMultiplierB As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.FollowLineDistBMultiplierAtt, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
                                If tmpMultiplierB > 0.0# Then
                                    BlocksInArc_FollowLineDistB = BlocksInArc_FollowLineDistB * tmpMultiplierB
                                End If
                            End If

                            If OOCDrawFuncPropsA.BlockDistIsAbsolute Then
                                DashArr.Add(BlocksInArc_FollowLineDistB * GeneralScale)
                            Else
                                DashArr.Add(BlocksInArc_FollowLineDistB * GeneralScale * DispRepInfo.DrawScale / 1000.0#)
                            End If
                            ' The count goes in as the third DashArr element, after distance A and
                            ' distance B.
                            DashArr.Add(OOCDrawFuncPropsA.FollowLineCountB)
                        End If

                        'Add Behaviour for FollowLineDistType (count based)
                        If OOCDrawFuncPropsA.FollowLineDistType = 1 Then
                            ' DistType 1 turns the arc type into 11 or 12, and DistType 2 turns it
                            ' into 111 or 112.
                            FollowLineArcType += 10   'adapts behaviour for CountBased: this is only implemented for arcs
                        ElseIf OOCDrawFuncPropsA.FollowLineDistType = 2 Then
                            FollowLineArcType += 110  'adapts behaviour for CountBased: this is only implemented for arcs
                        End If

                        Dim tmpBlockNames() As String
                        Dim tmpNewBlockName As String

                        'check for BlockNames
                        tmpBlockNames = Split(OOCDrawFuncPropsA.BlockName, "|||")
                        ' Only the name before the first "|||" is used. A name containing "<<" is
                        ' evaluated as a formula, with the object's first vertex as position
                        ' context.
                        If tmpBlockNames(0).Contains("<<") Then 'Multi-LG
                            tmpBlockNames(0) = KernelConnDoc.Kernel_FormulaEval(tmpBlockNames(0), KernelGeomObj.Attributes, CType(KernelGeomObj.Vertizes(0), OOCGeomBaseXYZR), DispRepInfo.DrawScale, Nothing)
                        End If

                        ' The short name is resolved against the configured block paths. An empty
                        ' result leads to the block-name message and nothing is drawn for this
                        ' object.
                        tmpNewBlockName = TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, tmpBlockNames(0), OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                        If Not tmpNewBlockName Is Nothing AndAlso tmpNewBlockName.Length > 0 Then

                            ' This is the 2D starting scale for each position: DrawScale/1000 ×
                            ' BlockScale × GeneralScale. For example, DrawScale 500, BlockScale 2
                            ' and GeneralScale 1 give 0.5 × 2 = 1.0 on every axis.
                            Dim BlockArrScale_2D As Scale3d = New Scale3d(DispRepInfo.DrawScale / 1000.0#, _
                                                                                DispRepInfo.DrawScale / 1000.0#, _
                                                                                DispRepInfo.DrawScale / 1000.0#) * OOCDrawFuncPropsA.BlockScale * GeneralScale

                            'board ModelSpace to put the interims Follow Line Arc into
                            Dim AcadDocSpace_BlRef As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

                            'distance to start and end of the line
                            Dim tmpTestOffset As Double = OOCDrawFuncPropsA.FollowLineDistStartEnd * GeneralScale * DispRepInfo.DrawScale / 1000.0#

                            'Every KernelBasePoly to Draw
                            For Each co As Polyline In tmpSymbFollowLinePolys
                                ' Holds the positions to place on this polyline: either all divide
                                ' positions or one end position.
                                Dim tmpArrPoints As New OOCKernel.TORTERIOArray
                                Dim tmpArrPoints_FollowLine_preCalculated As OOCKernel.TORTERIOArray

                                Dim f_Offset As Boolean
                                ' The vertex list with rotations serves three uses: the kernel
                                ' division, the start/end placement, and the segment lookup for
                                ' type-2 stretching.
                                tmpArrPoints_FollowLine_preCalculated = getPointsFromEntity(CType(co, Entity), KernelConnDoc.Tolerance)
                                ' True for island polylines. The OnLine alignment modes use it to
                                ' turn those blocks by half a turn.
                                f_Offset = Not OffsetBasePolys.Contains(co)

                                If Not SetStartOnly AndAlso Not SetEndOnly Then
                                    'set all positions 
                                    'calculate positions by sending FollowLineArcType and FollowLine-Distances in DashArr
                                    Dim tmpPoints As OOCKernel.TORTERIOArray
                                    ' The kernel returns positions carrying their own rotation.
                                    ' Nothing or an empty result leaves this polyline without
                                    ' blocks.
                                    tmpPoints = KernelConnDoc.Kernel_GetArcDividePositions(tmpArrPoints_FollowLine_preCalculated, DashArr, FollowLineArcType)
                                    If Not tmpPoints Is Nothing AndAlso tmpPoints.Count > 0 Then
                                        For Each tmpPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR In tmpPoints
                                            tmpArrPoints.AddP(tmpPoint)
                                        Next
                                    End If
                                Else
                                    'set first and last position only
                                    Dim tmpGeomBase_Start As OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing
                                    Dim tmpGeomBase_End As OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing
                                    If SetStartOnly Then
                                        ' Uses the first vertex, and its rotation becomes getAngle
                                        ' from the first toward the second vertex, plus PI. This
                                        ' needs at least two precalculated points. The rotation is
                                        ' written into the vertex object itself.
                                        tmpGeomBase_Start = CType(tmpArrPoints_FollowLine_preCalculated.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                        tmpGeomBase_End = CType(tmpArrPoints_FollowLine_preCalculated.Item(1), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                        tmpGeomBase_Start.Rotation = (TORTERIOAcadConn.TORTERIOAcTools.getAngle(New Point2d(tmpGeomBase_Start.X, tmpGeomBase_Start.Y), New Point2d(tmpGeomBase_End.X, tmpGeomBase_End.Y))) + Math.PI
                                    ElseIf SetEndOnly Then
                                        ' Mirrors the start case: the last vertex, turned by
                                        ' getAngle toward the second-to-last vertex plus PI.
                                        tmpGeomBase_Start = CType(tmpArrPoints_FollowLine_preCalculated.Item(tmpArrPoints_FollowLine_preCalculated.Count - 1), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                        tmpGeomBase_End = CType(tmpArrPoints_FollowLine_preCalculated.Item(tmpArrPoints_FollowLine_preCalculated.Count - 2), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                        tmpGeomBase_Start.Rotation = (TORTERIOAcadConn.TORTERIOAcTools.getAngle(New Point2d(tmpGeomBase_Start.X, tmpGeomBase_Start.Y), New Point2d(tmpGeomBase_End.X, tmpGeomBase_End.Y))) + Math.PI
                                    End If
                                    tmpArrPoints.Add(tmpGeomBase_Start)
                                End If


                                'get every pos and change rotation if outside of offsetPoly
                                If Not tmpArrPoints Is Nothing AndAlso tmpArrPoints.Count > 0 Then
                                    ' The loop index drives the per-item rotation step and the
                                    ' neighbour lookup. It counts every position, including ones
                                    ' later skipped by the start/end clearance.
                                    For tmpCount1 As Integer = 0 To tmpArrPoints.Count - 1
                                        Dim tmpOOCPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(tmpArrPoints(tmpCount1), OOCKernel.OOCGeom.OOCGeomBaseXYZR)

                                        ' Entries that are Nothing are passed over without a
                                        ' block.
                                        If Not tmpOOCPoint Is Nothing Then
                                            'set rotation only for base Point on Arc (not offset)
                                            Dim tmpDbPoint As Point3d = New Point3d(tmpOOCPoint.X, tmpOOCPoint.Y, 0.0#)

                                            'check distance to start and end
                                            Dim tmpPosAccordingToOffset As Boolean = True
                                            If OOCDrawFuncPropsA.FollowLineDistStartEnd > 0.0# Then
                                                ' Uses straight-line distance to the polyline's
                                                ' start and end points, not distance along the path.
                                                ' For example, FollowLineDistStartEnd 2 at DrawScale
                                                ' 500 and GeneralScale 1 skips positions within 1.0
                                                ' of either end.
                                                tmpPosAccordingToOffset = (tmpDbPoint.DistanceTo(co.StartPoint) > tmpTestOffset) AndAlso (tmpDbPoint.DistanceTo(co.EndPoint) > tmpTestOffset)
                                            End If

                                            If tmpPosAccordingToOffset Then
                                                ' The configured RotationRad is added to the
                                                ' rotation from the kernel or from the end-point
                                                ' calculation.
                                                Dim tmpRotationOfPos As Double = tmpOOCPoint.Rotation + OOCDrawFuncPropsA.RotationRad
                                                ' Chooses which scale axis the type-2 stretch
                                                ' changes. It stays "Y" for the horizontal modes and
                                                ' for unknown alignment values.
                                                Dim tmpAlignmentDir As String = "Y"

                                                'For the precalculated Coordinates only
                                                If Not SetStartOnly AndAlso Not SetEndOnly Then
                                                    'for calculated positions only
                                                    Select Case OOCDrawFuncPropsA.FollowLineSymbAlignment
                                                        Case -1, 4 'horizontal
                                                            ' The horizontal modes turn the block by -90° and
                                                            ' leave the alignment axis at Y.
                                                            tmpRotationOfPos -= Math.PI / 2.0#
                                                        Case 0 'outside
                                                            ' "Outside" is the inside orientation flipped by
                                                            ' 180°.
                                                            tmpRotationOfPos += Math.PI
                                                            tmpAlignmentDir = "X"
                                                        Case 1 'inside
                                                            tmpAlignmentDir = "X"
                                                        Case 2 'OnLine
                                                            ' OnLine flips the block for a negative offset sign
                                                            ' and flips it again for islands. An island with a
                                                            ' negative sign therefore ends up turned by a full
                                                            ' 360°.
                                                            If OffSetToOuterSign < 0.0# Then tmpRotationOfPos += Math.PI
                                                            If f_Offset Then tmpRotationOfPos += Math.PI
                                                            tmpAlignmentDir = "X"
                                                        Case 3 '"OnLineReversed"
                                                            ' Reversed OnLine subtracts PI for a positive sign
                                                            ' and adds PI for islands, so a positive-sign island
                                                            ' nets zero. Alignment values not listed leave the
                                                            ' rotation unchanged.
                                                            If OffSetToOuterSign > 0.0# Then tmpRotationOfPos -= Math.PI
                                                            If f_Offset Then tmpRotationOfPos += Math.PI
                                                            tmpAlignmentDir = "X"
                                                    End Select
                                                End If

                                                'add RotAddPerItem
                                                If OOCDrawFuncPropsA.FollowLineRotAddPerItem <> 0.0# Then
                                                    ' The step is given in degrees per item and
                                                    ' multiplied by the index. For example, 15 at index
                                                    ' 3 adds 45°, about 0.785 rad.
                                                    tmpRotationOfPos += tmpCount1 * (OOCDrawFuncPropsA.FollowLineRotAddPerItem / 180.0# * Math.PI)
                                                End If

                                                Dim BlockArrScale As Scale3d = BlockArrScale_2D

                                                'rescale BlockScaleX according to distance to next block in OffsetPoly

                                                If OOCDrawFuncPropsA.FollowLineDistType = 2 AndAlso DashArr.Count = 1 AndAlso is3D = False Then
                                                    'only true for type 2, because Type1 gets recalculated
                                                    If tmpCount1 < tmpArrPoints.Count - 1 AndAlso tmpOOCPoint.Rotation = CType(tmpArrPoints.Item(tmpCount1 + 1), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation Then
                                                        ' Type-2 stretching applies only in 2D with a
                                                        ' single-distance pattern. Exactly equal rotation
                                                        ' with the next position is taken as lying on the
                                                        ' same straight run. The block is stretched on the
                                                        ' alignment axis by gap / DashArr(0): a gap of 3.0
                                                        ' with DashArr(0) 2.5 gives a factor of 1.2.
                                                        Dim tmpNextPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(tmpArrPoints.Item(tmpCount1 + 1), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                                        Dim tmpDistToNextPoint As Double = tmpDbPoint.DistanceTo(New Point3d(tmpNextPoint.X, tmpNextPoint.Y, tmpNextPoint.Z))
                                                        If tmpAlignmentDir = "X" Then
                                                            BlockArrScale = New Scale3d(BlockArrScale.X * tmpDistToNextPoint / Val(DashArr.Item(0)), _
                                                                    BlockArrScale.Y, _
                                                                    BlockArrScale.Z)
                                                        Else
                                                            BlockArrScale = New Scale3d(BlockArrScale.X, _
                                                                                        BlockArrScale.Y * tmpDistToNextPoint / Val(DashArr.Item(0)), _
                                                                                        BlockArrScale.Z)
                                                        End If
                                                    ElseIf tmpCount1 > 0 AndAlso tmpOOCPoint.Rotation = CType(tmpArrPoints.Item(tmpCount1 - 1), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation Then
                                                        ' The last position of a straight run has no equal
                                                        ' next neighbour, so it uses the gap to the previous
                                                        ' position instead.
                                                        Dim tmpNextPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(tmpArrPoints.Item(tmpCount1 - 1), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                                        Dim tmpDistToNextPoint As Double = tmpDbPoint.DistanceTo(New Point3d(tmpNextPoint.X, tmpNextPoint.Y, tmpNextPoint.Z))
                                                        If tmpAlignmentDir = "X" Then
                                                            BlockArrScale = New Scale3d(BlockArrScale.X * tmpDistToNextPoint / Val(DashArr.Item(0)), _
                                                                    BlockArrScale.Y, _
                                                                    BlockArrScale.Z)
                                                        Else
                                                            BlockArrScale = New Scale3d(BlockArrScale.X, _
                                                                                        BlockArrScale.Y * tmpDistToNextPoint / Val(DashArr.Item(0)), _
                                                                                        BlockArrScale.Z)
                                                        End If
                                                    Else
                                                        'search in the precalculated points for the segment whose middle is this position
                                                        For i As Integer = 0 To tmpArrPoints_FollowLine_preCalculated.Count - 2
                                                            ' Otherwise the position is matched to a
                                                            ' precalculated segment whose midpoint lies within
                                                            ' cTestOffsetDist in both X and Y. The first match
                                                            ' wins, and no match leaves the scale unchanged.
                                                            Dim tmpPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(tmpArrPoints_FollowLine_preCalculated.Item(i), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                                            Dim tmpPoint2 As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(tmpArrPoints_FollowLine_preCalculated.Item(i + 1), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                                            If Math.Abs(((tmpPoint.X + tmpPoint2.X) / 2.0#) - tmpDbPoint.X) < cTestOffsetDist AndAlso Math.Abs(((tmpPoint.Y + tmpPoint2.Y) / 2.0#) - tmpDbPoint.Y) < cTestOffsetDist Then
                                                                ' The stretch uses the full segment length, but only
                                                                ' when it exceeds FollowLineDistType2MIN ×
                                                                ' GeneralScale × DrawScale/1000.
                                                                Dim tmpDistToNextPoint As Double = Math.Sqrt((tmpPoint2.X - tmpPoint.X) ^ 2 + (tmpPoint2.Y - tmpPoint.Y) ^ 2)
                                                                If tmpDistToNextPoint > (OOCDrawFuncPropsA.FollowLineDistType2MIN * GeneralScale * DispRepInfo.DrawScale / 1000.0#) Then
                                                                    If tmpAlignmentDir = "X" Then
                                                                        BlockArrScale = New Scale3d(BlockArrScale.X * tmpDistToNextPoint / Val(DashArr.Item(0)), _
                                                                                                BlockArrScale.Y, _
                                                                                                BlockArrScale.Z)
                                                                    Else
                                                                        BlockArrScale = New Scale3d(BlockArrScale.X, _
                                                                                                    BlockArrScale.Y * tmpDistToNextPoint / Val(DashArr.Item(0)), _
                                                                                                    BlockArrScale.Z)
                                                                    End If
                                                                Else
                                                                    ' The -1 marker makes the X > 0 test below skip this
                                                                    ' position, so segments that are too short get no
                                                                    ' block.
                                                                    BlockArrScale = New Scale3d(-1.0#, -1.0#, -1.0#)
                                                                End If
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                ElseIf is3D = True Then
                                                    'rescale every 3D-Object
                                                    BlockArrScale = BlockArrScale_3D * GeneralScale
                                                End If

                                                ' Any non-positive X scale skips the position. This
                                                ' covers the -1 marker and a negative BlockScale or
                                                ' GeneralScale in 2D. In 3D the scale is
                                                ' |BlockScale| × GeneralScale.
                                                If BlockArrScale.X > 0.0# Then

                                                    'get z-Offset for 3D out of DGM if SymbFollowLine_3D
                                                    If is3D = True AndAlso HMapDgmId.IsValid Then
                                                        ' The terrain query returns the point at this XY
                                                        ' with its height, and it replaces the position as a
                                                        ' whole.
                                                        tmpDbPoint = HMap.HMapDGM.getDGMPointFromXY(TrAct, KernelConnDoc.AcadDoc, HMapDgmId, tmpDbPoint.X, tmpDbPoint.Y)
                                                    End If

                                                    'BlockDistVaria ==> maximal randomized offset of the block position, in percent of the block distance
                                                    Dim BlockDistVaria As Double = 0.0#
                                                    ' The variation formula is evaluated again for every
                                                    ' position, so an out-of-range value adds one
                                                    ' message per position and gives no variation.
                                                    If OOCDrawFuncPropsA.BlockDistVariaStr.Trim.Length > 0 Then
                                                        tmpFormulaText = OOCDrawFuncPropsA.BlockDistVariaStr.Trim
                                                        If Not tmpFormulaText.IndexOf(":"c) < 0 Then
                                                            tmpFormulaText = Mid$(tmpFormulaText, tmpFormulaText.IndexOf(":"c) + 2).Trim
                                                        End If

                                                        tmpFormula = KernelConnDoc.Kernel_FormulaEval(tmpFormulaText, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Trim
                                                        If tmpFormula.Length > 0 Then
                                                            Dim tmpVal As Double = Val(tmpFormula.Replace(",", "."))
                                                            If tmpVal >= 0.0# AndAlso tmpVal <= 100.0# Then
                                                                ' Converts the percentage to a fraction, so 20
                                                                ' becomes 0.2.
                                                                BlockDistVaria = tmpVal / 100.0#
                                                            Else
                                                                TORTERIOMessaging.MessageAdd2("Fehler bei BlockDistVaria, Wert muß zwischen 0.0 und 100.0 liegen")
                                                            End If
                                                        End If
                                                    End If

                                                    If BlockDistVaria > 0.0# Then 'ok, do Variation
                                                        Dim tmpDistToNext As Double = 0.0#
                                                        ' The reference distance matches DashArr(0), the
                                                        ' main spacing after GeneralScale. The secondary
                                                        ' distance B is not used here.
                                                        If OOCDrawFuncPropsA.BlockDistIsAbsolute Then
                                                            tmpDistToNext = BlocksInArc_FollowLineDist
                                                        Else
                                                            tmpDistToNext = BlocksInArc_FollowLineDist * DispRepInfo.DrawScale / 1000.0#
                                                        End If

                                                        'in percent ( 0.0 to 1.0 )
                                                        Dim tmpHorOffsetToXY As Double = (Rnd() - 0.5) * tmpDistToNext * BlockDistVaria
                                                        ' Rnd yields values in [0, 1), so each offset lies
                                                        ' in [-0.5, 0.5) × distance × fraction. With a
                                                        ' distance of 2.5 and 20%, that is at most ±0.25. X
                                                        ' and Y vary independently, and Z is kept.
                                                        Dim tmpVerOffsetToXY As Double = (Rnd() - 0.5) * tmpDistToNext * BlockDistVaria
                                                        tmpDbPoint = New Point3d(tmpDbPoint.X + tmpHorOffsetToXY, tmpDbPoint.Y + tmpVerOffsetToXY, tmpDbPoint.Z)

                                                    End If


                                                    'BlockRotationVaria ==> maximal randomized Rotation of the block  (in the 3D Planes z-Axis (Normal Axis), for Line/Arc in 2D plane)
                                                    'Information comes as String
                                                    Dim BlockRotationVaria As Double = 0.0#
                                                    If OOCDrawFuncPropsA.BlockRotationVariaStr.Trim.Length > 0 Then
                                                        tmpFormulaText = OOCDrawFuncPropsA.BlockRotationVariaStr.Trim
                                                        If Not tmpFormulaText.IndexOf(":"c) < 0 Then
                                                            tmpFormulaText = Mid$(tmpFormulaText, tmpFormulaText.IndexOf(":"c) + 2).Trim
                                                        End If

                                                        tmpFormula = KernelConnDoc.Kernel_FormulaEval(tmpFormulaText, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Trim
                                                        If tmpFormula.Length > 0 Then
                                                            Dim tmpVal As Double = Val(tmpFormula.Replace(",", "."))
                                                            If tmpVal >= 0.0# AndAlso tmpVal <= 360.0# Then
                                                                ' Converts degrees to radians. Values outside 0–360
                                                                ' only add a message.
                                                                BlockRotationVaria = tmpVal * Math.PI / 180.0#
                                                            Else
                                                                TORTERIOMessaging.MessageAdd2("Fehler bei BlockRotationVaria, Wert muß zwischen 0.0 und 360.0 liegen")
                                                            End If
                                                        End If
                                                    End If

                                                    If BlockRotationVaria > 0.0# Then
                                                        ' The random turn is only added, giving between 0
                                                        ' and the maximum. For example, 30° gives up to
                                                        ' about 0.524 rad.
                                                        tmpRotationOfPos += Rnd() * BlockRotationVaria
                                                    End If


                                                    'BlockScaleVaria ==> maximal randomized change of the block size (in percent of the block scale)
                                                    'half of it is subtracted, the random part is added
                                                    'Information comes as String
                                                    Dim BlockScaleVaria As Double = 0.0#
                                                    If OOCDrawFuncPropsA.BlockScaleVariaStr.Trim.Length > 0 Then
                                                        tmpFormulaText = OOCDrawFuncPropsA.BlockScaleVariaStr.Trim
                                                        If Not tmpFormulaText.IndexOf(":"c) < 0 Then
                                                            tmpFormulaText = Mid$(tmpFormulaText, tmpFormulaText.IndexOf(":"c) + 2).Trim
                                                        End If

                                                        tmpFormula = KernelConnDoc.Kernel_FormulaEval(tmpFormulaText, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Trim
                                                        If tmpFormula.Length > 0 Then
                                                            Dim tmpVal As Double = Val(tmpFormula.Replace(",", "."))
                                                            If tmpVal >= 0.0# AndAlso tmpVal <= 100.0# Then
                                                                ' Converts the percentage to a fraction, so 10
                                                                ' becomes 0.1.
                                                                BlockScaleVaria = tmpVal / 100.0#
                                                            Else
                                                                TORTERIOMessaging.MessageAdd2("Fehler bei BlockScaleVaria, Wert muß zwischen 0.0 und 100.0 liegen")
                                                            End If
                                                        End If
                                                    End If

                                                    If BlockScaleVaria > 0.0# Then
                                                        '3Dsolids: Randomizing in X and Z
                                                        Dim StretchValue As Double = BlockArrScale.X * BlockScaleVaria
                                                        ' X moves by up to half the stretch either way: X
                                                        ' 1.0 at 10% gives 0.95 to 1.05. Z is randomized
                                                        ' separately, and Y takes the randomized X value.
                                                        Dim BlockArrScale_X As Double = BlockArrScale.X - StretchValue / 2 + Rnd() * StretchValue
                                                        Dim StretchValue_Z As Double = BlockArrScale.Z * BlockScaleVaria
                                                        Dim BlockArrScale_Z As Double = BlockArrScale.Z - StretchValue_Z / 2 + Rnd() * StretchValue_Z
                                                        BlockArrScale = New Scale3d(BlockArrScale_X, BlockArrScale_X, BlockArrScale_Z)
                                                    End If


                                                    ' Clearing Err makes the check after the insert
                                                    ' reflect only this insert.
                                                    Err.Clear()
                                                    ' The block is inserted into the shared model space
                                                    ' with the final position, scale and rotation
                                                    ' computed above.
                                                    DrawnObject = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, AcadDocSpace_BlRef, tmpDbPoint, BlockArrScale, tmpRotationOfPos, DispRepInfo.DrawScale, Nothing)
                                                    ' A failed insert skips this position with a message, so the
                                                    ' block of the previous position is not taken a second time.
                                                    If DrawnObject Is Nothing OrElse Err.Number <> 0 Then
                                                        TORTERIOMessaging.MessageAdd2("BlockReference could not be created", Microsoft.VisualBasic.Information.Err(), TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                                                        Continue For
                                                    End If

                                                    'handle Variables
                                                    If OOCDrawFuncPropsA.AttFill.Length > 0 AndAlso ((Not DrawnObject.AttributeCollection Is Nothing AndAlso DrawnObject.AttributeCollection.Count > 0) OrElse OOCDrawFuncPropsA.AttFill.ToUpper.Contains("HYPERLINK")) Then
                                                        ' Attributes are filled when AttFill is set and the
                                                        ' block either has attributes or AttFill mentions
                                                        ' HYPERLINK, in any letter case.
                                                        OOCDrawObjectSingle_AttFill(KernelConnDoc, TrAct, DrawnObject, DrawnObject.AttributeCollection, KernelGeomObj, OOCDrawFuncPropsA, Nothing, DispRepInfo.DrawScale, Nothing)
                                                    End If
                                                    ' Attribute moving runs after filling, so it works
                                                    ' on the filled attributes.
                                                    doAttMove(TrAct, DrawnObject, GisGeomInfo)

                                                    'set DefaultProperties
                                                    Call OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(DrawnObject, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                                                    'explode Block if EntExplode = True 
                                                    Dim tmpDBObjectCollection_Exploded As New DBObjectCollection
                                                    If OOCDrawFuncPropsA.EntExplode Then
                                                        ' With EntExplode the exploded parts take the
                                                        ' block's place in the result list. Otherwise the
                                                        ' block reference itself is listed.
                                                        tmpDBObjectCollection_Exploded = TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, DrawnObject)
                                                    Else
                                                        tmpDBObjectCollection_Exploded.Add(DrawnObject)
                                                    End If
                                                    If Not tmpDBObjectCollection_Exploded Is Nothing AndAlso tmpDBObjectCollection_Exploded.Count > 0 Then

                                                        Dim tmpGeomInfo As OOCGeomInfo = Nothing
                                                        For Each Acadent As DBObject In tmpDBObjectCollection_Exploded
                                                            'set drawOrder
                                                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, Acadent, OOCDrawFuncPropsA)
                                                            f = False
                                                            If f Then
                                                                CType(Acadent, Entity).Draw()
                                                            End If

                                                            ' Each entity gets its own record from
                                                            ' GisGeomInfo.Clone, marked as DISP_Geom and given
                                                            ' the final draw order. DispRepBaseHandles is set
                                                            ' only when PolyInsideStr is not Nothing.
                                                            tmpGeomInfo = GisGeomInfo.Clone
                                                            tmpGeomInfo.AcadEnt = Acadent
                                                            tmpGeomInfo.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                                            tmpGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                                            If Not PolyInsideStr Is Nothing Then tmpGeomInfo.DispRepBaseHandles = PolyInsideStr
                                                            DrawnDBObjects.Add(tmpGeomInfo)
                                                        Next
                                                    End If

                                                    'if exploded --> delete block reference
                                                    If Not DrawnObject Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                                                        ' Once exploded, the source block reference is
                                                        ' erased and disposed, and only its parts remain in
                                                        ' the drawing.
                                                        CType(DrawnObject, Entity).Erase()
                                                        CType(DrawnObject, IDisposable).Dispose()
                                                    End If

                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next

                        Else
                            ' The resolved full block name was empty, so this object gets no
                            ' blocks.
                            TORTERIOMessaging.MessageAdd2("Blockname not found or not defined ('" & OOCDrawFuncPropsA.BlockName & "')")
                        End If
                    Else
                        ' prepareOffsetPolys returned False for the outer boundaries.
                        TORTERIOMessaging.MessageAdd2("Preparing Offset for SymbFollowLine failed (AcadHandle: " & GisGeomInfo.GisGeomHandle & ")")
                    End If
                Else
                    ' Reached when FollowLineDistA is within tolerance of zero or no block name is
                    ' set.
                    TORTERIOMessaging.MessageAdd2("No distance for SymbFollowLine defined")
                End If
            End If
        End If
        ' The result may hold only part of the blocks when statements were skipped earlier;
        ' a block that could not be inserted is reported.
        Return DrawnDBObjects
        On Error GoTo 0
    End Function

#End Region

End Class
