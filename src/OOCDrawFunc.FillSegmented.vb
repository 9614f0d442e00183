' Builds segmented fill geometry for one GIS object in model space. Distances and an angle come
' from configuration values, attribute formulas and the display scale. The kernel connection
' splits the outline into vertex arrays, and each array becomes a polyline that can get a hatch.
' Every entity that is kept is wrapped in a cloned OOCGeomInfo and collected for the caller. All
' entities are appended inside the caller's transaction to model space opened for write. Errors do
' not stop execution; Err is checked only after the hatch is appended.
Imports Teigha.DatabaseServices
Imports BrxDb = Teigha.DatabaseServices
Imports TeCmBase = Teigha.Colors
Imports Teigha.Runtime
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Returns a Collection of cloned OOCGeomInfo objects, each pointing at one created polyline,
    ''' hatch or exploded hatch piece. It is empty when the kernel yields no segment arrays.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_FillSingleSegmented(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                                    ByRef TrAct As BrxDb.Transaction, _
                                                                    ByRef GisGeomInfo As OOCAcad.OOCGeomInfo, _
                                                                    ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                                    ByRef DispRepInfo As OOCAcad.LstItemDispRep, _
                                                                    ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                                                    ByVal EvalSubObjects As Boolean) As Microsoft.VisualBasic.Collection

        Dim AddPL As Polyline
        Dim MSpace As BlockTableRecord
        Dim ObjID2 As ObjectId

        ' Result collection; it is returned even when steps fail silently under Resume Next.
        Dim OOCColl As New Microsoft.VisualBasic.Collection

        Dim LastMsgCollID As Long
        Dim OOCDrawFuncPropsSub1 As OOCConfig.OOCConfigData.OOCObject
        Dim OOCDrawFunc1 As OOCConfig.OOCConfigData.OOCObjectDrawFunc
        Dim DBObjCollSub As DBObjectCollection
        Dim HatchAreaAtt As Double
        Dim DistMultiplier As Double
        Dim DistMultiplier2 As Double
        Dim SubObjExist As Boolean
        Dim ptArr As OOCKernel.TORTERIOArray
        Dim segAngle As OOCKernel.TORTERIOArray
        Dim segAngleSubObj As OOCKernel.TORTERIOArray
        Dim segAngleVal As Double
        Dim ptArrCounter As Integer
        Dim ptArrCurr As OOCKernel.TORTERIOArray
        Dim DistRes As Double

        'Get the message-stack last ID
        LastMsgCollID = MessagesLastID(MsgTypes.Err)

        'Write the Error-Handler
        On Error Resume Next

        'Set Segment-Distance Evaluation
        DistMultiplier = OOCDrawFuncPropsA.SegHatchDist / 1000.0 * DispRepInfo.DrawScale

        'Set Segment-Distance Evaluation-Attribute
        If OOCDrawFuncPropsA.SegHatchDistAMultiplierAtt.Trim.Length > 0 Then
            ' Commas become dots because Val reads only a dot as the decimal separator. Text that
            ' is not numeric gives 0, which leaves the multiplier unchanged. Example: SegHatchDist
            ' 500 and DrawScale 1000 give 500; an attribute value of "2" makes it 1000.
            HatchAreaAtt = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegHatchDistAMultiplierAtt, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
            If HatchAreaAtt > 0.0 Then
                DistMultiplier *= HatchAreaAtt
            End If
        End If

        'Set Segment-Distance Evaluation for Outline 2
        DistMultiplier2 = 1.0
        ' Unlike the first multiplier, this one starts at 1.0 and is replaced by a positive
        ' attribute value rather than multiplied. It scales only the second distance,
        ' SegHatchDist2.
        If OOCDrawFuncPropsA.SegHatchDistBMultiplierAtt.Trim.Length > 0 Then
            HatchAreaAtt = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegHatchDistBMultiplierAtt, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
            If HatchAreaAtt > 0.0 Then
                DistMultiplier2 = HatchAreaAtt
            End If
        End If

        'Abfragen ob SubObjekte vorhanden sind
        SubObjExist = False
        ' SubObjExist switches segmentation to one distance per sub-object. It also takes hatch
        ' styling from the sub-objects' own draw functions.
        If EvalSubObjects Then
            If GisGeomInfo.OOCObject.OOCSubObjects IsNot Nothing Then
                If GisGeomInfo.OOCObject.OOCSubObjects.Count > 0 Then
                    SubObjExist = True
                End If
            End If
        End If

        'Set Angle-Array
        ptArr = Nothing
        ' A SegBaseThemeID of zero or less selects angle-based segmentation. Otherwise the outline
        ' is segmented against the base theme.
        If OOCDrawFuncPropsA.SegBaseThemeID <= 0 Then
            If Not SubObjExist Then
                segAngle = New OOCKernel.TORTERIOArray
                ' The first distance is always present; a second is added only when SegHatchDist2
                ' is positive.
                segAngle.Add(DistMultiplier)
                If OOCDrawFuncPropsA.SegHatchDist2 > 0.0 Then
                    ' Example: SegHatchDist2 200, DistMultiplier2 1.5 and DrawScale 500 give 200 *
                    ' 1.5 / 1000 * 500 = 150.
                    segAngle.Add(OOCDrawFuncPropsA.SegHatchDist2 * DistMultiplier2 / 1000.0 * DispRepInfo.DrawScale)
                End If
                ' The angle formula is read in degrees and converted to radians, so 90 becomes
                ' π/2.
                segAngleVal = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegAngle, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", ".")) / 180.0 * Math.PI
                'Calculate Segmentation-Points
                ptArr = KernelConnDoc.Kernel_GetAngleSegmentedPoly(GisGeomInfo.OOCThemeID, GisGeomInfo.ExternalID, segAngle, segAngleVal)
            Else
                ' With sub-objects, every sub-object gets the same first distance, and
                ' SegHatchDist2 is not used.
                segAngleSubObj = New OOCKernel.TORTERIOArray
                For SubCtr As Integer = 0 To GisGeomInfo.OOCObject.OOCSubObjects.Count - 1
                    segAngleSubObj.Add(DistMultiplier)
                Next
                segAngleVal = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegAngle, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", ".")) / 180.0 * Math.PI
                'Calculate Segmentation-Points
                ptArr = KernelConnDoc.Kernel_GetAngleSegmentedPoly(GisGeomInfo.OOCThemeID, GisGeomInfo.ExternalID, segAngleSubObj, segAngleVal)
            End If
        Else
            ' A missing second distance is passed as -1 instead of being left out.
            If OOCDrawFuncPropsA.SegHatchDist2 > 0.0 Then
                DistRes = OOCDrawFuncPropsA.SegHatchDist2 * DistMultiplier2 / 1000.0 * DispRepInfo.DrawScale
                'Calculate Segmentation-Points
                ptArr = KernelConnDoc.Kernel_GetSegmentetPoly(GisGeomInfo.OOCThemeID, OOCDrawFuncPropsA.SegBaseThemeID, GisGeomInfo.ExternalID, DistMultiplier, DistRes)
            Else
                'Calculate Segmentation-Points
                ptArr = KernelConnDoc.Kernel_GetSegmentetPoly(GisGeomInfo.OOCThemeID, OOCDrawFuncPropsA.SegBaseThemeID, GisGeomInfo.ExternalID, DistMultiplier, -1)
            End If
        End If

        ' A Nothing or empty point result skips all drawing, and the empty collection is returned.
        If ptArr IsNot Nothing Then
            If ptArr.Count > 0 Then
                'Get Model-Space
                MSpace = CType(getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite), BlockTableRecord)

                'ZaeleÓr ResultatÿArray
                ptArrCounter = 0
                ' Each element of ptArr is itself an array that describes one segment outline, or
                ' a group of outlines.
                For Each ptArrCurr In ptArr
                    ptArrCounter += 1
                    Dim OutlineSelector As Integer = 1
                    ' When the first item is a point, outlines alternate by position: odd
                    ' positions use style 1 and even positions style 2, so the third array gets 1.
                    ' Otherwise the nested array's TempStr holds a zero-based index, and 1 is
                    ' added to it.
                    If ptArrCurr(0).GetType.Equals(GetType(OOCKernel.OOCGeom.OOCGeomBaseXYZR)) Then
                        OutlineSelector = CInt(IIf(ptArrCounter Mod 2 <> 0, 1, 2))
                    Else
                        ' Example: a TempStr of "1" gives 2. With sub-objects this value later
                        ' indexes the 1-based OOCSubObjects collection, so "0" selects item 1.
                        OutlineSelector = CInt(Val(CType(ptArrCurr(0), OOCKernel.TORTERIOArray).TempStr.Trim) + 1.0)
                    End If

                    ' On the base-theme path, ptArrCount stays 0, so one polyline is built from
                    ' the whole current array. The angle path visits every element.
                    Dim ptArrCount As Integer = 0
                    If OOCDrawFuncPropsA.SegBaseThemeID <= 0 Then
                        ptArrCount = ptArrCurr.Count - 1
                    End If
                    For segPtCur As Integer = 0 To ptArrCount
                        Dim VertCArrNew As OOCKernel.TORTERIOArray = ptArrCurr

                        If OOCDrawFuncPropsA.SegBaseThemeID <= 0 Then
                            ' Only elements that are nested arrays replace the default vertex
                            ' source, which is the whole current array.
                            If ptArrCurr(segPtCur).GetType.Equals(GetType(OOCKernel.TORTERIOArray)) Then
                                VertCArrNew = CType(ptArrCurr(segPtCur), OOCKernel.TORTERIOArray)
                            End If
                        End If

                        ' A Nothing result from the helper skips this element entirely, with no
                        ' hatch and no entry in the result.
                        AddPL = createPLineFromVertArr(VertCArrNew, KernelConnDoc.Tolerance)

                        If AddPL IsNot Nothing Then

                            'Add result to model space
                            ObjID2 = MSpace.AppendEntity(AddPL)
                            TrAct.AddNewlyCreatedDBObject(AddPL, True)

                            ' A hatch is made when the flag for this outline style is set, or
                            ' whenever sub-objects exist.
                            If (OutlineSelector = 1 AndAlso OOCDrawFuncPropsA.SegHatchVisible1) OrElse _
                                    (OutlineSelector = 2 AndAlso OOCDrawFuncPropsA.SegHatchVisible2) OrElse _
                                    SubObjExist Then
                                ' Clearing Err here makes the check after the append reflect only
                                ' the hatch steps.
                                Err.Clear()
                                Dim acHatch As New BrxDb.Hatch()

                                'Aendert Zuord. von Hatch und BOUNDARY 14.01.2011
                                acHatch.Associative = False
                                acHatch.HatchObjectType = HatchObjectType.HatchObject

                                If OutlineSelector = 1 Then
                                    ' Example: HatchPatternScale 2 and DrawScale 500 give 2 * 0.5
                                    ' = 1.0. The Boolean result of the property setter is not
                                    ' acted on.
                                    acHatch.PatternScale = OOCDrawFuncPropsA.HatchPatternScale * (DispRepInfo.DrawScale / 1000.0)
                                    If Not OOCDrawObjectSingle_SetHatchProperties(TrAct, acHatch, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle, False) Then
                                    End If
                                Else
                                    acHatch.PatternScale = OOCDrawFuncPropsA.HatchPatternScale2 * (DispRepInfo.DrawScale / 1000.0)
                                    If Not OOCDrawObjectSingle_SetHatchProperties(TrAct, acHatch, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle2, True) Then
                                    End If
                                End If

                                Dim ObjIDs As New ObjectIdCollection

                                ObjIDs.Add(ObjID2)

                                ' The single polyline forms the only external boundary loop.
                                ' EvaluateHatch then computes the fill from it.
                                acHatch.AppendLoop(HatchLoopTypes.External, ObjIDs)
                                acHatch.EvaluateHatch(True)

                                ' set the hatch visibility layer
                                If Not SubObjExist Then
                                    ' The last argument is 1 or 2 and selects the hatch styling.
                                    ' Polylines later pass 3 or 4, and sub-object styling passes
                                    ' 0.
                                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, acHatch, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, OutlineSelector)
                                Else
                                    ' The sub-object is picked by OutlineSelector. If it has no
                                    ' fill draw function for this display representation, the
                                    ' hatch is discarded.
                                    OOCDrawFuncPropsSub1 = CType(GisGeomInfo.OOCObject.OOCSubObjects.Item(OutlineSelector), OOCConfig.OOCConfigData.OOCObject)
                                    OOCDrawFunc1 = OOCDrawObjectSingle_getSubDrawFuncFill(OOCDrawFuncPropsSub1, CInt(DispRepInfo.ID))

                                    If OOCDrawFunc1 IsNot Nothing Then
                                        OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, acHatch, OOCDrawFunc1.OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                    Else
                                        acHatch.Dispose()
                                        acHatch = Nothing
                                    End If
                                End If

                                Dim acHatchID As BrxDb.ObjectId = BrxDb.ObjectId.Null

                                ' acHatchID stays Null when the hatch was discarded, so the
                                ' following check fails.
                                If acHatch IsNot Nothing Then acHatchID = MSpace.AppendEntity(acHatch)

                                ' The hatch joins the transaction only if the append produced a
                                ' valid id and no error occurred since Err.Clear.
                                If Not acHatch Is Nothing AndAlso acHatchID.IsValid = True AndAlso Err.Number = 0 Then

                                    TrAct.AddNewlyCreatedDBObject(acHatch, True)

                                    DBObjCollSub = New DBObjectCollection()
                                    ' Explosion happens when EntExplode is set and the pattern is
                                    ' not SOLID, in any letter case. The pieces then replace the
                                    ' hatch in the result.
                                    If OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                                        DBObjCollSub = HatchExplode(TrAct, KernelConnDoc.AcadDocDB, acHatch)
                                    Else
                                        DBObjCollSub.Add(acHatch)
                                    End If

                                    If Not DBObjCollSub Is Nothing AndAlso DBObjCollSub.Count > 0 Then

                                        Dim GeomClonedSub As OOCAcad.OOCGeomInfo = Nothing

                                        ' Each resulting object gets its draw order and its own
                                        ' cloned geometry info, so every collection entry carries
                                        ' its own AcadEnt.
                                        For Each DataObjectSub As DBObject In DBObjCollSub
                                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, DataObjectSub, OOCDrawFuncPropsA)
                                            Dim DrawIfVisible As Boolean = False
                                            ' DrawIfVisible is fixed at False, so Draw is not
                                            ' called.
                                            If DrawIfVisible Then
                                                CType(DataObjectSub, Entity).Draw()
                                            End If

                                            'Get a GeomInfo Clone
                                            GeomClonedSub = GisGeomInfo.Clone

                                            'Add result to new Collection
                                            GeomClonedSub.AcadEnt = CType(DataObjectSub, Entity)
                                            GeomClonedSub.OOCDispRepID = CInt(DispRepInfo.ID)
                                            GeomClonedSub.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                            GeomClonedSub.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                            OOCColl.Add(GeomClonedSub)

                                        Next

                                    End If

                                    If Not acHatch Is Nothing Then
                                        ' After explosion only the pieces are kept, so the
                                        ' original hatch is erased from the database.
                                        If OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                                            acHatch.Erase()
                                            acHatch.Dispose()
                                        End If
                                    End If
                                ElseIf acHatch IsNot Nothing Then
                                    acHatch.Dispose()
                                    acHatch = Nothing
                                    ' This hatch was never added to the transaction, so it is
                                    ' disposed here. The outline's ExternalID is reported in hex.
                                    MessageAdd2("Hatch could not be appended to ModelSpace (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", Err, MsgTypes.Err, False, Nothing)
                                End If
                            End If

                            Dim DrawPLine As Boolean = False
                            ' With sub-objects, only PLineDraw1 controls the boundary, whatever
                            ' the outline style.
                            If SubObjExist Then
                                DrawPLine = OOCDrawFuncPropsA.PLineDraw1
                            Else
                                DrawPLine = (OutlineSelector = 1 AndAlso OOCDrawFuncPropsA.PLineDraw1) OrElse (OutlineSelector = 2 AndAlso OOCDrawFuncPropsA.PLineDraw2)
                            End If

                            If DrawPLine Then
                                ' Offsetting by 2 maps outline styles 1 and 2 to property sets 3
                                ' and 4 for the boundary line.
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, AddPL, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, OutlineSelector + 2)

                                If OutlineSelector = 1 Then
                                    ' Example: PLineWidth1 0.5 and DrawScale 1000 give a constant
                                    ' width of 0.5. A width of zero or less keeps the polyline's
                                    ' existing width.
                                    If OOCDrawFuncPropsA.PLineWidth1 > 0.0 Then AddPL.ConstantWidth = OOCDrawFuncPropsA.PLineWidth1 * (DispRepInfo.DrawScale / 1000.0)
                                Else
                                    If OOCDrawFuncPropsA.PLineWidth2 > 0.0 Then AddPL.ConstantWidth = OOCDrawFuncPropsA.PLineWidth2 * (DispRepInfo.DrawScale / 1000.0)
                                End If

                                ' Redraw bleibt auskommentiert, sie machen alles kaputt!!!
                                Dim GeomCloned As OOCAcad.OOCGeomInfo
                                Dim drawIfvisible As Boolean = False
                                If drawIfvisible Then
                                    AddPL.Draw()
                                End If

                                'Get a GeomInfo Clone
                                GeomCloned = Nothing
                                ' The clone is made per entity, so each result shares the object's
                                ' attributes but points at its own polyline.
                                GeomCloned = GisGeomInfo.Clone

                                'Add result to new Collection
                                GeomCloned.AcadEnt = AddPL
                                GeomCloned.OOCDispRepID = CInt(DispRepInfo.ID)
                                GeomCloned.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                GeomCloned.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                OOCColl.Add(GeomCloned)

                            Else
                                ' A boundary that is not drawn has already served as the hatch
                                ' loop. Because the hatch is non-associative, it can be removed
                                ' without affecting the fill.
                                AddPL.Erase()
                                AddPL.Dispose()
                            End If

                            ' Clearing the reference keeps a later iteration from touching an
                            ' erased or disposed polyline.
                            AddPL = Nothing
                        End If
                    Next
                Next
            End If
        End If

        ' For each segment, hatch entries (or their exploded pieces) come before the polyline
        ' entry.
        Return OOCColl

        'Write the Error-Handler
        On Error GoTo 0

    End Function

End Class
