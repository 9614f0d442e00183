' Derives terrain-model (DGM) entities from a named base DGM in the drawing for one kernel
' geometry object, then adds them to model space and wraps each in an OOCGeomInfo. Both functions
' follow the same path: check that 3D display representations are to be updated, that DGM support
' is on and that boundary curves exist; look up the base DGM by the name stored in the drawing
' info; turn configured settings into numbers, either literally or through the kernel's formula
' evaluator; call an HMap routine; then post-process every returned entity identically. All work
' runs in the caller's transaction, and failures are reported through TORTERIOMessaging rather
' than thrown out of the Try block.
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel

Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime


Partial Public Class OOCDrawFunc

#Region "Draw-Funktionen"

    ''' <summary>
    ''' Cuts or copies the base DGM along BasePolys and BasePolysIslands and returns one OOCGeomInfo
    ''' per resulting entity. DgmRemoveInsideData selects DGMCreateFromBoundaries or
    ''' DGMCopyAndSplit, and DgmExpToFaces selects the face or polyline/region variant, giving four
    ''' calls that pass the same "TORTERIOOoCBorder" string and the same move-up offset.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_DgmSplit(ByRef KernelConnDoc As OOCKernelConnDoc, _
                            ByRef TrAct As Transaction, _
                            ByRef GisGeomInfo As OOCGeomInfo, _
                            ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                            ByRef DispRepInfo As LstItemDispRep, _
                            ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA, _
                            ByRef BasePolys As DBObjectCollection, _
                            ByRef BasePolysIslands As DBObjectCollection, _
                            ByRef OffSetToOuterSign As Double, _
                            ByRef PolyInsideStr As String, _
                            ByVal DrawFuncID As Integer) As Microsoft.VisualBasic.Collection

        ' Created up front so the caller always gets a collection, which is empty when the guard
        ' fails, no base DGM is found or an error occurs before the first entity is added.
        Dim ResultCol As New Microsoft.VisualBasic.Collection
        Dim dbObjFilterValue As Object = Nothing
        Dim tmpPcol As Point3dCollection = Nothing
        Dim msModel As BlockTableRecord = Nothing

        'prüfen, ob ein BasisDGM existiert und abgeleitete DGM-Objekte erstellen/aktualisieren:
        If CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) = True AndAlso KernelConnDoc.DgmEnabled = True AndAlso _
                        Not BasePolys Is Nothing AndAlso BasePolys.Count > 0 Then

            ' Reached only if OOCUpdate3DDispReps converts to True, DgmEnabled is set and at least
            ' one boundary exists. The CBool conversion happens before this Try, so a value that
            ' cannot be converted raises its exception to the caller instead of being logged.
            Try

                'Check: Base-DGM vorhanden?:
                Dim tmpDgmName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString
                Dim dgmBaseID As ObjectId = ObjectId.Null
                If Not tmpDgmName Is Nothing AndAlso tmpDgmName.Length > 0 Then
                    ' An empty or missing DGM name skips the lookup silently, with no message and
                    ' an empty result.
                    dgmBaseID = HMap.HMapDGM.getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, tmpDgmName)

                    ' An invalid ID means no base DGM of that name exists; this is reported at the
                    ' Else branch below.
                    If dgmBaseID.IsValid = True Then
                        Dim dgmBaseDb As DBObject = TrAct.GetObject(dgmBaseID, OpenMode.ForRead)

                        'abgeleitete Objekte aus dem Basis-DGM:
                        Dim NewObjects As DBObjectCollection = Nothing
                        ' Stays 0, meaning no vertical shift, when DgmMoveUpStr is Nothing or only
                        ' whitespace.
                        Dim DbObjsMoveUp As Double = 0

                        'falls die Verschiebung als "Formula" angegeben wurde, wird sie für das DGM "ausgewertet":
                        If Not OOCDrawFuncPropsA.DgmMoveUpStr Is Nothing AndAlso OOCDrawFuncPropsA.DgmMoveUpStr.Trim.Length > 0 Then
                            Dim tmpStr As String = OOCDrawFuncPropsA.DgmMoveUpStr
                            If tmpStr.IndexOf("=") >= 0 Then
                                ' The substring starts at the "=" itself, so the evaluator
                                ' receives the formula with its leading "=". For example,
                                ' "Hoehe=1,5" passes "=1,5", and the evaluator's result is parsed
                                ' with Val.
                                Dim tmpStr2 As String = tmpStr.Substring(tmpStr.IndexOf("="))
                                DbObjsMoveUp = Val(KernelConnDoc.Kernel_FormulaEval(tmpStr2, KernelGeomObj.Attributes, , DispRepInfo.DrawScale).Replace(",", "."))
                            Else
                                ' Comma becomes a period because Val only accepts "." as decimal
                                ' separator: "0,25" becomes "0.25" and gives 0.25, whereas
                                ' Val("0,25") would stop at the comma and give 0. Text that is not
                                ' a number gives 0.
                                DbObjsMoveUp = Val(tmpStr.Replace(",", "."))
                            End If
                        End If

                        If OOCDrawFuncPropsA.DgmRemoveInsideData = True Then
                            ' The face variant uses the fixed name DgmDestName & "_Temp"; the
                            ' other branch appends the entity handle in hex, for example
                            ' "Gelaende" with ExternalID 255 gives "Gelaende_FF".
                            If OOCDrawFuncPropsA.DgmExpToFaces = True Then
                                'ein temporäres 3D-DGM erstellen
                                NewObjects = HMap.HMapDGM.DGMCreateFromBoundaries(TrAct, KernelConnDoc.AcadDoc, dgmBaseDb, OOCDrawFuncPropsA.DgmDestName & "_Temp", _
                                BasePolys, BasePolysIslands, "TORTERIOOoCBorder", True, True, DbObjsMoveUp)
                            Else
                                'als 3D-Polyline oder Region:
                                NewObjects = HMap.HMapDGM.DGMCreateFromBoundaries(TrAct, KernelConnDoc.AcadDoc, dgmBaseDb, OOCDrawFuncPropsA.DgmDestName & "_" & Hex(KernelGeomObj.ExternalID), _
                                BasePolys, BasePolysIslands, "TORTERIOOoCBorder", False, True, DbObjsMoveUp)
                            End If
                        Else
                            'ohne Extrudierte Inhalte:
                            If OOCDrawFuncPropsA.DgmExpToFaces = True Then
                                'ein temporäres 3D-DGM erstellen
                                NewObjects = HMap.HMapDGM.DGMCopyAndSplit(TrAct, KernelConnDoc.AcadDoc, dgmBaseDb, OOCDrawFuncPropsA.DgmDestName & "_Temp_" & Hex(KernelGeomObj.ExternalID), _
                                                BasePolys, BasePolysIslands, "TORTERIOOoCBorder", True, True, DbObjsMoveUp, True)
                            Else
                                'als 3D-Polyline oder Region:
                                NewObjects = HMap.HMapDGM.DGMCopyAndSplit(TrAct, KernelConnDoc.AcadDoc, dgmBaseDb, OOCDrawFuncPropsA.DgmDestName & "_" & Hex(KernelGeomObj.ExternalID), _
                                                BasePolys, BasePolysIslands, "TORTERIOOoCBorder", False, True, DbObjsMoveUp, True)
                            End If
                        End If


                        ' Nothing or an empty collection from the HMap call counts as a failure
                        ' and is only logged; ResultCol stays empty.
                        If Not NewObjects Is Nothing AndAlso NewObjects.Count > 0 Then

                            Dim NewGeomInfoClone As OOCGeomInfo = Nothing

                            ' Each item is cast to Entity; a non-entity item would throw
                            ' InvalidCastException, which lands in the Catch, while entries
                            ' already added to ResultCol are still returned.
                            For Each tmpObj As Entity In NewObjects
                                ' An invalid BlockId means the entity is not yet owned by any
                                ' block, so it must be appended here; entities the HMap routine
                                ' already placed in a block are only post-processed.
                                If tmpObj.BlockId.IsValid = False Then
                                    If msModel Is Nothing Then
                                        ' Model space is opened for write only once, on the first
                                        ' unowned entity, and then reused for the rest of the
                                        ' loop.
                                        msModel = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDoc.Database, OpenMode.ForWrite)
                                    End If
                                    msModel.AppendEntity(tmpObj)
                                    ' Registering with the transaction after AppendEntity lets the
                                    ' entity be committed or rolled back with the caller's
                                    ' transaction.
                                    TrAct.AddNewlyCreatedDBObject(tmpObj, True)
                                End If

                                ' Properties and draw order are applied after the entity is in the
                                ' database, so both see a database-resident object.
                                Call OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, tmpObj, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                Call OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, tmpObj, OOCDrawFuncPropsA)

                                Dim bKeepObjDontModifyPL As Boolean = False

                                ' A clone is taken per entity, so each result entry carries its
                                ' own AcadEnt, display-representation ID, display type DISP_Geom
                                ' and final draw order.
                                NewGeomInfoClone = GisGeomInfo.Clone
                                NewGeomInfoClone.AcadEnt = tmpObj
                                NewGeomInfoClone.OOCDispRepID = CInt(DispRepInfo.ID)
                                NewGeomInfoClone.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                NewGeomInfoClone.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                ' Runs after all fields above are set, so it works on the
                                ' completed clone.
                                Call NewGeomInfoClone.setOOCGeomInfo_OOCInfoAll(TrAct)
                                Call ResultCol.Add(NewGeomInfoClone, , , )

                            Next

                        Else
                            Call TORTERIOMessaging.MessageAdd2("Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID))
                        End If

                    Else
                        ' Reports a DGM name that is set but does not resolve to an object in the
                        ' drawing.
                        Call TORTERIOMessaging.MessageAdd2("Kein Basisgelände gefunden zur Erstellung eines abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID))
                    End If

                End If

            Catch ex As Exception
                ' Any exception from lookup, evaluation, the HMap call or post-processing ends the
                ' work here and is logged with the entity handle in hex.
                Call TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), ex)
            Finally
                If Not tmpPcol Is Nothing Then
                    tmpPcol.Dispose()
                    tmpPcol = Nothing
                End If
            End Try


        End If

        'Ergebnis zurückgeben:
        Return ResultCol

    End Function

    ''' <summary>
    ''' Builds a grading object that runs from the first boundary curve down or up to the base DGM,
    ''' using a target height, a height mode and a slope value from the draw-function properties,
    ''' and returns one OOCGeomInfo per created entity. Formulas are evaluated with DispRepScale
    ''' rather than DispRepInfo.DrawScale.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_DgmGrading(ByRef KernelConnDoc As OOCKernelConnDoc, _
                            ByRef TrAct As Transaction, _
                            ByRef GisGeomInfo As OOCGeomInfo, _
                            ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                            ByRef DispRepInfo As LstItemDispRep, _
                            ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA, _
                            ByRef BasePolys As DBObjectCollection, _
                            ByRef BasePolysIslands As DBObjectCollection, _
                            ByRef OffSetToOuterSign As Double, _
                            ByRef PolyInsideStr As String, _
                            ByVal DrawFuncID As Integer, ByVal DispRepScale As Double) As Microsoft.VisualBasic.Collection

        Dim ResultCol As New Microsoft.VisualBasic.Collection
        Dim dbObjFilterValue As Object = Nothing
        Dim tmpPcol As Point3dCollection = Nothing
        Dim msModel As BlockTableRecord = Nothing

        'prüfen, ob ein BasisDGM existiert und Gradeobjekte erstellen/aktualisieren:
        If CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) = True AndAlso KernelConnDoc.DgmEnabled = True AndAlso _
                        Not BasePolys Is Nothing AndAlso BasePolys.Count > 0 Then

            Try

                'Check: Base-DGM vorhanden?:
                Dim tmpDgmName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString
                Dim dgmBaseID As ObjectId = ObjectId.Null
                If Not tmpDgmName Is Nothing AndAlso tmpDgmName.Length > 0 Then
                    dgmBaseID = HMap.HMapDGM.getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, tmpDgmName)

                    If dgmBaseID.IsValid = True Then
                        Dim dgmBaseDb As DBObject = TrAct.GetObject(dgmBaseID, OpenMode.ForRead)

                        'Objekte aus dem Basis-DGM:
                        Dim dbObjCol As DBObjectCollection = Nothing

                        'Grade-Objekt erstellen

                        Dim DestHeightType As HMap.HMapDGMGradingObj.DestHeightType = HMap.HMapDGMGradingObj.DestHeightType.Absolut
                        ' Text is not checked for Nothing here; a missing setting raises
                        ' NullReferenceException at IndexOf, which the Catch logs.
                        Dim DestHeightTypeStr As String = OOCDrawFuncPropsA.DgmGradingDestHeightType
                        If DestHeightTypeStr.IndexOf("=") >= 0 Then
                            Dim tmpStr2 As String = DestHeightTypeStr.Substring(DestHeightTypeStr.IndexOf("="))
                            DestHeightTypeStr = KernelConnDoc.Kernel_FormulaEval(tmpStr2, KernelGeomObj.Attributes, , DispRepScale).Replace(",", ".")
                        End If

                        ' Matching is case-insensitive through ToUpper: "höchster Punkt" becomes
                        ' "HÖCHSTER PUNKT" and selects RelToTopPoint, anything containing "TIEF"
                        ' selects RelToBottomPoint, and all other text keeps Absolut. "HÖCH" is
                        ' tested first, so text containing both words picks the top point.
                        If DestHeightTypeStr.ToUpper Like "*HÖCH*" Then
                            DestHeightType = HMap.HMapDGMGradingObj.DestHeightType.RelToTopPoint
                        ElseIf DestHeightTypeStr.ToUpper Like "*TIEF*" Then
                            DestHeightType = HMap.HMapDGMGradingObj.DestHeightType.RelToBottomPoint
                        End If

                        Dim DgmGradingDestHeightStr As String = OOCDrawFuncPropsA.DgmGradingDestHeightStr
                        Dim DestHeight As Double
                        ' Same literal-or-formula rule as the height type, but the result is
                        ' parsed with Val, so "12,5" gives 12.5 and non-numeric text gives 0.
                        If DgmGradingDestHeightStr.IndexOf("=") >= 0 Then
                            Dim tmpStr2 As String = DgmGradingDestHeightStr.Substring(DgmGradingDestHeightStr.IndexOf("="))
                            DestHeight = Val(KernelConnDoc.Kernel_FormulaEval(tmpStr2, KernelGeomObj.Attributes, , DispRepScale).Replace(",", "."))
                        Else
                            DestHeight = Val(DgmGradingDestHeightStr.Replace(",", "."))
                        End If

                        Dim DgmGradingNeigungStr As String = OOCDrawFuncPropsA.DgmGradingNeigungStr
                        Dim NeigungAdd As Double
                        If DgmGradingNeigungStr.IndexOf("=") >= 0 Then
                            Dim tmpStr2 As String = DgmGradingNeigungStr.Substring(DgmGradingNeigungStr.IndexOf("="))
                            ' A formula such as "Neigung=1,5" passes "=1,5" to the evaluator; the
                            ' returned text is turned into a number with Val after replacing
                            ' commas.
                            NeigungAdd = Val(KernelConnDoc.Kernel_FormulaEval(tmpStr2, KernelGeomObj.Attributes, , DispRepScale).Replace(",", "."))
                        Else
                            NeigungAdd = Val(DgmGradingNeigungStr.Replace(",", "."))
                        End If

                        ' The two calls differ only in the final argument, which follows
                        ' DgmExpToFaces; both use the fixed name DgmDestName & "_Temp".
                        If OOCDrawFuncPropsA.DgmExpToFaces = True Then
                            dbObjCol = HMap.HMapDGMGradingObj.createDtmGradeObj( _
                                                                            TrAct, KernelConnDoc.AcadDoc, _
                                                                            dgmBaseDb.ObjectId, CType(BasePolys(0), Curve), _
                                                                            OOCDrawFuncPropsA.DgmDestName & "_Temp", _
                                                                            NeigungAdd, DestHeight, DestHeightType, _
                                                                            True)
                        Else
                            dbObjCol = HMap.HMapDGMGradingObj.createDtmGradeObj( _
                                                                            TrAct, KernelConnDoc.AcadDoc, _
                                                                            dgmBaseDb.ObjectId, CType(BasePolys(0), Curve), _
                                                                            OOCDrawFuncPropsA.DgmDestName & "_Temp", _
                                                                            NeigungAdd, DestHeight, DestHeightType, _
                                                                            False)

                        End If

                        If Not dbObjCol Is Nothing AndAlso dbObjCol.Count > 0 Then

                            Dim NewGeomInfoClone As OOCGeomInfo = Nothing

                            For Each tmpObj As Entity In dbObjCol
                                ' Here residency in the transaction decides whether the entity
                                ' still has to be appended, unlike the BlockId test in the split
                                ' function.
                                If tmpObj.IsTransactionResident = False Then
                                    If msModel Is Nothing Then
                                        ' Model space is taken from AcadDocDB here, whereas the
                                        ' split function uses AcadDoc.Database.
                                        msModel = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)
                                    End If
                                    msModel.AppendEntity(tmpObj)
                                    TrAct.AddNewlyCreatedDBObject(tmpObj, True)
                                End If

                                Call OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, tmpObj, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                Call OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, tmpObj, OOCDrawFuncPropsA)

                                Dim bKeepObjDontModifyPL As Boolean = False

                                NewGeomInfoClone = GisGeomInfo.Clone
                                NewGeomInfoClone.AcadEnt = tmpObj
                                NewGeomInfoClone.OOCDispRepID = CInt(DispRepInfo.ID)
                                NewGeomInfoClone.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                NewGeomInfoClone.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                Call NewGeomInfoClone.setOOCGeomInfo_OOCInfoAll(TrAct)
                                Call ResultCol.Add(NewGeomInfoClone, , , )

                            Next

                        Else
                            ' Raised when createDtmGradeObj returns Nothing or an empty
                            ' collection; the message text is the same as in the split function.
                            Call TORTERIOMessaging.MessageAdd2("Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID))
                        End If

                    Else
                        Call TORTERIOMessaging.MessageAdd2("Kein Basisgelände gefunden zur Erstellung eines abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID))
                    End If

                End If

            Catch ex As Exception
                ' Any exception, including failed casts or formula evaluation, is logged with the
                ' handle in hex, and the entries collected so far are returned.
                Call TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), ex)
            Finally
                If Not tmpPcol Is Nothing Then
                    tmpPcol.Dispose()
                    tmpPcol = Nothing
                End If
            End Try


        End If

        'Ergebnis zurückgeben:
        Return ResultCol

    End Function

#End Region

End Class
