' Draws debug geometry into model space, resolves kernel objects to drawing ObjectIds, and reacts
' to document events for selection changes, command end and appended objects. A selection change
' maps each picked entity through OOCGeomInfo to its GIS object. That mapping drives tree marking,
' the attribute panel, the implied selection and the pick-first cache
' pAcadPickFirst_OOCObjInfoColl. The appended-object handler fills the added and modified
' collections, and the command-ended handler hands these to GeomObjects_HandleModified,
' HandleCreated and HandleErased. Both transactional handlers clear AcadEventsActive while they
' run, so database changes they make do not re-enter them.
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel
Imports System.Windows.Forms
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports cg = TORTERIO.OOC.OOCConfig.OOCConfig.GlobeObjects
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Bricscad.ApplicationServices
Imports BrxDb = Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.Geometry
Imports BrxGe = Teigha.Geometry
Imports TORTERIOAcadConn = TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel.OOCGeom.Factory
Imports TORTERIO.Types.NetExtensions
Imports Teigha.DatabaseServices


Namespace OOCAcad
Partial Public Class OOCKernelConnDoc
    '---------------------------------------Acad-document and event collections---------------------------------------------

    '------------------------------------------------------------------------------------------------------------------------

    'Debug.----------------------------------------------------------------------------------------------------------------------------------
    '--- Debug-Zeichnen der vorbereiteten Polys ---
    Private Sub debugDrawPreparedPolys(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByRef EntColl As Teigha.DatabaseServices.DBObjectCollection)
        ' Model space is opened for write once, before the loop, so every appended entity goes
        ' into the same record within the caller's transaction.
        Dim mSpace As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)

        If EntColl IsNot Nothing AndAlso EntColl.Count > 0 Then
            ' An invalid ObjectId means the entity has not been added to a database yet; only
            ' those are drawn, so entities already in the drawing are neither recoloured nor
            ' appended again.
            For Each oEnt As Teigha.DatabaseServices.Entity In EntColl

                'nur neue Objekte aufzeichnen
                If Not oEnt.ObjectId.IsValid Then
                    ' ACI colour index 1 is red, which makes the debug output stand out.
                    oEnt.ColorIndex = 1

                    ' AppendEntity makes the entity database-resident, and AddNewlyCreatedDBObject
                    ' then registers it with the transaction so it is committed or discarded
                    ' together with it.
                    mSpace.AppendEntity(oEnt)
                    TrAct.AddNewlyCreatedDBObject(oEnt, True)

                End If
            Next
        End If

    End Sub
    'Debug.----------------------------------------------------------------------------------------------------------------------------------



    'OOC-Obj- 
    '   1. Geometrie, via ID und Geom_ID wir der passende directDraw_Subtype ermittelt
    Friend Function OOCDrawObjectSingle_getSubDrawFuncShapeExport(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject, ByRef DispRepID As Integer) As OOCConfig.OOCConfigData.OOCObjectDrawFunc
        ' Stays Nothing when the object is Nothing, has no draw functions, or no function matches
        ' both the display representation and the subtype.
        OOCDrawObjectSingle_getSubDrawFuncShapeExport = Nothing

        If OOCObject IsNot Nothing AndAlso OOCObject.OOCDrawFuncColl IsNot Nothing AndAlso OOCObject.OOCDrawFuncColl.Count > 0 Then
            For Each oAct As OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl
                ' Only draw functions of the requested display representation are considered, and
                ' the first match returns, so collection order decides between duplicates.
                If oAct.OOCDispRep.ID = DispRepID Then

                    ' The subtype is compared by exact runtime type with GetType.Equals, so a
                    ' class derived from OOCObjectExchangeFunc_ImportGeom does not match.
                    Dim oSubType As Object = oAct.OOCDrawFuncPropsSubType


                    'Export--------------------------------------------
                    If oSubType.GetType.Equals(GetType(OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportGeom)) Then

                        OOCDrawObjectSingle_getSubDrawFuncShapeExport = oAct
                        Exit Function
                    End If
                End If

            Next

        End If

    End Function

    '-----------------------------------------------------------------------------------------------
    Public Function getObjIDsFromKernelObjArr(ByRef KernelObjects As OOCKernel.TORTERIOArray) As Teigha.DatabaseServices.ObjectIdCollection
        ' The result is always a new collection, empty when KernelObjects is Nothing or when
        ' nothing resolves.
        getObjIDsFromKernelObjArr = New Teigha.DatabaseServices.ObjectIdCollection

        If KernelObjects IsNot Nothing Then

            For Each oKernelGeomObj As OOCGeomBase In KernelObjects
                ' ExternalID is a number; Hex turns it into the handle string that is resolved
                ' against AcadDocDB, e.g. 255 becomes "FF".
                Dim nextID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, Hex(oKernelGeomObj.ExternalID))

                'nur gültige Objekte aufzeichnen
                If nextID.IsValid AndAlso Not nextID.IsErased Then
                    getObjIDsFromKernelObjArr.Add(nextID)

                    '------------------------------------------------------
                    'Lookup auf Kernel-Annotations
                    Dim arrAnnos As TORTERIOArray = Kernel_GetAnnotations(oKernelGeomObj.Theme.ID, oKernelGeomObj.ExternalID)
                    ' Annotations are looked up by theme ID and ExternalID only for objects that
                    ' resolved, and each one is added right after its owner.
                    If arrAnnos IsNot Nothing AndAlso arrAnnos.Count > 0 Then
                        For Each oKernelAnno As OOCGeomAnnotation In arrAnnos
                            Dim nextAnnoID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, Hex(oKernelAnno.ExternalID))

                            If nextAnnoID.IsValid AndAlso Not nextAnnoID.IsErased Then
                                getObjIDsFromKernelObjArr.Add(nextAnnoID)
                            Else
                                ' A missing annotation is reported and skipped; its owner stays in
                                ' the result and the remaining annotations are still checked.
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel-Annotation ist nicht in Zeichnung (ExternalID: " & oKernelAnno.ExternalID.ToString, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                                Continue For
                            End If

                        Next
                    End If
                Else
                    ' A missing or erased object is reported and skipped together with its
                    ' annotations, so the result can hold fewer IDs than KernelObjects has items.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel-Element ist nicht in Zeichnung (ExternalID: " & oKernelGeomObj.ExternalID.ToString, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                    Continue For
                End If
            Next
        End If

    End Function

    '--------------------------------------------------------------------
    '--- Einen einzelnen Polyline zum DebugDraw hinzufügen ---
    Private Function DebugDrawObjectSingle_PLine(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef GeomObj As OOCGeom.OOCGeomBase, ByVal EntColor As Teigha.Colors.Color) As Integer
        ' Returns 1 when the polyline was appended and 0 otherwise; under On Error Resume Next,
        ' errors do not propagate and are detected through Err.Number.
        DebugDrawObjectSingle_PLine = 0

        On Error Resume Next

        ' The constructor argument is only an initial capacity. Each vertex is inserted at its own
        ' index with bulge 0, giving straight segments, and widths -1; Z is dropped.
        Dim mPline As New Teigha.DatabaseServices.Polyline(GeomObj.Vertizes.Count - 1)
        For I As Integer = 0 To GeomObj.Vertizes.Count - 1
            Dim nextPoint As New Teigha.Geometry.Point2d(GeomObj.Vertizes.Item(I).X, GeomObj.Vertizes.Item(I).Y)
            mPline.AddVertexAt(I, nextPoint, 0.0, -1, -1)
            ' Stops at the first failed vertex so the error remains in Err for the check below.
            If Err.Number Then Exit For
        Next

        If mPline IsNot Nothing AndAlso Err.Number = 0 Then
            ' Only OOCGeomPoly is closed, which joins the last vertex back to the first; other
            ' geometries stay open lines.
            If TypeOf (GeomObj) Is OOCGeomPoly Then
                mPline.Closed = True
            End If

            ' Appends to model space of AcadDocDB within the caller's transaction, which must stay
            ' open until it is committed.
            Call TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(mPline)
            mPline.Color = EntColor
            TrAct.AddNewlyCreatedDBObject(mPline, True)
        Else
            MessageAdd2("Polyline could not be built", Err)
        End If

        If Err.Number = 0 AndAlso mPline IsNot Nothing Then DebugDrawObjectSingle_PLine = 1

        On Error GoTo 0
    End Function

    '--- Einen einzelnen Punkt zum DebugDraw hinzufügen ---
    Private Function DebugDrawObjectSingle_Point(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef GeomObj As OOCGeom.OOCGeomBaseXYZR, ByVal EntColor As Teigha.Colors.Color) As Integer
        DebugDrawObjectSingle_Point = 0

        On Error Resume Next
        Dim pGeomObj As OOCGeom.OOCGeomBaseXYZR = GeomObj
        ' The point keeps the full X, Y and Z of the geometry, unlike the polyline path, which
        ' uses only X and Y.
        Dim point As New Teigha.DatabaseServices.DBPoint(New Teigha.Geometry.Point3d(pGeomObj.X, pGeomObj.Y, pGeomObj.Z))
        point.Color = EntColor

        Call TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(point)
        TrAct.AddNewlyCreatedDBObject(point, True)

        ' Returns 1 on success and 0 if any earlier step raised an error.
        If Err.Number = 0 AndAlso point IsNot Nothing Then DebugDrawObjectSingle_Point = 1

        On Error GoTo 0
    End Function

    '--- Einen einzelnen Text mit Koordinate zum DebugDraw hinzufügen ---
    Private Function DebugDrawObjectSingle_Text(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef GeomObj As OOCGeom.OOCGeomBaseXYZR, ByVal TextHeight As Double, ByVal EntColor As Teigha.Colors.Color) As Integer
        DebugDrawObjectSingle_Text = 0
        On Error Resume Next

        Dim oText As New Teigha.DatabaseServices.DBText
        ' The label shows the geometry's TempStr at its X, Y, Z with the height passed in.
        oText.Position = New Teigha.Geometry.Point3d(GeomObj.X, GeomObj.Y, GeomObj.Z)
        oText.Height = TextHeight
        oText.TextString = GeomObj.TempStr
        oText.Color = EntColor

        Call TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(oText)
        oText.SetDatabaseDefaults()
        TrAct.AddNewlyCreatedDBObject(oText, True)

        If Err.Number = 0 AndAlso oText IsNot Nothing Then DebugDrawObjectSingle_Text = 1

        On Error GoTo 0
    End Function

#Region "non-Transactional Eventhandler"
    ''' <summary>
    ''' Runs outside a command transaction whenever the pick set changes. Tree marks are cleared
    ''' first, so every event rebuilds them from the current selection alone.
    ''' </summary>
    Friend Sub pNEW_SelectionChanged(ByVal ObjIDs As Teigha.DatabaseServices.ObjectId()) Handles pAcadDocEvents.SelectionChanged
        Call OOC_UiMain.OOCMainUI.TREE_ClearMarkedNodes()

        ' An empty array has upper bound -1, so it takes the else branch, just like Nothing.
        If ObjIDs IsNot Nothing AndAlso Not ObjIDs.GetUpperBound(0) < 0 Then
            ' SelectAsGIS is read once, so the collection phase and the final branch use the same
            ' mode.
            Dim bSelectMultipleAsGIS As Boolean = OOC_UiMain.OOCMainUI.SelectAsGIS
            ' colInfos holds the GIS-side OOCGeomInfo per Key, without duplicates. IDsSelected
            ' holds picks without any OOCGeomInfo. bHasIDOfBlock records that a display geometry
            ' or annotation was picked rather than the GIS object itself.
            Dim colInfos As New Microsoft.VisualBasic.Collection
            Dim IDsSelected As New Teigha.DatabaseServices.ObjectIdCollection
            Dim bHasIDOfBlock As Boolean = False

            Dim pAcadTr As Teigha.DatabaseServices.Transaction = Nothing
            Try
                'letzten Node für TREE
                Dim oLastOOCGeomInfo As OOCGeomInfo = Nothing
                'Objekte die markiert werden sollen, nach OOCObject sortiert (Key) ---
                Dim colObjectsToMark As New Microsoft.VisualBasic.Collection

                ' A non-locking transaction is opened only to read OOCGeomInfo from the picked
                ' entities.
                pAcadTr = AcadDocDB_TransActionAdd(False)
                For Each pID As Teigha.DatabaseServices.ObjectId In ObjIDs
                    Dim rBase As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, pID, pAcadTr)
                    If rBase IsNot Nothing Then 'wenn besitzt Geometrie_Baseclass
                        ' A picked display geometry is redirected to the GIS geometry behind its
                        ' GisGeomHandle, so colInfos collects the GIS object while the tree node
                        ' follows the display object.
                        If rBase.IsDispGeom AndAlso rBase.GisGeomHandle.Length > 0 Then '== Geom-Objekt
                            bHasIDOfBlock = True 'Markierung als Spezialfall, da Komponenten
                            Dim rBaseGeom As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, rBase.GisGeomHandle), pAcadTr)
                            If rBaseGeom IsNot Nothing AndAlso Not colInfos.Contains(rBaseGeom.Key) Then colInfos.Add(rBaseGeom, rBaseGeom.Key)
                            rBaseGeom = Nothing

                            oLastOOCGeomInfo = rBase 'immer neuen Auswahlnode aufzeichnen

                        ElseIf rBase.IsDispAnno AndAlso rBase.GisAnnoHandle.Length > 0 Then '== Anno-Objekt
                            bHasIDOfBlock = True 'Markierung als Spezialfall, da Komponenten
                            ' A picked display annotation is redirected to its GIS annotation. The
                            ' tree node then follows the GIS geometry when a geometry handle is
                            ' also stored; otherwise the previous node is kept.
                            Dim rBaseAnno As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, rBase.GisAnnoHandle), pAcadTr)
                            If rBaseAnno IsNot Nothing Then
                                If Not colInfos.Contains(rBaseAnno.Key) Then colInfos.Add(rBaseAnno, rBaseAnno.Key)
                                'auch Geometrie ermitteln 
                                If rBase.GisGeomHandle.Length > 0 Then
                                    oLastOOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, rBase.GisGeomHandle), pAcadTr)
                                End If
                                rBaseAnno = Nothing
                            End If
                        ElseIf rBase.IsGisGeom Or rBase.IsGisAnno Then '== Gis-Objekt
                            ' A GIS object picked directly is used as it is.
                            If Not colInfos.Contains(rBase.Key) Then colInfos.Add(rBase, rBase.Key)
                            oLastOOCGeomInfo = rBase
                        End If
                        rBase = Nothing
                    Else
                        ' Entities without OOCGeomInfo are plain drawing objects; they return to
                        ' the selection only in GIS mode and only when OOCSelect_IncludeEmptyGeom
                        ' is set.
                        IDsSelected.Add(pID)
                    End If

                    ' oLastOOCGeomInfo carries over between iterations, and the Contains test on
                    ' OOCObjectID keeps each OOCObject once. Example: picks belonging to objects
                    ' 7, 7 and 9 give two entries, keyed "7" and "9".
                    If oLastOOCGeomInfo IsNot Nothing AndAlso oLastOOCGeomInfo.OOCObject IsNot Nothing Then
                        'nur aufzeichnen, falls noch nicht vorhanden
                        If Not colObjectsToMark.Contains(oLastOOCGeomInfo.OOCObjectID.ToString) Then colObjectsToMark.Add(oLastOOCGeomInfo.OOCObject, oLastOOCGeomInfo.OOCObjectID.ToString)
                    End If
                Next

                '--- Nodes farbig markieren ---
                If colObjectsToMark IsNot Nothing AndAlso colObjectsToMark.Count > 0 Then
                    OOC_UiMain.OOCMainUI.TREE_SetNodeColorsByOOCObject(colObjectsToMark)
                End If

                '--- Node selektieren NUR 1.Node ---
                If oLastOOCGeomInfo IsNot Nothing Then
                    ' Only the last resolved info selects a tree node, so with several picks the
                    ' node of the last one processed is shown.
                    OOC_UiMain.OOCMainUI.TREE_SetNodeByOOCObject(oLastOOCGeomInfo.OOCObject)
                End If

                ' The read transaction is ended without committing.
                If pAcadTr IsNot Nothing Then AcadDocDB_TransActionStop(pAcadTr, False, False)
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei der Auswahlverarbeitung: " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Finally
                ' Ends the transaction when an exception left the loop early.
                If pAcadTr IsNot Nothing Then AcadDocDB_TransActionStop(pAcadTr, False, False)
            End Try

            ' In GIS mode the pick set is replaced by the GIS objects, their kernel annotations
            ' and, optionally, the plain entities. Picking a display copy therefore selects its
            ' GIS object.
            If bSelectMultipleAsGIS Then
                'bestehende Auswahl löschen
                pAcadDoc.Editor.SetImpliedSelection(New Teigha.DatabaseServices.ObjectId() {})

                If colInfos.Count > 0 OrElse IDsSelected.Count > 0 Then
                    ' Declaring upper bound Count - 1 gives an empty array when colInfos is empty,
                    ' e.g. when only plain entities were picked, so the attribute panel receives
                    ' zero infos.
                    Dim arrInfos(colInfos.Count - 1) As OOCGeomInfo
                    Dim nextCounter As Integer = 0
                    Dim impliedSelIDs As New Teigha.DatabaseServices.ObjectIdCollection

                    'immer das Bauteil aufzeichnen
                    If colInfos.Count > 0 Then
                        For Each oInfo As OOCGeomInfo In colInfos
                            ' ExternalID is passed to the handle lookup as it stands here, whereas
                            ' the kernel annotation IDs below are converted with Hex first.
                            impliedSelIDs.Add(TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, oInfo.ExternalID))
                            arrInfos(nextCounter) = oInfo
                            nextCounter += 1

                            'oInfos sollen in AcadConnection zwischengespeichert werden und nur zurückgegeben werden wenn über die BasicAttributes nicht zu ermitteln ist
                            If Not Me.pAcadPickFirst_OOCObjInfoColl.Contains(oInfo.Key) Then Me.pAcadPickFirst_OOCObjInfoColl.Add(oInfo, oInfo.Key)


                            '------------------------------------------------------
                            'Lookup auf Kernel-Annotations
                            Dim arrAnnos As TORTERIOArray = Kernel_GetAnnotations(oInfo.OOCThemeID, oInfo.ExternalID)
                            ' Kernel annotations of each GIS object join the selection, so an
                            ' object and its annotations are picked together.
                            If arrAnnos IsNot Nothing AndAlso arrAnnos.Count > 0 Then
                                For I As Integer = 0 To arrAnnos.Count - 1
                                    impliedSelIDs.Add(TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, Hex(CType(arrAnnos.Item(I), OOCGeomAnnotation).ExternalID)))
                                Next
                            End If

                        Next
                    End If


                    'Objekte ohne OOC-Geometrie ergänzen
                    If My.Settings.OOCSelect_IncludeEmptyGeom Then
                        If IDsSelected.Count > 0 Then
                            For Each oID As Teigha.DatabaseServices.ObjectId In IDsSelected
                                impliedSelIDs.Add(oID)
                            Next
                        End If
                    End If

                    'nur 1x Markieren!
                    If impliedSelIDs.Count > 0 Then
                        ' The collected IDs are copied into an array and set as the implied
                        ' selection in a single call.
                        Dim aryParam(impliedSelIDs.Count - 1) As Teigha.DatabaseServices.ObjectId
                        impliedSelIDs.CopyTo(aryParam, 0)
                        pAcadDoc.Editor.SetImpliedSelection(aryParam)
                    End If

                    '--- OOCAttribute beschreibbar ---
                    OOC_UiMain.OOCMainUI.UC_OOCAttributes.ShowReadOnly = False
                    ' In GIS mode the attribute panel is always writable.
                    OOC_UiMain.OOCMainUI.UC_OOCAttributes.OOCGeomInfoColl = arrInfos

                End If

            Else
                'relevante Objekte als Einzelobjekte übergeben und in Liste aufnehmen

                If colInfos.Count > 0 Then
                    ' Without GIS mode the pick set stays as the user made it; only the attribute
                    ' panel and the pick-first cache are updated.
                    Dim arrInfos(colInfos.Count - 1) As OOCGeomInfo
                    Dim nextCounter As Integer = 0

                    For Each oInfo As OOCGeomInfo In colInfos
                        arrInfos(nextCounter) = oInfo
                        nextCounter += 1

                        'oInfos sollen in AcadConnection zwischengespeichert werden und nur zurückgegeben werden wenn über die BasicAttributes nicht zu ermitteln ist
                        If Not Me.pAcadPickFirst_OOCObjInfoColl.Contains(oInfo.Key) Then Me.pAcadPickFirst_OOCObjInfoColl.Add(oInfo, oInfo.Key)
                    Next

                    '--- OOCAttribute anzeigen ---
                    OOC_UiMain.OOCMainUI.UC_OOCAttributes.ShowReadOnly = bHasIDOfBlock
                    ' The panel is read-only when any display geometry or annotation was among the
                    ' picks, and writable when only GIS objects were picked.
                    OOC_UiMain.OOCMainUI.UC_OOCAttributes.OOCGeomInfoColl = arrInfos

                End If

            End If

        Else
            'Löschen weil keine Selektion errechnet werden konnte
            If ObjIDs Is Nothing Then If Me.pAcadPickFirst_OOCObjInfoColl IsNot Nothing Then Me.pAcadPickFirst_OOCObjInfoColl.Clear()
        End If

        ' Runs for every event, whichever branch was taken; a Nothing selection has just cleared
        ' the pick-first cache, while an empty array keeps it.
        Me.GeomObjects_HandleModified()

    End Sub

