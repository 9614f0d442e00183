' Draws annotation entries into model space inside the caller's open transaction and returns what
' it drew. Each function walks a collection of AnnoBase items and places them at the item's GIS
' anchor shifted by its move offset. The block variant inserts a configured block, fills its
' attributes and may explode it, then adds an optional background block and leader line. The text
' variant creates a single-line DBText styled from the same configuration. Every created entity is
' wrapped in a clone of the item's OOCGeomInfo, marked as an annotation and collected. Errors are
' logged through TORTERIOMessaging instead of being thrown, so a partial collection can come back.
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Class OOCDrawFunc

    '####################################################################
    '#
    '#
    '#              DISPLAY  OF  ONE  OOC  OBJECT
    '#
    '#
    '####################################################################

    '-------------------------------------------------------------------------------------
    ' Summary.: create a collection of annotation-block(s) for a given KERNEL-Anno/Geom-object
    '-------------------------------------------------------------------------------------
#Region "OOCDrawObjectSingle_AnnotationBlock"
    ''' <summary>
    ''' Needs an active transaction, because model space is opened for write. Returns one
    ''' OOCGeomInfo per registered entity, in this order for each item: the block or its exploded
    ''' parts, then the optional background, then leader-line entries. When RetExtents is given, two
    ''' points are appended to it for each inserted block.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AnnotationBlock(ByRef KernelConnDoc As OOCKernelConnDoc,
                                                                ByRef TrAct As Transaction,
                                                                ByRef KernelGeomObj As OOCGeomBase,
                                                                ByRef AnnoBaseColl As Microsoft.VisualBasic.Collection,
                                                                ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                ByRef DispRepInfo As LstItemDispRep,
                                                                ByVal OOCSubObj As OOCConfig.OOCConfigData.OOCObject,
                                                                Optional ByRef RetExtents As Point2dCollection = Nothing,
                                                                Optional ByVal IgnoreVerweislinie As Boolean = False) As Microsoft.VisualBasic.Collection

        Dim CollBlkRef As New Microsoft.VisualBasic.Collection

        Dim MessagesLastIdxErrorCheck As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        Dim AnnoTextHeight As Double = 2.5

        Try
            ' With an empty block name, nothing is drawn. The jump lands on Label1 at the end of
            ' the Try block, so an empty collection is returned.
            If Not (OOCDrawFuncPropsA.BlockName.Length > 0) Then
                'ERR
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockname not found ('" & OOCDrawFuncPropsA.BlockName & "' / OOCObject: " & CType(OOCDrawFuncPropsA.OOCObjectDrawFunc.OOCObject, OOCConfig.OOCConfigData.OOCBaseClass).Name & ")", Nothing, , , )
                GoTo Label1
            End If


            ' Opened once and shared by every iteration, because both the inserted blocks and the
            ' background blocks are appended to it.
            Dim BtrModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)



            For Each oAnnoBase As AnnoBase In AnnoBaseColl

                Dim CurAnno As OOCGeomAnnotation = oAnnoBase.pAnnotation
                Dim CurAnnoGeomInfo As OOCGeomInfo = oAnnoBase.pGeomInfo

                Dim AcadBlkRef As BlockReference = Nothing
                Dim AnnoPos As Point3d

                Try
                    Dim Scale As Double = 1.0
                    Dim insScale As Scale3d = Nothing
                    ' A positive BlockScale applies the display scale: DrawScale/1000 times the X
                    ' factor of the item's existing block reference, times BlockScale. For
                    ' example, DrawScale 500, X factor 2 and BlockScale 1.5 give 0.5·2·1.5 = 1.5
                    ' on all three axes. Otherwise the drawing scale is ignored and the X factor
                    ' is multiplied by |BlockScale|.
                    If OOCDrawFuncPropsA.BlockScale > 0 Then
                        ' If the item's AcadEnt is not a BlockReference, the cast throws here. The
                        ' inner Catch logs it, AcadBlkRef stays Nothing and the item is skipped.
                        Scale = ((DispRepInfo.DrawScale / 1000)) * CType(CurAnnoGeomInfo.AcadEnt, BlockReference).ScaleFactors.X
                        insScale = New Scale3d(Scale, Scale, Scale) * OOCDrawFuncPropsA.BlockScale
                    Else
                        Scale = CType(CurAnnoGeomInfo.AcadEnt, BlockReference).ScaleFactors.X
                        insScale = New Scale3d(Scale, Scale, Scale) * Math.Abs(OOCDrawFuncPropsA.BlockScale)
                    End If
                    ' Only X and Y are shifted. For example, anchor (100,200,0) with move (5,-3)
                    ' gives (105,197,0). The unshifted anchor is still passed to the leader-line
                    ' function later.
                    AnnoPos = (oAnnoBase.pAnnoPosGIS + New Vector3d(oAnnoBase.pMoveX, oAnnoBase.pMoveY, 0))
                    AcadBlkRef = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, oAnnoBase.pKernelGeomObj,
                               OOCDrawFuncPropsA, BtrModelSpace, AnnoPos, insScale, oAnnoBase.pAnnoRot, DispRepInfo.DrawScale, Nothing)

                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Einsetzen einer Annotation (Blockname: '" & OOCDrawFuncPropsA.BlockName & "')", ex, , , )
                End Try

                If Not AcadBlkRef Is Nothing Then
                    ' Default properties come from the outer KernelGeomObj's attributes, while
                    ' insertion and attribute filling use the item's own pKernelGeomObj.
                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, AcadBlkRef, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                    ' The fill runs only when AttFill is set. A spec containing HYPERLINK, in any
                    ' case, is processed even when the block has no attributes.
                    If OOCDrawFuncPropsA.AttFill.Length > 0 AndAlso
                       ((Not AcadBlkRef.AttributeCollection Is Nothing AndAlso AcadBlkRef.AttributeCollection.Count > 0) OrElse OOCDrawFuncPropsA.AttFill.ToUpper.Contains("HYPERLINK")) Then
                        OOCDrawObjectSingle_AttFill(KernelConnDoc, TrAct, AcadBlkRef, AcadBlkRef.AttributeCollection, oAnnoBase.pKernelGeomObj,
                                                    OOCDrawFuncPropsA, OOCSubObj, DispRepInfo.DrawScale, Nothing)
                    End If

                    ' Attribute moves are applied before the extents are measured and before any
                    ' explode, so both see the moved attributes.
                    If CurAnnoGeomInfo.AttMoveAnnoExists Then
                        doAttMove(TrAct, AcadBlkRef, CurAnnoGeomInfo)
                    End If

                    ' The extents are taken from the block reference as a whole, not from exploded
                    ' parts. Minimum then maximum are appended as 2D points, always as a pair.
                    If Not RetExtents Is Nothing Then
                        Dim ExtMin As Point3d = Nothing
                        Dim ExtMax As Point3d = Nothing
                        TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(TrAct, AcadBlkRef, True, ExtMin, ExtMax, False)
                        RetExtents.Add(New Point2d(ExtMin.X, ExtMin.Y))
                        RetExtents.Add(New Point2d(ExtMax.X, ExtMax.Y))
                    End If

                    ' Holds either the exploded parts or just the block reference itself, so the
                    ' registration loop below handles both cases the same way.
                    Dim ObjColl As New DBObjectCollection
                    If OOCDrawFuncPropsA.EntExplode Then
                        ObjColl = TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, AcadBlkRef)
                    Else
                        ObjColl.Add(AcadBlkRef)
                    End If

                    ' If the explode yields nothing, no entries, background or leader line are
                    ' produced for this item. The block is still erased below.
                    If Not ObjColl Is Nothing AndAlso ObjColl.Count > 0 Then

                        Dim NewGeomInfo01 As OOCGeomInfo = Nothing
                        ' Each entity gets its own clone. After the loop, NewGeomInfo01 refers to
                        ' the last entity, and that one is reused for the background and the
                        ' leader line.
                        For Each oDbObj As DBObject In ObjColl
                            Dim bMoved As Boolean = False

                            NewGeomInfo01 = oAnnoBase.pGeomInfo.Clone
                            NewGeomInfo01.AcadEnt = CType(oDbObj, Entity)
                            ' The external ID is stored as uppercase hex text, for example 255
                            ' becomes "FF".
                            NewGeomInfo01.GisAnnoHandle = Hex(CurAnno.ExternalID)
                            NewGeomInfo01.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Annotation
                            ' One above the configured order, so the annotation ranks over its
                            ' background, which gets the configured order +0 below.
                            NewGeomInfo01.DispRepDrawOrderFinal = CShort(OOCDrawFuncPropsA.DrawOrderFinal + 1)
                            NewGeomInfo01.setOOCGeomInfo_OOCInfoAll(TrAct)
                            CollBlkRef.Add(NewGeomInfo01)
                        Next

                        Dim AcadBackGroundBlkRef As BlockReference = Nothing
                        If OOCDrawFuncPropsA.BackGroundBlockName.Length > 0 Then
                            AcadBackGroundBlkRef = OOCDrawObjectSingle_BackGroundBlock(KernelConnDoc, TrAct, BtrModelSpace, AcadBlkRef,
                                                                                       KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo)
                            If Not AcadBackGroundBlkRef Is Nothing Then
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, AcadBackGroundBlkRef, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                                ' Cloned from the last registered annotation entry, so the
                                ' background inherits its handle and other info. Unlike the
                                ' annotation entries, it does not get setOOCGeomInfo_OOCInfoAll.
                                Dim NewGeomInfo02 As OOCGeomInfo = NewGeomInfo01.Clone
                                NewGeomInfo02.AcadEnt = AcadBackGroundBlkRef
                                NewGeomInfo02.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Annotation
                                NewGeomInfo02.DispRepDrawOrderFinal = CShort(OOCDrawFuncPropsA.DrawOrderFinal + 0)
                                CollBlkRef.Add(NewGeomInfo02)

                                ' The draw order is adjusted only for an unexploded block, because
                                ' an exploded block reference is erased below.
                                If Not OOCDrawFuncPropsA.EntExplode Then
                                    TORTERIOAcadConn.TORTERIOAcTools.setObjectDrawOrder(KernelConnDoc.AcadDoc, AcadBlkRef.ObjectId, False, True, True)
                                End If
                            End If
                        End If

                        ' The leader line receives the shifted position, the original GIS anchor
                        ' and the background block, if there is one. Callers can suppress it with
                        ' IgnoreVerweislinie.
                        If OOCDrawFuncPropsA.AnnoLineDraw AndAlso Not IgnoreVerweislinie Then
                            Dim AnnoLineColl As Microsoft.VisualBasic.Collection = OOCDrawObjectSingle_AnnotationVerweislinie(KernelConnDoc, TrAct, BtrModelSpace, NewGeomInfo01,
                                                                                                             KernelGeomObj,
                                                                                                             oAnnoBase.pAnnoPosGIS, AnnoPos,
                                                                                                             OOCDrawFuncPropsA, DispRepInfo, AcadBackGroundBlkRef)
                            If Not AnnoLineColl Is Nothing Then
                                If AnnoLineColl.Count > 0 Then
                                    For Each oGeomI As OOCGeomInfo In AnnoLineColl
                                        CollBlkRef.Add(oGeomI)
                                    Next
                                End If
                            End If
                        End If

                    End If

                    ' After exploding, only the parts stay in the drawing. The source reference is
                    ' removed once its extents and parts have been taken.
                    If Not AcadBlkRef Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                        AcadBlkRef.Erase()
                        AcadBlkRef.Dispose()
                    End If
                End If
            Next


' Target of the empty-block-name jump; control then leaves the Try block normally.
Label1:
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler in Annotationblock setzen", ex, , , )
        End Try

        Return CollBlkRef

    End Function
#End Region

    '-------------------------------------------------------------------------------------
    ' Summary.: create a collection of annotation-texte(s) for a given KERNEL-Anno/Geom-object
    '-------------------------------------------------------------------------------------
#Region "OOCDrawObjectSingle_AnnotationText"
    ''' <summary>
    ''' Same per-item flow as the block variant but with DBText: there is no explode, no background
    ''' block, no extents output and no way to suppress the leader line. Entries in the result are
    ''' the text first, then its leader-line entries.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AnnotationText(ByRef KernelConnDoc As OOCKernelConnDoc,
                                                                ByRef TrAct As Transaction,
                                                                ByRef AnnoBaseColl As Microsoft.VisualBasic.Collection,
                                                                ByRef KernelGeomObj As OOCGeomBase,
                                                                ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                ByRef DispRepInfo As LstItemDispRep) As Microsoft.VisualBasic.Collection

        Dim CollTextRef As New Microsoft.VisualBasic.Collection

        Dim MessagesLastIdxErrorCheck As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        Dim AnnoTextHeight As Double = 2.5

        ' Declared outside the loop so that both Catch blocks can dispose of the most recently
        ' created text. It is reassigned on every iteration.
        Dim AcadText As DBText = Nothing

        Try
            Dim BtrModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

            For Each oAnnoBase As AnnoBase In AnnoBaseColl

                Dim CurAnno As OOCGeomAnnotation = oAnnoBase.pAnnotation
                Dim CurAnnoGeomInfo As OOCGeomInfo = oAnnoBase.pGeomInfo

                Try
                    Dim AnnoPos As Point3d = (oAnnoBase.pAnnoPosGIS + New Vector3d(oAnnoBase.pMoveX, oAnnoBase.pMoveY, 0))

                    AcadText = New DBText
                    ' Only a valid style ID is applied; otherwise the text keeps its default
                    ' style.
                    Dim TextStyle As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createTextStyle(TrAct, KernelConnDoc.AcadDocDB, OOCDrawFuncPropsA.TextStyle)
                    If TextStyle.IsValid Then
                        TORTERIOAcadConn.TORTERIOAcTools.setTextStyle(AcadText, TextStyle)
                    End If
                    ' A non-positive TextHeight falls back to 2.5, and the result is scaled by
                    ' DrawScale/1000. For example, TextHeight 0 with DrawScale 500 gives 2.5·0.5 =
                    ' 1.25.
                    AcadText.Height = CDbl(IIf(OOCDrawFuncPropsA.TextHeight <= 0, AnnoTextHeight, OOCDrawFuncPropsA.TextHeight)) * ((DispRepInfo.DrawScale / 1000))
                    ' Middle/middle is the default. The configured alignments below override it
                    ' only when they start with a recognised letter.
                    AcadText.HorizontalMode = TextHorizontalMode.TextMid
                    AcadText.VerticalMode = TextVerticalMode.TextVerticalMid

                    If OOCDrawFuncPropsA.TextHorizontalAlignment.Trim.Length > 0 Then
                        ' Only the first letter of the trimmed, uppercased value counts. For
                        ' example, " right" gives R, which sets right alignment; an unknown letter
                        ' keeps the middle default.
                        Select Case OOCDrawFuncPropsA.TextHorizontalAlignment.Trim.ToUpper.Substring(0, 1)
                            Case "L"
                                AcadText.HorizontalMode = TextHorizontalMode.TextLeft
                            Case "M", "C"
                                AcadText.HorizontalMode = TextHorizontalMode.TextMid
                            Case "R"
                                AcadText.HorizontalMode = TextHorizontalMode.TextRight
                        End Select
                    End If

                    'Text ausrichten
                    If OOCDrawFuncPropsA.TextVerticalAlignment.Trim.Length > 0 Then
                        ' O or T selects top, M or C selects middle, and U or B selects bottom.
                        ' Any other initial keeps vertical middle.
                        Select Case OOCDrawFuncPropsA.TextVerticalAlignment.Trim.ToUpper.Substring(0, 1)
                            Case "O", "T"
                                AcadText.VerticalMode = TextVerticalMode.TextTop
                            Case "M", "C"
                                AcadText.VerticalMode = TextVerticalMode.TextVerticalMid
                            Case "U", "B"
                                AcadText.VerticalMode = TextVerticalMode.TextBottom
                        End Select
                    End If

                    ' The alignment point is what positions the text here, because none of the
                    ' modes set above is the left/baseline combination that uses Position.
                    AcadText.AlignmentPoint = AnnoPos
                    AcadText.Rotation = oAnnoBase.pAnnoRot
                    ' Every item gets the same configured string; only position and rotation
                    ' differ per item.
                    AcadText.TextString = OOCDrawFuncPropsA.TextValue
                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, AcadText, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                    ' The text must be appended to the block table record before it is registered
                    ' with the transaction.
                    BtrModelSpace.AppendEntity(AcadText)
                    If Not AcadText Is Nothing Then
                        TrAct.AddNewlyCreatedDBObject(AcadText, True)

                        ' Applied after the text is in the database, and only for a positive
                        ' setting.
                        If OOCDrawFuncPropsA.TextLesbar > 0 Then
                            TORTERIOAcadConn.TORTERIOAcTools.TextLesbarWCS(AcadText, OOCDrawFuncPropsA.TextLesbar)
                        End If

                        Dim bMoved As Boolean = False


                        ' Unlike the block variant, no draw order is set on this entry.
                        Dim NewGeomInfo01 As OOCGeomInfo = oAnnoBase.pGeomInfo.Clone
                        NewGeomInfo01.AcadEnt = AcadText
                        NewGeomInfo01.GisAnnoHandle = Hex(CurAnno.ExternalID)
                        NewGeomInfo01.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Annotation
                        CollTextRef.Add(NewGeomInfo01)

                        If OOCDrawFuncPropsA.AnnoLineDraw Then
                            Dim AnnoLineColl As Microsoft.VisualBasic.Collection = OOCDrawObjectSingle_AnnotationVerweislinie(KernelConnDoc, TrAct, BtrModelSpace, NewGeomInfo01,
                                                                                                             KernelGeomObj,
                                                                                                             oAnnoBase.pAnnoPosGIS, AnnoPos,
                                                                                                             OOCDrawFuncPropsA, DispRepInfo, Nothing)
                            If Not AnnoLineColl Is Nothing Then
                                If AnnoLineColl.Count > 0 Then
                                    For Each oGeomI As OOCGeomInfo In AnnoLineColl
                                        CollTextRef.Add(oGeomI)
                                    Next
                                End If
                            End If

                        End If


                    Else
                        'wenn der Text schon entfernt wurde weil er ausserhalb der 
                        'Zeichnung liegt wurde hier nichts erstellt
                    End If

                Catch ex As Exception
                    ' Disposes the last created text and continues with the next item. Entries
                    ' already collected for earlier items are kept.
                    If Not AcadText Is Nothing Then
                        AcadText.Dispose()
                        AcadText = Nothing
                    End If
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Annotation-Text konnte nicht erstellt werden (1)", Err, , , )
                End Try

            Next

        Catch ex As Exception
            ' Reached for failures outside the per-item handler, such as opening model space.
            ' Whatever was collected so far is still returned.
            If Not AcadText Is Nothing Then
                AcadText.Dispose()
                AcadText = Nothing
            End If
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Annotation-Text konnte nicht erstellt werden (2)", Err, , , )
        End Try

        Return CollTextRef

    End Function
#End Region


End Class
