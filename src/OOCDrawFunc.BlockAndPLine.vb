' Draws one kernel geometry object into the drawing, either as a block reference or as offset
' polylines. Both functions return a Collection of OOCGeomInfo clones, one for each entity they
' create. The block path works out the insertion point, rotation and scale from the object's first
' vertex and the draw-function properties. In 3D it can lift the point onto terrain and add a
' formula height, then inserts the block. After that it fills attributes, optionally explodes the
' reference, and adds a background block and a leader line. The polyline path offsets the outer
' polygons and then the island polygons. Everything is created through the caller's transaction in
' model space, which is opened for write.
Imports System.Runtime.InteropServices
Imports Bricscad.ApplicationServices
Imports TORTERIO.OOC.OOCConfig.OOCConfigData.OOCConfigLayerA
Imports TORTERIO.OOC.OOCDispRep
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCMessage.OOCMessage
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTypeDescriptor.TDConfigConst
Imports TORTERIO.TORTERIOTypeDescriptor.TDPropDefConst
Imports TORTERIO.TORTERIOTypeDescriptor.TDConfigConnString
Imports TORTERIO.OOC.OOCConstParams
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnDoc
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernelConst.OOCGeomConst
Imports TORTERIO.OOC.OOCAcad.OOCDataPool
Imports TORTERIO.OOC.OOCKernel


