' Builds offset curves and filled bands along the base curves of drawing objects, writing band
' boundaries into the model space within the caller's transaction. prepareOffsetPolys converts the
' configured offset distance into drawing units and hands it to the arc- or polyline-specific
' offset helper. prepareOffsetBandHatches places two offsets half the band width on either side of
' a centre distance for each base curve, using BandPolyObject. It then pairs the resulting borders
' into hatch boundaries through the two prepareOffsetBandHatchSingle overloads. Distances not
' flagged absolute, and hatch pattern scales, are read as thousandths of the display
' representation scale. The preparing functions catch their errors, report them through
' MessageAdd2 and return False or Nothing.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOHelper
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCTools
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCExChange
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCAcad.OOCAcadHelper
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnDoc


Imports Bricscad.ApplicationServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices


Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Offsets all base curves by one configured distance and returns the new curves in
    ''' RetPolyCollection. The result is True only when that collection holds at least one object.
    ''' </summary>
    Private Shared Function prepareOffsetPolys(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                               ByRef BasePolys As DBObjectCollection,
                                               ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                               ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                               ByVal DispRepScale As Double,
                                               ByRef OffSetToOuterSign As Double,
                                               ByRef RetPolyCollection As DBObjectCollection,
                                               Optional DistMultiplicator As Double = 1) As Boolean
        ' Defaulting to False makes every early exit and every caught exception report failure to
        ' the caller.
        prepareOffsetPolys = False

        'check
        'exit if basePolys are missing
        If BasePolys Is Nothing OrElse BasePolys.Count <= 0 Then Exit Function

        Try

            Dim OffsetDist As Double = 0
            ' The attribute text wins over the fixed OffsetDist; an empty attribute falls back to
            ' the fixed value.
            Dim tmpOffsetDist As String = OOCDrawFuncPropsA.OffsetDistAttribute   'W=109,78
            If tmpOffsetDist.Length > 0 Then
                If tmpOffsetDist.IndexOf("=") >= 0 Then
                    ' The substring starts at the "=" itself, so "W=109,78" is evaluated as
                    ' "=109,78" against the object's attributes. The comma is swapped for a point
                    ' because Val only accepts "." and would stop at the comma, giving 109 instead
                    ' of 109.78.
                    OffsetDist = Val(KernelConnDoc.Kernel_FormulaEval(tmpOffsetDist.Substring(tmpOffsetDist.IndexOf("=")),
                                                                      KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Replace(",", "."))
                Else
                    ' Plain numbers go straight through Val, which yields 0 for unparseable text;
                    ' a 0 then falls into the no-offset branch below.
                    OffsetDist = Val(tmpOffsetDist.Replace(",", "."))
                End If
            Else
                OffsetDist = OOCDrawFuncPropsA.OffsetDist
            End If
            If Math.Abs(OffsetDist) < KernelConnDoc.Tolerance Then 'if no distance an no layer is selected than offset with 0 is nothing else than the poly already existing 
                ' The input collection itself is handed back here and is not disposed, so the
                ' caller receives the original curves unchanged.
                RetPolyCollection = BasePolys
            Else

                'check if distance is from other scaled
                'and modify

                OffsetDist = OffsetDist * DistMultiplicator

                ' Relative distances are thousandths of the display scale: 500 at DispRepScale 100
                ' becomes (500 / 1000) * 100 = 50 drawing units.
                If Not OOCDrawFuncPropsA.OffsetDistIsAbsolute Then
                    OffsetDist = (OffsetDist / 1000) * DispRepScale
                End If


                'handle differen base-types
                If KernelGeomObj.Theme.Type = OOCBaseTypes.ArcBased Then
                    ' Arc-based themes get no side sign, while poly-based themes pass
                    ' OffSetToOuterSign to choose the side of the offset.
                    RetPolyCollection = Kernel_GetArcOffset(KernelConnDoc,
                                                                BasePolys,
                                                                OffsetDist)

                ElseIf KernelGeomObj.Theme.Type = OOCBaseTypes.PolyBased Then

                    RetPolyCollection = Kernel_GetPolyOffset(KernelConnDoc,
                                                                 BasePolys,
                                                                 OffsetDist,
                                                                 OffSetToOuterSign)

                End If

                ' The base curves are disposed once the offset has produced new objects, so the
                ' caller must not use BasePolys after a non-zero offset.
                For Each ent As Teigha.DatabaseServices.DBObject In BasePolys
                    ent.Dispose()
                Next

            End If

            'now check if lines have been created
            'if exeption occures here the following code will not be used at all
            prepareOffsetPolys = (Not RetPolyCollection Is Nothing) AndAlso RetPolyCollection.Count > 0

        Catch ex As Exception
            ' Any exception ends up here; the function then returns its default False.
            MessageAdd2("Fehler bei Versatzberechnung", ex, MsgTypes.e_critical, False, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Builds one hatch per base curve covering a band of configured width centred at the
    ''' configured offset distance. The hatches are collected in RetHatchCollection, and the result
    ''' is True when at least one hatch was made.
    ''' </summary>
    Private Shared Function prepareOffsetBandHatches(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                               ByRef TrAct As Transaction,
                                               ByRef ModSp As BlockTableRecord,
                                               ByRef BasePolys As DBObjectCollection,
                                               ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                               ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                               ByVal DispRepScale As Double,
                                               ByRef OffSetToOuterSign As Double,
                                               ByRef RetHatchCollection As DBObjectCollection) As Boolean


        prepareOffsetBandHatches = False
        ' The output collection is created before any check, so the caller always receives a
        ' collection, empty on failure, never Nothing.
        RetHatchCollection = New DBObjectCollection

        Try

            'check
            'exit if basePolys are missing
            If BasePolys Is Nothing OrElse BasePolys.Count <= 0 Then Exit Function
            ' A band of zero width would enclose no area, so nothing is built.
            If Math.Abs(OOCDrawFuncPropsA.Width) <= KernelConnDoc.Tolerance Then Exit Function
            Dim CenterOffsetDist As Double = OOCDrawFuncPropsA.OffsetDist
            ' The attribute is parsed the same way as in prepareOffsetPolys, with formulas
            ' evaluated from the "=" onward.
            If OOCDrawFuncPropsA.OffsetDistAttribute.Trim.Length > 0 Then

                Dim tmpOffsetDist As String = OOCDrawFuncPropsA.OffsetDistAttribute   'W=109,78
                If tmpOffsetDist.Length > 0 Then
                    If tmpOffsetDist.IndexOf("=") >= 0 Then
                        CenterOffsetDist = Val(KernelConnDoc.Kernel_FormulaEval(tmpOffsetDist.Substring(tmpOffsetDist.IndexOf("=")),
                                                                          KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Replace(",", "."))
                    Else
                        CenterOffsetDist = Val(tmpOffsetDist.Replace(",", "."))
                    End If

                End If

            End If

            ' A and B lie half a width on either side of the centre. With centre 0, width 200 and
            ' a relative scale of 50, A = 5, B = -5 and BandWidth = 10.
            Dim OffsetDistA, OffsetDistB, BandWidth As Double
            If OOCDrawFuncPropsA.OffsetDistIsAbsolute Then
                OffsetDistA = CenterOffsetDist + (OOCDrawFuncPropsA.Width / 2)
                OffsetDistB = CenterOffsetDist - (OOCDrawFuncPropsA.Width / 2)
                BandWidth = OOCDrawFuncPropsA.Width
            Else
                OffsetDistA = (CenterOffsetDist / 1000) * DispRepScale + ((OOCDrawFuncPropsA.Width / 1000) * DispRepScale / 2)
                OffsetDistB = (CenterOffsetDist / 1000) * DispRepScale - ((OOCDrawFuncPropsA.Width / 1000) * DispRepScale / 2)
                BandWidth = (OOCDrawFuncPropsA.Width / 1000) * DispRepScale
            End If
            ' Rounding to 8 decimals removes floating-point noise from the scaling before the
            ' offsets are computed.
            OffsetDistA = Math.Round(OffsetDistA, 8)
            OffsetDistB = Math.Round(OffsetDistB, 8)

            If Not OOCDrawFuncPropsA.WidthMultiplyFormula Is Nothing AndAlso OOCDrawFuncPropsA.WidthMultiplyFormula.Trim.Length > 0 Then
                Dim tmpWidthMult As String = OOCDrawFuncPropsA.WidthMultiplyFormula.Trim
                ' Text after a colon is the formula: for "X:2*A", IndexOf returns 1, and the
                ' 1-based Mid from position 3 yields "2*A".
                If Not tmpWidthMult.IndexOf(":"c) < 0 Then
                    tmpWidthMult = Mid(tmpWidthMult, tmpWidthMult.IndexOf(":"c) + 2).Trim

                End If
                Dim tmpResStr As String = KernelConnDoc.Kernel_FormulaEval(tmpWidthMult,
                                                                          KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Trim
                If tmpResStr.Length > 0 Then
                    Dim tmpRes As Double = Val(tmpResStr.Replace(",", "."))
                    ' A zero or unparseable result leaves the distances unscaled rather than
                    ' collapsing the band. Scaling A, B and BandWidth together also scales the
                    ' centre distance.
                    If Not tmpRes = 0 Then
                        OffsetDistA *= tmpRes
                        OffsetDistB *= tmpRes
                        BandWidth *= tmpRes
                    End If
                End If
            End If

            'now go for it

            For Each BasePoly As Teigha.DatabaseServices.Curve In BasePolys

                'prepare DrawObject for one objectPoly
                Dim BandObj As New BandPolyObject(BasePoly)

                'check
                'handle differen base-types
                If KernelGeomObj.Theme.Type = OOCBaseTypes.ArcBased Then

                    ' Offset B is only attempted while offset A succeeded, so fOffsetsOK ends
                    ' False as soon as either side fails.
                    If BandObj.fOffsetsOK Then BandObj.fOffsetsOK = BandObj.Offset(KernelConnDoc.AcadDoc, OffsetDistA, 1, BandObj.fPolyOffsetsA)
                    If BandObj.fOffsetsOK Then BandObj.fOffsetsOK = BandObj.Offset(KernelConnDoc.AcadDoc, OffsetDistB, 1, BandObj.fPolyOffsetsB)

                ElseIf KernelGeomObj.Theme.Type = OOCBaseTypes.PolyBased Then

                    ' Poly-based themes apply OffSetToOuterSign to both sides so that A and B keep
                    ' their relation to the outer side.
                    If BandObj.fOffsetsOK Then BandObj.fOffsetsOK = BandObj.Offset(KernelConnDoc.AcadDoc, OffsetDistA, OffSetToOuterSign, BandObj.fPolyOffsetsA)
                    If BandObj.fOffsetsOK Then
                        BandObj.fOffsetsOK = BandObj.Offset(KernelConnDoc.AcadDoc, OffsetDistB, OffSetToOuterSign, BandObj.fPolyOffsetsB)
                    End If

                End If

                Dim doTrace As Boolean = False

                'try to draw object
                If doTrace Then
                    Dim NewOutput As Polyline = BasePoly
                    ModSp.AppendEntity(NewOutput)
                    TrAct.AddNewlyCreatedDBObject(NewOutput, True)
                End If
                ' Closed base curves let BandPolyObject assemble outlines and islands itself. Open
                ' ones need their A and B border pieces paired up below.
                If BandObj.fOffsetsOK Then
                    If BandObj.fBasePoly.Closed Then
                        Dim newHtch As Hatch = prepareOffsetBandHatchSingle(KernelConnDoc, TrAct, ModSp, BandObj, OOCDrawFuncPropsA, DispRepScale)
                        If Not newHtch Is Nothing Then
                            RetHatchCollection.Add(newHtch)
                        Else
                            ' The failing object is identified by its ExternalID in hex.
                            MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Basisobjekt: '" &
                                     Hex(KernelGeomObj.ExternalID) & "')", Nothing, MsgTypes.e_error, False, Nothing)
                        End If
                    Else
                        'special handling for not closed bands
                        If BandObj.fPolyOffsetsA.Count = 0 AndAlso
                            BandObj.fPolyOffsetsB.Count > 0 AndAlso
                            BandObj.fPolyOffsetsSpecial.Count > 0 Then
                            ' This case applies when side A produced nothing, but a special offset
                            ' and a B offset exist; the first special polyline then stands in for
                            ' border A.
                            Dim BorderA As Polyline = BandObj.fPolyOffsetsSpecial(0)
                            If BorderA.Closed Then
                                'special handle
                                BorderA.Closed = False
                                ' Opening the loop and appending its start point keeps the full
                                ' ring as an explicit vertex run. The single-hatch helper can then
                                ' append border B's vertices after it.
                                BorderA.AddVertexAt(BorderA.NumberOfVertices, New Point2d(BorderA.StartPoint.X, BorderA.StartPoint.Y), 0.0, 0.0, 0.0)
                                Dim newHtch As Hatch = prepareOffsetBandHatchSingle(KernelConnDoc, TrAct, ModSp, BorderA, BandObj.fPolyOffsetsB(0), Nothing, OOCDrawFuncPropsA, DispRepScale)
                                If Not newHtch Is Nothing Then RetHatchCollection.Add(newHtch)
                            End If
                        End If
                        'find plines to match borders

                        For Each CLine1 As Teigha.DatabaseServices.Polyline In BandObj.fPolyOffsetsA
                            If doTrace Then
                                Dim NewOutput As Polyline = CLine1.Clone
                                ModSp.AppendEntity(NewOutput)
                                TrAct.AddNewlyCreatedDBObject(NewOutput, True)
                            End If
                            ' The endpoints of the A piece are read once and compared against
                            ' every B piece in the inner loop.
                            Dim CLine1SP As Teigha.Geometry.Point3d = CLine1.StartPoint
                            Dim CLine1EP As Teigha.Geometry.Point3d = CLine1.EndPoint

                            For Each CLine2 As Teigha.DatabaseServices.Polyline In BandObj.fPolyOffsetsB
                                ' Matched B pieces are disposed below, so this check stops them
                                ' from being paired a second time.
                                If CLine2.IsDisposed Then Continue For
                                ' A pair matches when both start points and both end points lie no
                                ' further apart than BandWidth plus tolerance. For BandWidth 10,
                                ' starts 9.5 apart and ends 10.0 apart both pass.
                                If (CLine1SP.DistanceTo(CLine2.StartPoint) - BandWidth < KernelConnDoc.Tolerance) AndAlso
                                    (CLine1EP.DistanceTo(CLine2.EndPoint) - BandWidth < KernelConnDoc.Tolerance) Then
                                    If doTrace Then
                                        Dim NewOutput As Polyline = CLine2.Clone
                                        ModSp.AppendEntity(NewOutput)
                                        TrAct.AddNewlyCreatedDBObject(NewOutput, True)
                                    End If
                                    ' The special offsets are passed as extra islands, so they are
                                    ' cut out of every hatch built from a matched pair.
                                    Dim newHtch As Hatch = prepareOffsetBandHatchSingle(KernelConnDoc, TrAct, ModSp, CLine1, CLine2, BandObj.fPolyOffsetsSpecial, OOCDrawFuncPropsA, DispRepScale)
                                    If Not newHtch Is Nothing Then
                                        RetHatchCollection.Add(newHtch)
                                        ' On success the matched B piece is released and the
                                        ' search for this A piece stops. A failed hatch leaves the
                                        ' pair unused so that later B pieces can still be tried.
                                        If Not doTrace Then CLine2.Dispose()
                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                    End If

                Else

                    ' Reached when either offset failed; the base object is skipped, but the loop
                    ' continues with the next curve.
                    MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Basisobjekt: '" &
                                Hex(KernelGeomObj.ExternalID) & "')", Nothing, MsgTypes.e_error, False, Nothing)

                End If

                ' Cleanup errors are reported per band and do not abort the remaining base curves.
                Try
                    If Not doTrace Then BandObj.myDispose()
                Catch ex As Exception
                    MessageAdd2("Banderstellung hat Grenzen nicht lösen können", ex, MsgTypes.e_error, False, Nothing)
                End Try
                BandObj = Nothing
            Next

            'now check if result has been created
            'if exeption occures here the following code will not be used at all
            prepareOffsetBandHatches = (Not RetHatchCollection Is Nothing) AndAlso RetHatchCollection.Count > 0

        Catch ex As Exception
            MessageAdd2("Fehler bei Versatzberechnung", ex, MsgTypes.e_critical, False, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Joins two open border polylines into one closed hatch boundary, optionally with extra island
    ''' loops, and returns the evaluated hatch or Nothing. BorderA is modified and then erased.
    ''' </summary>
    Private Shared Function prepareOffsetBandHatchSingle(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                               ByRef TrAct As Transaction,
                                               ByRef ModSp As BlockTableRecord,
                                               ByRef BorderA As Teigha.DatabaseServices.Polyline,
                                               ByRef BorderB As Teigha.DatabaseServices.Polyline,
                                               ByRef IslandsAdditional As DBObjectCollection,
                                               ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                               ByVal DispRepScale As Double) As Hatch

        prepareOffsetBandHatchSingle = Nothing

        If BorderA Is Nothing OrElse BorderB Is Nothing Then Exit Function

        Try

            ' B's vertices are appended in reverse so the outline runs along A and back along B. A
            ' (0,0)-(10,0) and B (0,5)-(10,5) become the ring (0,0),(10,0),(10,5),(0,5).
            For i As Integer = BorderB.NumberOfVertices - 1 To 0 Step -1
                BorderA.AddVertexAt(BorderA.NumberOfVertices,
                                    BorderB.GetPoint2dAt(i), 0, 0, 0)
            Next
            BorderA.Closed = True
            ' AppendLoop below takes object ids, so a boundary not yet in the database is first
            ' added to the model space inside the transaction.
            If Not BorderA.ObjectId.IsValid Then
                ModSp.AppendEntity(BorderA)
                TrAct.AddNewlyCreatedDBObject(BorderA, True)
            End If
            Dim NewHatch As New Hatch
            ' A non-associative hatch keeps its own copy of the loops, which is why the boundary
            ' can be erased once the hatch is evaluated.
            NewHatch.Associative = False
            NewHatch.HatchStyle = HatchStyle.Normal
            NewHatch.HatchObjectType = HatchObjectType.HatchObject
            ' A pattern scale of 1 at DispRepScale 100 yields 1 * (100 / 1000) = 0.1.
            NewHatch.PatternScale = OOCDrawFuncPropsA.HatchPatternScale * (DispRepScale / 1000)
            ' If the pattern cannot be applied, both the hatch and the boundary just added are
            ' removed, so no stray outline stays behind.
            If Not OOCDrawObjectSingle_SetHatchProperties(TrAct, NewHatch, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle, False) Then
                NewHatch.Dispose()
                BorderA.Erase(True)
                MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Patternname '" & OOCDrawFuncPropsA.HatchPatternName & "' nicht zuweisbar)", Nothing, MsgTypes.e_critical, False, Nothing)
                Exit Function
            End If

            Dim TempOIDC As New Teigha.DatabaseServices.ObjectIdCollection
            TempOIDC.Add(BorderA.ObjectId)
            NewHatch.AppendLoop(HatchLoopTypes.Outermost, TempOIDC)
            TempOIDC.Dispose()
            TempOIDC = Nothing

            ' Each island must be in the database before its id can be used, and it is added as a
            ' Default loop inside the outer loop.
            If Not IslandsAdditional Is Nothing AndAlso IslandsAdditional.Count > 0 Then
                For Each Ent As Entity In IslandsAdditional
                    Dim TempOIDC2 As New Teigha.DatabaseServices.ObjectIdCollection
                    If Not Ent.ObjectId.IsValid Then
                        ModSp.AppendEntity(Ent)
                        TrAct.AddNewlyCreatedDBObject(Ent, True)
                    End If
                    TempOIDC2.Add(Ent.ObjectId)
                    NewHatch.AppendLoop(HatchLoopTypes.Default, TempOIDC2)
                Next
            End If

            ' The loops only become hatch geometry when the hatch is evaluated, so this has to
            ' come after all loops are appended.
            NewHatch.EvaluateHatch(True)

            prepareOffsetBandHatchSingle = NewHatch

            ' The boundary is erased after evaluation; the island entities are left in the model
            ' space.
            BorderA.Erase(True)

        Catch ex As Exception
            ' On an exception the function returns Nothing, and the caller reports the failed
            ' band.
            MessageAdd2("Band konnte nicht vollstaendig erstellt werden", ex, MsgTypes.e_error, False, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Builds a single hatch from the outlines and islands that BandPolyObject derives from its two
    ''' offsets, for closed base curves. It returns Nothing if the offsets failed, the gathering
    ''' failed or the pattern could not be set.
    ''' </summary>
    Private Shared Function prepareOffsetBandHatchSingle(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                               ByRef TrAct As Transaction,
                                               ByRef ModSp As BlockTableRecord,
                                               ByRef BandObj As BandPolyObject,
                                               ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                               ByVal DispRepScale As Double) As Hatch

        prepareOffsetBandHatchSingle = Nothing

        If BandObj Is Nothing OrElse Not BandObj.fOffsetsOK Then Exit Function

        Try

            'gather outlines and islands
            Dim BandOutlines As DBObjectCollection = Nothing
            Dim BandIslands As DBObjectCollection = Nothing

            ' Both collections are filled only by getOutlinesAndIslands; a False result skips
            ' hatching and returns Nothing.
            If BandObj.getOutlinesAndIslands(BandOutlines, BandIslands) Then

                Dim NewHatch As New Hatch
                NewHatch.Associative = False
                NewHatch.HatchStyle = HatchStyle.Normal
                NewHatch.HatchObjectType = HatchObjectType.HatchObject
                NewHatch.PatternScale = OOCDrawFuncPropsA.HatchPatternScale * (DispRepScale / 1000)
                If Not OOCDrawObjectSingle_SetHatchProperties(TrAct, NewHatch, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle, False) Then
                    NewHatch.Dispose()
                    MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Patternname '" & OOCDrawFuncPropsA.HatchPatternName & "' nicht zuweisbar)", Nothing, MsgTypes.e_critical, False, Nothing)
                Else

                    ' Each outline is appended to the model space and used as its own Outermost
                    ' loop. A faulty outline is reported and skipped without dropping the others.
                    For Each tmpEnt As Entity In BandOutlines
                        Try
                            Dim TempOIDC2 As New Teigha.DatabaseServices.ObjectIdCollection
                            TempOIDC2.Add(ModSp.AppendEntity(tmpEnt))
                            TrAct.AddNewlyCreatedDBObject(tmpEnt, True)
                            NewHatch.AppendLoop(HatchLoopTypes.Outermost, TempOIDC2)
                            TempOIDC2.Dispose()
                            TempOIDC2 = Nothing
                        Catch ex As Exception
                            MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Aussenkante fehlerhaft)", ex, MsgTypes.e_error, False, Nothing)
                        End Try
                    Next

                    If Not BandIslands Is Nothing AndAlso BandIslands.Count > 0 Then
                        For Each tmpIsland As Entity In BandIslands
                            Try
                                'ensure close
                                If Not CType(tmpIsland, Curve).Closed Then
                                    Select Case tmpIsland.GetType.ToString
                                        Case GetType(Polyline).ToString
                                            CType(tmpIsland, Polyline).Closed = True
                                        Case GetType(Polyline2d).ToString
                                            CType(tmpIsland, Polyline2d).Closed = True
                                    End Select
                                End If

                                Dim TempOIDC2 As New Teigha.DatabaseServices.ObjectIdCollection
                                ' Unlike the other overload, outlines and islands stay in the
                                ' model space after the hatch is evaluated.
                                TempOIDC2.Add(ModSp.AppendEntity(tmpIsland))
                                TrAct.AddNewlyCreatedDBObject(tmpIsland, True)
                                NewHatch.AppendLoop(HatchLoopTypes.Default, TempOIDC2)
                                TempOIDC2.Dispose()
                                TempOIDC2 = Nothing
                            Catch ex As Exception
                                MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Innenkante fehlerhaft)", ex, MsgTypes.e_error, False, Nothing)
                            End Try
                        Next
                    End If

                    ' Evaluation runs once after all loops are appended, including when some loops
                    ' were skipped.
                    NewHatch.EvaluateHatch(True)

                    prepareOffsetBandHatchSingle = NewHatch

                End If
            End If

        Catch ex As Exception
            ' The base curve's handle is shown in hex to locate the failing object.
            MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Basisobjekt: '" & Hex(BandObj.fBasePoly.Handle.Value) & "')", ex, MsgTypes.e_error, False, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first draw function of the object that belongs to the given display
    ''' representation and whose properties are a hatch or a segmented hatch. It returns Nothing
    ''' otherwise, including for a missing or empty collection.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_getSubDrawFuncFill(ByRef OOCObject As OOCConfigData.OOCObject,
                                                ByRef DispRepID As Integer) As OOCConfigData.OOCObjectDrawFunc
        OOCDrawObjectSingle_getSubDrawFuncFill = Nothing

        If Not OOCObject Is Nothing AndAlso Not OOCObject.OOCDrawFuncColl() Is Nothing AndAlso OOCObject.OOCDrawFuncColl.Count > 0 Then
            'look for fill-DrawFunc
            For Each SubDrawFunc As OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl
                ' TypeOf also rejects a missing display representation, so draw functions without
                ' one are skipped.
                If TypeOf SubDrawFunc.OOCDispRep Is OOCConfigData.OOCObjectDispRep AndAlso
                    (SubDrawFunc.OOCDispRep).ID = DispRepID Then
                    ' Select Case on the type compares exact runtime types, so only these two
                    ' property classes match, not types derived from them.
                    Select Case SubDrawFunc.OOCDrawFuncPropsSubType.GetType
                        Case GetType(OOCConfigData.OOCObjectDrawFuncProps_Hatch)
                            OOCDrawObjectSingle_getSubDrawFuncFill = SubDrawFunc
                            Exit For

                        Case GetType(OOCConfigData.OOCObjectDrawFuncProps_HatchSegmented)
                            OOCDrawObjectSingle_getSubDrawFuncFill = SubDrawFunc
                            Exit For

                    End Select

                End If
            Next
        End If


    End Function

    ''' <summary>
    ''' Offsets a vertex array by Offset and returns the vertices of the first resulting polyline.
    ''' It returns Nothing if the curve cannot be built or the offset yields nothing.
    ''' </summary>
    Private Shared Function Kernel_GetPolyOffset(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                 ByRef Vertizes As OOCKernel.TORTERIOArray,
                                                 ByRef Offset As Double) As OOCKernel.TORTERIOArray
        'create output Array and return if nothing is handed over
        Kernel_GetPolyOffset = Nothing

        'first create Curve from TORTERIOArray
        Dim PLine As Teigha.DatabaseServices.Curve = createPLineFromVertArr(Vertizes, KernelConnDoc.Tolerance)
        If Not PLine Is Nothing Then
            'now we have to get an Acad-Curve-Object
            Dim OffSetResults As DBObjectCollection = TORTERIOAcPLine.PolyOffset(KernelConnDoc.AcadDoc, PLine, Offset, True)
            If Not OffSetResults Is Nothing AndAlso OffSetResults.Count > 0 Then
                ' Only the first offset result is converted; any further pieces of a split offset
                ' are dropped.
                Dim OffsetPoly As Entity = CType(OffSetResults(0), Polyline)
                Kernel_GetPolyOffset = getPointsFromEntity(OffsetPoly, 0)
                ' Removing from the front before disposing empties the collection while releasing
                ' every offset object it holds.
                While OffSetResults.Count > 0
                    Dim tmpObj As DBObject = OffSetResults(0)
                    OffSetResults.RemoveAt(0)
                    tmpObj.Dispose()
                End While
            End If
            ' The temporary curve built from the array is only needed for the offset and is
            ' released afterwards.
            PLine.Dispose()
        Else
            ' A curve that cannot be built from the array is reported as critical, and the
            ' function returns Nothing.
            MessageAdd2("Fehler bei Offset", Nothing, MsgTypes.e_critical, False, Nothing)
        End If

    End Function

End Class
