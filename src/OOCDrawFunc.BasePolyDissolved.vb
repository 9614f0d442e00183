' Builds dissolved outline polygons for a geometry object and prepares the annotation blocks
' attached to it. prepareBasePolyDissolved asks the kernel to merge the object with matching
' objects into one outer outline plus optional islands. It records every merged external ID in a
' collection shared per draw function or dissolve name, so later calls for those objects are
' skipped. Each outline or island then goes through prepareBasePoly_splitPolybyNeighbour, which
' can cut away segments that border neighbours whose OOCObjectID is listed as hidden.
' prepareAnnotations works separately: it moves and rotates the annotation block references found
' for an object and collects them as AnnoBase entries.
Imports TORTERIO.OOC.OOCDeclarations
Imports Teigha
Imports Bricscad

Partial Public Class OOCDrawFunc

  ''' <summary>
  ''' When True, annotations for point themes that are not GIS controlled are fetched with
  ''' Kernel_GetAnnotationsInPoly instead of Kernel_GetAnnotations; every other theme always uses
  ''' the direct lookup.
  ''' </summary>
  Friend Shared getAnnoByPolygon_whenNotGisControlled As Boolean

  ''' <summary>
  ''' Collects the annotation blocks of KernelGeomObj that are visible at DispRepScale, moves them
  ''' to the kernel position and returns True only if at least one AnnoBase was added to
  ''' RetAnnoBaseColl.
  ''' </summary>
  Private Shared Function prepareAnnotations(ByRef KernelConnDoc As OOC.OOCAcad.OOCKernelConnDoc,
                                             ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                             ByRef GisGeomInfo As OOCAcad.OOCGeomInfo,
                                             ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                             ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                             ByRef RetAnnoBaseColl As Collection,
                                             DispRepScale As Double) As Boolean

    prepareAnnotations = False
    ' RetAnnoBaseColl is replaced even when the function returns False, so callers always get an
    ' empty collection rather than stale entries.
    RetAnnoBaseColl = New Collection

    Dim KernelAnnotations As OOCKernel.TORTERIOArray = Nothing

    If getAnnoByPolygon_whenNotGisControlled AndAlso
       KernelGeomObj.Theme.Type = OOCKernel.OOCGeomType.g2DPoints AndAlso
       Not KernelGeomObj.Theme.IsGisControlled Then
      KernelAnnotations = KernelConnDoc.Kernel_GetAnnotationsInPoly(KernelGeomObj.Theme.ID, KernelGeomObj.ExternalID)
    Else
      KernelAnnotations = KernelConnDoc.Kernel_GetAnnotations(KernelGeomObj.Theme.ID, KernelGeomObj.ExternalID)
    End If

    If KernelAnnotations IsNot Nothing AndAlso KernelAnnotations.Count > 0 Then
      For Each KernelAnno As OOCKernel.OOCGeom.OOCGeomAnnotation In KernelAnnotations
        ' Only annotations with exactly one vertex are used, because that vertex supplies both the
        ' insertion point and the rotation.
        If KernelAnno.Vertizes IsNot Nothing AndAlso KernelAnno.Vertizes.Count = 1 Then
          ' The annotation's ExternalID is used as the drawing handle of its block reference in
          ' the document database.
          Dim AcadObjID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(KernelConnDoc.AcadDocDB, KernelAnno.ExternalID)
          Dim AnnotationOOCEnt As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, AcadObjID, TrAct)
          If AnnotationOOCEnt IsNot Nothing Then
            ' OOCScalesToShow_DispRepShowAll bypasses the scale filter, so every resolvable
            ' annotation is taken when it is set.
            If KernelConnDoc.OOCScalesToShow_DispRepShowAll OrElse
                AnnotationOOCEnt.getShowByScale(DispRepScale) Then

              ' Links the annotation to the GIS polygon it belongs to.
              AnnotationOOCEnt.GisGeomHandle = GisGeomInfo.GisGeomHandle

              Dim KernelAnnoVert As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(DirectCast(KernelAnno.Vertizes, ArrayList).Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
              ' Z is forced to 0, so the elevation of the kernel vertex is ignored.
              Dim InsPt As New Teigha.Geometry.Point3d(KernelAnnoVert.X, KernelAnnoVert.Y, 0)

              ' The polygon entity is passed as a Polyline; if the GIS entity is another type,
              ' TryCast gives Nothing to the rotation helper.
              Dim BlkRotation As Double = OOCDrawObjectSingle_SetAnnotationRotation(KernelConnDoc, InsPt, KernelAnnoVert.Rotation, TryCast(GisGeomInfo.AcadEnt, Teigha.DatabaseServices.Polyline), OOCDrawFuncPropsA)
              ' The annotation entity must be a BlockReference here, or the cast throws.
              Dim MoveDist As Double = InsPt.DistanceTo(CType(AnnotationOOCEnt.AcadEnt, Teigha.DatabaseServices.BlockReference).Position)
              ' Position and rotation are only written when the block is more than Tolerance away
              ' from the kernel point; a block already in place keeps its current rotation.
              If MoveDist > KernelConnDoc.Tolerance Then
                'Blockposition anpassen, dreht sich automatisch mit...
                Dim baseBlkRef As Teigha.DatabaseServices.BlockReference = TrAct.GetObject(AnnotationOOCEnt.AcadEnt.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite)
                baseBlkRef.Position = InsPt
                ' The stored rotation is the computed one minus the configured RotationRad of the
                ' draw function properties.
                baseBlkRef.Rotation = BlkRotation - OOCDrawFuncPropsA.RotationRad
              End If

              RetAnnoBaseColl.Add(New AnnoBase(KernelGeomObj,
                                               KernelAnno,
                                               AnnotationOOCEnt,
                                               BlkRotation,
                                               InsPt),
                                               Nothing, Nothing, Nothing)
            End If
          End If
        End If
      Next

      ' Reached only when the kernel returned annotations; otherwise the result stays False from
      ' the first line.
      prepareAnnotations = CType(RetAnnoBaseColl IsNot Nothing AndAlso RetAnnoBaseColl.Count > 0, Boolean)
    End If
  End Function

  ''' <summary>
  ''' Computes the dissolved outline for KernelGeomObj and returns True when at least one outline
  ''' curve is in RetPolys. RetPolysIslands, RetExternalIDListStr and OffSetToOuterSign are filled
  ''' as side results, and DissolvedHandlesColl receives the shared handle collection for this draw
  ''' function.
  ''' </summary>
  Friend Shared Function prepareBasePolyDissolved(ByRef KernelConnDoc As OOC.OOCAcad.OOCKernelConnDoc,
                                                  ByRef KernelGeomObj As OOC.OOCKernel.OOCGeom.OOCGeomBase,
                                                  ByRef DrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc,
                                                  ByRef DissolvedHandlesColl As Collection,
                                                  ByRef RetPolys As Teigha.DatabaseServices.DBObjectCollection,
                                                  ByRef RetPolysIslands As Teigha.DatabaseServices.DBObjectCollection,
                                                  ByRef RetExternalIDListStr As String,
                                                  CalcIslands As Boolean,
                                                  ByRef OffSetToOuterSign As Double,
                                                  HasToCalcOffsetSign As Boolean,
                                                  Optional DissolveAnyway As Boolean = False,
                                                  Optional ExactChildCheck As Boolean = False) As Boolean

    prepareBasePolyDissolved = False
    ' Without DissolveAnyway the work is only done when dissolved outlines are enabled and the
    ' drawing info flag OOCUpdateComlexDispReps is True; otherwise all ByRef outputs stay
    ' untouched.
    If DissolveAnyway OrElse
       (KernelConnDoc.pCalcDissolvedOutline AndAlso CType(KernelConnDoc.OOCDrawingInfo.Item("OOCUpdateComlexDispReps"), Boolean)) Then

      DissolvedHandlesColl = Nothing
      Dim DoCalcDissolvedExternals As Boolean = True

      Dim OOCDrawFuncLockKey As String = ""
      ' Draw functions without a DissolveName get their own key by ID. With a name, all draw
      ' functions of the same display representation share one key, e.g. DispReprVID 7 and name
      ' "Zone" give "TORTERIOKey_7_Zone".
      If DrawFunc.OOCDrawFuncPropsA.DissolveName.Trim.Length = 0 Then
        OOCDrawFuncLockKey = "TORTERIOKey_" & DrawFunc.ID.ToString
      Else
        OOCDrawFuncLockKey = "TORTERIOKey_" & DrawFunc.DispReprVID.ToString & "_" & DrawFunc.OOCDrawFuncPropsA.DissolveName.Trim
      End If

      ' Creates the shared collection on the first call for this key. Later calls reuse it and
      ' stop early when this object's hex external ID was already recorded as part of an earlier
      ' dissolve result.
      If Not KernelConnDoc.pCalcedDissolvedBaseHandles.Contains(OOCDrawFuncLockKey) Then
        'Liste mit berechneten Handles anlegen
        DissolvedHandlesColl = New Collection
        KernelConnDoc.pCalcedDissolvedBaseHandles.Add(DissolvedHandlesColl, OOCDrawFuncLockKey)
      Else
        'Kollektion mit bereits berechneten Handles holen
        DissolvedHandlesColl = CType(KernelConnDoc.pCalcedDissolvedBaseHandles.Item(OOCDrawFuncLockKey), Collection)
        'Testen, ob schon berechnet...
        If DissolvedHandlesColl.Contains("TORTERIOKey_" & Hex(KernelGeomObj.ExternalID)) Then
          DoCalcDissolvedExternals = False
        End If
      End If

      If DoCalcDissolvedExternals Then
        Dim DissolvedOutlines As OOCKernel.TORTERIOArray = Nothing
        ' The dissolve criteria are chosen in a fixed order: explicit OOCObjectID list, then
        ' include names, then exclude names, then all attributes of the object.
        If DrawFunc.OOCDrawFuncPropsA.DissolveOOCObjIDs.Trim.Replace(";", "").Length > 0 Then

          Dim DissolveAttributeArr As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
          Dim DissolveAttr() As String = DrawFunc.OOCDrawFuncPropsA.DissolveOOCObjIDs.Trim.Split(";"c)
          For Each DiAttr As String In DissolveAttr
            ' Entries that do not parse to a positive number are skipped, e.g. "12;abc;0;15" keeps
            ' 12 and 15, each in its own single-attribute collection. If none remain, no kernel
            ' call is made and the function returns False without falling back to attribute
            ' matching.
            If Val(DiAttr.Trim) > 0 Then
              Dim DissAttrColl As Collection = New Collection
              Dim DiAttrAttribute As OOCKernel.TORTERIOAttribute = New OOCKernel.TORTERIOAttribute("OOCObjectID", CObj(DiAttr.Trim))
              DissAttrColl.Add(DiAttrAttribute, DiAttrAttribute.Key, Nothing, Nothing)
              'Genaue Attribute übernehmen...
              DissolveAttributeArr.Add(DissAttrColl)
            End If
          Next

          If DissolveAttributeArr IsNot Nothing AndAlso
             DissolveAttributeArr.Count > 0 Then
            DissolvedOutlines = KernelConnDoc.Kernel_GetDisolvedOutlineAttributeAr(KernelGeomObj.Theme.ID,
                                                                                   KernelGeomObj.ExternalID,
                                                                                   DissolveAttributeArr,
                                                                                   True,
                                                                                   ExactChildCheck)
          End If

        Else
          If DrawFunc.OOCDrawFuncPropsA.DissolveIncludeAttNames IsNot Nothing AndAlso
            DrawFunc.OOCDrawFuncPropsA.DissolveIncludeAttNames.Length > 0 Then

            Dim KernelGeomAttrNeeded As New Collection
            ' Names are wrapped in semicolons and upper-cased, so the match is exact and
            ' case-insensitive: "Type" does not match inside "SubType".
            Dim IncludeAttributes As String = (";" & DrawFunc.OOCDrawFuncPropsA.DissolveIncludeAttNames & ";").ToUpper
            For Each KernelGeomAttr As OOCKernel.TORTERIOAttribute In KernelGeomObj.Attributes
              If IncludeAttributes.Contains(";" & KernelGeomAttr.Name.ToUpper & ";") Then
                ' Add with the attribute key throws if two attributes share a key.
                KernelGeomAttrNeeded.Add(KernelGeomAttr, KernelGeomAttr.Key, Nothing, Nothing)
              End If
            Next
            DissolvedOutlines = KernelConnDoc.Kernel_GetDissolvedOutline(KernelGeomObj.Theme.ID,
                                                                         KernelGeomObj.ExternalID,
                                                                         KernelGeomAttrNeeded,
                                                                         True,
                                                                         ExactChildCheck)
          ElseIf DrawFunc.OOCDrawFuncPropsA.DissolveExludeAttNames IsNot Nothing AndAlso
                 DrawFunc.OOCDrawFuncPropsA.DissolveExludeAttNames.Length > 0 Then
            Dim KernelGeomAttrNeeded As New Collection
            ' The exclude list is matched the same way, but here the kept attributes are the ones
            ' not named in it.
            Dim ExcludeAttributes As String = (";" & DrawFunc.OOCDrawFuncPropsA.DissolveExludeAttNames & ";").ToUpper
            For Each KernelGeomAttr As OOCKernel.TORTERIOAttribute In KernelGeomObj.Attributes
              If Not ExcludeAttributes.Contains(";" & KernelGeomAttr.Name.ToUpper & ";") Then
                addAttributeToCollection(KernelGeomAttrNeeded, KernelGeomAttr)
              End If
            Next
            DissolvedOutlines = KernelConnDoc.Kernel_GetDissolvedOutline(KernelGeomObj.Theme.ID,
                                                                         KernelGeomObj.ExternalID,
                                                                         KernelGeomAttrNeeded,
                                                                         True,
                                                                         ExactChildCheck)

          Else
            ' Without any dissolve setting, all attributes of the object must match for neighbours
            ' to be merged.
            DissolvedOutlines = KernelConnDoc.Kernel_GetDissolvedOutline(KernelGeomObj.Theme.ID,
                                                                         KernelGeomObj.ExternalID,
                                                                         KernelGeomObj.Attributes,
                                                                         True,
                                                                         ExactChildCheck)
          End If
        End If

        If DissolvedOutlines IsNot Nothing AndAlso
           DissolvedOutlines.Count > 0 Then

          ' Item 0 holds the outer outline vertices; further items, if any, are islands.
          If CType(DissolvedOutlines.Item(0), OOCKernel.TORTERIOArray).Count > 0 Then

            ' TempStr holds the semicolon-separated hex external IDs of all merged objects; the
            ' ByRef result keeps this hex form.
            RetExternalIDListStr = CType(DissolvedOutlines.Item(0), OOCKernel.TORTERIOArray).TempStr

            Dim RetExternalIDList As String = ""
            If RetExternalIDListStr Is Nothing OrElse RetExternalIDListStr.Trim.Length = 0 Then
              'alles ok
            Else
              Dim BlockExternalIDs() As String = RetExternalIDListStr.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

              If BlockExternalIDs IsNot Nothing AndAlso
                 Not BlockExternalIDs.GetUpperBound(0) < 0 Then

                For I As Integer = 0 To BlockExternalIDs.GetUpperBound(0)
                  ' Each merged ID is recorded in the shared collection, so
                  ' prepareBasePolyDissolved later returns early for those objects under the same
                  ' key.
                  If Not DissolvedHandlesColl.Contains("TORTERIOKey_" & BlockExternalIDs(I)) Then
                    DissolvedHandlesColl.Add(BlockExternalIDs(I), "TORTERIOKey_" & BlockExternalIDs(I))
                  End If
                  ' Converts in place from hex to decimal, e.g. "1A" becomes "26".
                  BlockExternalIDs(I) = CLng("&h" & BlockExternalIDs(I)).ToString
                Next

                RetExternalIDList = Join(BlockExternalIDs, ";")
              End If
            End If
            RetPolys = New Teigha.DatabaseServices.DBObjectCollection
            RetPolysIslands = New Teigha.DatabaseServices.DBObjectCollection
            'Polygone vereinigen... Island auch möglich...
            Dim SimpleOutlinePoly As Teigha.DatabaseServices.Polyline = createPLineFromVertArr(CType(DissolvedOutlines.Item(0), OOCKernel.TORTERIOArray), KernelConnDoc.Tolerance)
            ' 1 is the default sign when no offset is configured.
            OffSetToOuterSign = 1

            Dim Prepare2SideOffset As Boolean = False
            ' The offset sign is only measured when the caller asks for it or an offset distance
            ' or offset attribute is set; island reorientation below depends on this flag.
            If HasToCalcOffsetSign OrElse
               Math.Abs(DrawFunc.OOCDrawFuncPropsA.OffsetDist) > KernelConnDoc.Tolerance OrElse
               DrawFunc.OOCDrawFuncPropsA.OffsetDistAttribute.Trim.Length > 0 Then
              Prepare2SideOffset = True
              OffSetToOuterSign = TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc,
                                                                      SimpleOutlinePoly,
                                                                      cTestOffsetDist)

            End If

            RetPolys = prepareBasePoly_splitPolybyNeighbour(KernelConnDoc,
                                                            KernelGeomObj,
                                                            SimpleOutlinePoly,
                                                            CType(DissolvedOutlines.Item(0), OOCKernel.TORTERIOArray),
                                                            DrawFunc)
            ' The temporary outline is disposed when splitting replaced it with other curves.
            If SimpleOutlinePoly IsNot Nothing AndAlso Not RetPolys.Contains(SimpleOutlinePoly) Then
              SimpleOutlinePoly.Dispose() : SimpleOutlinePoly = Nothing
            End If

            If CalcIslands AndAlso
               DissolvedOutlines.Count > 1 Then
              'Polygone verschieben...
              For I As Integer = 1 To DissolvedOutlines.Count - 1 'Polygon ist immer der erste Eintrag
                Dim SimpleIslandPoly As Teigha.DatabaseServices.Polyline =
                        createPLineFromVertArr(CType(DissolvedOutlines.Item(I), OOCKernel.TORTERIOArray), KernelConnDoc.Tolerance)

                ' An island whose test offset sign differs from the outer outline is rebuilt from
                ' the reversed vertex array. All curves then share one sign, so a single
                ' OffSetToOuterSign works for outline and islands. The reversal changes
                ' DissolvedOutlines in place.
                If Prepare2SideOffset AndAlso
                   OffSetToOuterSign <> TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc,
                                                                                   SimpleIslandPoly,
                                                                                   cTestOffsetDist) Then
                  'Umgekehrte Reihenfolge der Punkte berechnen...
                  SimpleIslandPoly.Dispose() : SimpleIslandPoly = Nothing
                  CType(DissolvedOutlines.Item(I), OOCKernel.TORTERIOArray).Reverse()
                  SimpleIslandPoly = createPLineFromVertArr(CType(DissolvedOutlines.Item(I), OOCKernel.TORTERIOArray), KernelConnDoc.Tolerance)
                End If

                If SimpleIslandPoly IsNot Nothing Then

                  Dim TmpVertArr As OOCKernel.TORTERIOArray = CType(DissolvedOutlines.Item(I), OOCKernel.TORTERIOArray)
                  ' The island gets the outline's merged ID list, so the neighbour lookup in the
                  ' split sees the same set of merged objects.
                  TmpVertArr.TempStr = CType(DissolvedOutlines.Item(0), OOCKernel.TORTERIOArray).TempStr

                  Dim RetIslands As Teigha.DatabaseServices.DBObjectCollection =
                        prepareBasePoly_splitPolybyNeighbour(KernelConnDoc,
                                                             KernelGeomObj,
                                                             SimpleIslandPoly,
                                                             CType(DissolvedOutlines.Item(I), OOCKernel.TORTERIOArray),
                                                             DrawFunc)
                  ' The island polyline is disposed only when the split did not return it itself.
                  If Not RetIslands.Contains(SimpleIslandPoly) Then SimpleIslandPoly.Dispose()
                  ' A returned island curve is dropped when a curve already in RetPolysIslands has
                  ' area and length within cTestOffsetDist of it, and both its start point and its
                  ' mid-parameter point lie within cTestOffsetDist of that curve. Only the first
                  ' accepted copy of each shape is kept.
                  For Each SourceCurve As Teigha.DatabaseServices.Curve In RetIslands
                    Dim AddIsland As Boolean = True
                    If RetPolysIslands.Count > 0 Then
                      For Each PrevCurve As Teigha.DatabaseServices.Curve In RetPolysIslands
                        If Math.Abs(SourceCurve.Area - PrevCurve.Area) < cTestOffsetDist AndAlso
                           Math.Abs(SourceCurve.GetDistanceAtParameter(SourceCurve.EndParam) -
                                    PrevCurve.GetDistanceAtParameter(PrevCurve.EndParam)) < cTestOffsetDist Then
                          Dim TestPoint1 As Teigha.Geometry.Point3d = SourceCurve.StartPoint
                          If PrevCurve.GetClosestPointTo(TestPoint1, False).DistanceTo(TestPoint1) < cTestOffsetDist Then
                            Dim TestPoint2 As Teigha.Geometry.Point3d = SourceCurve.GetPointAtParameter(SourceCurve.EndParam / 2)
                            If PrevCurve.GetClosestPointTo(TestPoint2, False).DistanceTo(TestPoint2) < cTestOffsetDist Then
                              AddIsland = False
                            End If
                          End If
                        End If
                      Next
                    End If
                    If AddIsland Then
                      RetPolysIslands.Add(SourceCurve)
                    End If
                  Next
                End If
              Next
            End If
            ' True only when splitting left at least one outline piece.
            prepareBasePolyDissolved = RetPolys.Count > 0
          End If
        End If
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns the drawable pieces of SourcePoly. If the draw function does not depend on neighbours,
  ''' or the drawing info flag OOCCalcNeighbourDependingDispReps is False, the collection just holds
  ''' SourcePoly, which callers use to decide whether to dispose it.
  ''' </summary>
  Private Shared Function prepareBasePoly_splitPolybyNeighbour(ByRef KernelConnDoc As OOC.OOCAcad.OOCKernelConnDoc,
                                                               ByRef KernelGeomObj As OOC.OOCKernel.OOCGeom.OOCGeomBase,
                                                               ByRef SourcePoly As Teigha.DatabaseServices.Curve,
                                                               ByRef Vertizes As OOC.OOCKernel.TORTERIOArray,
                                                               ByRef DrawFunc As OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc) As Teigha.DatabaseServices.DBObjectCollection

    Dim RetColl As New Teigha.DatabaseServices.DBObjectCollection()


    If DrawFunc.isNeighbourDepending AndAlso
       CType(KernelConnDoc.OOCDrawingInfo.Item("OOCCalcNeighbourDependingDispReps"), Boolean) Then

      Dim KernelVertizesWithNeighbourInfo As OOC.OOCKernel.TORTERIOArray = Nothing

      'Array mit Vertizes auf dem berechnet wird... reicht erstmal so...
      Dim ExternalIDList As String = KernelGeomObj.ExternalID.ToString
      If Vertizes Is Nothing Then
        ' Without an explicit vertex array, the object's own vertices are used.
        KernelVertizesWithNeighbourInfo = KernelConnDoc.Kernel_GetNeighboursAlongPoly(KernelGeomObj.Theme,
                                                                                      KernelGeomObj.Vertizes,
                                                                                      ExternalIDList)
      Else
        If Vertizes.TempStr IsNot Nothing AndAlso Vertizes.TempStr.Trim.Length > 0 Then
          Dim ExternalIDs() As String = Vertizes.TempStr.Split(";"c)
          For I As Integer = 0 To ExternalIDs.GetUpperBound(0)
            Dim ExternalID As String = ExternalIDs(I)
            If ExternalID.Trim.Length > 0 Then
              ExternalIDList &= ";" & CLng("&h" & ExternalID.Trim).ToString
            End If
          Next
        End If
        KernelVertizesWithNeighbourInfo = KernelConnDoc.Kernel_GetNeighboursAlongPoly(KernelGeomObj.Theme,
                                                                                      Vertizes,
                                                                                      ExternalIDList)
      End If

      ' The first split removes segments bordering neighbours whose OOCObjectID is in the first
      ' hashtable.
      Dim SplittedPolys As Teigha.DatabaseServices.DBObjectCollection = prepareBasePoly_splitPolybyNeighbourOOCObjectID(KernelConnDoc,
                                                                                                                                 KernelGeomObj.Theme,
                                                                                                                                 SourcePoly,
                                                                                                                                 KernelVertizesWithNeighbourInfo,
                                                                                                                                 DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable)

      ' When a second hashtable of hidden OOCObjectIDs is set, each piece is split again by the
      ' kernel and only the kernel's results are returned.
      If SplittedPolys IsNot Nothing AndAlso
         SplittedPolys.Count > 0 AndAlso
         DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2 IsNot Nothing AndAlso
         DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2.Count > 0 Then

        'Restliche Splitposition rausrechnen
        For Each SplPoly As Teigha.DatabaseServices.Polyline In SplittedPolys

          Dim SplitResult As Teigha.DatabaseServices.DBObjectCollection =
              KernelConnDoc.Kernel_SplitPolybyNeighbour(SplPoly,
                                                        DrawFunc,
                                                        ExternalIDList)
          If SplitResult IsNot Nothing AndAlso SplitResult.Count > 0 Then
            For Each SingleCurve As Teigha.DatabaseServices.Curve In SplitResult
              RetColl.Add(SingleCurve)
            Next
          End If
        Next
      Else
        For Each SplitCurve As Teigha.DatabaseServices.Curve In SplittedPolys
          ' A polyline with a single vertex has EndParam 0, so only pieces with at least one
          ' segment are kept and the rest are disposed.
          If SplitCurve.EndParam > 0 Then 'Sollte prüfung auf mehr als einen Punkt ersetzen...
            RetColl.Add(SplitCurve)
          Else
            SplitCurve.Dispose() : SplitCurve = Nothing
          End If
        Next
      End If
    Else
      RetColl.Add(SourcePoly)
    End If


    prepareBasePoly_splitPolybyNeighbour = RetColl
  End Function

  ''' <summary>
  ''' Splits SourcePoly into the runs of segments whose neighbour is not listed in
  ''' OOCObjIDsNeighboursNoDispRep. Each kernel vertex's TempStr holds the decimal external ID of
  ''' the neighbour along the segment that starts there.
  ''' </summary>
  Private Shared Function prepareBasePoly_splitPolybyNeighbourOOCObjectID(ByRef KernelConnDoc As OOC.OOCAcad.OOCKernelConnDoc,
                                                               ByRef Theme As OOC.OOCKernel.cOOCTheme,
                                                               ByRef SourcePoly As Teigha.DatabaseServices.Curve,
                                                               ByRef KernelVertizes As OOC.OOCKernel.TORTERIOArray,
                                                               ByRef OOCObjIDsNeighboursNoDispRep As Hashtable) As Teigha.DatabaseServices.DBObjectCollection

    Dim RetColl As New Teigha.DatabaseServices.DBObjectCollection()


    ' Entrys pairs each point with whether the segment starting at it is drawn.
    Dim Entrys As New Collection
    'Liste aufbauen mit Punkten und ob sichtbar oder nicht
    Dim NewRing As Boolean = True
    Dim FirstPoint As Boolean = True
    Dim LastExternalID As Long = -1
    Dim LastOOCObjectID As Long = -1
    Dim LastVisible As Boolean = True
    Dim AtLeastOneInvisible As Boolean = False
    For Each KPnt As OOCKernel.OOCGeom.OOCGeomBaseXYZR In KernelVertizes
      If KPnt.TempStr IsNot Nothing AndAlso KPnt.TempStr.Length > 0 Then
        Dim externalID As Long = CLng(KPnt.TempStr)

        ' Consecutive vertices with the same external ID reuse the last OOCObjectID instead of
        ' querying the kernel again; a failed lookup gives -1.
        Dim OOCObjID As Long = CLng(IIf(externalID = LastExternalID, LastOOCObjectID, getOOCObjectIDFromExternalID(KernelConnDoc, Theme, externalID)))

        If FirstPoint Then
          ' Hashtable keys are decimal OOCObjectID strings.
          NewRing = Not OOCObjIDsNeighboursNoDispRep.ContainsKey(OOCObjID.ToString)
          Entrys.Add(New PntVisibleStart(New Teigha.Geometry.Point3d(KPnt.X, KPnt.Y, KPnt.Z),
                                         NewRing),
                                         Nothing, Nothing, Nothing)
          FirstPoint = False
          LastVisible = NewRing
          If Not NewRing Then
            AtLeastOneInvisible = True
          End If
        Else
          Dim ThisVisible As Boolean
          ' Same OOCObjectID as the previous vertex means the same visibility, so no hashtable
          ' lookup is needed.
          If OOCObjID = LastOOCObjectID Then
            ThisVisible = LastVisible
          Else
            ThisVisible = Not OOCObjIDsNeighboursNoDispRep.ContainsKey(OOCObjID.ToString)
          End If
          Entrys.Add(New PntVisibleStart(New Teigha.Geometry.Point3d(KPnt.X, KPnt.Y, KPnt.Z),
                                         ThisVisible),
                                         Nothing, Nothing, Nothing)
          If Not ThisVisible Then
            AtLeastOneInvisible = True
          End If
          LastVisible = ThisVisible
        End If
        LastExternalID = externalID
        LastOOCObjectID = OOCObjID
      Else
        ' A vertex without neighbour information is visible and clears both caches, so the next
        ' vertex is looked up again.
        LastVisible = True
        Entrys.Add(New PntVisibleStart(New Teigha.Geometry.Point3d(KPnt.X, KPnt.Y, KPnt.Z), LastVisible), Nothing, Nothing, Nothing)
        FirstPoint = False
        LastExternalID = -1
        LastOOCObjectID = -1
      End If
    Next

    ' Walks the entries and starts a polyline at each visible point. An invisible point is
    ' appended as the last vertex and closes the current piece. Example: A, B visible, C, D
    ' hidden, E, F visible gives A-B-C and E-F; segments C-D and D-E are dropped. Z values are
    ' dropped because vertices are 2D.
    If AtLeastOneInvisible Then
      'PolyIcht erzeugen mit allen sichtbaren Punkten...
      Dim thisPLine As Teigha.DatabaseServices.Polyline = Nothing
      Dim VertexCount As Integer = 0
      For Each PntS As PntVisibleStart In Entrys
        If PntS.VisibleStart Then
          If thisPLine Is Nothing Then
            thisPLine = New Teigha.DatabaseServices.Polyline
            VertexCount = 0
          End If
          thisPLine.AddVertexAt(VertexCount, New Teigha.Geometry.Point2d(PntS.Pnt.X, PntS.Pnt.Y), 0, 0, 0)
          VertexCount += 1
        Else
          If thisPLine IsNot Nothing Then
            thisPLine.AddVertexAt(VertexCount,
                                     New Teigha.Geometry.Point2d(PntS.Pnt.X, PntS.Pnt.Y), 0, 0, 0)
            RetColl.Add(thisPLine)
            thisPLine = Nothing
          End If
        End If
      Next
      'die ersten und letzten Punkte gleich sind...
      If thisPLine IsNot Nothing Then
        ' A trailing piece with only one vertex has no segment and is disposed.
        If thisPLine.NumberOfVertices > 1 Then
          'Letztes Segment hinzufügen
          RetColl.Add(thisPLine)
        Else
          thisPLine.Dispose()
        End If
        thisPLine = Nothing
      End If
      If RetColl.Count > 0 Then
        Dim FirstPline As Teigha.DatabaseServices.Polyline = CType(RetColl.Item(0), Teigha.DatabaseServices.Polyline)
        Dim LastPLine As Teigha.DatabaseServices.Polyline = CType(RetColl.Item(RetColl.Count - 1), Teigha.DatabaseServices.Polyline)
        ' If the first piece starts where the last one ends, the ring wraps around and the two are
        ' one run.
        If FirstPline.StartPoint.DistanceTo(LastPLine.EndPoint) < KernelConnDoc.Tolerance Then
          '1. und letze Linie verbinden und Remove erster Punkt
          If RetColl.Count > 1 Then
            'verbinden
            Dim LastPoints As New Teigha.Geometry.Point3dCollection
            LastPLine.GetStretchPoints(LastPoints)
            ' Vertices of the last piece except its final one, which equals the first piece's
            ' start, are inserted at index 0 from back to front to keep their order. Last P, Q, R
            ' gives P, Q, followed by the first piece.
            For I As Integer = LastPoints.Count - 2 To 0 Step -1
              Dim LastPoint As Teigha.Geometry.Point3d = LastPoints.Item(I)
              FirstPline.AddVertexAt(0, New Teigha.Geometry.Point2d(LastPoint.X, LastPoint.Y), 0, 0, 0)
            Next
            LastPLine.Dispose()
            RetColl.RemoveAt(RetColl.Count - 1)
          Else
            ' A single piece that meets itself has a duplicated closing vertex; it is removed and
            ' the polyline is marked Closed. With two or fewer vertices nothing drawable remains,
            ' so the piece is discarded.
            If FirstPline.NumberOfVertices > 2 Then
              FirstPline.RemoveVertexAt(FirstPline.NumberOfVertices - 1)
              FirstPline.Closed = True
            Else
              RetColl.Remove(FirstPline)
              FirstPline.Dispose()
            End If
          End If
        End If
      End If
    Else
      ' Collection is 1-based, so Item(1) is the first vertex. Without hidden segments the source
      ' curve is returned unchanged.
      If CType(Entrys.Item(1), PntVisibleStart).VisibleStart Then
        RetColl.Add(SourcePoly)
      End If
    End If

    Return RetColl
  End Function

  ''' <summary>
  ''' Sums trapezoids between consecutive edges and the X axis, closing from the last to the first
  ''' point. For (0,0), (1,0), (1,1), (0,1) the terms are 0, 0, -1 and 0, so the sum is -1 and the
  ''' result is True. One vertex gives 0 and False.
  ''' </summary>
  Private Shared Function getClockWise(ByRef Vertizes As Teigha.Geometry.Point3dCollection) As Boolean
    'https://de.wikipedia.org/wiki/Geometrischer_Schwerpunkt
    'if signedarea > 0, countercw
    'if signedarea < 0, cw
    'A = 0.5 *(x1y2 - x2y1 + x2y3 - x3y2 + ... + xny1 - x1yn)
    Dim Summe As Double = 0
    For I As Integer = 0 To Vertizes.Count - 2
      Summe += (Vertizes.Item(I + 1).X - Vertizes.Item(I).X) * (Vertizes.Item(I + 1).Y + Vertizes.Item(I).Y) / 2
    Next
    Summe += (Vertizes.Item(0).X - Vertizes.Item(Vertizes.Count - 1).X) * (Vertizes.Item(0).Y + Vertizes.Item(Vertizes.Count - 1).Y) / 2

    Return Summe < 0
  End Function

  ''' <summary>
  ''' Returns the OOCObjectID attribute of the kernel object with this external ID. It returns -1
  ''' when no object is found or when reading or converting the attribute throws.
  ''' </summary>
  Private Shared Function getOOCObjectIDFromExternalID(ByRef KernelConnDoc As OOC.OOCAcad.OOCKernelConnDoc,
                                                       ByRef Theme As OOC.OOCKernel.cOOCTheme,
                                                       ExternalID As Long) As Long
    Dim RetVal As Long = -1

    Try
      Dim KernelObj As OOCKernel.OOCGeom.OOCGeomBase = CType(KernelConnDoc.Kernel_GetObjectByExternalID(Theme, ExternalID), OOCKernel.OOCGeom.OOCGeomBase)
      If KernelObj IsNot Nothing Then
        RetVal = CLng(CType(KernelObj.Attributes.Item("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString)
      End If
    Catch ex As System.Exception
      RetVal = -1
    End Try

    Return RetVal
  End Function

End Class