#End Region

#Region "transactional Eventhandler"

#Region "Commandeneded"
    'event when commandEnded an change marked
    Private Sub pNEW_CommandEnded(ByVal CommandName As String) Handles pAcadDocEvents.CommandEnded
        ' Runs only when events are active and at least one of the modified, added or erased
        ' collections holds entries gathered during the command.
        If AcadEventsActive AndAlso ((pAcadModified_OOCObjInfoColl IsNot Nothing AndAlso pAcadModified_OOCObjInfoColl.Count > 0) OrElse (pAcadAdded_OOCObjInfoColl IsNot Nothing AndAlso pAcadAdded_OOCObjInfoColl.Count > 0) OrElse (pAcadErased_OOCObjInfoColl IsNot Nothing AndAlso pAcadErased_OOCObjInfoColl.Count > 0)) Then
            ' Under On Error Resume Next, a failure in one handler does not stop the others or the
            ' restore of AcadEventsActive below.
            On Error Resume Next
            Dim actEventState As Boolean = AcadEventsActive
            ' Events are switched off so database changes made while processing do not feed the
            ' collections being processed.
            AcadEventsActive = False

            '------------------------------------------
            GeomObjects_HandleModified()
            ' The order of processing is modified, then created, then erased.
            GeomObjects_HandleCreated()
            GeomObjects_HandleErased()
            '------------------------------------------
            AcadEventsActive = actEventState
            On Error GoTo 0
        End If

    End Sub