Imports BricscadApp
Imports BricscadDb


Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports System.Data.OleDb
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes

Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernelConst.OOCGeomConst.OOCGeomDispTypes
Imports TORTERIO.OOC.OOCKernelConst.OOCGeomConst.OOCGeomFollowPoints
Imports BrxMgd.BrxString

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Returns an empty collection when a 3D call finds the drawing flag "OOCUpdate3DDispReps"
    ''' false. If an exception is caught, it returns whatever entries were collected before it.
    ''' GisGeomInfo.AcadEnt must be a BlockReference, because its X scale factor is multiplied into
    ''' the new scale; any other entity makes the cast throw into the Catch.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_SetBlock(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef GisGeomInfo As TORTERIO.OOC.OOCAcad.OOCGeomInfo, ByRef KernelGeomObj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase, ByRef DispRepInfo As TORTERIO.OOC.OOCAcad.LstItemDispRep, ByRef OOCDrawFuncPropsA As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, ByVal is3D As Boolean) As Microsoft.VisualBasic.Collection

        Dim Err_Count As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
        Dim OOCGeomInfoList As New Microsoft.VisualBasic.Collection

        ' 2D calls always draw; 3D calls draw only when the per-drawing info entry converts to
        ' True.
        If is3D = False OrElse (is3D = True AndAlso CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps"))) Then

            Try

                ' Only the first vertex is used, and it must be an OOCGeomBaseXYZR, otherwise the
                ' cast throws and ends up in the Catch.
                Dim currentGeomObjXYZR As OOCGeomBaseXYZR = CType(KernelGeomObj.Vertizes(0), OOCGeomBaseXYZR)
                Dim InsertPoint As New Teigha.Geometry.Point3d
                If Not is3D Then
                    ' In 2D the symbol displacement SymbMoveX/SymbMoveY shifts the insertion. In
                    ' 3D the raw vertex is used, and its Z may be replaced or raised below.
                    InsertPoint = New Teigha.Geometry.Point3d(currentGeomObjXYZR.X + GisGeomInfo.SymbMoveX, currentGeomObjXYZR.Y + GisGeomInfo.SymbMoveY, currentGeomObjXYZR.Z)
                Else
                    InsertPoint = New Teigha.Geometry.Point3d(currentGeomObjXYZR.X, currentGeomObjXYZR.Y, currentGeomObjXYZR.Z)
                End If


                ' Radians: the vertex's own rotation plus the fixed rotation from the
                ' draw-function properties.
                Dim InsertRotation As Double = currentGeomObjXYZR.Rotation + OOCDrawFuncPropsA.RotationRad

                Dim InsertScale As Teigha.Geometry.Scale3d
                ' For 2D with a positive BlockScale, the scale is DrawScale/1000 × BlockScale ×
                ' the existing reference's X factor; DrawScale 500, BlockScale 2 and X factor 1
                ' give a uniform 1.0. Otherwise the absolute BlockScale is used, so -2 becomes 2,
                ' again times the X factor.
                If Not is3D AndAlso OOCDrawFuncPropsA.BlockScale > 0.0# Then
                    InsertScale = New Teigha.Geometry.Scale3d(DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000) * OOCDrawFuncPropsA.BlockScale * CType(GisGeomInfo.AcadEnt, BlockReference).ScaleFactors.X
                Else
                    InsertScale = New Teigha.Geometry.Scale3d(System.Math.Abs(OOCDrawFuncPropsA.BlockScale), System.Math.Abs(OOCDrawFuncPropsA.BlockScale), System.Math.Abs(OOCDrawFuncPropsA.BlockScale)) * CType(GisGeomInfo.AcadEnt, BlockReference).ScaleFactors.X
                End If

                ' This model-space record is shared by the block insert, the background block and
                ' the leader line.
                Dim blkTableRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)
                If is3D Then

                    Dim TmpDgmName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString()

                    ' A terrain lookup happens only when DGM is enabled and a terrain name is
                    ' configured. The first DGM found in model space is sampled at the insertion
                    ' X/Y.
                    If KernelConnDoc.DgmEnabled AndAlso Not TmpDgmName Is Nothing AndAlso TmpDgmName.Length > 0 Then
                        Dim LastDgmId As Teigha.DatabaseServices.ObjectId = HMap.HMapDGM.getDgmFirstInModelspace(TrAct, KernelConnDoc.AcadDoc)
                        If LastDgmId.IsValid Then
                            Dim TmpZ As Teigha.Geometry.Point3d = HMap.HMapDGM.getDGMPointFromXY(TrAct, KernelConnDoc.AcadDoc, LastDgmId, InsertPoint.X, InsertPoint.Y)
                            ' A returned Origin counts as "no height found", and the vertex Z is
                            ' kept; any other result replaces only Z.
                            If Not TmpZ.Equals(Teigha.Geometry.Point3d.Origin) Then
                                InsertPoint = New Teigha.Geometry.Point3d(InsertPoint.X, InsertPoint.Y, TmpZ.Z)
                            Else
                                TORTERIOMessaging.MessageAdd2("Höhe konnte nicht geländebasierend ermittelt werden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                        Else
                            TORTERIOMessaging.MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Gelände vorhanden)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                    Else
                        ' With DGM enabled but no terrain name, only a warning-class message is
                        ' logged. With DGM disabled, the vertex Z stays and nothing is reported.
                        If KernelConnDoc.DgmEnabled Then
                            TORTERIOMessaging.MessageAdd2("SetBlock3D konnte nicht geländebasierend erstellt werden (kein Gelände angegeben)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrAcadNoLog Or TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.WarnLog, False, Nothing)
                        End If
                    End If

                    ' Optional extra height. If the setting contains a colon, only the text after
                    ' the first colon is evaluated. Mid is 1-based, so IndexOf + 2 starts just
                    ' past the colon: "Z: 1.5" has the colon at index 1, Mid(s, 3) yields " 1.5",
                    ' which trims to "1.5".
                    If OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim.Length > 0 Then

                        Dim TmpThreeDBaseHeightAddValueStr As String = OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim
                        If TmpThreeDBaseHeightAddValueStr.IndexOf(":"c) >= 0 Then
                            TmpThreeDBaseHeightAddValueStr = Mid(TmpThreeDBaseHeightAddValueStr, TmpThreeDBaseHeightAddValueStr.IndexOf(":"c) + 2).Trim()
                        End If

                        ' The formula is evaluated against the object's attributes and the display
                        ' scale. Commas become dots because Val only accepts '.' as the decimal
                        ' separator, so "1,5" gives 1.5. A result that Val reads as 0 leaves Z
                        ' unchanged.
                        Dim FormulaResultkoord As String = KernelConnDoc.Kernel_FormulaEval(TmpThreeDBaseHeightAddValueStr, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Trim()
                        If FormulaResultkoord.Length > 0 Then
                            Dim FormulaResultkoordDbl As Double = Val(FormulaResultkoord.Replace(",", "."))
                            If FormulaResultkoordDbl <> 0.0# Then
                                InsertPoint = New Point3d(InsertPoint.X, InsertPoint.Y, InsertPoint.Z + FormulaResultkoordDbl)
                            End If
                        End If
                    End If

                End If

                ' Returns Nothing when the insert fails, which leads to the error message in the
                ' Else branch.
                Dim BlkRef As Teigha.DatabaseServices.BlockReference = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, blkTableRec, InsertPoint, InsertScale, InsertRotation, DispRepInfo.DrawScale, Nothing)
                If Not BlkRef Is Nothing Then
                    ' Default properties are applied to the reference before attributes are filled
                    ' and before any explode.
                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, BlkRef, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                    '-----Attribute Fill
                    If OOCDrawFuncPropsA.AttFill.Length > 0 AndAlso ((Not BlkRef.AttributeCollection Is Nothing AndAlso BlkRef.AttributeCollection.Count > 0) OrElse OOCDrawFuncPropsA.AttFill.ToUpper.Contains("HYPERLINK")) Then
                        Call OOCDrawObjectSingle_AttFill(KernelConnDoc, TrAct,
                                                                    BlkRef, BlkRef.AttributeCollection, KernelGeomObj, OOCDrawFuncPropsA, Nothing, DispRepInfo.DrawScale,
                                                                    Nothing)
                    End If
                    doAttMove(TrAct, BlkRef, GisGeomInfo)
                    Dim entList As New DBObjectCollection
                    ' When exploding, the exploded entities replace the reference in the result.
                    ' The reference itself is erased only at the end, because the background block
                    ' still takes BlkRef as input.
                    If OOCDrawFuncPropsA.EntExplode Then
                        entList = TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, BlkRef)
                    Else
                        entList.Add(BlkRef)
                    End If

                    If Not entList Is Nothing AndAlso entList.Count > 0 Then
                        Dim tmp As OOCGeomInfo = Nothing
                        ' Each resulting entity gets its draw order and its own clone of
                        ' GisGeomInfo, stamped with the display-rep ID, the DISP_Geom type and the
                        ' final draw order. The loop leaves tmp holding the last clone, which then
                        ' serves as the template for the background block and leader entries.
                        For Each ent As DBObject In entList

                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, ent, OOCDrawFuncPropsA)

                            Dim LCWarn As Boolean = False

                            tmp = GisGeomInfo.Clone
                            tmp.AcadEnt = CType(ent, Entity)
                            tmp.OOCDispRepID = CInt(DispRepInfo.ID)
                            tmp.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                            tmp.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal

                            tmp.setOOCGeomInfo_OOCInfoAll(TrAct)

                            OOCGeomInfoList.Add(tmp)
                        Next ent

                        '------Backgroundblock
                        Dim BackGroundBlkRefPoly As BlockReference = Nothing
                        ' The background block gets DrawOrderFinal - 1 (10 becomes 9) so it sorts
                        ' beneath the symbol. An unexploded reference is then re-ordered against
                        ' it with setObjectDrawOrder.
                        If OOCDrawFuncPropsA.BackGroundBlockName.Length > 0 Then
                            BackGroundBlkRefPoly = OOCDrawObjectSingle_BackGroundBlock(KernelConnDoc, TrAct, blkTableRec, BlkRef, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo)
                            If Not BackGroundBlkRefPoly Is Nothing Then
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, BackGroundBlkRefPoly, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                ' tmp is set here because entList had at least one entity, so the
                                ' loop above ran.
                                Dim tmpBackGroundBlkRef As OOCGeomInfo = tmp.Clone
                                tmpBackGroundBlkRef.AcadEnt = BackGroundBlkRefPoly
                                tmpBackGroundBlkRef.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                tmpBackGroundBlkRef.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal - 1
                                OOCGeomInfoList.Add(tmpBackGroundBlkRef)

                                If Not OOCDrawFuncPropsA.EntExplode Then
                                    TORTERIOAcadConn.TORTERIOAcTools.setObjectDrawOrder(KernelConnDoc.AcadDoc, BlkRef.ObjectId, False, True, True)
                                End If
                            End If
                        End If

                        ' The leader line is drawn only in 2D. ptFollow is the undisplaced vertex
                        ' and ptBasis is the displaced symbol position, both flattened to Z 0. Its
                        ' entries are appended after the symbol and background entries.
                        If Not is3D AndAlso OOCDrawFuncPropsA.AnnoLineDraw Then

                            Dim ptFollow As New Point3d(currentGeomObjXYZR.X, currentGeomObjXYZR.Y, 0.0#)
                            Dim ptBasis As New Point3d(currentGeomObjXYZR.X + GisGeomInfo.SymbMoveX, currentGeomObjXYZR.Y + GisGeomInfo.SymbMoveY, 0.0#)
                            Dim tmpOOCGeomInfoList As Microsoft.VisualBasic.Collection _
                                    = OOCDrawObjectSingle_AnnotationVerweislinie _
                                    (KernelConnDoc, TrAct, blkTableRec, tmp, KernelGeomObj, ptFollow,
                                     ptBasis, OOCDrawFuncPropsA, DispRepInfo, BackGroundBlkRefPoly)

                            If Not tmpOOCGeomInfoList Is Nothing AndAlso tmpOOCGeomInfoList.Count > 0 Then
                                For Each tmpOOCGeomInfo As OOCGeomInfo In tmpOOCGeomInfoList
                                    OOCGeomInfoList.Add(tmpOOCGeomInfo)
                                Next tmpOOCGeomInfo
                            End If
                        End If
                    End If

                    ' Erased only after the background block and leader have used BlkRef, so with
                    ' EntExplode only the exploded pieces remain.
                    If Not BlkRef Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                        BlkRef.Erase()
                        BlkRef.Dispose()
                    End If

                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("BlockReference could not be created", Microsoft.VisualBasic.Information.Err(), TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If

            Catch ex As Exception

                Call TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler in Annotationblock setzen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)

            End Try

        End If

        OOCDrawObjectSingle_SetBlock = OOCGeomInfoList

    End Function

    ''' <summary>
    ''' BasePolys holds the outer polygons and BasePolysIslands the inner ones; either may be
    ''' Nothing or empty, and that pass is then skipped. PolyInsideStr, when not Nothing, is copied
    ''' into DispRepBaseHandles of every result entry.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_PLine(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef GisGeomInfo As TORTERIO.OOC.OOCAcad.OOCGeomInfo, ByRef KernelGeomObj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase, ByRef DispRepInfo As TORTERIO.OOC.OOCAcad.LstItemDispRep, ByRef OOCDrawFuncPropsA As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, ByRef BasePolys As Teigha.DatabaseServices.DBObjectCollection, ByRef BasePolysIslands As Teigha.DatabaseServices.DBObjectCollection, ByRef OffSetToOuterSign As Double, ByRef PolyInsideStr As String) As Microsoft.VisualBasic.Collection
        Dim OOCGeomInfoList As New Microsoft.VisualBasic.Collection


        ' A failing statement is skipped and execution continues, so errors never abort the
        ' function. It returns whatever was added before the handler is reset at the end.
        On Error Resume Next

        Dim Off As Double = OffSetToOuterSign

        ' Controls a two-pass loop: outer polygons first, then islands. The flag flips after the
        ' first pass, and the loop exits after the second.
        Dim AussenFlaeche As Boolean = True

        Dim BlockTableRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)

        While True
            Dim BasePolysTmp As Teigha.DatabaseServices.DBObjectCollection = Nothing
            Dim OffsetPolysTmp As Teigha.DatabaseServices.DBObjectCollection = Nothing
            If AussenFlaeche Then
                BasePolysTmp = BasePolys
            Else
                BasePolysTmp = BasePolysIslands
                ' Islands are offset with the sign reversed; OffSetToOuterSign 0.5 offsets outer
                ' polygons by 0.5 and islands by -0.5.
                Off = OffSetToOuterSign * -1.0#
            End If


            If Not BasePolysTmp Is Nothing AndAlso BasePolysTmp.Count > 0 Then
                ' On success, prepareOffsetPolys fills OffsetPolysTmp with the offset results, and
                ' each one is handled as a Polyline below.
                If prepareOffsetPolys(KernelConnDoc, BasePolysTmp, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, Off, OffsetPolysTmp, 1.0) Then
                    For Each OffsetPoly As Teigha.DatabaseServices.Polyline In OffsetPolysTmp
                        OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, OffsetPoly, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                        OffsetPoly.Plinegen = OOCDrawFuncPropsA.PolyLineGen
                        ' Width = Width × DrawScale/1000 × multiplier. Width 0.35, DrawScale 1000
                        ' and a formula result of 2 give 0.7. A missing formula leaves the
                        ' multiplier at 1, and so does a result that is zero, negative or
                        ' non-numeric.
                        If OOCDrawFuncPropsA.Width > 0.0# Then
                            Dim Multi As Double = 1.0#
                            If OOCDrawFuncPropsA.WidthMultiplyFormula.Trim.Length > 0 Then
                                Multi = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.WidthMultiplyFormula, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
                                If Multi <= 0.0# Then
                                    Multi = 1.0#
                                End If
                            End If

                            OffsetPoly.ConstantWidth = OOCDrawFuncPropsA.Width * (DispRepInfo.DrawScale / 1000) * Multi
                            ' Plot-oriented display reps pass the width through PLineWidthCorr
                            ' with 5.0 as well.
                            If CBool(KernelConnDoc.OOCDrawingInfo("DocDispRepForPlot")) Then
                                TORTERIOAcadConn.TORTERIOAcPLine.PLineWidthCorr(OffsetPoly, 5.0#)
                            End If
                        End If

                        ' The polyline is appended to model space and registered with the
                        ' transaction so it is committed with TrAct. Draw order is set only after
                        ' that, once the entity belongs to the database.
                        Dim ObjId As Teigha.DatabaseServices.ObjectId = BlockTableRec.AppendEntity(OffsetPoly)
                        TrAct.AddNewlyCreatedDBObject(OffsetPoly, True)

                        OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, OffsetPoly, OOCDrawFuncPropsA)

                        Dim LCWarn As Boolean = False

                        If LCWarn Then
                            OffsetPoly.Draw()
                        End If

                        ' Each offset polyline gets its own clone of GisGeomInfo, carrying the
                        ' entity, the DISP_Geom type and the final draw order.
                        Dim tmp As OOCGeomInfo = GisGeomInfo.Clone
                        tmp.AcadEnt = OffsetPoly
                        tmp.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                        tmp.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                        If Not PolyInsideStr Is Nothing Then
                            tmp.DispRepBaseHandles = PolyInsideStr
                        End If

                        OOCGeomInfoList.Add(tmp)
                    Next OffsetPoly
                End If
            End If
            If AussenFlaeche = True Then
                AussenFlaeche = False
            Else
                Exit While
            End If
        End While

        On Error GoTo 0

        OOCDrawObjectSingle_PLine = OOCGeomInfoList


    End Function

End Class
