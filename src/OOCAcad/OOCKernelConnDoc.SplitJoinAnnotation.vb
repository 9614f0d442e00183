' Provides editing commands for OOC kernel geometry in a Bricscad drawing: taking over FDO
' polygons, splitting and joining line and area objects, removing one geometry, and placing
' annotations. Each command gets input from the editor as picked points, single selections or
' selection sets. Coordinates are read with OOCDrawFunc.getPointsFromEntity, and CAD entities are
' named to the kernel by Handle.Value, which serves as the kernel's external ID. Several commands
' stop their transaction before calling a Kernel_* wrapper and open a new one afterwards. Errors
' are either caught and reported with AcSendMessage or skipped by On Error Resume Next.
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic

Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCConfig.OOCConfigTools
Imports TORTERIO.OOC.OOCKernel


Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.PlottingServices

Imports Teigha
Imports Teigha.PlottingServices
Imports Teigha.Runtime

Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.GraphicsInterface

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

    ''' <summary>
    ''' Converts the picked FDO polygons into temporary kernel objects, with points in one temp
    ''' theme and polylines in another. It then has the kernel split the temp polygon theme into
    ''' OOCObject's theme and removes the temp-theme geometry again. Events stay off for the whole
    ''' run and the previous state is put back at the end, even after a reported exception.
    ''' </summary>
    Public Sub OOCModify_AssignMultiple_FDOPolygon_OLDunused(ByRef OOCObject As OOCConfigData.OOCObject, ByVal ActionType As OOCKernelConnDoc.OOCActionType)
        ' Replaces the selected geometries with OOCObjects

        ' save current state and switch events off for this method
        ' to be able to reset the state at exit
        Dim curAcadEventsActive As Boolean = AcadEventsActive
        ' Events are switched off before the Nothing check, and the restore at the end sits
        ' outside it, so the saved state is put back on every path, including a Nothing OOCObject.
        AcadEventsActive = False

        If Not IsNothing(OOCObject) Then

            ' Starts at 0 so no success message appears when nothing reaches the kernel.
            Dim kernelAddResult As Integer = 0
            ' Declared outside the Try so the Finally block can still reach whichever transaction
            ' is current when an exception is thrown.
            Dim acadTrAct As Teigha.DatabaseServices.Transaction = Nothing

            ' Holds the result of convertFdoPolygonToAcadPolylines: item 1 is polylines and item 2
            ' is points, because VB.Collection indexes from 1.
            Dim fdoSelGeoms As VB.Collection = Nothing
            Dim fdoPointAddedColl As Teigha.DatabaseServices.DBObjectCollection = Nothing
            Dim fdoLineAddedColl As Teigha.DatabaseServices.DBObjectCollection = Nothing

            Try

                acadTrAct = AcadDocDB_TransActionAdd(True)

                ' A Nothing result means no FDO selection, and the method then falls through to
                ' the empty Else branch.
                Dim fdoGeometries = OOCFdoLink_internal.getFdoObjects(AcadDoc, vbCrLf & "FDO-Elemente wählen: ", False)

                If Not fdoGeometries Is Nothing Then

                    fdoSelGeoms = OOCFdoLink_internal.convertFdoPolygonToAcadPolylines(fdoGeometries, Tolerance)

                    ' Only the polyline collection must be present and non-empty. A missing or
                    ' empty point collection is allowed and just skips the point block below.
                    If IsNothing(fdoSelGeoms) OrElse fdoSelGeoms.Count <> 2 OrElse IsNothing(fdoSelGeoms(1)) OrElse CType(fdoSelGeoms(1), Teigha.DatabaseServices.DBObjectCollection).Count <= 0 Then
                        'fallback: no geometries
                    Else

                        ' Points are assigned to the theme of this temporary island object, not to
                        ' OOCObject's theme.
                        Dim oocThemeTmpIsland As OOCConfigData.OOCObject = OOCConfigData.OOCObject.TempObjectIsland

                        ' TryCast gives Nothing for an item of another type, which leads into the
                        ' empty branch.
                        fdoPointAddedColl = TryCast(fdoSelGeoms(2), Teigha.DatabaseServices.DBObjectCollection)
                        If IsNothing(fdoPointAddedColl) OrElse fdoPointAddedColl.Count <= 0 Then
                        Else
                            Dim acadModelSpaceRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcTools.getModelSpace(acadTrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)

                            ' create array for convert
                            Dim FeaturePointIDColl As New OOCKernel.TORTERIOArray()
                            Dim FeaturePointExtIDColl As New OOCKernel.TORTERIOArray()
                            Dim FeaturePointPointArrColl As New OOCKernel.TORTERIOArray()
                            Dim FeaturePointAttrColl As New OOCKernel.TORTERIOArray()

                            ' create new AcadPoints for fdo points
                            Dim acadEnt As Teigha.DatabaseServices.Entity
                            ' The four arrays gain one entry per entity in the same order, so
                            ' index n in each refers to the same point. The entity lives only long
                            ' enough to get a handle and its coordinates.
                            For Each acadEnt In fdoPointAddedColl

                                ' add new acad point to model space
                                acadModelSpaceRec.AppendEntity(acadEnt)
                                ' Appending to the model space gives the entity its handle.
                                ' AddNewlyCreatedDBObject then registers it with the transaction,
                                ' so Handle.Value below is a real drawing handle.
                                acadTrAct.AddNewlyCreatedDBObject(acadEnt, True)

                                'collect kernel info
                                FeaturePointIDColl.Add(oocThemeTmpIsland.OOCTheme.ID)
                                ' A fresh OOCGeomInfo per entity, bound to the temporary object,
                                ' supplies the attribute set handed to the kernel with that
                                ' entity.
                                Dim OOCGeomInfo As OOCGeomInfo = New OOCGeomInfo(Me)
                                OOCGeomInfo.OOCObject = oocThemeTmpIsland
                                FeaturePointExtIDColl.Add(acadEnt.Handle.Value)
                                FeaturePointPointArrColl.Add(OOCDrawFunc.getPointsFromEntity(acadEnt, Tolerance))
                                FeaturePointAttrColl.Add(OOCGeomInfo.OOCAttributes)

                                ' erase newly added acad entity again
                                ' will be handled by the kernel
                                acadEnt.Erase()
                                acadEnt.Dispose()
                                acadEnt = Nothing

                            Next

                            ' The transaction is stopped before Kernel_GeomAdd, so the kernel call
                            ' runs with none of this method's transactions open.
                            AcadDocDB_TransActionStop(acadTrAct, True, True)

                            ' pass new point objects to kernel
                            If FeaturePointIDColl.Count > 0 Then
                                ' kernelAddResult holds only the result of the last Kernel_GeomAdd. The point
                                ' result is overwritten when lines are added too.
                                kernelAddResult = Kernel_GeomAdd(FeaturePointIDColl, FeaturePointExtIDColl, FeaturePointPointArrColl, FeaturePointAttrColl, Nothing, Nothing, False)
                            End If

                            ' A new transaction is opened because the polyline block below needs
                            ' one for its model-space appends.
                            acadTrAct = AcadDocDB_TransActionAdd(True)

                        End If

                        ' Polylines go to a different temporary object than the points, and that
                        ' object's theme ID is written per entity.
                        Dim oocThemeTmpPolyAssigned As OOCConfigData.OOCObject = OOCConfigData.OOCObject.TempObjectPolyAssigned

                        fdoLineAddedColl = TryCast(fdoSelGeoms(1), Teigha.DatabaseServices.DBObjectCollection)

                        ' After the loop this holds the attributes of the last polyline only. It
                        ' stays Nothing if the polyline TryCast fails.
                        Dim selFeatureAttributes As VB.Collection = Nothing

                        If IsNothing(fdoLineAddedColl) OrElse fdoLineAddedColl.Count <= 0 Then
                        Else
                            Dim acadModelSpaceRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcTools.getModelSpace(acadTrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)
                            ' create array for convert
                            Dim FeaturePolyLineIDColl As New OOCKernel.TORTERIOArray()
                            Dim FeaturePolyLineExtIDColl As New OOCKernel.TORTERIOArray()
                            Dim FeaturePolyLinePointArrColl As New OOCKernel.TORTERIOArray()
                            Dim FeaturePolyLineAttrColl As New OOCKernel.TORTERIOArray()

                            ' create new AcadPolylines for fdo lines
                            Dim acadEnt As Teigha.DatabaseServices.Entity
                            For Each acadEnt In fdoLineAddedColl

                                ' add new acad polyline to model space
                                acadModelSpaceRec.AppendEntity(acadEnt)
                                acadTrAct.AddNewlyCreatedDBObject(acadEnt, True)

                                'collect kernel info
                                FeaturePolyLineIDColl.Add(oocThemeTmpPolyAssigned.OOCTheme.ID)
                                Dim OOCGeomInfo As OOCGeomInfo = New OOCGeomInfo(Me)
                                OOCGeomInfo.OOCObject = oocThemeTmpPolyAssigned
                                FeaturePolyLineExtIDColl.Add(acadEnt.Handle.Value)
                                FeaturePolyLinePointArrColl.Add(OOCDrawFunc.getPointsFromEntity(acadEnt, Tolerance))
                                FeaturePolyLineAttrColl.Add(OOCGeomInfo.OOCAttributes)
                                ' Overwritten on every iteration. For example, with three
                                ' polylines it ends as the third one's attribute set.
                                selFeatureAttributes = OOCGeomInfo.OOCAttributes

                                ' erase newly added acad entity again
                                ' will be handled by the kernel
                                acadEnt.Erase()
                                acadEnt.Dispose()
                                acadEnt = Nothing

                            Next

                            ' Stopped before the kernel call, as in the point block.
                            AcadDocDB_TransActionStop(acadTrAct, True, True)

                            If FeaturePolyLineIDColl.Count > 0 Then
                                kernelAddResult = Kernel_GeomAdd(FeaturePolyLineIDColl, FeaturePolyLineExtIDColl, FeaturePolyLinePointArrColl, FeaturePolyLineAttrColl, Nothing, Nothing, False)
                            End If
                        End If

                        ' A one-element array carrying the last polyline's attribute set, which is
                        ' the source attributes for the split.
                        Dim tmpAttributesArr As New OOCKernel.TORTERIOArray
                        tmpAttributesArr.Add(selFeatureAttributes)

                        ' add area theme attributes from selection
                        Dim newAreaGeomInfo As OOCGeomInfo = New OOCGeomInfo(Me)
                        ' Binding the info to OOCObject makes its OOCAttributes the attribute set
                        ' that the resulting area objects receive.
                        newAreaGeomInfo.OOCObject = OOCObject

                        ' Asks the kernel to split what is held in the temporary polygon theme
                        ' into the theme given by OOCObject.ThemeVID, passing source and target
                        ' attributes.
                        Call pKernel.TmpThemeSplit(OOCConfigData.OOCTheme.TempThemePoly.ID, tmpAttributesArr, OOCObject.ThemeVID, newAreaGeomInfo.OOCAttributes)

                        ' get newly created acad entity by kernel obj from temp theme and
                        ' erase them afterwards
                        Dim tmpArr As OOCKernel.TORTERIOArray = Me.OOCKernel.Themes.Theme_GetByID(OOCConfigData.OOCTheme.TempThemePoly.ID).GeomObjects

                        ' Whatever the temporary polygon theme still holds after the split is
                        ' removed from kernel and drawing, so no temporary objects remain.
                        If tmpArr.Count > 0 Then

                            acadTrAct = AcadDocDB_TransActionAdd(True)

                            ' Counting down keeps the indices still to be visited valid in case a
                            ' removal shortens this array.
                            For i1 As Integer = tmpArr.Count - 1 To 0 Step -1
                                Dim KMsgID As OOCKernelMessage = Nothing
                                ' A fresh Nothing KMsgID is passed for each object.
                                ' OOCModify_Remove decides from it whether to erase the entity or
                                ' move it to layer "0".
                                OOCModify_Remove(acadTrAct, CType(tmpArr.Item(i1), OOCKernel.OOCGeom.OOCGeomBase).ExternalID, Nothing, KMsgID)
                            Next

                            AcadDocDB_TransActionStop(acadTrAct, True, True)

                        End If

                    End If

                Else
                    'fallback: no geometries
                End If

            Catch ex As Exception
                ' The event state is still restored afterwards, because the restore follows the
                ' Try block.
                AcSendMessage("Fehler bei der Übernahme der FDO-Elemente: " & ex.Message, True, False, True)
            Finally
                ' Also runs after a normal run, because acadTrAct still references the last
                ' transaction used. Here the first argument is False, whereas the normal stops
                ' pass True.
                If Not acadTrAct Is Nothing Then
                    AcadDocDB_TransActionStop(acadTrAct, False, True)
                End If
            End Try

            ' A positive kernelAddResult is shown as the number of elements handed to the kernel.
            If kernelAddResult > 0 Then
                AcSendMessage(kernelAddResult & " Element(e) an Kernel übergeben", True, False, True)
            End If

        End If

        ' restore prev events state
        AcadEventsActive = curAcadEventsActive

    End Sub

    ''' <summary>
    ''' Splits one object of OOCObject's theme. A line is cut repeatedly by one or two picked points
    ''' through Kernel_GISArcCut. Areas are cut by a chosen polyline through Kernel_GISPolyCut,
    ''' after which the pieces at the picked points are handed to the kernel. Curve, or else
    ''' CurveID, replaces the interactive line selection.
    ''' </summary>
    Public Sub OOCModify_Split(ByRef OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject, Optional ByVal Curve As Teigha.DatabaseServices.Curve = Nothing, Optional ByVal CurveID As Teigha.DatabaseServices.ObjectId = Nothing)

        ' A failing statement is skipped and execution continues, so errors in this method are
        ' never reported to the user.
        On Error Resume Next

        'select theme-type
        Select Case OOCObject.OOCTheme.DefThemeTypeVID.ToString
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypePoint
                AcSendMessage("Punktelemente können nicht geteilt werden", True, False, True)
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeLine
                Dim acadObjIDToBreak As Teigha.DatabaseServices.ObjectId
                ' When Curve or CurveID is given, every round reuses that same object. The loop
                ' then ends only when the user declines the first point or the object becomes
                ' invalid or erased.
                Do
                    ' Reset each round so that a failed selection leaves an invalid ID and ends
                    ' the loop.
                    acadObjIDToBreak = Nothing
                    'check if curve-ID or Curve-Object was set before
                    'else select the first one
                    If IsNothing(Curve) AndAlso Not CurveID.IsValid Then
                        acadObjIDToBreak = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Zu teilendes Objekt zeigen: ", True, 512)
                    Else
                        'pass by args
                        If Not IsNothing(Curve) Then
                            acadObjIDToBreak = Curve.ObjectId
                        Else
                            If CurveID.IsValid Then
                                acadObjIDToBreak = CurveID
                            End If
                        End If
                    End If
                    If acadObjIDToBreak.IsValid And Not acadObjIDToBreak.IsErased Then
                        ' ok, get start and end point here to split at once
                        ' until no other point returned from user
                        Dim pointPicked As Boolean = False

                        Dim selPoint1 As Teigha.Geometry.Point3d

                        Dim selWorldPoint1 As Teigha.Geometry.Point3d
                        Dim selWorldPoint2 As Teigha.Geometry.Point3d

                        ' selPoint1 is reused for both picks, so each pick is converted to world
                        ' coordinates before the next one overwrites it.
                        Call TORTERIOAcTools.getPoint(AcadDocED, "Punkt 1 für Teilung/Brechen zeigen: ", selPoint1, pointPicked, 4609, False)

                        If pointPicked Then

                            selWorldPoint1 = TORTERIOAcTools.getWcsPoint(AcadDoc, selPoint1)

                            pointPicked = False
                            Call TORTERIOAcTools.getPoint(AcadDocED, "Punkt 2 für Teilung/Brechen zeigen: ", selPoint1, pointPicked, 4609, False)

                            If pointPicked Then

                                selWorldPoint2 = TORTERIOAcTools.getWcsPoint(AcadDoc, selPoint1)

                            Else

                                ' With only one point the cut is passed as two equal points. For
                                ' example, a pick at world (10,5) sends (10,5,0) as both start and
                                ' end.
                                selWorldPoint2 = selWorldPoint1

                            End If

                            ' Only X and Y of the world points are used, with Z forced to 0. The
                            ' line is identified to the kernel by its handle value.
                            Call Kernel_GISArcCut(OOCObject.OOCTheme.ID, acadObjIDToBreak.Handle.Value, New OOCGeom.OOCGeomBaseXYZR(selWorldPoint1.X, selWorldPoint1.Y, 0), New OOCGeom.OOCGeomBaseXYZR(selWorldPoint2.X, selWorldPoint2.Y, 0))

                        Else

                            Exit Do

                        End If

                    Else

                        Exit Do

                    End If
                Loop
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeArea

                Dim acadTrAct As Teigha.DatabaseServices.Transaction = AcadDocDB_TransActionAdd(False)

                ' Only Polyline or Polyline2d entities are accepted as the cut line, matched by
                ' full type name.
                Dim acadObjID2Break As Teigha.DatabaseServices.ObjectId = TORTERIOAcTools.selectSingle_byGeomName_asID(acadTrAct, Me.AcadDoc, "Polylinie zeigen, an der geteilt werden soll: ", _
                                                                                                                   {GetType(Teigha.DatabaseServices.Polyline).ToString, GetType(Teigha.DatabaseServices.Polyline2d).ToString})

                Dim acadObj2Break As DBObject
                acadObj2Break = Nothing
                ' The cut line is opened ForRead in this transaction and must stay readable until
                ' its points are read at the next step.
                If acadObjID2Break.IsValid AndAlso Not acadObjID2Break.IsErased Then
                    acadObj2Break = acadTrAct.GetObject(acadObjID2Break, OpenMode.ForRead)
                End If

                If Not acadObj2Break Is Nothing AndAlso Not acadObj2Break.IsErased Then

                    Dim kernelIDColl As New OOCKernel.TORTERIOArray
                    Dim breakPointColl As New VB.Collection

                    Dim pointPicked As Boolean
                    Dim selPoint As Teigha.Geometry.Point3d

                    ' Each picked point selects an area object of the theme at that point. The
                    ' point and the object's handle are stored together only when the selection is
                    ' valid. Declining a pick ends the collection.
                    Do

                        pointPicked = False
                        Call TORTERIOAcTools.getPoint(AcadDocED, "Punkt für Objektwahl zeigen: ", selPoint, pointPicked, 0, False)

                        If Not pointPicked Then Exit Do

                        ' The pick is converted to world coordinates before it is used for
                        ' selection or stored, so the later re-selection uses the same
                        ' coordinates.
                        selPoint = TORTERIOAcTools.getWcsPoint(AcadDoc, selPoint)

                        Dim kernelID As Teigha.DatabaseServices.ObjectId = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl zeigen: ", True, selPoint)

                        If kernelID.IsValid And Not kernelID.IsErased Then
                            breakPointColl.Add(selPoint)
                            kernelIDColl.Add(kernelID.Handle.Value)
                        End If

                    Loop

                    ' Stays Nothing when no area object was chosen, and in that case no cut is
                    ' made.
                    Dim cutLinePointArray As OOCKernel.TORTERIOArray = Nothing

                    If kernelIDColl.Count > 0 Then
                        ' Read while the transaction is still open, because acadObj2Break belongs
                        ' to it.
                        cutLinePointArray = OOCDrawFunc.getPointsFromEntity(CType(acadObj2Break, Teigha.DatabaseServices.Entity), Tolerance)
                    End If

                    If Not acadTrAct Is Nothing Then
                        ' Stopped before Kernel_GISPolyCut so the kernel runs without this
                        ' transaction open.
                        AcadDocDB_TransActionStop(acadTrAct, False, False)
                    End If

                    Dim KernelGeomAddCount As Integer = 0

                    If kernelIDColl.Count > 0 Then
                        ' Passes the theme ID, the handles of every selected area object, and the
                        ' cut line's point array in one call.
                        Call Kernel_GISPolyCut(OOCObject.OOCTheme.ID, kernelIDColl, cutLinePointArray)

                        'new OOCObjects have to be drawn by first selecting a point
                        'first the original cut object then further selected objects
                        Dim freePoint As Teigha.Geometry.Point3d
                        ' After the cut, each stored point is queried again. A hit whose handle is
                        ' among the original cut objects is skipped, so only entities that were
                        ' not cut originals are handed to the kernel.
                        For Each freePoint In breakPointColl
                            acadObjID2Break = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "", False, freePoint)
                            If acadObjID2Break.IsValid AndAlso Not acadObjID2Break.IsErased AndAlso Not kernelIDColl.Contains(acadObjID2Break.Handle.Value) Then
                                ' Sums the per-object results of OOCGeomToKernel_SingleGeomObject.
                                ' For example, two pieces returning 1 each give 2.
                                KernelGeomAddCount = KernelGeomAddCount + OOCGeomToKernel_SingleGeomObject(acadObjID2Break, False, OOCObject, False, "")
                            End If
                        Next

                        If KernelGeomAddCount > 0 Then
                            ' The cut polyline is deleted from the drawing only when at least one
                            ' piece reached the kernel and the CadGeom_Delete setting is on.
                            If My.Settings.CadGeom_Delete Then
                                OOCGeomToKernel_deleteCadObject(acadObj2Break.ObjectId)
                            End If
                        End If

                    End If

                End If

                If Not acadTrAct Is Nothing Then
                    AcadDocDB_TransActionStop(acadTrAct, False, False)
                End If

        End Select

        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' For area themes, collects every closed curve from a layer-based or picked selection and cuts
    ''' the theme's areas with all of their outlines in a single Kernel_GISPolyCut call. Point and
    ''' line themes only produce a message.
    ''' </summary>
    Public Sub OOCModify_SplitMultiple(ByRef OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject, ByVal ActionType As OOCKernelConnDoc.OOCActionType)
        'breaks polygons using the selected cutline entities

        'check types
        If IsNothing(OOCObject) Then Exit Sub
        ' Both guards run before DefThemeTypeVID is read, so a missing object or theme exits
        ' silently.
        If IsNothing(OOCObject.OOCTheme) Then Exit Sub

        Select Case OOCObject.OOCTheme.DefThemeTypeVID.ToString

            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypePoint
                AcSendMessage("Punktelemente können nicht geteilt werden!", True, False, True)
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeLine
                AcSendMessage("Linienelemente können nicht geteilt werden!", True, False, True)
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeArea

                ' extract kernel data and call gis-function
                ' select only closed curves
                Dim selSet As Bricscad.EditorInput.SelectionSet = Nothing
                Dim acadTrAct As Teigha.DatabaseServices.Transaction = Nothing
                Try

                    acadTrAct = AcadDocDB_TransActionAdd(True)

                    ' Any other ActionType leaves selSet as Nothing, which ends in the "keine
                    ' Elemente selektiert" message.
                    If ActionType = OOCKernelConnDoc.OOCActionType.SplitMultipleByLayer Then

                        selSet = TORTERIOAcTools.selectMultiple_byLayerShow(acadTrAct, AcadDoc, vbCr & "Layer durch Objekt auswählen: ", True, False, Nothing)

                    ElseIf ActionType = OOCKernelConnDoc.OOCActionType.SplitMultipleBySelect Then

                        ' Filters the selection by object type name with a wildcard pattern, so
                        ' several polyline types pass.
                        selSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDocED, "*Polyline*", "*", True, True, vbCrLf & "Geschlossene Polylinie(n) wählen: ")

                    End If

                    If Not selSet Is Nothing AndAlso selSet.GetObjectIds.Length > 0 Then

                        Dim cutCurvePointArrayColl As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
                        Dim objID As ObjectId

                        ' we need to extract the points here

                        For Each objID In selSet.GetObjectIds

                            ' Invalid or erased IDs are skipped, and the remaining ones are still
                            ' processed.
                            If Not objID.IsValid OrElse objID.IsErased Then Continue For
                            Dim drawObj As DBObject = acadTrAct.GetObject(objID, OpenMode.ForRead)

                            Dim Curve As Teigha.DatabaseServices.Curve = TryCast(drawObj, Teigha.DatabaseServices.Curve)

                            ' TryCast gives Nothing for non-curves. Non-curves and open curves are
                            ' dropped without any message.
                            If Not Curve Is Nothing AndAlso Curve.Closed Then

                                Dim cutCurvePointArray As OOCKernel.TORTERIOArray = OOCDrawFunc.getPointsFromEntity(CType(Curve, Teigha.DatabaseServices.Entity), Tolerance)

                                ' Point arrays with 0 or 1 entries are dropped, so each kept
                                ' outline has at least two points.
                                If Not cutCurvePointArray Is Nothing AndAlso cutCurvePointArray.Count > 1 Then cutCurvePointArrayColl.Add(cutCurvePointArray)

                            End If

                        Next

                        ' Stopped before the kernel call, so the cut runs without this transaction
                        ' open.
                        AcadDocDB_TransActionStop(acadTrAct, False, False)

                        ' parameters: ID of break and cut objects must be of the same theme!
                        If Not cutCurvePointArrayColl Is Nothing AndAlso cutCurvePointArrayColl.Count > 0 Then
                            If OOCObject.OOCTheme.DefThemeTypeVID.ToString = TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeLine Then
                                Call Kernel_GISArcCut(OOCObject.OOCTheme.ID, cutCurvePointArrayColl)
                            ElseIf OOCObject.OOCTheme.DefThemeTypeVID.ToString = TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeArea Then
                                ' All outlines go in one array, each item being one curve's point
                                ' array.
                                Call Kernel_GISPolyCut(OOCObject.OOCTheme.ID, cutCurvePointArrayColl)
                            End If

                        End If

                    Else
                        AcSendMessage("keine Elemente selektiert!", True, False, True)

                    End If

                Catch ex As Exception
                    AcSendMessage("Elemente konnten nicht geteilt werden: " & ex.Message, True, False, True)
                Finally
                    If Not acadTrAct Is Nothing Then
                        AcadDocDB_TransActionStop(acadTrAct, False, False)
                    End If
                End Try

        End Select

    End Sub

    ''' <summary>
    ''' Joins pairs of objects of OOCObject's theme: lines through Kernel_GISArcConnect and areas
    ''' through Kernel_GISPolyConnect. For areas, the screen position DropX/DropY serves as the
    ''' first base-object point, so no prompt is needed for it.
    ''' </summary>
    Public Sub OOCModify_Join(ByRef OOCObject As OOCConfigData.OOCObject, ByVal DropX As Integer, ByVal DropY As Integer)
        ' A failing statement is skipped and execution continues, so errors here are not reported.
        On Error Resume Next

        ' select theme-type
        Select Case OOCObject.OOCTheme.DefThemeTypeVID
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypePoint
                AcSendMessage("Punktelemente können nicht vereinigt werden", True, False, True)
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeLine

                'loop through obj1
                Do
                    'get obj 1
                    Dim CadID_Obj1 As ObjectId = OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Objekt 1 zeigen: ", True, 512)
                    ' The loop repeats pairs of selections until either selection fails, and each
                    ' valid pair is joined.
                    If CadID_Obj1.IsValid And Not CadID_Obj1.IsErased Then
                        'get obj 2
                        Dim CadID_Obj2 As ObjectId = OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Objekt 2 zeigen: ", True, 512)
                        If CadID_Obj2.IsValid And Not CadID_Obj2.IsErased Then

                            ' Handles are added in pick order: object 1 first, then object 2.
                            Dim ExtIDColl As New OOCKernel.TORTERIOArray
                            ExtIDColl.Add(CadID_Obj1.Handle.Value)
                            ExtIDColl.Add(CadID_Obj2.Handle.Value)

                            ' A negative return from the kernel is reported as a failed join,
                            ' while other values pass silently.
                            If Kernel_GISArcConnect(OOCObject.OOCTheme.ID, ExtIDColl) < 0 Then
                                AcSendMessage("Elemente konnten nicht vereinigt werden", True, False, True)
                            End If

                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If

                Loop
            Case TORTERIO.OOC.OOCKernel.OOCKernelConst.CONST_ThemeBaseTypeArea

                'loop through obj1
                Dim Finished As Boolean = False
                ' True only during the first outer round, when the drop point is used instead of
                ' prompting the user.
                Dim tmpSelPointFirst As Boolean = True
                ' Remembers the last valid base object across rounds so its highlight can be
                ' cleared after the inner loop.
                Dim baseObjID_G As Teigha.DatabaseServices.ObjectId = Nothing
                Dim tmpNoCadSelRepeats As Long

                Do Until Finished
                    tmpNoCadSelRepeats = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

                    Dim worldPoint As Teigha.Geometry.Point3d
                    Dim pointPicked As Boolean = False

                    If tmpSelPointFirst Then
                        'when calling the dropdown menu by RMB-click then use the current mouse position 
                        'to enhance user-friendlyness with two steps selecting fucntions
                        worldPoint = TORTERIOAcConn.getWorldCoordsFromScreenCoords(DropX, DropY)
                        pointPicked = True
                    Else
                        Call TORTERIOAcTools.getPoint(AcadDocED, "Punkt für Objektwahl (Basisobjekt) zeigen: ", worldPoint, pointPicked, 0, False)
                        worldPoint = TORTERIOAcTools.getWcsPoint(AcadDoc, worldPoint)
                    End If

                    If pointPicked Then

                        ' Every inner round uses the same worldPoint, so the base object is looked
                        ' up afresh at that point after each join instead of being reused.
                        Do Until Finished

                            Dim selObjIDColl As New OOCKernel.TORTERIOArray

                            'select first object (reference)
                            Dim baseObjID As Teigha.DatabaseServices.ObjectId = Nothing
                            baseObjID = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl (Basisobjekt) zeigen: ", True, worldPoint)

                            If baseObjID.IsValid And Not baseObjID.IsErased Then
                                baseObjID_G = baseObjID
                                selObjIDColl.Add(baseObjID.Handle.Value)
                            Else
                                ' On the first round, an empty drop point leaves only the inner
                                ' loop, and the outer loop then prompts for a point. On later
                                ' rounds it ends the command.
                                If tmpSelPointFirst Then
                                    Exit Do
                                Else
                                    Finished = True
                                    Exit Do
                                End If
                            End If


                            Dim unionObjID As Teigha.DatabaseServices.ObjectId = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl (zu vereinigendes Objekt) zeigen: ", True, 0)
                            ' An invalid second object, or one equal to the base, ends the inner
                            ' loop without finishing, so the outer loop asks for a new base point.
                            If unionObjID.IsValid AndAlso Not baseObjID = unionObjID Then
                                selObjIDColl.Add(unionObjID.Handle.Value)
                            Else
                                Exit Do
                            End If

                            ' selObjIDColl holds exactly two handles at this point, with the base
                            ' object first.
                            Call Kernel_GISPolyConnect(OOCObject.OOCTheme.ID, selObjIDColl)

                        Loop


                        'unhighlight
                        If baseObjID_G.IsValid AndAlso Not baseObjID_G.IsErased Then
                            ' Runs once per outer round for the last remembered base object, even
                            ' when this round selected none.
                            Dim acadTrAct As Teigha.DatabaseServices.Transaction = AcadDocDB_TransActionAdd(True)
                            If Not acadTrAct Is Nothing Then
                                Dim acadEnt As Teigha.DatabaseServices.Entity = CType(acadTrAct.GetObject(baseObjID_G, OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                                TORTERIOAcTools.setObjectHighlight(acadEnt, False)
                                AcadDocDB_TransActionStop(acadTrAct, False, False)
                            End If
                        End If

                    Else

                        Finished = True

                    End If

                    ' From the second outer round on, the base point is prompted instead of taken
                    ' from DropX/DropY.
                    If tmpSelPointFirst Then tmpSelPointFirst = False

                Loop
        End Select

    End Sub

#Region "Geometry: Remove"
    'this can be called directly by user event or by graphWFS-deleting geom's from FDO DB
    Public Sub OOCModify_Remove(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal ExternalID As System.Int64, ByVal DispRepObjectIDColl As Teigha.DatabaseServices.ObjectIdCollection, Optional ByRef KernelMsgID As OOCKernel.OOCKernelMessage = Nothing)

        ' An ExternalID of zero or less does nothing at all, including no display removal.
        If ExternalID > 0 Then

            ' Display representation objects are removed before the entity lookup, so they go even
            ' when the entity is then not found.
            Call OOCDispRepObjectsRemoveSingle(TrAct, ExternalID, DispRepObjectIDColl)

            Try
                ' The handle is looked up ForWrite. A non-Entity object makes CType throw, which
                ' the Catch reports as missing or of the wrong type.
                Dim acadEntity As Teigha.DatabaseServices.Entity = CType(TORTERIOAcTools.getObjectByHandle(TrAct, Me.AcadDocDB, ExternalID, OpenMode.ForWrite), Teigha.DatabaseServices.Entity)

                If Not acadEntity Is Nothing Then
                    OOCGeomInfo.removeOOCGeomInfo(acadEntity)
                    ' What happens to the entity depends on whether KernelMsgID is set after this
                    ' call: if set, the entity is erased; if not, it stays in the drawing and is
                    ' moved to layer "0".
                    Kernel_GeomRemoved(KernelMsgID, ExternalID)

                    If Not KernelMsgID Is Nothing Then
                        acadEntity.Erase()
                    Else
                        acadEntity.Layer = "0"
                    End If
                Else
                    'call from OOC-GraphWFS back to acad drawing
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOC-Gis-Geomtry zum Löschen nicht verfügbar (handle: '" & Hex(ExternalID) & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Catch ex As Exception
                ' The handle is shown in hexadecimal; for example, 255 appears as 'FF'.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOC-Gis-Geomtry zum Löschen nicht verfügbar oder falscher Typ (handle: '" & Hex(ExternalID) & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try

        End If

    End Sub


#End Region

#Region "Annotations"


    ''' <summary>
    ''' Returns the count from OOCGeomToKernel_SingleAnnotationObj for the first kernel element
    ''' found at X/Y in the theme. The function falls through to the default 0 when nothing is
    ''' found, and returns 0 on an exception.
    ''' </summary>
    Public Function OOCAnnotation_CreateByLinkTemplate(ByVal OOCThemeID As Integer, ByVal X As Double, ByVal Y As Double, ByVal Rot As Double) As Integer
        'this function uses the first graph found at point X/Y to derive the annotation by.

        Try
            ' The point is passed with Z set to 0, so only the plan position selects the element.
            Dim GraphArr As OOCKernel.TORTERIOArray = Kernel_GetElementsByPoint(OOCThemeID, New TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(X, Y, 0))
            If Not GraphArr Is Nothing AndAlso GraphArr.Count > 0 Then
                Dim OOCGeom As OOCKernel.OOCGeom.OOCGeomBase = CType(GraphArr.Item(0), OOCKernel.OOCGeom.OOCGeomBase)

                ' The theme collection is keyed by the ID as text; for example, theme 12 is looked
                ' up as "12".
                Dim OOCTheme As OOCConfigData.OOCTheme = CType(Me.OOCKernelConnApp.OOCThemeColl(OOCThemeID.ToString), OOCConfigData.OOCTheme)
                Return OOCGeomToKernel_SingleAnnotationObj(New Teigha.Geometry.Point3d(X, Y, 0), Rot, True, OOCTheme, OOCGeom)

            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Places annotations in a loop until the user declines a point. The first hit fixes the theme,
    ''' and every later pick looks only in that theme. The result is a count message, and the
    ''' original OSMODE is restored at the end.
    ''' </summary>
    Public Sub OOCAnnotation_Create()

        ' With errors skipped, execution still reaches the OSMODE restore at the end after a
        ' failing statement.
        On Error Resume Next

        Dim AnnotationCount As Integer = 0
        Dim cOOCTheme As OOCConfigData.OOCTheme = Nothing
        ' The current object snap mode is saved here and written back before the method returns.
        Dim oldOsmode As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE"))
        Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", 588)

        Dim Finished As Boolean = False
        ' cOOCTheme persists across rounds and only changes while it is Nothing.
        Do Until Finished

            Dim pointPicked As Boolean = False
            Dim selPoint As Teigha.Geometry.Point3d

            'getpoint
            If Not cOOCTheme Is Nothing AndAlso cOOCTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Polygon Then
                'snap off for polys - enter free point
                Call TORTERIOAcTools.getPoint(AcadDocED, "Beschriftungsposition zeigen: ", selPoint, pointPicked, -1, False)
            Else
                'snap on as default for other theme-types
                'osm_cen+osm_node+osm_insert+osm_nearest
                Call TORTERIOAcTools.getPoint(AcadDocED, "Beschriftungsposition zeigen: ", selPoint, pointPicked, 588, False)
            End If


            If pointPicked Then

                Dim AnnotationPoint As Teigha.Geometry.Point3d = TORTERIOAcTools.getWcsPoint(AcadDoc, selPoint)

                'get the OOC Theme of the selected object if not defined already
                Dim selOOCGeomBase As OOCKernel.OOCGeom.OOCGeomBase = Nothing

                ' With a theme already fixed, only that theme is searched, and a miss just prints
                ' a message and waits for the next point.
                If Not cOOCTheme Is Nothing Then
                    ' Unlike the link-template function, the picked point's Z value is passed as
                    ' well.
                    Dim GraphArr As OOCKernel.TORTERIOArray = Kernel_GetElementsByPoint(cOOCTheme.ID, New OOCGeom.OOCGeomBaseXYZR(AnnotationPoint.X, AnnotationPoint.Y, AnnotationPoint.Z, 0, 0))
                    If Not GraphArr Is Nothing AndAlso GraphArr.Count > 0 Then
                        selOOCGeomBase = GraphArr.Item(0)
                    Else
                        AcSendMessage(vbCr & "Kein OOCObjekt (Thema: '" & cOOCTheme.Description & "' an angegebener Position", True, False, True)
                    End If

                Else
                    Dim tmpOOCTheme As LstItemTheme = Nothing
                    ' Fills selOOCGeomBase and tmpOOCTheme. On failure both are reset, so the next
                    ' pick tries theme detection again.
                    If Not OOCSelectTheme_byPoint(AnnotationPoint, vbCr & "Kein Objekt zum Beschriften an angegebener Position vorhanden", selOOCGeomBase, tmpOOCTheme) Then
                        cOOCTheme = Nothing
                        selOOCGeomBase = Nothing
                    Else
                        ' The theme object is taken from pOOCConfigData.OOCThemeColl using the ID
                        ' of the found list item.
                        cOOCTheme = Me.pOOCConfigData.OOCThemeColl.Item(tmpOOCTheme.ID)
                    End If
                End If

                If Not selOOCGeomBase Is Nothing AndAlso Not cOOCTheme Is Nothing Then
                    Dim AnnoRot As Double = 0
                    ' A rotation is asked for only for line themes or when the drawing info
                    ' DocRotateReq is set; otherwise it stays 0. The original UCS pick is the base
                    ' point.
                    If cOOCTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Line OrElse pDrawingInfo("DocRotateReq") Then
                        AnnoRot = TORTERIOAcTools.getRotAngle(AcadDocED, "Drehung: ", selPoint, True, 513)
                    End If


                    ' Adds the per-call result; for example, three successful placements returning
                    ' 1 each give 3.
                    AnnotationCount = AnnotationCount + OOCGeomToKernel_SingleAnnotationObj(AnnotationPoint, AnnoRot, True, cOOCTheme, selOOCGeomBase)
                    ' Cleared so the next round cannot annotate the same object without a new
                    ' pick.
                    selOOCGeomBase = Nothing

                End If

            Else
                Finished = True
            End If

        Loop

        If AnnotationCount > 0 Then
            AcSendMessage(AnnotationCount & " Annotation(s) an Kernel übergeben", True, False, True)
        End If

        Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", oldOsmode)
        ' Runs after the snap mode is restored, whether or not any annotation was placed.
        AcSendCommandPrompt()

        On Error GoTo 0

    End Sub

#End Region

End Class
End Namespace
