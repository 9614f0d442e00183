' Draws one kernel geometry object into the drawing, once for each draw function configured for
' its object type. The object's ID attribute selects its configuration entry. A draw function runs
' only when it is not erased, matches the neighbour-dependence request, has a display mode that is
' active or listed in the create filter, and passes any filter formula. Each function name is
' dispatched to a preparer (prepareBasePoly, prepareBasePolyDissolved or prepareAnnotations) and
' then to a matching OOCDrawObjectSingle_ drawer. The created items are stamped with display mode
' and draw function IDs and returned together. The per-function collections in
' KernelConnDoc.pGeomDrawDoneHandles and the getAnnoByPolygon_whenNotGisControlled flag hold state
' that other calls share.
Imports TORTERIO.TORTERIOAcadConn

Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.BoundaryRepresentation

Partial Public Class OOCDrawFunc
    ''' <summary>
    ''' Returns every OOCGeomInfo created for KernelGeomObj by all draw functions that ran, in
    ''' configuration order; the collection is empty when nothing was drawn. With
    ''' NeighbourDependingOnly True, only draw functions flagged as neighbour-depending are run;
    ''' with False, all of them are. TrAct is the open transaction that new entities are added to,
    ''' and KernelConnDoc supplies configuration, drawing info, filters and the shared per-function
    ''' collections.
    ''' </summary>
    Friend Shared Function OOCDrawObjectSingle(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                    ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                                    ByRef MsgID As OOCKernel.OOCKernelMessage, _
                                                    ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                    ByVal NeighbourDependingOnly As Boolean) As Microsoft.VisualBasic.Collection
        ' Created before error handling starts and returned at the end, so callers get a
        ' collection, possibly empty, rather than Nothing.
        Dim AcadGeomInfos_all As New Microsoft.VisualBasic.Collection
        ' From here on a failing statement is skipped and execution goes on with the next one. For
        ' example, if the configuration lookup below fails, OOCObject keeps its initial Nothing
        ' and the "Unknown OOCObjectID" message is logged together with Err.
        On Error Resume Next
        Dim bCreate As Boolean = True
        If bCreate And Not (KernelGeomObj Is Nothing) Then
            ' The object ID attribute value, as a string, is the key into the configuration's
            ' object collection.
            Dim ObjectCode As String = CType(KernelGeomObj.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString
            Dim OOCObject As OOCConfig.OOCConfigData.OOCObject = CType(KernelConnDoc.pOOCConfigData.OOCObjectColl(ObjectCode), OOCConfig.OOCConfigData.OOCObject)
            ' Resolves the drawing entity whose handle is stored in KernelGeomObj.ExternalID. Its
            ' OOCGeomInfo supplies the attributes, kernel points, ExternalID and configured object
            ' that the draw branches below read.
            Dim AcadGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcTools.getObjectIDByHandle(KernelConnDoc.AcadDocDB, KernelGeomObj.ExternalID), TrAct)
            If Not (OOCObject Is Nothing) Then
                If Not (OOCObject.OOCDrawFuncColl Is Nothing) Then
                    ' Each draw function is judged on its own, so one geometry object can produce
                    ' entities for several display modes and several draw functions.
                    For Each objOOCObjectDrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl()
                        ' Erased draw functions are always skipped. The neighbour test lets a
                        ' function through when it is neighbour-depending, or when the caller did
                        ' not ask for neighbour-depending ones only.
                        If Not objOOCObjectDrawFunc.IsErased AndAlso (objOOCObjectDrawFunc.isNeighbourDepending OrElse Not NeighbourDependingOnly) Then
                            ' True when the draw function's display mode ID appears in
                            ' pDispRepCreateFilter. For example, with the filter {3, 7} and a
                            ' display mode ID of 7, it becomes True, and the mode is drawn even
                            ' when it is inactive.
                            Dim DispRepCreate As Boolean = False
                            ' GetUpperBound(0) is -1 for an empty array, so an empty filter forces
                            ' no display mode and only active modes are drawn.
                            If KernelConnDoc.pDispRepCreateFilter.GetUpperBound(0) >= 0 Then
                                For intCount As Integer = 0 To KernelConnDoc.pDispRepCreateFilter.GetUpperBound(0)
                                    ' The search stops at the first matching entry, so duplicate
                                    ' IDs in the filter make no difference.
                                    If KernelConnDoc.pDispRepCreateFilter(intCount) = objOOCObjectDrawFunc.OOCDispRep.ID Then
                                        DispRepCreate = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Looked up by the display mode ID as a string. Nothing means the
                            ' drawing has no entry for this display mode, and the draw function is
                            ' then skipped entirely.
                            Dim objOOCDispRepInfo As OOCAcad.LstItemDispRep = KernelConnDoc.OOCDrawingInfo.getDispRepInfo(objOOCObjectDrawFunc.OOCDispRep.ID.ToString)
                            ' A known display mode is drawn when it is active (Active = 1) or when
                            ' the create filter forces it.
                            If Not (objOOCDispRepInfo Is Nothing) AndAlso _
                                (DispRepCreate OrElse objOOCDispRepInfo.Active = 1) Then
                                ' With no filter formula, or an empty one, bOK stays True and the
                                ' function draws.
                                Dim bOK As Boolean = True
                                If Not objOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval Is Nothing AndAlso _
                                                objOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval.Length > 0 Then
                                    ' The formula gets a point only for objects of point theme
                                    ' type that have exactly one kernel point; in every other case
                                    ' it gets Nothing.
                                    Dim vGeomPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing
                                    If OOCObject.OOCTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Point AndAlso Not (AcadGeomInfo.KernelPointColl Is Nothing) AndAlso AcadGeomInfo.KernelPointColl.Count = 1 Then
                                        vGeomPoint = CType(AcadGeomInfo.KernelPointColl.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                    End If
                                    ' The formula is evaluated against the entity's attributes,
                                    ' the optional point and the display mode's DrawScale, and the
                                    ' result is read as text.
                                    Dim strFilter As String = KernelConnDoc.Kernel_FormulaEval(objOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval, AcadGeomInfo.OOCAttributes, vGeomPoint, objOOCDispRepInfo.DrawScale, Nothing)
                                    ' The prefix test ignores case. A result starting with "ERROR"
                                    ' is logged and still drawn. One starting with "TRUE", such as
                                    ' "true", is drawn. Anything else, for example "FALSE", "0" or
                                    ' an empty string, suppresses this draw function.
                                    If strFilter.ToUpper.StartsWith("ERROR") Then
                                        ' The message carries both the formula text and the
                                        ' evaluator's returned text after a line break.
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Formelauswertung des Filters '" & objOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval & "'" & vbCrLf & strFilter)
                                        bOK = True  'Zeichnen
                                    ElseIf strFilter.ToUpper.StartsWith("TRUE") Then
                                        bOK = True  'Zeichnen
                                    Else
                                        bOK = False 'nicht zeichnen
                                    End If
                                End If
                                If bOK = True Then
                                    ' Stays True unless this object's ExternalID is already
                                    ' recorded for this draw function.
                                    Dim bFirstObject As Boolean = True
                                    Dim AcadGeomInfos_SameDRFunc As Microsoft.VisualBasic.Collection
                                    ' The collection for this draw function ID is created on the
                                    ' first call that reaches this function and then stored in
                                    ' pGeomDrawDoneHandles, so later calls for other objects find
                                    ' and share the same instance.
                                    If Not KernelConnDoc.pGeomDrawDoneHandles.Contains("TORTERIOKey_" & objOOCObjectDrawFunc.ID.ToString) Then
                                        AcadGeomInfos_SameDRFunc = New Microsoft.VisualBasic.Collection
                                        KernelConnDoc.pGeomDrawDoneHandles.Add(AcadGeomInfos_SameDRFunc, "TORTERIOKey_" & objOOCObjectDrawFunc.ID.ToString)
                                    Else
                                        AcadGeomInfos_SameDRFunc = CType(KernelConnDoc.pGeomDrawDoneHandles.Item("TORTERIOKey_" & objOOCObjectDrawFunc.ID.ToString), Microsoft.VisualBasic.Collection)
                                        ' There is one collection per draw function ID, keyed by
                                        ' the object's ExternalID in hex; for example, 255 gives
                                        ' "TORTERIOKey_FF". An object already in that collection
                                        ' was handled with this draw function and is not drawn
                                        ' again. This method only reads the collection; it is
                                        ' handed to the dissolved preparers below.
                                        bFirstObject = Not AcadGeomInfos_SameDRFunc.Contains("TORTERIOKey_" & Hex(AcadGeomInfo.ExternalID))
                                    End If

                                    ' All drawing for this function happens only on the object's
                                    ' first encounter; otherwise the function adds nothing to the
                                    ' result.
                                    If bFirstObject Then
                                        ' When the draw function has no properties, a new
                                        ' properties object is built from the object's
                                        ' configuration data with Nothing as its second argument,
                                        ' so the drawers below always receive a properties object.
                                        Dim objOOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA = objOOCObjectDrawFunc.OOCDrawFuncPropsA
                                        If objOOCDrawFuncPropsA Is Nothing Then
                                            objOOCDrawFuncPropsA = New OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA(OOCObject.OOCConfigData, Nothing)
                                        End If
                                        ' Geometry drawers return their items into AcadGeomInfos
                                        ' and annotation drawers into AcadGeomInfos2; the two are
                                        ' stamped differently after the Select.
                                        Dim AcadGeomInfos As New Microsoft.VisualBasic.Collection
                                        Dim AcadGeomInfos2 As New Microsoft.VisualBasic.Collection
                                        ' These base outlines, the text and the annotation size
                                        ' factor start empty. Each is passed first to the preparer
                                        ' and then, with nothing else in this method changing it,
                                        ' to the drawer.
                                        Dim objBasePline As Teigha.DatabaseServices.DBObjectCollection = Nothing
                                        Dim objBasePline2 As Teigha.DatabaseServices.DBObjectCollection = Nothing
                                        Dim tmpText As String = ""
                                        Dim tmpAnnoSizePerScaleFactor As Double = 0
                                        ' Dispatch uses the "Name" entry of the draw function's
                                        ' type descriptor in upper case, and every Case label is
                                        ' upper-cased too, so names match without regard to case:
                                        ' "pline" and "PLine" both select the first branch.
                                        Select Case CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString.ToUpper
                                            Case "PLine".ToUpper
                                                ' Sub objects count only when the configured object
                                                ' has a non-empty sub-object list.
                                                Dim bDoSubObjects As Boolean = (Not AcadGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso AcadGeomInfo.OOCObject.OOCSubObjects.Count > 0)
                                                ' SubType codes: 0 means main properties, 1 a
                                                ' single-polyline sub function, 2 a
                                                ' dissolved-polyline sub function, and -1 that no
                                                ' sub function was found.
                                                Dim SubType As Integer = 0 ' 0 = not used
                                                Dim SubDrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc = Nothing
                                                If bDoSubObjects Then
                                                    ' Item(1) is the first entry of the 1-based
                                                    ' Collection; any further sub objects are not
                                                    ' consulted for polylines.
                                                    Dim SubObject As OOCConfig.OOCConfigData.OOCObject = CType(AcadGeomInfo.OOCObject.OOCSubObjects.Item(1), OOCConfig.OOCConfigData.OOCObject)
                                                    ' Picks the sub object's polyline draw function for
                                                    ' the current display mode ID, or returns Nothing.
                                                    SubDrawFunc = getSubDrawFuncPLine(SubObject, objOOCDispRepInfo.ID)
                                                    If Not SubDrawFunc Is Nothing Then
                                                        ' Select Case on Type values matches exact types
                                                        ' only. A properties type that is neither listed
                                                        ' type hits the empty Case Else and leaves SubType
                                                        ' at 0, so the main properties are then used.
                                                        Select Case SubDrawFunc.OOCDrawFuncPropsSubType.GetType()
                                                            Case GetType(OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_PLine)
                                                                SubType = 1 'SinglePLine
                                                            Case GetType(OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_PLineDissolved)
                                                                SubType = 2 'DissolvedPLines
                                                            Case Else
                                                        End Select
                                                    Else
                                                        SubType = -1 ' found function with no correct SubFunction Type
                                                    End If
                                                End If
                                                ' Case -1 draws nothing. Cases 0, 1 and 2 all build
                                                ' the base outline with the non-dissolved
                                                ' prepareBasePoly. Case 0 draws with the main
                                                ' function's properties, while cases 1 and 2 draw
                                                ' with the sub function's properties.
                                                Select Case SubType
                                                    Case -1
                                                    Case 0 ' No SubObjectType
                                                        ' When the preparer returns False, nothing is drawn
                                                        ' for this function and AcadGeomInfos stays the
                                                        ' empty collection created above.
                                                        If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                        Else
                                                            AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                            ' The collection created on the previous line is
                                                            ' replaced by the drawer's result.
                                                            AcadGeomInfos = OOCDrawObjectSingle_PLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                        End If
                                                    Case 1 ' SinglePLine
                                                        If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                        Else
                                                            AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                            ' The outline comes from the main draw function, but
                                                            ' the appearance comes from the sub object's draw
                                                            ' function properties.
                                                            AcadGeomInfos = OOCDrawObjectSingle_PLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, SubDrawFunc.OOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                        End If
                                                    Case 2 ' DissolvedPLines
                                                        If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                        Else
                                                            AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                            ' Identical to case 1. The dissolved sub type
                                                            ' changes only which branch runs, not the preparer
                                                            ' or drawer.
                                                            AcadGeomInfos = OOCDrawObjectSingle_PLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, SubDrawFunc.OOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                        End If
                                                    Case Else
                                                End Select
                                            Case "OutlineDissolved".ToUpper
                                                ' The dissolved preparer receives the shared
                                                ' per-function collection of already handled
                                                ' objects. Among the dissolved cases, this is the
                                                ' only one that passes False in the position after
                                                ' tmpAnnoSizePerScaleFactor; BandDissolved,
                                                ' FillDissolved, SymbFollowLineDissolved and
                                                ' SymbAtLineVertexDissolved all pass True there.
                                                If Not prepareBasePolyDissolved(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, AcadGeomInfos_SameDRFunc, objBasePline, objBasePline2, tmpText, True, tmpAnnoSizePerScaleFactor, False, False, True) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_PLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                End If
                                            Case "Band".ToUpper
                                                ' Unlike PLine, the band passes an extra True as the
                                                ' last prepareBasePoly argument.
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor, True) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_Band(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                End If
                                            Case "BandDissolved".ToUpper
                                                ' Same preparer arguments as the other dissolved
                                                ' fill and symbol cases; only the drawer differs
                                                ' from OutlineDissolved.
                                                If Not prepareBasePolyDissolved(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, AcadGeomInfos_SameDRFunc, objBasePline, objBasePline2, tmpText, True, tmpAnnoSizePerScaleFactor, True, False, True) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_Band(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                End If
                                            ' The SubType default here is -1, unlike PLine. A sub
                                            ' function whose properties type is neither hatch type
                                            ' therefore leaves -1, and nothing is drawn.
                                            Case "FillSingle".ToUpper
                                                ' ######## New Part Begin PlineFill ########
                                                Dim bDoSubObjects As Boolean = (Not AcadGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso AcadGeomInfo.OOCObject.OOCSubObjects.Count > 0)
                                                Dim SubType As Integer = -1 ' blocking normal handling
                                                Dim SubDrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc = Nothing
                                                If bDoSubObjects Then
                                                    Dim SubObject As OOCConfig.OOCConfigData.OOCObject = CType(AcadGeomInfo.OOCObject.OOCSubObjects.Item(1), OOCConfig.OOCConfigData.OOCObject)
                                                    ' Picks the sub object's fill draw function for the
                                                    ' current display mode ID, or returns Nothing.
                                                    SubDrawFunc = OOCDrawObjectSingle_getSubDrawFuncFill(SubObject, objOOCDispRepInfo.ID)
                                                    If Not SubDrawFunc Is Nothing Then
                                                        Select Case SubDrawFunc.OOCDrawFuncPropsSubType.GetType()
                                                            Case GetType(OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_Hatch)
                                                                SubType = 1 'SingleHatch
                                                            Case GetType(OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_HatchSegmented)
                                                                SubType = 2 'SegmentedHatch
                                                            Case Else
                                                        End Select
                                                    Else
                                                        SubType = -1 ' found function with no correct SubFunction Type
                                                    End If
                                                Else
                                                    ' Only an object without sub objects takes the
                                                    ' normal fill path.
                                                    SubType = 0 ' Normal Display, no SubObjects
                                                End If
                                                ' Cases 0 and 1 both fill the prepared outline with
                                                ' the main function's properties. Case 2 skips the
                                                ' preparer and draws a segmented fill with the sub
                                                ' function's properties and a final False.
                                                Select Case SubType
                                                    Case -1 ' pls don't do this function at all
                                                    Case 0 ' Normal Display but for Main Object fill outline to
                                                        If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                        Else
                                                            AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                            AcadGeomInfos = OOCDrawObjectSingle_Fill(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                        End If
                                                    Case 1 ' SingleHatch as Normal Display but for Main Object fill outline to
                                                        If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                        Else
                                                            AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                            AcadGeomInfos = OOCDrawObjectSingle_Fill(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                        End If
                                                    Case 2 ' draw segmented filled object
                                                        ' No base outline is prepared; the segmented drawer
                                                        ' works from AcadGeomInfo and KernelGeomObj
                                                        ' directly.
                                                        AcadGeomInfos = OOCDrawObjectSingle_FillSingleSegmented(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, SubDrawFunc.OOCDrawFuncPropsA, False)
                                                    Case Else
                                                End Select
                                                ' ######## New Part End PlineFill ########
                                            Case "FillSingleBlocks".ToUpper
                                                ' FillSingleBlocks and FillSingleBlocks3D differ
                                                ' only in the final drawer argument: False here and
                                                ' True in the 3D case.
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_FillBlocks(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, False)
                                                End If
                                            Case "FillSingleBlocks3D".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_FillBlocks(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, True)
                                                End If
                                            Case "FillDissolved".ToUpper
                                                ' The dissolved fill takes its outline from
                                                ' prepareBasePolyDissolved but uses the same fill
                                                ' drawer as FillSingle.
                                                If Not prepareBasePolyDissolved(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, AcadGeomInfos_SameDRFunc, objBasePline, objBasePline2, tmpText, True, tmpAnnoSizePerScaleFactor, True, False, True) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_Fill(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                End If
                                            Case "SymbFollowLine".ToUpper
                                                ' The extra prepareBasePoly argument is True only
                                                ' when the kernel object's theme is a polygon.
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor, _
                                                (KernelGeomObj.Theme.Type = OOCKernel.cOOCTheme.OOCThemeType.Polygon)) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    ' The three trailing flags are the only difference
                                                    ' between this case and its variants. SetBlock_Start
                                                    ' passes True first, SetBlock_End True second and
                                                    ' SymbFollowLine3D True third, while this case and
                                                    ' SymbFollowLineDissolved pass all False.
                                                    AcadGeomInfos = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, False, False, False)
                                                End If
                                            Case "SymbFollowLine3D".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor, _
                                                (KernelGeomObj.Theme.Type = OOCKernel.cOOCTheme.OOCThemeType.Polygon)) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, False, False, True)
                                                End If
                                            Case "SymbFollowLineDissolved".ToUpper
                                                ' Dissolved outline from the shared per-function
                                                ' collection, then the same drawer and all-False
                                                ' flags as plain SymbFollowLine.
                                                If Not prepareBasePolyDissolved(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, AcadGeomInfos_SameDRFunc, objBasePline, objBasePline2, tmpText, True, tmpAnnoSizePerScaleFactor, True, False, True) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, False, False, False)
                                                End If
                                            Case "SetBlock_Start".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor, _
                                                      (KernelGeomObj.Theme.Type = OOCKernel.cOOCTheme.OOCThemeType.Polygon)) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    ' First trailing flag True, others False; the
                                                    ' outline is prepared exactly as for SymbFollowLine.
                                                    AcadGeomInfos = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, True, False, False)
                                                End If
                                            Case "SetBlock_End".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor, _
                                                      (KernelGeomObj.Theme.Type = OOCKernel.cOOCTheme.OOCThemeType.Polygon)) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    ' Second trailing flag True, others False.
                                                    AcadGeomInfos = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, False, True, False)
                                                End If
                                            Case "FillSingleSegmented".ToUpper
                                                ' Like segmented sub-fills, no outline is prepared.
                                                ' Here the main function's properties are used and
                                                ' the final argument is True.
                                                AcadGeomInfos = OOCDrawObjectSingle_FillSingleSegmented(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, True)
                                            Case "SetBlock".ToUpper
                                                ' The block is placed only when every scale is shown
                                                ' or the entity reports itself visible at this
                                                ' display mode's DrawScale. Otherwise AcadGeomInfos
                                                ' stays empty. SetBlock3D below has no such check.
                                                If KernelConnDoc.OOCScalesToShow_DispRepShowAll OrElse AcadGeomInfo.getShowByScale(objOOCDispRepInfo.DrawScale) Then
                                                    AcadGeomInfos = OOCDrawObjectSingle_SetBlock(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, False)
                                                End If
                                            Case "SymbAtLineVertex".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor, _
                                                (KernelGeomObj.Theme.Type = OOCKernel.cOOCTheme.OOCThemeType.Polygon)) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    ' Symbols at vertices use the prepared outline, with
                                                    ' the same polygon-dependent preparer flag as
                                                    ' SymbFollowLine.
                                                    AcadGeomInfos = OOCDrawObjectSingle_SymbAtVertex(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                End If
                                            Case "SymbAtLineVertexDissolved".ToUpper
                                                If Not prepareBasePolyDissolved(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, AcadGeomInfos_SameDRFunc, objBasePline, objBasePline2, tmpText, True, tmpAnnoSizePerScaleFactor, True, False, True) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    AcadGeomInfos = OOCDrawObjectSingle_SymbAtVertex(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText)
                                                End If
                                            Case "Extrude".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor, _
                                                (KernelGeomObj.Theme.Type = OOCKernel.cOOCTheme.OOCThemeType.Polygon)) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    ' Besides the outline, the extrude drawer receives
                                                    ' the draw function ID and the display mode's
                                                    ' DrawScale.
                                                    AcadGeomInfos = OOCDrawObjectSingle_Extrude(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objOOCObjectDrawFunc.ID, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, objOOCDispRepInfo.DrawScale)
                                                End If

                                                ' ######## New Part Begin Dgm ########
                                            Case "DgmSplit".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    ' The split drawer receives the draw function ID as
                                                    ' its last argument.
                                                    AcadGeomInfos = OOCDrawObjectSingle_DgmSplit(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, objOOCObjectDrawFunc.ID)
                                                End If
                                            Case "DgmGrading".ToUpper
                                                If Not prepareBasePoly(KernelConnDoc, KernelGeomObj, objOOCObjectDrawFunc, objBasePline, objBasePline2, True, tmpAnnoSizePerScaleFactor) Then
                                                Else
                                                    AcadGeomInfos = New Microsoft.VisualBasic.Collection
                                                    ' The grading drawer receives the draw function ID
                                                    ' and the DrawScale.
                                                    AcadGeomInfos = OOCDrawObjectSingle_DgmGrading(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, objBasePline, objBasePline2, tmpAnnoSizePerScaleFactor, tmpText, objOOCObjectDrawFunc.ID, objOOCDispRepInfo.DrawScale)
                                                End If
                                                ' ######## New Part End Dgm ########

                                            Case "SetBlock3D".ToUpper
                                                ' Places the block with the 3D flag set and without
                                                ' the scale visibility test that SetBlock applies.
                                                AcadGeomInfos = OOCDrawObjectSingle_SetBlock(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDispRepInfo, objOOCDrawFuncPropsA, True)
                                            Case "AnnotationText".ToUpper
                                                ' prepareAnnotations fills this collection. The text
                                                ' drawer runs only when it returns True, and its
                                                ' items go to AcadGeomInfos2.
                                                Dim AcadAnnoItems As Microsoft.VisualBasic.Collection = Nothing
                                                If prepareAnnotations(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDrawFuncPropsA, AcadAnnoItems, objOOCDispRepInfo.DrawScale) Then
                                                    AcadGeomInfos2 = OOCDrawObjectSingle_AnnotationText(KernelConnDoc, TrAct, AcadAnnoItems, KernelGeomObj, objOOCDrawFuncPropsA, objOOCDispRepInfo)
                                                Else
                                                End If
                                            Case "AnnotationBlock".ToUpper
                                                ' Either marker name switches to sub-object
                                                ' annotation. A name ending in "/>>" lays the sub
                                                ' objects out side by side with "/" separators,
                                                ' while the other marker stacks them downwards.
                                                If objOOCDrawFuncPropsA.BlockName = "<<SubObjectAnnotations>>" OrElse _
                                                    objOOCDrawFuncPropsA.BlockName = "<<SubObjectAnnotations/>>" Then
                                                    If Not AcadGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso AcadGeomInfo.OOCObject.OOCSubObjects.Count > 0 Then
                                                        ' Snapshot of the sub-object list. It is written
                                                        ' back to the configured object after
                                                        ' prepareAnnotations succeeds, and the loop below
                                                        ' walks this snapshot.
                                                        Dim SubObjectsCollection As New Collection
                                                        For intCount As Integer = 1 To AcadGeomInfo.OOCObject.OOCSubObjects.Count
                                                            SubObjectsCollection.Add(AcadGeomInfo.OOCObject.OOCSubObjects.Item(intCount))
                                                        Next
                                                        Dim AcadAnnoItems As Microsoft.VisualBasic.Collection = Nothing
                                                        ' These gaps scale with the display mode's scale. At
                                                        ' DrawScale 500, rectGapY is 0.375 and rectGapX is
                                                        ' 0.75 drawing units.
                                                        Dim rectGapY As Double = 0.75 * (objOOCDispRepInfo.DrawScale / 1000)
                                                        Dim rectGapX As Double = 1.5 * (objOOCDispRepInfo.DrawScale / 1000)
                                                        ' rectPoly stays Nothing until the first sub object
                                                        ' has drawn items, so that first one is not shifted.
                                                        ' rectPolyMin starts at the origin.
                                                        Dim rectPoly As Point2dCollection = Nothing
                                                        Dim rectPolyMin As Point3d = Point3d.Origin
                                                        ' Set to True only for the duration of the
                                                        ' sub-object annotation pass and set back to False
                                                        ' after it.
                                                        getAnnoByPolygon_whenNotGisControlled = True
                                                        If prepareAnnotations(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDrawFuncPropsA, AcadAnnoItems, objOOCDispRepInfo.DrawScale) Then
                                                            AcadGeomInfo.OOCObject.OOCSubObjects = SubObjectsCollection
                                                            For Each Object_Sub As OOCConfig.OOCConfigData.OOCObject In SubObjectsCollection
                                                                ' Each sub object uses its own annotation draw
                                                                ' function for this display mode; sub objects
                                                                ' without one, or whose function has no properties,
                                                                ' are skipped.
                                                                Dim DrawFuncSub As OOCConfig.OOCConfigData.OOCObjectDrawFunc = getSubDrawFuncAnnotation(Object_Sub, objOOCDispRepInfo.ID)
                                                                If Not DrawFuncSub Is Nothing Then
                                                                    Dim DrawFuncSubProps As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA = DrawFuncSub.OOCDrawFuncPropsA
                                                                    If Not DrawFuncSubProps Is Nothing Then
                                                                        ' The annotation drawer fills LstPts in pairs. The
                                                                        ' code takes point 2k+1 minus point 2k as the width
                                                                        ' and height of item k's rectangle.
                                                                        Dim LstPts As New Point2dCollection
                                                                        Dim moveRect2Rect1 As New Vector3d(0, 0, 0)
                                                                        ' The final argument tells the drawer whether an
                                                                        ' earlier sub object has already been laid out.
                                                                        Dim mySubAcadAnnoItems As Microsoft.VisualBasic.Collection = OOCDrawObjectSingle_AnnotationBlock(KernelConnDoc, TrAct, KernelGeomObj, AcadAnnoItems, DrawFuncSubProps, objOOCDispRepInfo, Object_Sub, LstPts, rectPoly IsNot Nothing)
                                                                        If Not mySubAcadAnnoItems Is Nothing AndAlso mySubAcadAnnoItems.Count > 0 Then
                                                                            If rectPoly IsNot Nothing Then
                                                                                If Right(objOOCDrawFuncPropsA.BlockName, 3) = "/>>" Then
                                                                                    Dim break As Double
                                                                                    ' break is the width of the first pair's rectangle;
                                                                                    ' half of it enters the horizontal shift.
                                                                                    break = LstPts(1).X - LstPts(0).X
                                                                                    ' This shifts right past the previous rectangle. For
                                                                                    ' example, with rectPoly(1).X 10, rectPolyMin.X 8,
                                                                                    ' rectGapX 1.5 and break 4, the shift is 2 + 3 + 2 =
                                                                                    ' 7.
                                                                                    moveRect2Rect1 = New Vector3d(rectPoly(1).X - rectPolyMin.X + 2 * rectGapX + break / 2, 0, 0)
                                                                                    'Create NewTexts and move Block texts up
                                                                                    Dim newLabel As Teigha.DatabaseServices.DBText
                                                                                    ' This creates one "/" text per item. Each text is
                                                                                    ' as tall as the first pair's rectangle, centred
                                                                                    ' vertically on its own pair, and set rectGapX to the
                                                                                    ' left of the shifted item. mySubAcadAnnoItems is a
                                                                                    ' 1-based Collection while LstPts is 0-based, hence
                                                                                    ' intCount + 1.
                                                                                    For intCount As Integer = 0 To mySubAcadAnnoItems.Count - 1
                                                                                        newLabel = New Teigha.DatabaseServices.DBText
                                                                                        newLabel.LayerId = CType(mySubAcadAnnoItems(intCount + 1), OOCAcad.OOCGeomInfo).AcadEnt.LayerId
                                                                                        newLabel.TextString = "/"
                                                                                        newLabel.Height = LstPts(1).Y - LstPts(0).Y
                                                                                        newLabel.HorizontalMode = TextHorizontalMode.TextMid
                                                                                        newLabel.VerticalMode = TextVerticalMode.TextVerticalMid
                                                                                        newLabel.AlignmentPoint = New Point3d(LstPts((intCount * 2) + 0).X - rectGapX + moveRect2Rect1.X, _
                                                                                                                                (LstPts((intCount * 2) + 1).Y + LstPts((intCount * 2) + 0).Y) / 2, _
                                                                                                                                0 _
                                                                                                                          )
                                                                                        ' The clone carries the item's info but points at
                                                                                        ' the new "/" text, so each separator is stamped and
                                                                                        ' returned like any other annotation item.
                                                                                        Dim AcadGeomInfoClone As OOCAcad.OOCGeomInfo = CType(mySubAcadAnnoItems(intCount + 1), OOCAcad.OOCGeomInfo).Clone
                                                                                        AcadGeomInfoClone.AcadEnt = newLabel
                                                                                        'store it in AutoCad
                                                                                        TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite).AppendEntity(newLabel)
                                                                                        TrAct.AddNewlyCreatedDBObject(newLabel, True)
                                                                                        AcadGeomInfos2.Add(AcadGeomInfoClone)
                                                                                    Next
                                                                                Else
                                                                                    Dim break As Double
                                                                                    ' In the vertical layout, break is the height of the
                                                                                    ' first pair's rectangle.
                                                                                    break = LstPts(1).Y - LstPts(0).Y
                                                                                    ' This shifts down below the previous rectangle. For
                                                                                    ' example, with rectPoly(0).Y 20, rectPolyMin.Y 22,
                                                                                    ' rectGapY 0.75 and break 2, the shift is -2 - 0.75 -
                                                                                    ' 1 = -3.75.
                                                                                    moveRect2Rect1 = New Vector3d(0, rectPoly(0).Y - rectPolyMin.Y - rectGapY - break / 2, 0)
                                                                                End If
                                                                            Else
                                                                                ' The first sub object with drawn items keeps its
                                                                                ' position.
                                                                                moveRect2Rect1 = New Vector3d(0, 0, 0)
                                                                            End If
                                                                            ' Every drawn item is returned, shifted or not.
                                                                            ' Block references are moved to a new insertion
                                                                            ' position, and all other entities are displaced by
                                                                            ' the same vector.
                                                                            For Each myAcadGeomInfo As OOCAcad.OOCGeomInfo In mySubAcadAnnoItems
                                                                                If moveRect2Rect1.Length > 0 Then
                                                                                    Select Case myAcadGeomInfo.AcadEnt.GetType().ToString
                                                                                        Case GetType(BlockReference).ToString ' not really tested
                                                                                            Dim AcadEntObject As Teigha.DatabaseServices.BlockReference = CType(myAcadGeomInfo.AcadEnt, Teigha.DatabaseServices.BlockReference)
                                                                                            TORTERIOAcTools.BlockRefMove(TrAct, AcadEntObject, New Point3d(AcadEntObject.Position.X + moveRect2Rect1.X, AcadEntObject.Position.Y + moveRect2Rect1.Y, AcadEntObject.Position.Z))
                                                                                        Case Else
                                                                                            myAcadGeomInfo.AcadEnt.TransformBy(Matrix3d.Displacement(moveRect2Rect1))
                                                                                    End Select
                                                                                End If
                                                                                AcadGeomInfos2.Add(myAcadGeomInfo)
                                                                            Next
                                                                        End If
                                                                        ' LstPts is rewritten to describe this sub object's
                                                                        ' layout and then becomes rectPoly for the next sub
                                                                        ' object.
                                                                        If LstPts.Count > 0 Then
                                                                            For intCount As Integer = 0 To LstPts.Count - 1 Step 2
                                                                                If moveRect2Rect1.Length > 0 Then
                                                                                    ' In the shifted case, for rectPolyMin (10, 6), a
                                                                                    ' shift of (0, -3.75), height 2 and width 4, point
                                                                                    ' 2k gets Y 6 - 3.75 - 1 = 1.25 and point 2k+1 gets
                                                                                    ' X 10 + 0 + 2 = 12. The other coordinates keep
                                                                                    ' their values.
                                                                                    LstPts(intCount + 0) = New Point2d(LstPts(intCount + 0).X, _
                                                                                                                                rectPolyMin.Y + moveRect2Rect1.Y - (LstPts(intCount + 1).Y - LstPts(intCount + 0).Y) / 2)
                                                                                    LstPts(intCount + 1) = New Point2d(rectPolyMin.X + moveRect2Rect1.X + (LstPts(intCount + 1).X - LstPts(intCount + 0).X) / 2, _
                                                                                                                                LstPts(intCount + 1).Y)
                                                                                Else
                                                                                    ' In the unshifted case, the first pair moves left
                                                                                    ' by half its width. For example, (10, 5) and (14,
                                                                                    ' 7) become (8, 5) and (12, 7), and rectPolyMin
                                                                                    ' becomes their centre, (10, 6).
                                                                                    Dim lowerLeftShifted As New Point2d(LstPts(0).X - (LstPts(1).X - LstPts(0).X) / 2, LstPts(0).Y)
                                                                                    LstPts(1) = New Point2d(LstPts(1).X - (LstPts(1).X - LstPts(0).X) / 2, LstPts(1).Y)
                                                                                    LstPts(0) = lowerLeftShifted
                                                                                    ' rectPolyMin is set only here, so later sub objects
                                                                                    ' are all measured from the centre of the first
                                                                                    ' one's rectangle.
                                                                                    rectPolyMin = New Point3d((LstPts(0).X + LstPts(1).X) / 2, _
                                                                                                         (LstPts(0).Y + LstPts(1).Y) / 2, _
                                                                                                         0 _
                                                                                                        )
                                                                                End If
                                                                            Next
                                                                            rectPoly = LstPts
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                        getAnnoByPolygon_whenNotGisControlled = False
                                                    End If
                                                Else
                                                    ' An ordinary block name draws the object's own
                                                    ' annotation block, with no sub object, no rectangle
                                                    ' list and False for the layout flag.
                                                    Dim AcadAnnoItems As Microsoft.VisualBasic.Collection = Nothing
                                                    If prepareAnnotations(KernelConnDoc, TrAct, AcadGeomInfo, KernelGeomObj, objOOCDrawFuncPropsA, AcadAnnoItems, objOOCDispRepInfo.DrawScale) Then
                                                        AcadGeomInfos2 = OOCDrawObjectSingle_AnnotationBlock(KernelConnDoc, TrAct, KernelGeomObj, AcadAnnoItems, objOOCDrawFuncPropsA, objOOCDispRepInfo, Nothing, Nothing, False)
                                                    Else
                                                    End If
                                                End If
                                            ' The names from here down to OutlineSingle draw
                                            ' nothing. They only log a message, and both result
                                            ' collections stay empty.
                                            Case "VerkehrLine".ToUpper
                                                ' These unsupported names are logged with the kStat
                                                ' message type; the "(removed)" names below use the
                                                ' call without a type.
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.kStat)
                                            Case "VerkehrLabel".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.kStat)
                                            Case "VerkehrPoly".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.kStat)
                                            Case "SetText".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.kStat)
                                            Case "Sig_Boeschung".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.kStat)
                                            Case "Sig_Mauer".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.kStat)
                                            Case "Sig_Zaun".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.kStat)
                                            Case "Offset".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")
                                            Case "PlineInside".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")
                                            Case "PlineOutside".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")
                                            Case "OutlineSingle".ToUpper
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")
                                            Case Else
                                                ' Any other name is logged as unknown.
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DrawFunction '" & CType(objOOCObjectDrawFunc.OOCDefDrawFunc, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name").ToString & "' not supported (unknown)")
                                        End Select

                                        ' Geometry items are stamped with the display mode ID, the
                                        ' draw function ID and the neighbour-dependence flag.
                                        ' setOOCGeomInfo_OOCInfoAll is then called within the
                                        ' transaction before each item joins the result.
                                        If AcadGeomInfos.Count > 0 AndAlso Not (AcadGeomInfo Is Nothing) Then
                                            For Each objAcadGeomInfo As OOCAcad.OOCGeomInfo In AcadGeomInfos
                                                objAcadGeomInfo.OOCDispRepID = objOOCObjectDrawFunc.OOCDispRep.ID
                                                objAcadGeomInfo.OOCDispRepDrawFuncID = objOOCObjectDrawFunc.ID
                                                objAcadGeomInfo.OOCDispRepIsNeighbourDepending = objOOCObjectDrawFunc.isNeighbourDepending
                                                objAcadGeomInfo.setOOCGeomInfo_OOCInfoAll(TrAct)
                                                AcadGeomInfos_all.Add(objAcadGeomInfo)
                                            Next
                                        End If
                                        ' Annotation items get the display mode and draw function
                                        ' IDs but not the neighbour-dependence flag.
                                        ' AcadGeomInfos2 is tested for Nothing because it may have
                                        ' been replaced by a drawer's return value.
                                        If Not (AcadGeomInfos2 Is Nothing) AndAlso AcadGeomInfos2.Count > 0 AndAlso Not (AcadGeomInfo Is Nothing) Then
                                            For Each objAcadGeomInfo As OOCAcad.OOCGeomInfo In AcadGeomInfos2
                                                objAcadGeomInfo.OOCDispRepID = objOOCObjectDrawFunc.OOCDispRep.ID
                                                objAcadGeomInfo.OOCDispRepDrawFuncID = objOOCObjectDrawFunc.ID
                                                objAcadGeomInfo.setOOCGeomInfo_OOCInfoAll(TrAct)
                                                AcadGeomInfos_all.Add(objAcadGeomInfo)
                                            Next
                                        End If

                                        AcadGeomInfos = Nothing
                                        AcadGeomInfos2 = Nothing

                                    Else
                                        ' object already drawn with same DrawFunction in same theme, do only once
                                    End If
                                End If
                            End If ' Check DrawInfo

                        End If
                    Next
                Else
                    ' The object is configured, but its draw function collection is Nothing; the
                    ' message is logged with Err.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No DrawingFunctions for OOCObject '" & OOCObject.Name & "'", Err)
                End If
            Else
                ' The object ID attribute matched no configured object, or reading it failed.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown OOCObjectID", Err)
            End If
        Else
            ' Because bCreate is always True here, this branch is reached only when KernelGeomObj
            ' is Nothing.
            If KernelGeomObj Is Nothing Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("ModelSpace or OOCObject not defined to create Representation")
            End If
        End If
        ' Holds the stamped items of every draw function that ran, in the order they were drawn.
        Return AcadGeomInfos_all
        On Error GoTo 0

    End Function

End Class