#End Region

#Region "ObjectAppended"
    ''' <summary>
    ''' Runs for every object appended to the database. While AcadEventsActive is False, e.g. during
    ''' CommandEnded processing or inside this handler, appended objects are ignored.
    ''' </summary>
    Private Sub pNEW_ObjectAppended(ByVal DBObject As Teigha.DatabaseServices.DBObject) Handles pAcadDocEvents.ObjectAppended
        If AcadEventsActive Then
            Dim actEventState As Boolean = AcadEventsActive
            ' Events are turned off before the transaction opens, so the XData or info removal
            ' below does not re-enter this handler.
            AcadEventsActive = False
            Dim pAcadTr As Teigha.DatabaseServices.Transaction = Nothing
            Try
                ' The True argument requests a locking transaction, since the handler may modify
                ' the appended entity.
                pAcadTr = AcadDocDB_TransActionAdd(True) 'with_Locking
                Dim objInfo As OOCGeomInfo = Nothing
                ' An appended entity that carries OOCGeomInfo but is neither a GIS geometry nor a
                ' GIS annotation has that info removed further down.
                objInfo = OOCGeomInfo.getOOCGeomInfo(Me, DBObject.ObjectId(), pAcadTr)

                '--- geometry and annotation objects ---
                If objInfo IsNot Nothing AndAlso (objInfo.IsGisGeom OrElse objInfo.IsGisAnno) Then
                    'nur AppendedGeomObjekte als modified markieren und nicht die copy-CopyClip-Aktvitäten (do nothing)
                    Select Case pAcadDocEvents.pAcadCommandActive
                        ' pAcadCommandActive is compared as a semicolon-wrapped name. For grip
                        ' edits and pastes, the Key is recorded as added and dropped from the
                        ' modified collection, so CommandEnded treats the object as new.
                        Case Is = ";GRIP_STRETCH;", ";GRIP_MOVE;", ";GRIP_ROTATE;", ";GRIP_MIRROR;", ";GRIP_SCALE;", ";PASTECLIP;", ";PASTEORIG;"
                            'Destination as modified
                            If Not Me.pAcadAdded_OOCObjInfoColl.Contains(objInfo.Key) Then Me.pAcadAdded_OOCObjInfoColl.Add(objInfo, objInfo.Key)
                            'Source as new modified DBObject
                            If Me.pAcadModified_OOCObjInfoColl.Contains(objInfo.Key) Then Me.pAcadModified_OOCObjInfoColl.Remove(objInfo.Key)

                        ' For OFFSET and COPY the XData is removed from the appended object; any
                        ' other command leaves the object untouched.
                        Case Is = ";OFFSET;", ";COPY;"
                            'nur Source-DBObjekt kein Modify_database für OOCObjInfo
                            pAcadDoc_ObjectAppended_RemoveXData(DBObject)
                        Case Else
                    End Select
                ElseIf objInfo IsNot Nothing Then
                    'obInfo existiert aber kein OOC-Objekt
                    'sauberes Löschen durchführen
                    OOCGeomInfo.removeOOCGeomInfo(CType(DBObject, Teigha.DatabaseServices.Entity))
                End If

                ' Commits the changes made to the appended entity; on an exception, the Finally
                ' block ends the transaction without committing.
                AcadDocDB_TransActionStop(pAcadTr, True, False)
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Verarbeiten eines angehängten Objekts: " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Finally
                If pAcadTr IsNot Nothing Then AcadDocDB_TransActionStop(pAcadTr, False, False)
            End Try
            ' Restores the state saved on entry, which is True because the handler body only runs
            ' when events are active.
            AcadEventsActive = actEventState
        End If

    End Sub

#End Region

#End Region

End Class
End Namespace
