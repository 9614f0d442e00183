' Builds one fill for a shape as a non-associative hatch in model space and returns the drawn
' results as a collection of cloned geometry-info records. The outer boundary polylines, and
' optionally island loops, are offset first, then briefly added to the drawing so that their ids
' can be used as hatch loops, and erased again once the loop is appended. Scale and angle come
' from the draw-function settings, adjusted by formulas evaluated against the object's attributes.
' Display properties come either from the object's own settings or from the draw function of its
' first sub-object. For non-solid patterns with exploding enabled, the hatch is exploded and each
' piece becomes its own result.
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnDoc
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports Teigha.Geometry
Imports Teigha.BoundaryRepresentation
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.GraphicsInterface
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCTools
Imports TORTERIO.OOC.OOCKernel
Imports Bricscad.ApplicationServices
Imports db = Teigha.DatabaseServices
Imports OOK = TORTERIO.OOC.OOCKernel
Imports System.Math

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Draw the shape(s) as BricsCAD Hatch-object(s) and return them in a collection of drawn elements
    ''' </summary>
    ''' <param name="KernelConnDoc">a instance of the prepared <see cref="KernelConnDoc">OOCKernelConnDoc Class</see></param>
    ''' <param name="TrAct">a transaction of the actual document in BricsCAD</param>
    ''' <param name="GisGeomInfo">Instance of the <see cref="OOCGeomInfo">OOCGeomInfo Class</see></param>
    ''' <param name="DispRepInfo">the information of the display representation as <see cref="LstItemDispRep">LstItemDispRep Class</see></param>
    ''' <param name="OOCDrawFuncPropsA">settings of the OOC-draw function from the OOC-config-object as <see cref="OOCObjectDrawFuncPropA">OOCObjectDrawFuncPropA Class</see></param>
    ''' <param name="BasePolys">collection of base type polygonals for the shape as <see cref="DBObjectCollection">DBObjectCollection Class</see></param>
    ''' <param name="BasePolysIslands">possibly existing island-polygons in the base polygonals; if none exist an empty collection or Nothing is passed</param>
    ''' <returns>Collection of generated elements as OOCGeomInfo Objects in the Microsoft.VisualBasic.Collection</returns>
    Private Shared Function OOCDrawObjectSingle_Fill(ByRef KernelConnDoc As OOCKernelConnDoc, _
                                                     ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                                     ByRef GisGeomInfo As OOCGeomInfo,
                                                     ByRef KernelGeomObj As OOCGeomBase,
                                                     ByRef DispRepInfo As LstItemDispRep,
                                                     ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA,
                                                     ByRef BasePolys As db.DBObjectCollection,
                                                     ByRef BasePolysIslands As db.DBObjectCollection,
                                                     ByRef OffSetToOuterSign As Double,
                                                     ByRef PolyInsideStr As String) As Microsoft.VisualBasic.Collection

        ' The result starts empty and stays empty whenever offsetting fails, the pattern cannot be
        ' set, no sub-object draw function is found, or an exception occurs, so callers must
        ' handle a zero-count collection.
        OOCDrawObjectSingle_Fill = New Microsoft.VisualBasic.Collection

        Dim newHatch As db.Hatch = Nothing

        ' Model space is opened for write because temporary boundary polylines and the final hatch
        ' are both appended to it inside the same transaction.
        Dim acModelSpace As db.BlockTableRecord = getModelSpace(TrAct, KernelConnDoc.AcadDocDB, db.OpenMode.ForWrite)

        'check if subobjects are present for handle hatch later
        Dim existsSubObjects As Boolean = Not GisGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso GisGeomInfo.OOCObject.OOCSubObjects.Count > 0

        'Versuche Hatch zu erstellen
        Try

            ' Filled by prepareOffsetPolys below; the outer loops iterated later come only from
            ' this variable.
            Dim negBaseLoops As Db.DBObjectCollection = Nothing
            ' A False result skips hatch creation entirely, leaving the returned collection empty;
            ' the trailing 1 and OffSetToOuterSign control how the base polygons are offset.
            If prepareOffsetPolys(KernelConnDoc, BasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, OffSetToOuterSign, negBaseLoops, 1) Then


                'Scale hatch
                Dim hatchScale As Double = OOCDrawFuncPropsA.HatchPatternScale * (DispRepInfo.DrawScale / 1000)

                ' The multiplier formula is evaluated only when an attribute expression is
                ' configured. Example: HatchPatternScale 2 at DrawScale 500 gives 2 * 0.5 = 1; a
                ' formula result of "1,5" becomes "1.5", so Val yields 1.5 and the scale becomes
                ' 1.5.
                If OOCDrawFuncPropsA.HatchScaleMultiplierAtt.Trim.Length > 0 Then

                    ' The comma is replaced because Val reads only "." as a decimal separator;
                    ' text that does not start with a number gives 0.
                    Dim HatchScaleMultiplier As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.HatchScaleMultiplierAtt, _
                                                                                          KernelGeomObj.Attributes, _
                                                                                          , DispRepInfo.DrawScale).Replace(",", "."))
                    ' Zero or negative results leave the scale unchanged, so a failed or empty
                    ' formula cannot collapse the pattern.
                    If HatchScaleMultiplier > 0 Then hatchScale *= HatchScaleMultiplier

                End If

                'Rotate hatch 
                Dim HatchAngle As Double = OOCDrawFuncPropsA.HatchPatternAngle
                ' The angle formula is added to the configured angle rather than multiplied,
                ' despite the variable name. Example: 45 plus a formula result of 30 gives 75.
                If OOCDrawFuncPropsA.HatchAngleAdditiveAtt.Trim.Length > 0 Then

                    Dim HatchAngleMultiplier As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.HatchAngleAdditiveAtt, _
                                                                                              KernelGeomObj.Attributes, _
                                                                                              , DispRepInfo.DrawScale).Replace(",", "."))
                    ' Only positive additions are applied, so the angle can be increased but never
                    ' reduced by the formula.
                    If HatchAngleMultiplier > 0 Then HatchAngle += HatchAngleMultiplier

                End If

                ' The hatch is kept in memory until all loops and properties are set, and is
                ' appended to model space only near the end.
                newHatch = New db.Hatch

                ' Non-associative, so the boundary polylines can be erased right after their loop
                ' is appended without affecting the hatch.
                newHatch.Associative = False
                newHatch.HatchObjectType = HatchObjectType.HatchObject

                newHatch.PatternScale = hatchScale
                newHatch.HatchStyle = HatchStyle.Normal

                ' Pattern name and angle are applied here; on failure the hatch is disposed and no
                ' loops or results are produced.
                If OOCDrawObjectSingle_SetHatchProperties(TrAct, newHatch, OOCDrawFuncPropsA, HatchAngle, False) = False Then

                    Call TORTERIOMessaging.MessageAdd2("Fehler beim Setzen des Schraffurmusters " & _
                                                  "'" & OOCDrawFuncPropsA.HatchPatternName & "'" & _
                                                  " (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", Err, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                    newHatch.Dispose()

                Else

                    ' Each offset outer polygon becomes a separate external loop, so several outer
                    ' boundaries produce one multi-region hatch.
                    For Each basePoly As db.Polyline In negBaseLoops

                        'create a single objectIDcollection that contains the extern boundary
                        Dim pids As New ObjectIdCollection

                        ' A loop built from ObjectIds needs the boundary to be in the database, so
                        ' the polyline is appended and registered with the transaction first.
                        Dim oidTmp As ObjectId = acModelSpace.AppendEntity(basePoly)
                        TrAct.AddNewlyCreatedDBObject(basePoly, True)
                        pids.Add(oidTmp)

                        ' A loop that fails to append is silently skipped; the remaining loops are
                        ' still added.
                        Try
                            newHatch.AppendLoop(HatchLoopTypes.External, pids)

                        Catch ex As System.Exception

                        End Try

                        ' The temporary boundary is removed again so only the hatch remains in the
                        ' drawing.
                        basePoly.Erase()
                        basePoly.Dispose()

                    Next

                    'island loops
                    If Not BasePolysIslands Is Nothing AndAlso BasePolysIslands.Count > 0 Then

                        Dim negIslandLoops As db.DBObjectCollection = Nothing
                        ' Islands are offset only when complex display reps are being updated or
                        ' an offset distance is configured; otherwise the kernel's child polygons
                        ' are used unchanged.
                        If CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdateComlexDispReps")) OrElse OOCDrawFuncPropsA.OffsetDist <> 0 Then

                            ' The sign is inverted so that the islands move in the opposite
                            ' direction to the outer boundary and the filled band keeps a
                            ' consistent width.
                            If prepareOffsetPolys(KernelConnDoc, BasePolysIslands, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, -1 * OffSetToOuterSign, negIslandLoops, 1) Then

                                For Each islandPoly As db.Polyline In negIslandLoops

                                    Dim islandIds As New ObjectIdCollection
                                    Dim islandId As ObjectId = acModelSpace.AppendEntity(islandPoly)
                                    TrAct.AddNewlyCreatedDBObject(islandPoly, True)
                                    islandIds.Add(islandId)

                                    Try
                                        ' Default loop type lets the hatch treat these loops as
                                        ' holes inside the external loops under the Normal hatch
                                        ' style.
                                        newHatch.AppendLoop(HatchLoopTypes.Default, islandIds)

                                    Catch ex As System.Exception

                                    End Try

                                    islandIds.Dispose()
                                    islandIds = Nothing

                                    islandPoly.Erase()
                                    islandPoly.Dispose()

                                Next

                            End If

                        Else

                            ' Child polygons are turned into polylines using the document
                            ' tolerance and go through the same temporary append, loop and erase
                            ' sequence as the outer loops.
                            If Not KernelGeomObj.ChildObjects Is Nothing Then

                                For Each childPoly As OOCGeomPoly In KernelGeomObj.ChildObjects

                                    Dim childIds As New ObjectIdCollection
                                    Dim childPLine As db.Polyline = createPLineFromVertArr(childPoly.Vertizes, KernelConnDoc.Tolerance)
                                    Dim childId As ObjectId = acModelSpace.AppendEntity(childPLine)
                                    TrAct.AddNewlyCreatedDBObject(childPLine, True)
                                    childIds.Add(childId)

                                    Try
                                        newHatch.AppendLoop(HatchLoopTypes.Default, childIds)

                                    Catch ex As System.Exception

                                    End Try

                                    childIds.Dispose()
                                    childIds = Nothing

                                    childPLine.Erase()
                                    childPLine.Dispose()

                                Next

                            End If

                        End If

                    End If

                    ' A failed evaluation is logged with the hatch area, or -1 when the area
                    ' cannot be read, but processing continues and the hatch may still be
                    ' appended.
                    Try
                        newHatch.EvaluateHatch(True)

                    Catch ex As System.Exception

                        Dim hatchArea As Double = -1
                        Try
                            hatchArea = newHatch.Area
                        Catch exArea As System.Exception

                        End Try

                        Call TORTERIOMessaging.MessageAdd2("Hatch could not be evaluated " & _
                                                      "(OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "', Hatch-Area: " & Format(hatchArea, "0.00") & ")", ex, TORTERIOMessaging.MsgTypes.Log_ShowAlert, False, Nothing)

                    End Try

                    'set the properties of the hatch
                    If existsSubObjects AndAlso OOCDrawFuncPropsA.FillFromSubObjects Then

                        ' The draw function is taken from the first sub-object, since VB
                        ' collections are 1-based, and matched to this display representation's
                        ' ID.
                        Dim subDrawFunc As OOCObjectDrawFunc = OOCDrawObjectSingle_getSubDrawFuncFill(CType(GisGeomInfo.OOCObject.OOCSubObjects(1), OOCObject), CInt(DispRepInfo.ID))

                        If Not subDrawFunc Is Nothing Then

                            OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(newHatch, db.Entity), subDrawFunc.OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                        Else

                            ' Without a matching sub-object draw function the hatch is discarded,
                            ' so nothing is appended and the result stays empty.
                            newHatch.Dispose()
                            newHatch = Nothing

                        End If

                    Else

                        OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(newHatch, db.Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                    End If

                    'append the hatch to the model space
                    Dim hatchId As db.ObjectId
                    ' hatchId stays at its default value when the hatch was discarded, which
                    ' IsValid then rejects below.
                    If Not newHatch Is Nothing Then hatchId = acModelSpace.AppendEntity(newHatch)

                    ' The hatch is registered only when it was appended with a valid id and no
                    ' classic VB error is pending.
                    If Not newHatch Is Nothing AndAlso hatchId.IsValid AndAlso Err.Number = 0 Then

                        TrAct.AddNewlyCreatedDBObject(newHatch, True)

                        Dim hatchEnts As New db.DBObjectCollection
                        ' Solid fills are never exploded, even when exploding is configured; other
                        ' patterns become the separate entities returned by HatchExplode.
                        If OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                            hatchEnts = HatchExplode(TrAct, KernelConnDoc.AcadDocDB, newHatch)
                        Else
                            hatchEnts.Add(newHatch)
                        End If

                        ' HatchExplode may return Nothing or an empty collection, in which case no
                        ' results are added.
                        If Not hatchEnts Is Nothing AndAlso hatchEnts.Count > 0 Then

                            Dim newGeomInfo As OOCGeomInfo = Nothing
                            For Each hatchEnt As db.DBObject In hatchEnts

                                ' Draw order is applied to each resulting entity separately, so
                                ' exploded pieces keep the configured order.
                                OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, hatchEnt, OOCDrawFuncPropsA)

                                ' Each result is a clone of the incoming info with its entity
                                ' replaced, so one input shape can yield many results that share
                                ' the same attributes.
                                newGeomInfo = GisGeomInfo.Clone()
                                newGeomInfo.AcadEnt = CType(hatchEnt, db.Entity)
                                newGeomInfo.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                newGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                ' PolyInsideStr is recorded only when given, linking the results
                                ' to the base outlines they were drawn from.
                                If Not PolyInsideStr Is Nothing Then newGeomInfo.DispRepBaseHandles = PolyInsideStr

                                OOCDrawObjectSingle_Fill.Add(newGeomInfo)

                            Next

                        End If

                        ' After exploding, the original hatch is no longer needed, because the
                        ' pieces replace it in the drawing and in the results.
                        If Not newHatch Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then

                            newHatch.Erase()
                            newHatch.Dispose()

                        End If

                    ElseIf Not newHatch Is Nothing Then

                        ' The hatch could not be appended, so it is disposed rather than erased,
                        ' since it never became part of the transaction.
                        newHatch.Dispose()
                        newHatch = Nothing

                        Call TORTERIOMessaging.MessageAdd2("Hatch could not be appended to ModelSpace " & _
                                                      "(OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", Err, TORTERIOMessaging.MsgTypes.Standard, False, Nothing)

                    End If

                End If


            End If

        Catch ex As System.Exception

            ' Any exception releases the hatch that is not yet committed and logs the outline
            ' handle; results already added stay in the returned collection.
            If Not newHatch Is Nothing Then

                newHatch.Dispose()
                newHatch = Nothing

            End If

            Call TORTERIOMessaging.MessageAdd2("Hatch could not be created " & _
                                          "(OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", ex, TORTERIOMessaging.MsgTypes.Log_ShowAlert, False, Nothing)

        End Try

    End Function

End Class
