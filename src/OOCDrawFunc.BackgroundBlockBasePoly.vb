' Fits a background block behind a block reference or text, turns kernel vertex arrays into 2D
' polylines, builds replacement names for dynamic blocks, shifts attribute references, picks sub
' draw functions by display representation, and prepares outline and island polylines for polygon
' objects. To fit a background, the base entity is turned to zero rotation, its axis-aligned
' extents are measured, and the block is inserted at the origin with unit scale. The block is then
' scaled and moved onto those extents plus a margin and turned back with the base. prepareBasePoly
' builds the outline and each island with createPLineFromVertArr and orients each island against
' the outline's offset sign. It then passes each polyline to prepareBasePoly_splitPolybyNeighbour.
Imports TORTERIO.OOC.OOCKernel

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports BricscadDb
Imports Bricscad.ApplicationServices

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Trial offset distance passed to PolyOffset_getOffSetToOuterSign when the offset sign of an
    ''' outline or island is determined in prepareBasePoly.
    ''' </summary>
    Const cTestOffsetDist As Double = 0.0001

#Region "Private Drawing-Functions"
    ''' <summary>
    ''' Returns the inserted and fitted background BlockReference, or Nothing when no block is
    ''' configured, BaseEnt is Nothing, the entity type is unsupported, or insertion or measuring
    ''' fails. BaseEnt is turned during the work and turned back before returning.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_BackGroundBlock(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                                                ByRef TrAct As Transaction,
                                                                ByRef ModelSpace As BlockTableRecord,
                                                                ByRef BaseEnt As Entity,
                                                                ByRef KernelGeomObj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase,
                                                                ByRef OOCDrawFuncPropsA As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                ByRef DispRepInfo As TORTERIO.OOC.OOCAcad.LstItemDispRep) As BlockReference
        OOCDrawObjectSingle_BackGroundBlock = Nothing
        ' An empty BackGroundBlockName or a missing base entity returns Nothing without touching
        ' the drawing.
        If OOCDrawFuncPropsA.BackGroundBlockName.Length > 0 AndAlso
           Not BaseEnt Is Nothing Then

            Dim Success As Boolean = True
            Dim BaseEntRotKopf As Double = 0.0
            Dim BaseEntRotChanged As Boolean = False
            Dim BaseEntPosKopf As Teigha.Geometry.Point3d
            ' The match is on the runtime type name, so only exact BlockReference and DBText
            ' objects are handled; any other type, derived types included, is reported and sets
            ' Success to False.
            Select Case BaseEnt.GetType.Name
                Case GetType(BlockReference).Name
                    Dim BlRef As BlockReference = BaseEnt
                    BaseEntRotKopf = BlRef.Rotation
                    BaseEntPosKopf = BlRef.Position
                Case GetType(DBText).Name
                    Dim txt As DBText = BaseEnt
                    BaseEntRotKopf = txt.Rotation
                    ' For text the pivot comes from getTextPositionPoint rather than the raw
                    ' Position, and the same pivot is used for every rotation below.
                    BaseEntPosKopf = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(txt)
                Case Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Für Objekttyp '" & BaseEnt.GetType.Name & "' ist Funktion BackGroundBlock nicht unterstützt")
                    Success = False
            End Select

            If Success Then
                ' Turning by the negative rotation around the pivot brings the entity to zero
                ' rotation, so the axis-aligned extents measured in step 1 hug its real outline.
                ' For example, text at 30 degrees is turned by -30, measured, and turned back by
                ' +30 at the end. BaseEntRotChanged records that this restore is owed.
                If Not BaseEntRotKopf = 0.0 Then
                    BaseEnt.TransformBy(Matrix3d.Rotation(-BaseEntRotKopf, New Vector3d(0, 0, 1), BaseEntPosKopf))
                    BaseEntRotChanged = True
                End If
            End If

            '----------------------------------
            '1. Ermittlung der Extents des Basisobjekts
            Dim Pt1 As New Teigha.Geometry.Point3d
            Dim Pt2 As New Teigha.Geometry.Point3d
            If Success Then
                Select Case BaseEnt.GetType.Name
                    Case GetType(BlockReference).Name
                        'Standardmethode von Bricscad versagt leider bei BlockRef's mit Rotation

                        Dim blref As BlockReference = BaseEnt

                        '3.3.8661.31092 XY-BlRefs - Sonderbehandlung
                        'Bei BlockRef mit Annotatice und AlignmentPoint != Position tritt Fehler bei TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(ref TrAct, ByRef BlRef As BlockReference,... auf
                        'Dann AttRefs auswerten und anzeigen

                        'Prüfungen, ob normale oder BlRef mit AttributeValues anzeigen
                        'Prüfung #1 wenn 1 AttRef mit Annotative existiert und AlignmentPoint <> Position
                        Dim AttRefMitAnno As Boolean = False
                        ' Scans the attributes and sets the flag on the first one with a non-zero
                        ' HorizontalMode whose Position.X lies within 0.00001 of AlignmentPoint.X.
                        ' That flag chooses between the manual extents branch and
                        ' getBlockRefExtents.
                        If Not blref.AttributeCollection Is Nothing AndAlso blref.AttributeCollection.Count > 0 Then
                            Dim objid As ObjectId
                            Dim AttRef As AttributeReference
                            For Each objid In blref.AttributeCollection
                                AttRef = TrAct.GetObject(objid, OpenMode.ForRead)
                                AttRef.Draw()
                                If Not AttRef.HorizontalMode = 0 AndAlso Math.Abs(AttRef.Position.X - AttRef.AlignmentPoint.X) < 0.00001 Then
                                    AttRefMitAnno = True
                                    Exit For
                                End If
                            Next
                        End If

                        '#######################################################################
                        'Funktion: Extents der BlRef anzeigen
                        'Funktion: Extents eines BackGroundBlocks anzeigen

                        If AttRefMitAnno Then

                            'Bei AttRefs als Text exportierte AttRef mit Annotative auslassen
                            'Diese sollen unabhängig von Auto-Skalierung der BlkRef immer mit Scale InsScale*rot. Multiplikator (Att-Height) gezeichnet werden
                            'Dann immer noch das geom. Extent von AttRefs ohne Anno und normale Attributes beachten.
                            Dim ExtPts() As Teigha.Geometry.Point3d = TORTERIOAcadConn.TORTERIOAcTools.BlockDefExtents(TrAct, blref.BlockTableRecord, False)
                            ' The definition's extents are taken into the drawing by the reference's
                            ' transform, as the attribute extents added below are.
                            Dim ObjExt1 As New Teigha.DatabaseServices.Extents3d(ExtPts(0).TransformBy(blref.BlockTransform), ExtPts(0).TransformBy(blref.BlockTransform))
                            ObjExt1.AddPoint(ExtPts(1).TransformBy(blref.BlockTransform))
                            ' The test uses the untransformed definition extents. When both
                            ' corners are the origin, the definition is treated as having no
                            ' geometry, and the box restarts at the insertion point so that only
                            ' attributes widen it.
                            If ExtPts(0) = Point3d.Origin AndAlso ExtPts(1) = Point3d.Origin Then
                                'Keine geometrischen Extents des BLockReferences: Einfügepunkt nehmen und dann AttRefs addieren
                                ObjExt1 = New Teigha.DatabaseServices.Extents3d(blref.Position, blref.Position)
                            End If

                            If Not blref.AttributeCollection Is Nothing AndAlso blref.AttributeCollection.Count > 0 Then
                                Dim ObjId As ObjectId
                                Dim AttRef As AttributeReference
                                Dim AttRefExt As Teigha.DatabaseServices.Extents3d
                                For Each ObjId In blref.AttributeCollection
                                    AttRef = TrAct.GetObject(ObjId, OpenMode.ForRead)
                                    AttRef.Draw()
                                    ' Attributes with blank or whitespace-only text are skipped,
                                    ' so they never widen the box.
                                    If Not AttRef.TextString.Trim.Length = 0 Then
                                        AttRefExt = AttRef.GeometricExtents
                                        If Not AttRef.HorizontalMode = 0 AndAlso Math.Abs(AttRef.Position.X - AttRef.AlignmentPoint.X) < 0.00001 Then
                                            'Text is aligned: Normalize Point0 of geom. extents to textBoxWidth/2 left or right from AlignmentPoint depending on AttRef.HorizontalMode 
                                            Select Case AttRef.HorizontalMode
                                                ' For centred text the measured box is shifted left
                                                ' by half its width. For example, X from 10 to 14
                                                ' gives a width of 4 and dx of 2, so 8 to 12 is
                                                ' added.
                                                Case TextHorizontalMode.TextCenter
                                                    'Point0 um textBoxWidth/2 nach links
                                                    Dim dx As Double = (AttRefExt.MaxPoint.X - AttRefExt.MinPoint.X) / 2
                                                    ObjExt1.AddPoint(New Point3d(AttRefExt.MinPoint.X - dx, AttRefExt.MinPoint.Y, AttRefExt.MinPoint.Z))
                                                    ObjExt1.AddPoint(New Point3d(AttRefExt.MaxPoint.X - dx, AttRefExt.MaxPoint.Y, AttRefExt.MaxPoint.Z))
                                                ' For right-aligned text the box is shifted left by
                                                ' its full width. For example, X from 10 to 14 is
                                                ' added as 6 to 10.
                                                Case TextHorizontalMode.TextRight
                                                    'Point0 um textBoxWidth nach links
                                                    Dim dx As Double = AttRefExt.MaxPoint.X - AttRefExt.MinPoint.X
                                                    ObjExt1.AddPoint(New Point3d(AttRefExt.MinPoint.X - dx, AttRefExt.MinPoint.Y, AttRefExt.MinPoint.Z))
                                                    ObjExt1.AddPoint(New Point3d(AttRefExt.MaxPoint.X - dx, AttRefExt.MaxPoint.Y, AttRefExt.MaxPoint.Z))
                                                Case Else
                                                    ObjExt1.AddPoint(AttRefExt.MinPoint)
                                                    ObjExt1.AddPoint(AttRefExt.MaxPoint)
                                            End Select
                                        Else
                                            ObjExt1.AddPoint(AttRefExt.MinPoint)
                                            ObjExt1.AddPoint(AttRefExt.MaxPoint)
                                        End If
                                    End If
                                Next
                            End If
                            Pt1 = ObjExt1.MinPoint
                            Pt2 = ObjExt1.MaxPoint

                            '#######################################################################
                        Else
                            ' The helper writes the extents into Pt1 and Pt2 through its ByRef
                            ' arguments.
                            TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(TrAct, blref, True, Pt1, Pt2, True)
                        End If

                        If Not Success Then TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Ermittlung der Extents (Handle: &h" & Hex(BaseEnt.Handle.Value) & ")")
                    Case GetType(DBText).Name
                        ' Text extents are read after Draw, and the text is still at zero rotation
                        ' from the earlier step.
                        CType(BaseEnt, DBText).Draw()
                        Dim TxtExt As Teigha.DatabaseServices.Extents3d = CType(BaseEnt, DBText).GeometricExtents
                        Pt1 = TxtExt.MinPoint
                        Pt2 = TxtExt.MaxPoint
                End Select
            End If

            '----------------------------------
            '2. BackGroundBlock einfügen
            Dim BackGroundBlockID As ObjectId = ObjectId.Null
            Dim BackGroundBlockBlRef As BlockReference = Nothing
            Dim BackGroundBlockPt1 As New Teigha.Geometry.Point3d
            Dim BackGroundBlockPt2 As New Teigha.Geometry.Point3d
            If Success Then
                Try
                    Dim BlockNameToInsert As String
                    BlockNameToInsert = OOCDrawFuncPropsA.BackGroundBlockName
                    ' A name containing "<<" is evaluated as a formula against the object's
                    ' attributes, its first vertex and the draw scale. Vertizes(0) must therefore
                    ' exist and be an OOCGeomBaseXYZR.
                    If BlockNameToInsert.Contains("<<") Then BlockNameToInsert = KernelConnDoc.Kernel_FormulaEval(BlockNameToInsert, KernelGeomObj.Attributes, CType(KernelGeomObj.Vertizes(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR), DispRepInfo.DrawScale)
                    ' Resolves the evaluated name to a full block name, searching the configured
                    ' block paths and, if enabled, all subdirectories.
                    Dim BlockName As String = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, BlockNameToInsert, OOC.OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)

                    ' The background always goes on layer "0", which createLayer provides.
                    Dim LayerName As String = "0"
                    Dim LayerID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, KernelConnDoc.AcadDocDB, LayerName)

                    ' Inserted at the origin with unit scale and no rotation, so the extents
                    ' measured next are the block's native size, which step 3 uses to compute
                    ' scale factors.
                    BackGroundBlockID = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, ModelSpace, BlockName, Point3d.Origin, LayerID, New Teigha.Geometry.Scale3d(1.0, 1.0, 1.0), 0.0, True)
                    If BackGroundBlockID.IsValid Then
                        BackGroundBlockBlRef = TrAct.GetObject(BackGroundBlockID, OpenMode.ForWrite)
                        ' Success now holds the result of measuring the block. False skips fitting
                        ' and lets Finally erase the reference.
                        Success = TORTERIOAcadConn.TORTERIOAcTools.getObjectExtents(CType(BackGroundBlockBlRef.AcadObject, AcadEntity), BackGroundBlockPt1, BackGroundBlockPt2)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung des Hintergrundblocks (Blockname '" & OOCDrawFuncPropsA.BackGroundBlockName & "')  nicht gefunden)")
                    End If
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung des Hintergrundblocks", ex)
                Finally
                    ' Erases the inserted reference when measuring reported failure. The later
                    ' cleanup checks IsErased, so the reference is not erased twice.
                    If Not Success AndAlso BackGroundBlockID.IsValid Then TrAct.GetObject(BackGroundBlockID, OpenMode.ForWrite).Erase()
                End Try
            End If

            ' Fitting runs only when a reference was inserted and measured.
            If Success AndAlso Not BackGroundBlockBlRef Is Nothing Then
                '----------------------------------
                '3. Hintergrundblock auf die Extents des Basis-Objekts corrigieren 
                Dim BasisObjCenter As New Teigha.Geometry.Point3d((Pt1.X + Pt2.X) / 2.0, (Pt1.Y + Pt2.Y) / 2.0, (Pt1.Z + Pt2.Z) / 2.0)
                Dim BasisObjExtX As Double = Pt2.X - Pt1.X
                Dim BasisObjExtY As Double = Pt2.Y - Pt1.Y
                ' Dist is the margin added on each side before any multiplier or base scale is
                ' applied.
                Dim Dist As Double = OOCDrawFuncPropsA.BackGroundBlockDist

                'BackgroundBlock überlagern
                'Bei TextBoxen Fläche verbreitern und etwas nach rechts schieben
                If OOCDrawFuncPropsA.TxtBorderScaleMultiplierAtt.Trim.Length > 0 Then
                    Dim BorderMultiplierString As String = KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.TxtBorderScaleMultiplierAtt, KernelGeomObj.Attributes)
                    ' Commas become dots so that "1,5" is read as 1.5. Val yields 0 for text it
                    ' cannot read, and a result of zero or less leaves Dist unchanged. For
                    ' example, Dist 0.5 with "2" becomes 1.0.
                    Dim BorderMultiplier As Double = Val(BorderMultiplierString.Replace(",", "."))
                    If BorderMultiplier > 0 Then Dist = Dist * BorderMultiplier
                End If
                ' The margin is added on both sides and follows a base block's own X and Y
                ' scale; text uses unit scale.
                Dim BaseScaleX As Double = If(TypeOf BaseEnt Is BlockReference, CType(BaseEnt, BlockReference).ScaleFactors.X, 1.0)
                Dim BaseScaleY As Double = If(TypeOf BaseEnt Is BlockReference, CType(BaseEnt, BlockReference).ScaleFactors.Y, 1.0)
                ' For example, base extents of 10 by 4 with Dist 1 and scale 1 give a target of 12
                ' by 6.
                Dim NewObjExtX As Double = BasisObjExtX + 2 * Dist * BaseScaleX
                Dim NewObjExtY As Double = BasisObjExtY + 2 * Dist * BaseScaleY
                Dim tmpBasePt As New Teigha.Geometry.Point3d((BackGroundBlockPt1.X + BackGroundBlockPt2.X) / 2.0, (BackGroundBlockPt1.Y + BackGroundBlockPt2.Y) / 2.0, (BackGroundBlockPt1.Z + BackGroundBlockPt2.Z) / 2.0)
                Dim ScaleX As Double = BackGroundBlockPt2.X - BackGroundBlockPt1.X
                Dim ScaleY As Double = BackGroundBlockPt2.Y - BackGroundBlockPt1.Y
                ' Each factor is the target size divided by the block's native size. For example,
                ' a native 2 by 2 block aimed at 12 by 6 gets scale factors 6 and 3, while Z stays
                ' at 1.
                BackGroundBlockBlRef.ScaleFactors = New Scale3d(NewObjExtX / ScaleX, NewObjExtY / ScaleY, 1)

                'Verschieben
                BackGroundBlockBlRef.TransformBy(Matrix3d.Displacement(New Vector3d(BasisObjCenter.X - tmpBasePt.X, BasisObjCenter.Y - tmpBasePt.Y, BasisObjCenter.Z - tmpBasePt.Z)))

                'Rotation anpassen
                BackGroundBlockBlRef.TransformBy(Matrix3d.Rotation(BaseEntRotKopf, New Vector3d(0, 0, 1), BaseEntPosKopf))

                OOCDrawObjectSingle_BackGroundBlock = BackGroundBlockBlRef
            End If

            ' Restores the base entity's original rotation, whether or not the background was fitted.
            If Not BaseEntRotKopf = 0.0 AndAlso BaseEntRotChanged Then BaseEnt.TransformBy(Matrix3d.Rotation(BaseEntRotKopf, New Vector3d(0, 0, 1), BaseEntPosKopf))

            'Im Fehlerfall Hintergrundblock löschen
            If Not Success AndAlso Not BackGroundBlockBlRef Is Nothing AndAlso Not BackGroundBlockBlRef.IsErased Then
                BackGroundBlockBlRef.Erase()
                BackGroundBlockBlRef.Dispose()
                BackGroundBlockBlRef = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds an unwidened 2D polyline from X/Y and bulge of the vertices; Z is dropped. Fewer than
    ''' two vertices gives Nothing. A last vertex within Tolerance of the first sets Closed instead
    ''' of adding a duplicate. For example, 5 vertices with last = first give a closed polyline of
    ''' 4.
    ''' </summary>
    Friend Shared Function createPLineFromVertArr(ByRef VertArr As OOCKernel.TORTERIOArray, ByVal Tolerance As Double) As Polyline
        Dim PolY As Polyline = Nothing

        Dim Vert0 As Teigha.Geometry.Point2d = New Teigha.Geometry.Point2d
        If Not VertArr Is Nothing AndAlso VertArr.Count > 1 Then
            'Polyline erzeugen
            PolY = New Polyline
            Dim PolyCnt As Integer = 0
            Dim I As Integer = 0
            For Each GeomVertB As OOCKernel.OOCGeom.OOCGeomBaseXYZR In VertArr
                Dim tmp As New Teigha.Geometry.Point2d(GeomVertB.X, GeomVertB.Y)
                If PolyCnt = 0 Then Vert0 = tmp
                ' Every point before the last is added. Only the last point can be dropped, so I,
                ' set from PolyCnt, always equals the number of vertices already added.
                If PolyCnt < VertArr.Count - 1 Then
                    PolY.AddVertexAt(I, tmp, GeomVertB.Buldge, 0.0, 0.0)
                Else
                    'Die if-bedingung prüft, ob der letzte Punkt dem ersten Punkt entspricht oder nicht.
                    If tmp.GetDistanceTo(Vert0) < Tolerance Then
                        'Es handelt sich um ein geschlossenes Polygon
                        PolY.Closed = True
                    Else
                        'Es handelt sich um ein offenes Polygon
                        PolY.AddVertexAt(I, tmp, GeomVertB.Buldge, 0.0, 0.0)
                    End If
                End If
                PolyCnt += 1 'Zähler für die Punkte
                I = PolyCnt
            Next
        End If
        Return PolY
    End Function

    ''' <summary>
    ''' Example: "Schacht.dwg" with "Typ A-1" gives "Schacht_TORTERIODispName_TYP_A_1". The ".DWG"
    ''' check ignores case.
    ''' </summary>
    Private Shared Function getDynBlockReplaceName(ByVal BlName As String, ByVal DispName As String) As String
        Dim RetVal As String = BlName
        If RetVal.ToUpper.EndsWith(".DWG") Then RetVal = Left(RetVal, RetVal.Length - 4)
        RetVal = RetVal & "_TORTERIODispName_" & getDynBlockReplaceNameChars(DispName)
        Return RetVal
    End Function
    ''' <summary>
    ''' Trims and upper-cases first, so lowercase ä, ö and ü are also replaced. Hyphens, commas and
    ''' spaces become underscores, and other characters are kept. For example, "Typ Ä-1" gives
    ''' "TYP_AE_1".
    ''' </summary>
    Private Shared Function getDynBlockReplaceNameChars(ByVal DynDispName As String) As String
        Dim RetVal As String = DynDispName.Trim.ToUpper
        If Not RetVal.IndexOf("Ä") < 0 Then RetVal = Replace(RetVal, "Ä", "AE")
        If Not RetVal.IndexOf("Ö") < 0 Then RetVal = Replace(RetVal, "Ö", "OE")
        If Not RetVal.IndexOf("Ü") < 0 Then RetVal = Replace(RetVal, "Ü", "UE")
        If Not RetVal.IndexOf("ß") < 0 Then RetVal = Replace(RetVal, "ß", "SS")
        If Not RetVal.IndexOf("-") < 0 Then RetVal = Replace(RetVal, "-", "_")
        If Not RetVal.IndexOf(",") < 0 Then RetVal = Replace(RetVal, ",", "_")
        If Not RetVal.IndexOf(" ") < 0 Then RetVal = Replace(RetVal, " ", "_")
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns True when nothing needs moving or every attribute was moved, and False when TrAct or
    ''' BlRef is Nothing or an exception occurs. Moving applies when the reference has attributes
    ''' and a non-zero AttMoveX or AttMoveY, or when AttMoveAnnoExists is set.
    ''' </summary>
    Private Shared Function doAttMove(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByRef GisGeomInfo As TORTERIO.OOC.OOCAcad.OOCGeomInfo) As Boolean
        doAttMove = False
        If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing Then
            If (Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 AndAlso (Not GisGeomInfo.AttMoveX = 0 OrElse Not GisGeomInfo.AttMoveY = 0)) OrElse
               GisGeomInfo.AttMoveAnnoExists Then
                Try
                    '10.3.2019: Sehr strange: Überarbeitet für verschiedene Att-Versatz-Werte pro Textstring-Reihe (GisLayer-Dialog: "Versatz Attributwerte")
                    'Aber: AttMoveX0/Y0 nur für erste Attributwert-Reihe
                    'Neu: GisAttLayBlockrefID0 als Block-ID der ersten Reihe bei normalordnung AttName-AttVal. (In Abh. der Konfiguration evt. nicht das erstgezeichnete BlRef-Objekt!)
                    '     1. Wert kann dann AttMoveX0/AttMoveY0 sein. Denkbar wäre, dass man zukünftig auch Werte 0/1/2 eingetragen werden können!
                    Dim cnt As Integer = 0
                    Dim DispRepAttOff As New Teigha.Geometry.Vector3d(GisGeomInfo.AttMoveX, GisGeomInfo.AttMoveY, 0)
                    ' The common offset is scaled by the X scale factor only. For example, AttMove
                    ' (1, 2) on a reference scaled by 5 moves each attribute by (5, 10).
                    Dim MovMatrDispRepAttOff As Matrix3d = Matrix3d.Displacement(DispRepAttOff.MultiplyBy(BlRef.ScaleFactors.X))
                    Dim AttMoveObjectId As ObjectId
                    For Each AttMoveObjectId In BlRef.AttributeCollection
                        Dim AttRefAdd As AttributeReference = TrAct.GetObject(AttMoveObjectId, OpenMode.ForWrite)
                        AttRefAdd.TransformBy(MovMatrDispRepAttOff)

                        'AnnotationOVersatz
                        Dim AttMoveX0 As Double = 0.0
                        Dim AttMoveY0 As Double = 0.0
                        ' The first three attributes, in collection order, get the extra offsets
                        ' with suffixes 0, 1 and 2. From the fourth attribute on, only the common
                        ' offset applies.
                        Select Case cnt
                            Case 0
                                AttMoveX0 = GisGeomInfo.AttMoveX0
                                AttMoveY0 = GisGeomInfo.AttMoveY0
                            Case 1
                                AttMoveX0 = GisGeomInfo.AttMoveX1
                                AttMoveY0 = GisGeomInfo.AttMoveY1
                            Case 2
                                AttMoveX0 = GisGeomInfo.AttMoveX2
                                AttMoveY0 = GisGeomInfo.AttMoveY2
                        End Select
                        ' The extra offset is applied only when at least one component is
                        ' non-zero, and it is scaled by X in the same way as the common offset.
                        If Not (AttMoveX0 = 0.0 AndAlso AttMoveY0 = 0.0) Then
                            DispRepAttOff = New Teigha.Geometry.Vector3d(AttMoveX0, AttMoveY0, 0)
                            Dim MovMatrAnnotationOVersatz As Matrix3d = Matrix3d.Displacement(DispRepAttOff.MultiplyBy(BlRef.ScaleFactors.X))
                            AttRefAdd.TransformBy(MovMatrAnnotationOVersatz)
                        End If

                        cnt = cnt + 1
                    Next
                    doAttMove = True
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Versatz der Attribute", ex)
                End Try
            Else
                doAttMove = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the first draw function whose display representation ID equals DispRepID and whose
    ''' sub-properties are exactly BlockRefAnno or TextAnno, or Nothing. Equals on the type means
    ''' subclasses do not match.
    ''' </summary>
    Private Shared Function getSubDrawFuncAnnotation(ByRef OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject, ByRef DispRepID As Integer) As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc
        getSubDrawFuncAnnotation = Nothing

        If Not OOCObject Is Nothing AndAlso
           Not OOCObject.OOCDrawFuncColl Is Nothing AndAlso
           OOCObject.OOCDrawFuncColl.Count > 0 Then
            For Each OOCDrawFunc As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl
                If CType(OOCDrawFunc.OOCDispRep, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCBaseClass).ID = DispRepID Then
                    Dim DrawFuncPropSubType As Object = OOCDrawFunc.OOCDrawFuncPropsSubType
                    If DrawFuncPropSubType.GetType.Equals(GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_BlockRefAnno)) OrElse
                       DrawFuncPropSubType.GetType.Equals(GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_TextAnno)) Then
                        getSubDrawFuncAnnotation = OOCDrawFunc
                        Exit For
                    End If
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Works like getSubDrawFuncAnnotation but accepts the PLine and PLineDissolved property types.
    ''' </summary>
    Private Shared Function getSubDrawFuncPLine(ByRef OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject, ByRef DispRepID As Integer) As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc
        getSubDrawFuncPLine = Nothing

        If Not OOCObject Is Nothing AndAlso
           Not OOCObject.OOCDrawFuncColl Is Nothing AndAlso
           OOCObject.OOCDrawFuncColl.Count > 0 Then
            For Each OOCDrawFunc As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl
                If CType(OOCDrawFunc.OOCDispRep, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCBaseClass).ID = DispRepID Then
                    Dim DrawFuncPropSubType As Object = OOCDrawFunc.OOCDrawFuncPropsSubType
                    If DrawFuncPropSubType.GetType.Equals(GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_PLine)) OrElse
                        DrawFuncPropSubType.GetType.Equals(GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_PLineDissolved)) Then
                        getSubDrawFuncPLine = OOCDrawFunc
                        Exit For
                    End If
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Fills RetPolys with the pieces of the outline and RetPolysIslands with the pieces of each
    ''' island, and returns True when either collection has content. An exception is reported, and
    ''' whatever was collected up to that point is still returned.
    ''' </summary>
    Friend Shared Function prepareBasePoly(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                           ByRef KernelGeomObj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase,
                                           ByRef DrawFunc As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc,
                                           ByRef RetPolys As Teigha.DatabaseServices.DBObjectCollection,
                                           ByRef RetPolysIslands As Teigha.DatabaseServices.DBObjectCollection,
                                           ByVal CalcIslands As Boolean,
                                           ByRef OffSetToOuterSign As Double,
                                           Optional ByVal HasToCalcOffsetSign As Boolean = False) As Boolean
        prepareBasePoly = True
        ' Both collections are replaced at the start, so earlier content from the caller never
        ' carries over.
        RetPolys = New Teigha.DatabaseServices.DBObjectCollection
        RetPolysIslands = New Teigha.DatabaseServices.DBObjectCollection

        Try
            'Polyfläche erzeugen
            'Outline und die Innenflächen (Aus ChildObjects)
            Dim KernelPoly As Polyline = createPLineFromVertArr(KernelGeomObj.Vertizes, KernelConnDoc.Tolerance)

            ' The sign defaults to 1.0 and is measured on the outline only when the conditions
            ' below hold.
            OffSetToOuterSign = 1.0
            Dim OffSetToOuterSignBaseCalculated As Boolean = False

            Dim KernelPolyIsland As Polyline = Nothing
            Dim IslandDissolvedOuterKontur As OOCKernel.TORTERIOArray

            Dim NewPolysCollOuter As Teigha.DatabaseServices.DBObjectCollection
            Dim NewPolysCollInner As Teigha.DatabaseServices.DBObjectCollection
            If KernelGeomObj.Theme.Type = cOOCTheme.OOCThemeType.Polygon Then
                ' The sign is computed when the caller asks for it, when the fixed offset exceeds
                ' the tolerance, or when an offset attribute is configured. Otherwise islands are
                ' not re-oriented.
                If HasToCalcOffsetSign OrElse
                   Math.Abs(DrawFunc.OOCDrawFuncPropsA.OffsetDist) > KernelConnDoc.Tolerance OrElse
                   DrawFunc.OOCDrawFuncPropsA.OffsetDistAttribute.Trim.Length > 0 Then
                    OffSetToOuterSignBaseCalculated = True
                    OffSetToOuterSign = TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc, KernelPoly, cTestOffsetDist)
                End If

                ' The split result may or may not contain the original polyline. The original is
                ' disposed only when it is not part of the result.
                NewPolysCollOuter = prepareBasePoly_splitPolybyNeighbour(KernelConnDoc, KernelGeomObj, KernelPoly, KernelGeomObj.Vertizes, DrawFunc)
                If Not NewPolysCollOuter.Contains(KernelPoly) Then KernelPoly.Dispose()
                RetPolys = NewPolysCollOuter

                If CalcIslands AndAlso
                   Not KernelGeomObj.ChildObjects Is Nothing AndAlso
                   KernelGeomObj.ChildObjects.Count > 0 Then
                    ' The children are dissolved into a list of separate closed contours, and each
                    ' one becomes its own island.
                    IslandDissolvedOuterKontur = KernelConnDoc.Kernel_GetChildDissolvedOutline(KernelGeomObj, Nothing, True) 'IslandDissolvedOuterKontur hier eine Liste von Einzelkonturen
                    If Not IslandDissolvedOuterKontur Is Nothing AndAlso IslandDissolvedOuterKontur.Count > 0 Then
                        For Each IslandKernelGeomArr As OOCKernel.TORTERIOArray In IslandDissolvedOuterKontur
                            Dim IslandVertArr As OOCKernel.TORTERIOArray = IslandKernelGeomArr
                            KernelPolyIsland = createPLineFromVertArr(IslandVertArr, KernelConnDoc.Tolerance)

                            ' An island whose offset sign differs from the outline's is rebuilt
                            ' from its reversed vertex list. IslandVertArr refers to the same
                            ' array as IslandKernelGeomArr, so Reverse changes the child contour
                            ' in place, and the reversed array is what gets split below.
                            If OffSetToOuterSignBaseCalculated AndAlso
                               Not OffSetToOuterSign = TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc, KernelPolyIsland, cTestOffsetDist) Then
                                KernelPolyIsland.Dispose()
                                KernelPolyIsland = Nothing
                                IslandVertArr.Reverse()
                                KernelPolyIsland = createPLineFromVertArr(IslandKernelGeomArr, KernelConnDoc.Tolerance)
                                If Not KernelPolyIsland Is Nothing Then KernelPolyIsland.Dispose()
                                KernelPolyIsland = createPLineFromVertArr(IslandVertArr, KernelConnDoc.Tolerance)
                            End If

                            If Not KernelPolyIsland Is Nothing Then
                                NewPolysCollInner = prepareBasePoly_splitPolybyNeighbour(KernelConnDoc, KernelGeomObj, KernelPolyIsland, IslandVertArr, DrawFunc)
                                ' As with the outline, the island polyline is disposed only when
                                ' the split did not keep it. All resulting curves are added to the
                                ' island collection.
                                If Not NewPolysCollInner.Contains(KernelPolyIsland) Then KernelPolyIsland.Dispose()
                                For Each PolCurv As Teigha.DatabaseServices.Curve In NewPolysCollInner
                                    RetPolysIslands.Add(PolCurv)
                                Next
                            End If
                        Next
                    End If
                End If
            Else
                ' Themes that are not polygons get the single unsplit polyline and no islands.
                RetPolys.Add(KernelPoly)
            End If


        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Basispolylinien", ex)
        End Try
        Return prepareBasePoly AndAlso (RetPolys.Count > 0 OrElse RetPolysIslands.Count > 0)
    End Function

#End Region


End Class
