' Fills a closed outline with a grid of block references and returns one geometry-info record for
' each entity it produces. Fill settings are read from formula strings one after another. Each
' stage is gated by DrawMode, so a bad value stops the drawing. The method then walks a grid over
' the outline's extents and keeps only points that pass the MPolygon inside test. In 3D, it can
' lift each point onto terrain. It then inserts, optionally explodes and records each block.
' Problems are reported through MessageAdd2, and the returned collection may be empty or partly
' filled.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCAcad.OOCGeomInfo.OOCGisDispTypes

Partial Public Class OOCDrawFunc

#Region "Public Methods"

#Region "Single Drawing - Functions"

    ''' <summary>
    ''' BasePolys(0) is the outline curve and BasePolysIslands are passed with it into the MPolygon.
    ''' The result is a Collection of cloned OOCGeomInfo objects, one per inserted or exploded
    ''' entity.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_FillBlocks(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                           ByRef TrAct As Transaction,
                                                           ByRef GisGeomInfo As OOCAcad.OOCGeomInfo,
                                                           ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                                           ByRef DispRepInfo As OOCAcad.LstItemDispRep,
                                                           ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA,
                                                           ByRef BasePolys As DBObjectCollection,
                                                           ByRef BasePolysIslands As DBObjectCollection,
                                                           ByRef OffSetToOuterSign As Double,
                                                           ByRef PolyInsideStr As String,
                                                           is3D As Boolean) As Collection
        Dim ReturnObjects As New Collection
        ' In 2D the fill always runs. In 3D it runs only when the drawing-info entry
        ' OOCUpdate3DDispReps converts to True; otherwise an empty collection is returned.
        If Not is3D OrElse CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) Then
            'Füllung mit Blöcken
            'OffSetToOuterSign sollte immer positiv sein, da Blöcke auf dem Rand zuwenig oder zuviel sein können
            ' (wenn OffSetToOuterSign negativ ist kann es wenn auf Linie wäre es nicht möglich)
            Try
                Dim OffSetToOuterSign2 As Double = OffSetToOuterSign
                ' DrawMode is a pass flag for the parameter stages below. A stage with text first
                ' sets it False and restores it only for a valid value. A formula that evaluates
                ' to an empty string therefore silently stops all drawing.
                Dim DrawMode As Boolean = True
                ' Model space is opened for write because every block insert is appended to it.
                Dim BTR As BlockTableRecord = getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)
                Dim tmpMPoly As MPolygon_TORTERIO
                Dim BasePoly As Curve = CType(BasePolys(0), Curve)
                ' The MPolygon is built once here and then used for the inside test on every grid
                ' point.
                tmpMPoly = New MPolygon_TORTERIO(BasePoly, BasePolysIslands)
                If tmpMPoly Is Nothing Then
                    MessageAdd2("Fehler bei Erstellung der Fuellung aus Bloecken fuer Outline Handle: &h" & Hex(GisGeomInfo.ExternalID) & vbNewLine & "(Problem bei MPolygonerstellung)", Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                    Exit Try
                End If
                ' These extents bound the grid. A zero-width or zero-height box is rejected
                ' because the grid walk would be degenerate.
                Dim BasePolyExtents As Extents3d = CType(BasePolys(0), Curve).GeometricExtents
                If (BasePolyExtents.MaxPoint.X - BasePolyExtents.MinPoint.X) <= 0.0 OrElse (BasePolyExtents.MaxPoint.Y - BasePolyExtents.MinPoint.Y) <= 0.0 Then
                    MessageAdd2("Fehler bei Erstellung der Fuellung aus Bloecken fuer Outline Handle: &h" & Hex(GisGeomInfo.ExternalID) & vbNewLine & "(Problem bei MPolygonextents)", Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                    Exit Try
                End If

                ' This is the base rotation, and the random rotation spread is centred on it.
                Dim RotateRad As Double = OOCDrawFuncPropsA.RotationRad
                Dim BlockDist As Double = 0.0
                Dim BlockDistAdd As Double = 0.0
                Dim BlockVariaRot As Double = 0.0
                Dim BlockScale As Double = 1.0
                Dim BlockScaleVaria As Double = 0.0
                If DrawMode Then
                    If OOCDrawFuncPropsA.BlockDistStr.Trim.Length > 0 Then
                        DrawMode = False
                        Dim BlockDistStr_2 As String = OOCDrawFuncPropsA.BlockDistStr.Trim
                        ' Any label before a colon is dropped. Mid is 1-based, so IndexOf+2 starts
                        ' just after the colon: "Dist: 5" has the colon at index 4, Mid from 6
                        ' gives " 5", and Trim leaves "5".
                        If BlockDistStr_2.IndexOf(":"c) >= 0 Then BlockDistStr_2 = Mid(BlockDistStr_2, BlockDistStr_2.IndexOf(":"c) + 2).Trim
                        ' The formula is evaluated against the object's attributes and the draw
                        ' scale, and the result string is then parsed.
                        Dim S As String = KernelConnDoc.Kernel_FormulaEval(BlockDistStr_2, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing)
                        BlockDistStr_2 = S.Trim
                        If BlockDistStr_2.Length > 0 Then
                            ' Commas become periods because Val only reads period decimals: "2,5"
                            ' gives 2.5. Val returns 0 for non-numeric text, which then fails the
                            ' > 0 check.
                            Dim dblValue As Double = Val(BlockDistStr_2.Replace(",", "."))
                            If dblValue > 0.0 Then
                                If OOCDrawFuncPropsA.BlockDistIsAbsolute Then
                                    BlockDist = dblValue
                                Else
                                    ' A relative distance is scaled by DrawScale/1000. For
                                    ' example, 5 at draw scale 500 gives 2.5 drawing units.
                                    BlockDist = dblValue * DispRepInfo.DrawScale / 1000.0
                                End If
                                DrawMode = True
                            Else
                                MessageAdd2("Fehler bei BlockDist, Wert muß > 0.0 sein", Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                            End If
                        End If
                    End If
                End If
                If DrawMode Then
                    If OOCDrawFuncPropsA.BlockDistVariaStr.Trim.Length > 0 Then
                        DrawMode = False
                        Dim BlockDisVaria_2 As String = OOCDrawFuncPropsA.BlockDistVariaStr.Trim
                        If BlockDisVaria_2.IndexOf(":"c) >= 0 Then BlockDisVaria_2 = Mid(BlockDisVaria_2, BlockDisVaria_2.IndexOf(":"c) + 2).Trim
                        Dim S As String = KernelConnDoc.Kernel_FormulaEval(BlockDisVaria_2, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing)
                        BlockDisVaria_2 = S.Trim
                        If BlockDisVaria_2.Length > 0 Then
                            Dim dblValue As Double = Val(BlockDisVaria_2.Replace(",", "."))
                            If dblValue >= 0.0 AndAlso dblValue <= 100.0 Then
                                ' The variance is a percentage of BlockDist, so this stage must
                                ' follow the distance stage. For example, 20 with BlockDist 2.5
                                ' gives 0.5, so points shift by up to ±0.25 on each axis.
                                BlockDistAdd = dblValue * BlockDist / 100.0
                                DrawMode = True
                            Else
                                MessageAdd2("Fehler bei BlockDistVaria, Wert muß zwischen 0.0 und 100.0 liegen", Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                            End If
                        End If
                    End If
                End If
                If DrawMode Then
                    If OOCDrawFuncPropsA.BlockRotationVariaStr.Trim.Length > 0 Then
                        DrawMode = False
                        Dim BlockRotationVariaStr_2 As String = OOCDrawFuncPropsA.BlockRotationVariaStr.Trim
                        If BlockRotationVariaStr_2.IndexOf(":"c) >= 0 Then BlockRotationVariaStr_2 = Mid(BlockRotationVariaStr_2, BlockRotationVariaStr_2.IndexOf(":"c) + 2).Trim
                        Dim S As String = KernelConnDoc.Kernel_FormulaEval(BlockRotationVariaStr_2, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing)
                        BlockRotationVariaStr_2 = S.Trim
                        If BlockRotationVariaStr_2.Length > 0 Then
                            Dim dblValue As Double = Val(BlockRotationVariaStr_2.Replace(",", "."))
                            If dblValue >= 0.0 AndAlso dblValue <= 360.0 Then
                                BlockVariaRot = dblValue * Math.PI / 180.0  'in Radians
                                DrawMode = True
                            Else
                                MessageAdd2("Fehler bei BlockRotationVaria, Wert muß zwischen 0.0 und 360.0 liegen", Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                            End If
                        End If
                    End If
                End If
                If DrawMode Then
                    'Block-Skalierung setzen
                    BlockScale = Math.Abs(OOCDrawFuncPropsA.BlockScale)
                    ' In 3D the absolute scale is used as is. In 2D a positive scale is multiplied
                    ' by DrawScale/1000: for example, 2 at scale 500 gives 1.0. A negative value
                    ' in 2D only has its sign removed, and zero fails the check below.
                    If Not is3D AndAlso OOCDrawFuncPropsA.BlockScale > 0.0 Then
                        BlockScale = Math.Abs(OOCDrawFuncPropsA.BlockScale) * DispRepInfo.DrawScale / 1000.0
                    End If
                    If BlockScale <= 0.0 Then
                        MessageAdd2("Fehler bei BlockSkalierung, Wert muß > 0.0 sein",
                                    Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                        DrawMode = False
                    End If
                End If
                If DrawMode Then
                    If OOCDrawFuncPropsA.BlockScaleVariaStr.Trim.Length > 0 Then
                        DrawMode = False
                        Dim BlockScaleVariaStr_2 As String = OOCDrawFuncPropsA.BlockScaleVariaStr.Trim
                        If BlockScaleVariaStr_2.IndexOf(":"c) >= 0 Then BlockScaleVariaStr_2 = Mid(BlockScaleVariaStr_2, BlockScaleVariaStr_2.IndexOf(":"c) + 2).Trim
                        Dim S As String = KernelConnDoc.Kernel_FormulaEval(BlockScaleVariaStr_2, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing)
                        BlockScaleVariaStr_2 = S.Trim
                        If BlockScaleVariaStr_2.Length <> 0 Then
                            Dim dblValue As Double = Val(BlockScaleVariaStr_2.Replace(",", "."))
                            If dblValue >= 0.0 AndAlso dblValue <= 100.0 Then
                                ' The percentage is taken of the already computed BlockScale, so
                                ' the scale stage must run first. For example, 10 with BlockScale
                                ' 2.0 gives 0.2, and each factor falls between 1.9 and 2.1.
                                BlockScaleVaria = BlockScale * dblValue / 100.0
                                DrawMode = True
                            Else
                                MessageAdd2("Fehler bei BlockScaleVaria, Wert muß zwischen 0.0 und 100.0 liegen", Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                            End If
                        End If
                    End If
                End If
                ' BlockDist is still 0 when no distance text was given, which skips drawing even
                ' though DrawMode stayed True.
                If DrawMode AndAlso BlockDist > 0.0 Then
                    'jetzt zeichnen:
                    Randomize()
                    ' This uniform scale is kept for every block unless scale variance replaces it
                    ' per point.
                    Dim Scale As New Scale3d(BlockScale, BlockScale, BlockScale)
                    Dim BlockRotOffset As Double = RotateRad
                    ' The Double loops start at the minimum corner and stop at the last step not
                    ' past the maximum. For example, X extents 0..10 with a distance of 3 give
                    ' columns 0, 3, 6 and 9.
                    For CurrX As Double = BasePolyExtents.MinPoint.X To BasePolyExtents.MaxPoint.X Step BlockDist
                        Dim DrawX As Double = CurrX
                        For CurrY As Double = BasePolyExtents.MinPoint.Y To BasePolyExtents.MaxPoint.Y Step BlockDist
                            Dim DrawY As Double = CurrY
                            If BlockDistAdd > 0.0 Then
                                ' Jitter is applied around the untouched grid point, so offsets
                                ' never accumulate across iterations.
                                DrawX = CurrX - (BlockDistAdd / 2.0) + Rnd() * BlockDistAdd
                                DrawY = CurrY - (BlockDistAdd / 2.0) + Rnd() * BlockDistAdd
                            End If
                            If BlockVariaRot <> 0.0 Then
                                ' Without rotation variance, BlockRotOffset keeps its initial
                                ' value RotateRad for all blocks.
                                BlockRotOffset = RotateRad - (BlockVariaRot / 2.0) + Rnd() * BlockVariaRot
                            End If
                            If BlockScaleVaria > 0.0 Then
                                Dim tmpScaleFaktor As Double = BlockScale - (BlockScaleVaria / 2.0) + Rnd() * BlockScaleVaria
                                Scale = New Scale3d(tmpScaleFaktor, tmpScaleFaktor, tmpScaleFaktor)
                            End If
                            Dim InsPt As Point3d = New Point3d(DrawX, DrawY, 0.0)
                            ' The jittered point, not the grid point, is tested with zero
                            ' tolerance. Points that fail are simply skipped.
                            If tmpMPoly.isInside2D(InsPt, 0.0) Then
                                If is3D Then
                                    ' In 3D, the height comes from the first terrain model found
                                    ' in model space, but only when terrain is enabled and a
                                    ' terrain name is set. If no height is found, a message is
                                    ' raised for that point and Z stays 0.
                                    Dim DgmName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString()
                                    If KernelConnDoc.DgmEnabled AndAlso DgmName IsNot Nothing AndAlso DgmName.Length > 0 Then
                                        Dim DgmID As ObjectId = HMap.HMapDGM.getDgmFirstInModelspace(TrAct, KernelConnDoc.AcadDoc)
                                        If DgmID.IsValid Then
                                            Dim DgmPoint As Point3d = HMap.HMapDGM.getDGMPointFromXY(TrAct, KernelConnDoc.AcadDoc, DgmID, DrawX, DrawY)
                                            ' A returned Origin point is treated as "no height
                                            ' found", and the point then keeps Z = 0.
                                            If Not DgmPoint.Equals(Point3d.Origin) Then
                                                'gültiger Punkt gefunden
                                                InsPt = New Point3d(DrawX, DrawY, DgmPoint.Z)
                                            Else
                                                MessageAdd2("Höhe konnte nicht geländebasierend ermittelt werden",
                                                        Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                                            End If
                                        Else
                                            MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Gelände vorhanden)",
                                                        Nothing, MsgTypes.Exclamation + MsgTypes.Critical, False, Nothing)
                                        End If
                                    Else
                                        If KernelConnDoc.DgmEnabled Then MessageAdd2("SetBlock3D konnte nicht geländebasierend erstellt werden (kein Gelände angegeben)",
                                                        Nothing, MsgTypes.Exclamation, False, Nothing)
                                    End If
                                    'ggf. ZOffsetVal addieren
                                    If OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim.Length > 0 Then
                                        Dim ThreeDBaseHeightAddValueStr_2 As String = OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim
                                        If ThreeDBaseHeightAddValueStr_2.IndexOf(":"c) >= 0 Then ThreeDBaseHeightAddValueStr_2 = Mid(ThreeDBaseHeightAddValueStr_2, ThreeDBaseHeightAddValueStr_2.IndexOf(":"c) + 2).Trim
                                        Dim S As String = KernelConnDoc.Kernel_FormulaEval(ThreeDBaseHeightAddValueStr_2, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing)
                                        ThreeDBaseHeightAddValueStr_2 = S.Trim
                                        If ThreeDBaseHeightAddValueStr_2.Length > 0 Then
                                            Dim OOCZoffsetVal_2 As Double = Val(ThreeDBaseHeightAddValueStr_2.Replace(",", "."))
                                            If OOCZoffsetVal_2 <> 0.0 Then
                                                InsPt = New Point3d(DrawX, DrawY, InsPt.Z + OOCZoffsetVal_2)
                                            End If
                                        End If
                                    End If
                                End If
                                Dim BlockRef As BlockReference
                                ' Insertion is delegated with the computed point, scale and
                                ' rotation. The same scale object carries over from the previous
                                ' point when there is no variance.
                                BlockRef = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA,
                                                                   BTR, InsPt, Scale, BlockRotOffset, DispRepInfo.DrawScale, Nothing)

                                'zusätzliches Setzen von Default-Properties
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(BlockRef, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                Dim colEntInserts As New DBObjectCollection
                                ' When exploding, the exploded parts are recorded instead of the
                                ' reference, and the reference itself is erased further down.
                                If OOCDrawFuncPropsA.EntExplode Then
                                    colEntInserts = BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, BlockRef)
                                Else
                                    colEntInserts.Add(BlockRef)
                                End If
                                'Zeichnen und push auf DrawObjectsColl
                                If colEntInserts IsNot Nothing AndAlso colEntInserts.Count > 0 Then
                                    Dim tmpGisGeom As OOCAcad.OOCGeomInfo = Nothing
                                    ' Each entity gets its own clone of GisGeomInfo so that
                                    ' records do not share AcadEnt or the per-entity settings.
                                    For Each ent As DBObject In colEntInserts
                                        OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, ent, OOCDrawFuncPropsA)
                                        Dim SkipEntFlag As Boolean = False
                                        tmpGisGeom = GisGeomInfo.Clone()
                                        tmpGisGeom.AcadEnt = CType(ent, Entity)
                                        tmpGisGeom.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                        tmpGisGeom.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal

                                        ' When given, PolyInsideStr is stored as the base handles
                                        ' of each record.
                                        If PolyInsideStr IsNot Nothing Then
                                            tmpGisGeom.DispRepBaseHandles = PolyInsideStr
                                        End If
                                        ReturnObjects.Add(tmpGisGeom, Nothing, Nothing, Nothing)
                                    Next
                                End If
                                ' The reference is erased only after its exploded parts have been
                                ' recorded. When not exploded, it is itself the returned entity
                                ' and must stay.
                                If BlockRef IsNot Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                                    BlockRef.Erase()
                                    BlockRef.Dispose()
                                End If
                            End If
                        Next
                    Next
                End If
            Catch Ex As System.Exception
                ' Any exception ends the whole fill, but records already added to ReturnObjects
                ' are still returned.
                MessageAdd2("FillBlocks could not be created (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", Ex, MsgTypes.Exclamation, False, Nothing)
            End Try
        End If
        ' The collection holds only what was drawn. It is empty on every early exit and when no
        ' grid point fell inside the outline.
        Return ReturnObjects
    End Function

#End Region

#End Region

End Class
