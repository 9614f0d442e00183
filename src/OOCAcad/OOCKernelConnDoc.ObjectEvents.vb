' Keeps the OOC kernel in step with edits made to the drawing of one document. The ObjectModified
' and ObjectErased handlers do no kernel work during the event. They classify the affected entity
' by its OOCGeomInfo or its XData application names and queue it, keyed by OOCGeomInfo.Key, in
' pAcadModified_OOCObjInfoColl or pAcadErased_OOCObjInfoColl. The GeomObjects_Handle methods later
' drain those queues and pAcadAdded_OOCObjInfoColl, then pass batched, index-aligned arrays to the
' Kernel_ calls. Where these methods open entities, they do so inside a transaction started with
' AcadDocDB_TransActionAdd and ended with AcadDocDB_TransActionStop. OOCDispRepObjectsRemove and
' the XData removal method switch AcadEventsActive off while they edit and restore its saved value
' afterwards.
#Const DEBUG = True

Imports System.Runtime.InteropServices
Imports Teigha
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Bricscad
Imports Bricscad.ApplicationServices

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIORegCtrl
Imports TORTERIO.TORTERIOTools.ExIn
Imports TORTERIO.TORTERIOTools.FLS
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOStringLib
Imports TORTERIO.TORTERIOTypeDescriptor
Imports TORTERIO.OOC.OOCKernel

Namespace OOCAcad

    Partial Public Class OOCKernelConnDoc

        'Declaration to handle events from the Document DB

        Private Sub pNEW_ObjectModified(ByVal DBObject As Teigha.DatabaseServices.DBObject) Handles pAcadDocEvents.ObjectModified
            If DBObject Is Nothing Then Exit Sub
            ' Only entities are processed; any other kind of database object passes through the
            ' handler untouched.
            If TypeOf DBObject Is Teigha.DatabaseServices.Entity Then
                Dim pActTransaction As Teigha.DatabaseServices.Transaction = Nothing
                Dim AutoStartStopTransaction As Boolean = False

                Try
                    ' The whole body runs only when the document and this connection do not both
                    ' have transactions open, so a modification raised while a connection
                    ' transaction is running in the document is neither looked up nor queued.
                    If Not (pAcadDoc.TransactionManager.NumberOfActiveTransactions > 0 AndAlso
                        AcadDocDB_NumberOfActiveTrAct_OoC > 0) Then

                        'Add transaction
                        pActTransaction = AcadDocDB_TransActionAdd(True)
                        ' The flag records that this handler started the transaction, and only
                        ' then do the stop calls below and in Finally run.
                        AutoStartStopTransaction = True

                        ' The lookup runs inside the new transaction; a Nothing result means the
                        ' entity carries no OOC link, and nothing is queued for it.
                        Dim pOOCGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, DBObject.ObjectId, pActTransaction)
                        If pOOCGeomInfo IsNot Nothing Then
                            ' Covers kernel geometry, kernel annotations, display annotations and
                            ' display geometry of externally defined themes; display text of other
                            ' theme types falls through to the ElseIf branch below.
                            If pOOCGeomInfo.IsGisGeom OrElse pOOCGeomInfo.IsGisAnno OrElse pOOCGeomInfo.IsDispAnno OrElse
                                    (pOOCGeomInfo.OOCTheme.DefThemeTypeVID = ThemeDefType.Externally AndAlso pOOCGeomInfo.IsDispGeom) Then
                                ' pAcadCommandActive holds the running command name wrapped in
                                ' semicolons, so each case matches a whole command name; a command
                                ' not listed in either case queues nothing here.
                                Select Case Me.pAcadDocEvents.pAcadCommandActive
                                    Case ";GRIP_ROTATE;", ";ROTATE;"
                                        'aus rotate eines todview-Symbol darf nur die Punktdrehung des NEUEN Textes/Blockref ermittelt werden
                                        If pOOCGeomInfo.OOCTheme.DefThemeTypeVID = ThemeDefType.Externally AndAlso pOOCGeomInfo.IsDispGeom Then
                                            'a) Handelt es sich um ein DispRepGeometrieelement?
                                            'Für Geometrieelemente (Blockref/Text) darf nur die NEUE Punktdrehung ermittelt werden
                                            'Nicht aber für die Elemente-Punkte (für texte nur erster Punkt und Key_XXX_Size (0,0,FaktorX)
                                            Try
                                                ' The linked block reference is located through
                                                ' GisGeomHandle and opened for write so its rotation
                                                ' can follow the rotated object; the inner Try
                                                ' swallows a failed lookup so the entry is still
                                                ' queued below.
                                                Dim DispAcadBlockReference As Teigha.DatabaseServices.BlockReference = getObjectByHandle(
                                                        pActTransaction, AcadDocDB, pOOCGeomInfo.GisGeomHandle, Teigha.DatabaseServices.OpenMode.ForWrite)
                                                If DispAcadBlockReference IsNot Nothing Then
                                                    ' Types are compared by their full name string, so
                                                    ' only exact BlockReference or DBText instances copy
                                                    ' their Rotation value; any other entity type leaves
                                                    ' the block reference unchanged.
                                                    Select Case DBObject.GetType.ToString
                                                        Case (GetType(Teigha.DatabaseServices.BlockReference)).ToString
                                                            DispAcadBlockReference.Rotation = CType(DBObject, Teigha.DatabaseServices.BlockReference).Rotation

                                                        Case (GetType(Teigha.DatabaseServices.DBText)).ToString
                                                            DispAcadBlockReference.Rotation = CType(DBObject, Teigha.DatabaseServices.DBText).Rotation

                                                    End Select
                                                End If
                                            Catch ex As System.Exception
                                            End Try

                                        ElseIf pOOCGeomInfo.IsDispAnno Then
                                            'b) Handelt es sich um einen DispRepText?
                                            'Für Text darf nur die NEUE Punktdrehung ermittelt werden

                                        End If

                                        ' The queue is keyed by OOCGeomInfo.Key, so an entity
                                        ' reported several times during one command is queued
                                        ' once; the first info queued is kept and later ones are
                                        ' dropped.
                                        If Not pAcadModified_OOCObjInfoColl.Contains(pOOCGeomInfo.Key) Then
                                            pAcadModified_OOCObjInfoColl.Add(pOOCGeomInfo, pOOCGeomInfo.Key)
                                        End If

                                    ' Geometry-changing commands, undo included, only queue the
                                    ' entry without touching any other object;
                                    ' GeomObjects_HandleModified later turns the queued entries
                                    ' into kernel updates.
                                    Case ";GRIP_STRETCH;", ";GRIP_MOVE;", ";GRIP_MIRROR;", ";GRIP_SCALE;", ";STRETCH;", ";MOVE;", ";SCALE;", ";CHAMFER;", ";UNDO;", ";U;"
                                        If Not pAcadModified_OOCObjInfoColl.Contains(pOOCGeomInfo.Key) Then
                                            pAcadModified_OOCObjInfoColl.Add(pOOCGeomInfo, pOOCGeomInfo.Key)
                                        End If

                                End Select

                            ElseIf pOOCGeomInfo.IsDispGeom AndAlso
                                    pOOCGeomInfo.OOCThemeGeomType = GeomObjectType.Text Then
                                ' For display text of non-external themes, the rotation is pushed
                                ' onto the linked block reference, and it is the block reference's
                                ' OOCGeomInfo, not the text's, that gets queued.
                                Select Case Me.pAcadDocEvents.pAcadCommandActive
                                    Case ";GRIP_ROTATE;", ";ROTATE;"
                                        Try
                                            Dim DispAcadBlockReference As Teigha.DatabaseServices.BlockReference = getObjectByHandle(
                                                pActTransaction, AcadDocDB, pOOCGeomInfo.GisGeomHandle, Teigha.DatabaseServices.OpenMode.ForWrite)
                                            If DispAcadBlockReference IsNot Nothing Then
                                                ' The block reference is looked up in the same
                                                ' transaction, so it still reflects its state before
                                                ' the new rotation is written just below.
                                                Dim pDispRepOOCGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, DispAcadBlockReference.ObjectId, pActTransaction)
                                                Select Case DBObject.GetType.ToString
                                                    Case (GetType(Teigha.DatabaseServices.BlockReference)).ToString
                                                        DispAcadBlockReference.Rotation = CType(DBObject, Teigha.DatabaseServices.BlockReference).Rotation

                                                    Case (GetType(Teigha.DatabaseServices.DBText)).ToString
                                                        DispAcadBlockReference.Rotation = CType(DBObject, Teigha.DatabaseServices.DBText).Rotation

                                                End Select

                                                ' Queued under the block reference's key, so
                                                ' rotating several texts linked to one block
                                                ' reference adds that block reference a single time.
                                                If Not pAcadModified_OOCObjInfoColl.Contains(pDispRepOOCGeomInfo.Key) Then
                                                    pAcadModified_OOCObjInfoColl.Add(pDispRepOOCGeomInfo, pDispRepOOCGeomInfo.Key)
                                                End If
                                            End If
                                        Catch ex As System.Exception
                                        End Try

                                End Select
                            End If
                        End If

                        'Transaktion beenden
                        If AutoStartStopTransaction Then AcadDocDB_TransActionStop(pActTransaction, True, False)
                    End If
                Catch ex As System.Exception
                    ' A failure during lookup or queuing is reported through MessageAdd2 and the
                    ' event returns normally, so the user's edit itself is not interrupted.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler während Objektmodifiaktion", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)

                Finally
                    ' Finally calls the stop with False whenever this handler started the
                    ' transaction, so an exception path also ends it; the normal path has already
                    ' called the stop with True.
                    If AutoStartStopTransaction AndAlso pActTransaction IsNot Nothing Then AcadDocDB_TransActionStop(pActTransaction, False, False)

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Reacts to an erasure by reading the object's XData application names and queuing only
        ''' kernel-owned objects for GeomObjects_HandleErased.
        ''' </summary>
        Private Sub pNEW_ObjectErased(ByVal DBObject As Teigha.DatabaseServices.DBObject) Handles pAcadDocEvents.ObjectErased
            If DBObject IsNot Nothing AndAlso DBObject.XData IsNot Nothing Then
                'Welches Objekt wurde erased?

                Dim FoundGISOOCXDataEntity As Boolean = False
                Dim FoundDispRepOOCXDataEntity As Boolean = False

                ' XData is flattened to TypedValues; type code 1001 marks an application name, and
                ' the values that follow belong to that application until the next 1001 entry.
                Dim XDataArr() As TypedValue = DBObject.XData.AsArray
                For Each pTypeValue As TypedValue In XDataArr
                    If pTypeValue.TypeCode = 1001 Then
                        ' ToUpper combined with Like makes a case-insensitive contains-OOC test,
                        ' while the Select below still needs the exact spelling of each name.
                        If pTypeValue.Value.ToString.ToUpper Like "*OOC*" Then
                            'Es ist ein OOCEntrag, welcher?
                            If pTypeValue.TypeCode = 1001 Then
                                ' GISGeom and GISAnno mark kernel-owned objects whose erasure must
                                ' reach the kernel; DispRep and DispRepAnno mark display objects,
                                ' which are recognised only so that the scan can stop.
                                Select Case pTypeValue.Value.ToString
                                    Case "ISHXOOC_GISGeom"
                                        FoundGISOOCXDataEntity = True

                                    Case "ISHXOOC_GISAnno"
                                        FoundGISOOCXDataEntity = True

                                    Case "ISHXOOC_DispRep"
                                        FoundDispRepOOCXDataEntity = True

                                    Case "ISHXOOC_DispRepAnno"
                                        FoundDispRepOOCXDataEntity = True

                                End Select
                            End If

                            ' Only kernel-owned objects get a transaction and an OOCGeomInfo
                            ' lookup, and the entry is queued rather than processed while the
                            ' erase event is running.
                            If FoundGISOOCXDataEntity Then
                                Dim pActTransaction As Teigha.DatabaseServices.Transaction = Nothing

                                Try
                                    'Add transaction
                                    pActTransaction = AcadDocDB_TransActionAdd(True)
                                    Dim pOOCGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, DBObject.ObjectId, pActTransaction)

                                    ' Queued only when the info confirms kernel geometry or
                                    ' annotation; the Key check keeps a repeated erase event for
                                    ' the same object from queuing it twice.
                                    If pOOCGeomInfo IsNot Nothing AndAlso
                                        (pOOCGeomInfo.IsGisGeom OrElse
                                         pOOCGeomInfo.IsGisAnno) Then
                                        If Not pAcadErased_OOCObjInfoColl.Contains(pOOCGeomInfo.Key) Then
                                            pAcadErased_OOCObjInfoColl.Add(pOOCGeomInfo, pOOCGeomInfo.Key)
                                        End If
                                        pOOCGeomInfo = Nothing

                                    End If

                                Catch ex As System.Exception
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler während Objektlösch-Vorgang", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)

                                Finally
                                    ' No write is made in this transaction, and it is stopped with
                                    ' False in Finally on both the success and the failure path.
                                    If pActTransaction IsNot Nothing Then AcadDocDB_TransActionStop(pActTransaction, False, False)

                                End Try

                                ' The scan ends at the first entry with one of the four known
                                ' names; other OOC application names, such as ISHXOOC_OOCInfo, set
                                ' no flag and scanning continues past them.
                                Exit For    'Bei erstem finden kann abgebrochen werden
                            ElseIf FoundDispRepOOCXDataEntity Then
                                Exit For    'Bei erstem finden kann abgebrochen werden
                            End If
                        End If
                    End If
                Next pTypeValue
            End If
        End Sub

        ''' <summary>
        ''' Drains the modified queue in one batch, sorting entries into three groups of parallel
        ''' arrays, then calls the kernel once per group that holds at least one entry.
        ''' </summary>
        Private Sub GeomObjects_HandleModified()
            If pAcadModified_OOCObjInfoColl.Count > 0 Then
                'Muss hier erst auschreiben, wegen UNDO...
                'Also; Alle abholen und in Kernspeicher aktualisieren
                Dim GISGeomModified_OOCThemeIDArr As New TORTERIOArray()
                Dim GISGeomModified_ExternalIDArr As New TORTERIOArray()
                Dim GISGeomModified_OOCKernelPoint3dCollArr As New TORTERIOArray()
                Dim GISGeomModified_OOCKernelAttribsArr As New TORTERIOArray()

                Dim GISDispRepModified_OOCThemeIDArr As New TORTERIOArray()
                Dim GISDispRepModified_ExternalIDArr As New TORTERIOArray()
                Dim GISDispRepModified_OOCKernelPoint3dCollArr As New TORTERIOArray()
                Dim GISDispRepModified_OOCKernelAttribsArr As New TORTERIOArray()

                Dim GISAnnoModified_OOCThemeIDArr As New TORTERIOArray()
                Dim GISAnnoModified_ExternalIDArr As New TORTERIOArray()
                Dim GISAnnoModified_InsertVectorArr As New TORTERIOArray()

                Dim CountStart As Integer = pAcadModified_OOCObjInfoColl.Count
                ' Walks from Count down to 1 because the VB Collection is 1-based and Remove(i)
                ' shifts later items; with three entries, removing item 3 and then item 2 never
                ' moves item 1. As a result, the arrays end up in reverse queue order.
                For i As Integer = CountStart To 1 Step -1
                    Dim pOOCGeomInfo As OOCGeomInfo = CType(pAcadModified_OOCObjInfoColl(i), OOCGeomInfo)
                    If pOOCGeomInfo.IsGisGeom Then
                        ' A sign that is still in the pick-first set is sent as
                        ' display-representation data only when pKernelSendGeomModifiedWhenGripped
                        ' is set, and it is not removed, so it stays queued for a later call.
                        If pOOCGeomInfo.OOCThemeGeomType = GeomObjectType.Sign AndAlso
                                pAcadPickFirst_OOCObjInfoColl.Contains(pOOCGeomInfo.Key) Then
                            If pKernelSendGeomModifiedWhenGripped Then
                                GISDispRepModified_OOCThemeIDArr.Add(pOOCGeomInfo.OOCThemeID)
                                GISDispRepModified_ExternalIDArr.Add(pOOCGeomInfo.ExternalID)
                                GISDispRepModified_OOCKernelPoint3dCollArr.Add(pOOCGeomInfo.KernelPointColl)
                                GISDispRepModified_OOCKernelAttribsArr.Add(pOOCGeomInfo.OOCAttributes)
                            End If
                        Else
                            ' Any other kernel geometry goes to the GISGeom group and leaves the
                            ' queue.
                            GISGeomModified_OOCThemeIDArr.Add(pOOCGeomInfo.OOCThemeID)
                            GISGeomModified_ExternalIDArr.Add(pOOCGeomInfo.ExternalID)
                            GISGeomModified_OOCKernelPoint3dCollArr.Add(pOOCGeomInfo.KernelPointColl)
                            GISGeomModified_OOCKernelAttribsArr.Add(pOOCGeomInfo.OOCAttributes)
                            pAcadModified_OOCObjInfoColl.Remove(i)
                        End If

                    ElseIf pOOCGeomInfo.IsGisAnno Then
                        GISAnnoModified_OOCThemeIDArr.Add(pOOCGeomInfo.OOCThemeID)
                        GISAnnoModified_ExternalIDArr.Add(pOOCGeomInfo.ExternalID)
                        ' Annotations send only their first kernel point, which the kernel call
                        ' receives as the insert vector.
                        GISAnnoModified_InsertVectorArr.Add(pOOCGeomInfo.KernelPointColl.Item(0))
                        '2011-03-11
                        '1. Vor Remove des Koll-Item's (AnnoModify) in Kernel schreiben,
                        '   da sonst bei UndoObjektModify oder UndoObjektTextModify die Kollection nicht mehr vorhanden ist
                        pAcadModified_OOCObjInfoColl.Remove(i)

                    ElseIf pOOCGeomInfo.IsDispAnno Then
                        ' saveAnnoMoveVector returns a second info object; the theme ID comes from
                        ' the queued entry, while the external ID and insert point come from the
                        ' returned one.
                        Dim pNEWOOCGeomInfo As OOCGeomInfo = pOOCGeomInfo.saveAnnoMoveVector()

                        '*********************************************************************
                        'pOOCGeomInfo ist immer noch Original; es ist nur ein OOCInfoEntry aktualisiert!
                        '*********************************************************************

                        '2011-03-11
                        '1. Vor Remove des Koll-Item's (AnnoModify) in Kernel schreiben,
                        '   da sonst bei UndoObjektModify oder UndoObjektTextModify die Kollection nicht mehr vorhanden ist
                        GISAnnoModified_OOCThemeIDArr.Add(pOOCGeomInfo.OOCThemeID)
                        GISAnnoModified_ExternalIDArr.Add(pNEWOOCGeomInfo.ExternalID)
                        GISAnnoModified_InsertVectorArr.Add(pNEWOOCGeomInfo.KernelPointColl.Item(0))
                        pAcadModified_OOCObjInfoColl.Remove(i)

                    ElseIf pOOCGeomInfo.IsDispGeom AndAlso
                            pOOCGeomInfo.OOCTheme.DefThemeTypeVID = TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme.DefThemeType.Externally Then
                        ' Externally defined display geometry is split the same way: the theme ID
                        ' comes from the queued display entry, while the external ID, points and
                        ' attributes come from the info returned by saveGeomMoveVector.
                        Dim pNEWOOCGeomInfo As OOCGeomInfo = pOOCGeomInfo.saveGeomMoveVector()

                        '*********************************************************************
                        '"pOOCGeomInfo" = Dispo-Punkt;
                        '*********************************************************************
                        '"pNEWOOCGeomInfo" = Object Geom-Position;

                        '*********************************************************************

                        '2012-04-21
                        '1. Vermutlich in erster Linie für Dispo-Text relevant
                        GISDispRepModified_OOCThemeIDArr.Add(pOOCGeomInfo.OOCThemeID)
                        GISDispRepModified_ExternalIDArr.Add(pNEWOOCGeomInfo.ExternalID)
                        GISDispRepModified_OOCKernelPoint3dCollArr.Add(pNEWOOCGeomInfo.KernelPointColl)
                        GISDispRepModified_OOCKernelAttribsArr.Add(pNEWOOCGeomInfo.OOCAttributes)
                        pAcadModified_OOCObjInfoColl.Remove(i)

                    End If
                Next

                ' Annotation changes reach the kernel first, then display-representation geometry
                ' with False as the last argument, then kernel geometry with True. Entries that
                ' matched no branch remain in the queue.
                If GISAnnoModified_OOCThemeIDArr.Count > 0 Then
                    Kernel_GeomAnnotationModified(GISAnnoModified_OOCThemeIDArr,
                                                      GISAnnoModified_ExternalIDArr,
                                                      GISAnnoModified_InsertVectorArr)
                End If

                If GISDispRepModified_OOCThemeIDArr.Count > 0 Then
                    Kernel_GeomModified(GISDispRepModified_OOCThemeIDArr,
                                            GISDispRepModified_ExternalIDArr,
                                            GISDispRepModified_OOCKernelPoint3dCollArr,
                                            GISDispRepModified_OOCKernelAttribsArr,
                                            False)
                End If

                If GISGeomModified_OOCThemeIDArr.Count > 0 Then
                    Kernel_GeomModified(GISGeomModified_OOCThemeIDArr,
                                            GISGeomModified_ExternalIDArr,
                                            GISGeomModified_OOCKernelPoint3dCollArr,
                                            GISGeomModified_OOCKernelAttribsArr,
                                            True)
                End If

            End If
        End Sub

        ''' <summary>
        ''' Hands every queued new object to the kernel: each entity is erased from the drawing and
        ''' its data collected, and after the transaction is stopped the arrays go to Kernel_GeomAdd
        ''' in one call.
        ''' </summary>
        Private Sub GeomObjects_HandleCreated()
            If pAcadAdded_OOCObjInfoColl.Count > 0 Then
                'Add transaction
                Dim pActTransaction As Teigha.DatabaseServices.Transaction = AcadDocDB_TransActionAdd(True)

                Dim GISDispRepAdd_OOCThemeIDArr As New TORTERIOArray()
                Dim GISDispRepAdd_ExternalIDArr As New TORTERIOArray()
                Dim GISDispRepAdd_OOCKernelPoint3dCollArr As New TORTERIOArray()
                Dim GISDispRepAdd_OOCKernelAttribsArr As New TORTERIOArray()

                ' The queue is drained from its front, and Remove(1) runs after the erase's Try
                ' block, so a failed erase does not stall the loop.
                Do While pAcadAdded_OOCObjInfoColl.Count > 0
                    Dim pOOCGeomInfo As OOCGeomInfo = CType(pAcadAdded_OOCObjInfoColl(1), OOCGeomInfo)
                    GISDispRepAdd_OOCThemeIDArr.Add(pOOCGeomInfo.OOCThemeID)
                    GISDispRepAdd_ExternalIDArr.Add(pOOCGeomInfo.ExternalID)
                    GISDispRepAdd_OOCKernelPoint3dCollArr.Add(pOOCGeomInfo.KernelPointColl)
                    GISDispRepAdd_OOCKernelAttribsArr.Add(pOOCGeomInfo.OOCAttributes)

                    Try
                        ' The entity is reopened for write through its ObjectId in this
                        ' transaction; a failure is only printed to the debug output, and the
                        ' object's data is still passed to the kernel.
                        Dim pAcadEnt As Teigha.DatabaseServices.Entity = getEntityByObjectID(pActTransaction, pOOCGeomInfo.AcadEnt.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite)
                        If pAcadEnt IsNot Nothing Then pAcadEnt.Erase()
                    Catch ex As System.Exception
                        System.Diagnostics.Debug.Print("Xxxx " & ex.Message)
                    End Try

                    pAcadAdded_OOCObjInfoColl.Remove(1)

                Loop

                ' The transaction is stopped with True before Kernel_GeomAdd runs.
                AcadDocDB_TransActionStop(pActTransaction, True, False)

                ' Kernel_GeomAdd receives no attribute ID filter, Nothing for its sixth argument
                ' and False as its last argument.
                Dim pGeomAttribIDFilterArr As TORTERIOArray = Nothing    '2011-03-07
                Kernel_GeomAdd(GISDispRepAdd_OOCThemeIDArr,
                               GISDispRepAdd_ExternalIDArr,
                               GISDispRepAdd_OOCKernelPoint3dCollArr,
                               GISDispRepAdd_OOCKernelAttribsArr,
                               pGeomAttribIDFilterArr,
                               Nothing,
                               False)
            End If
        End Sub

        ''' <summary>
        ''' Processes the erased queue: display objects that share each erased object's external ID
        ''' are removed, annotation removals are reported one by one, and removed geometry IDs are
        ''' reported in a single call at the end.
        ''' </summary>
        Private Sub GeomObjects_HandleErased()
            If pAcadErased_OOCObjInfoColl.Count > 0 Then
                'Add transaction
                Dim pActTransaction As Teigha.DatabaseServices.Transaction

                ' Objects carrying ISHXOOC_DispRep XData are selected once, before the loop, and
                ' the same ID collection is passed to every OOCDispRepObjectsRemoveSingle call.
                Dim ObjIDColl As ObjectIdCollection = getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep")
                Dim GISGeomRemoved_ExternalIDArr As New TORTERIOArray()
                Dim GISAnnoRemoved_GeomtoRedrawArr As New TORTERIOArray

                pActTransaction = AcadDocDB_TransActionAdd(True)

                ' The queue is drained front-first with Remove(1), like the added queue.
                Do While pAcadErased_OOCObjInfoColl.Count > 0
                    Dim pOOCGeomInfo As OOCGeomInfo = CType(pAcadErased_OOCObjInfoColl(1), OOCGeomInfo)
                    'Alle DispRep-Objecte löschen
                    If pOOCGeomInfo IsNot Nothing AndAlso pOOCGeomInfo.AcadEnt IsNot Nothing Then
                        ' Display objects are removed only for entries that still hold their
                        ' AcadEnt.
                        OOCDispRepObjectsRemoveSingle(pActTransaction, pOOCGeomInfo.ExternalID, ObjIDColl)
                    End If

                    If pOOCGeomInfo.IsGisGeom Then
                        GISGeomRemoved_ExternalIDArr.Add(pOOCGeomInfo.ExternalID)
                    ElseIf pOOCGeomInfo.IsGisAnno Then
                        ' Annotation entries reach the kernel immediately, each after a lookup of
                        ' the geometry at its position, whereas geometry IDs are collected and
                        ' sent after the transaction.
                        GeomObjects_HandleErased_AnnotationsRemovedAdd(pOOCGeomInfo, GISAnnoRemoved_GeomtoRedrawArr)

                        Kernel_GeomAnnotationRemoved(pOOCGeomInfo.OOCThemeID, pOOCGeomInfo.ExternalID)
                    End If

                    pOOCGeomInfo = Nothing
                    pAcadErased_OOCObjInfoColl.Remove(1)
                Loop

                AcadDocDB_TransActionStop(pActTransaction, True, False)

                ' Kernel_GeomRemoved runs only when at least one kernel geometry was erased, and
                ' only after the transaction has been stopped.
                If GISGeomRemoved_ExternalIDArr.Count > 0 Then
                    Kernel_GeomRemoved(GISGeomRemoved_ExternalIDArr)     'Geometrie selbst löschen
                End If

            End If
        End Sub

        ''' <summary>
        ''' Finds the kernel elements at an erased annotation's first point within the annotation's
        ''' theme and appends the first match to GeomToRedrawArr; any exception during the lookup is
        ''' swallowed so the erase processing continues.
        ''' </summary>
        Private Sub GeomObjects_HandleErased_AnnotationsRemovedAdd(ByRef AnnoRemoved As OOCGeomInfo,
                                                                 ByRef GeomToRedrawArr As TORTERIOArray)
            Try
                If AnnoRemoved.KernelPointColl IsNot Nothing Then
                    ' Only the first point is used, and it must be an OOCGeomBaseXYZR for the cast
                    ' to succeed.
                    Dim pKernelPoint3d As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(AnnoRemoved.KernelPointColl.Item(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                    Dim Geoms As TORTERIOArray = Kernel_GetElementsByPoint(AnnoRemoved.OOCThemeID, pKernelPoint3d)
                    If Geoms IsNot Nothing AndAlso Geoms.Count > 0 Then
                        GeomToRedrawArr.Add(CType(Geoms.Item(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase))
                    End If
                End If
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' Removes every ISHXOOC application's XData from an appended object. AcadEventsActive is
        ''' switched off for the duration and its saved value is written back at the end.
        ''' </summary>
        Private Sub pAcadDoc_ObjectAppended_RemoveXData(ByRef DBObj As Teigha.DatabaseServices.DBObject)
            Dim pAcadEventsActive As Boolean = AcadEventsActive
            AcadEventsActive = False

            Dim DBObjXDataArr() As TypedValue = Nothing
            If DBObj.XData IsNot Nothing Then DBObjXDataArr = DBObj.XData.AsArray
            ' GetUpperBound(0) below 0 means an empty array, so objects whose XData has no entries
            ' are left alone.
            If DBObjXDataArr IsNot Nothing AndAlso
                    Not DBObjXDataArr.GetUpperBound(0) < 0 Then
                Dim FoundOOCXData As Boolean = False
                For Each pTypeValue As TypedValue In DBObjXDataArr
                    ' The first pass only decides whether any OOC application is present; the
                    ' second pass collects the names that start with ISHXOOC in any letter case.
                    If pTypeValue.TypeCode = 1001 AndAlso pTypeValue.Value.ToString.ToUpper Like "*OOC*" Then
                        FoundOOCXData = True
                        Exit For
                    End If
                Next
                If FoundOOCXData Then
                    Dim pOOCXDataAppNameColl As New ArrayList
                    For Each pTypeValue As TypedValue In DBObjXDataArr
                        If pTypeValue.TypeCode = 1001 AndAlso pTypeValue.Value.ToString.ToUpper Like "ISHXOOC*" Then
                            pOOCXDataAppNameColl.Add(pTypeValue.Value.ToString)
                        End If
                    Next

                    Dim pActTransaction As Teigha.DatabaseServices.Transaction = AcadDocDB_TransActionAdd(True)
                    ' Both arrays hold one element, so each SetXData call carries an application
                    ' name with no values after it.
                    Dim XDataTypeArr(0) As Short  ' DXF code
                    Dim XDataValueArr(0) As Object  ' Value to the DXF code

                    Dim DBObj2Mod As Teigha.DatabaseServices.DBObject = getObjectByObjectID(pActTransaction, DBObj.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite)
                    Dim AcadEnt As BricscadDb.AcadEntity = CType(DBObj2Mod.AcadObject, BricscadDb.AcadEntity)
                    For Each pOOCXDataAppName As String In pOOCXDataAppNameColl
                        XDataTypeArr(0) = 1001
                        XDataValueArr(0) = pOOCXDataAppName
                        Try
                            ' Calling SetXData on the COM entity with only the 1001 application
                            ' name and no data clears that application's XData; a failure is
                            ' printed to the debug output and the next name is tried.
                            CType(AcadEnt, BricscadDb.IAcadEntity).SetXData(XDataTypeArr, XDataValueArr)
                        Catch ex As System.Exception
                            System.Diagnostics.Debug.Print(ex.Message)
                        End Try
                    Next
                    AcadDocDB_TransActionStop(pActTransaction, True, False)
                End If
            End If

            AcadEventsActive = pAcadEventsActive
        End Sub

        ''' <summary>
        ''' Redraws display-representation objects from the kernel for the given DispRep IDs,
        ''' optionally limited to one theme and one OOC object; -1 means no limit for either
        ''' optional argument.
        ''' </summary>
        Public Sub OOCDispRepObjectsCreate(ByVal DispRepIDs() As Integer,
                                           Optional ByVal OOCThemeID As Integer = -1,
                                           Optional ByVal OOCObjectID As Integer = -1)
            Dim pTime(2) As DateTime
            If pShowRegenTime Then pTime(0) = Now

            ' pDispRepCreateFilter holds the requested IDs only while Kernel_DrawAll runs and is
            ' set to an empty array afterwards.
            Me.pDispRepCreateFilter = DispRepIDs
            Dim pAttribFilter As Collection = Nothing
            ' An object limit becomes a one-entry attribute filter on OOCObjectID; for example, 42
            ' yields the attribute OOCObjectID with the value "42", while -1 leaves the filter as
            ' Nothing.
            If OOCObjectID <> -1 Then
                pAttribFilter = New Collection
                Dim pKernelAttrib As New TORTERIO.OOC.OOCKernel.TORTERIOAttribute("OOCObjectID", OOCObjectID.ToString)
                pAttribFilter.Add(pKernelAttrib, pKernelAttrib.Key)
            End If

            ' Kernel drawing is switched on, and DispRep search is disabled only around the full
            ' draw and set back to False after it.
            pKernel.GeomDrawEnable = True
            Me.pDispRepSearchDisabled = True
            If pShowRegenTime Then pTime(1) = Now
            ' Both timers are zeroed here so that the figures shown in the message below belong to
            ' this run.
            Me.pTimeDraw = 0
            Me.pTimeTransAction = 0
            Kernel_DrawAll(False, False, OOCThemeID, pAttribFilter)
            If pShowRegenTime Then pTime(2) = Now
            Me.pDispRepSearchDisabled = False

            Me.pDispRepCreateFilter = {}
            ' With pShowRegenTime set, the message reports the seconds between the first two time
            ' stamps, the seconds spent in Kernel_DrawAll, and the draw and transaction times,
            ' each with two decimals.
            If pShowRegenTime Then MsgBox("Time measured for DispRep Delete: " & Format((pTime(1) - pTime(0)).TotalSeconds, "0.00") & vbCrLf &
                "Time measured for DispRep Create: " & Format((pTime(2) - pTime(1)).TotalSeconds, "0.00") & vbCrLf &
                "Time for Draw: " & Format(Me.pTimeDraw, "0.00") & vbCrLf &
                "Time for Transaction: " & Format(Me.pTimeTransAction, "0.00"))
        End Sub

        ''' <summary>
        ''' Erases display-representation objects that match the DispRep IDs, theme and OOC object,
        ''' with events switched off and all erasures made in one transaction; -1 in DispRepIDs(0),
        ''' OOCThemeID or OOCObjectID means that criterion is not applied.
        ''' </summary>
        Public Sub OOCDispRepObjectsRemove(ByVal DispRepIDs() As Integer,
                                           Optional ByVal OOCThemeID As Integer = -1,
                                           Optional ByVal OOCObjectID As Integer = -1)
            ' A Nothing or empty ID array removes nothing, so removal regardless of DispRep ID
            ' requires an array whose first element is -1.
            If DispRepIDs Is Nothing OrElse
                DispRepIDs.GetUpperBound(0) < 0 Then Exit Sub
            Dim pAcadEventsActive As Boolean = AcadEventsActive
            AcadEventsActive = False
            Dim pActTransaction As Teigha.DatabaseServices.Transaction = AcadDocDB_TransActionAdd(True)

            ' Candidates are the objects that carry ISHXOOC_DispRep XData; erased or invalid IDs
            ' among them are skipped.
            Dim FoundDispRepColl As ObjectIdCollection = getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep")
            If FoundDispRepColl IsNot Nothing AndAlso FoundDispRepColl.Count > 0 Then

                For Each ObjID As Teigha.DatabaseServices.ObjectId In FoundDispRepColl
                    If ObjID.IsValid AndAlso
                            Not ObjID.IsErased Then
                        Dim pDBObj As Teigha.DatabaseServices.DBObject = getObjectByObjectID(pActTransaction, ObjID, Teigha.DatabaseServices.OpenMode.ForWrite)
                        ' With all three criteria unset, every candidate is erased without its
                        ' XData being read.
                        If pDBObj IsNot Nothing AndAlso
                            DispRepIDs(0) = -1 AndAlso
                            OOCThemeID = -1 AndAlso
                            OOCObjectID = -1 Then
                            pDBObj.Erase()

                            Continue For
                        End If
                        If pDBObj IsNot Nothing AndAlso
                                pDBObj.XData IsNot Nothing Then
                            Try
                                Dim pValueArr() As Teigha.DatabaseServices.TypedValue = pDBObj.XData.AsArray
                                If pValueArr IsNot Nothing AndAlso
                                        pValueArr.GetLength(0) > 0 Then
                                    ' Each flag starts True when its criterion is unset and turns
                                    ' True once the XData matches it, and the object is erased
                                    ' only when all three are True. For example, DispRepIDs {3,5},
                                    ' OOCThemeID -1 and OOCObjectID 12 erase an object whose
                                    ' DispRep entry holds 5 and whose OOCInfo entry holds 12, but
                                    ' keep one whose DispRep entry holds 4.
                                    Dim OOCThemeID_NotDefined As Boolean = OOCThemeID = -1
                                    Dim OOCObjectID_NotDefined As Boolean = OOCObjectID = -1
                                    Dim DispRepID_NotDefined As Boolean = (DispRepIDs(0) = -1)
                                    For i As Integer = 0 To pValueArr.GetLength(0) - 1
                                        If pValueArr(i).TypeCode = 1001 Then
                                            Dim pDispRepID As Integer = -1
                                            Select Case pValueArr(i).Value.ToString
                                                Case "ISHXOOC_DispRep"
                                                    ' For both DispRep application names, the ID is read
                                                    ' from the value two positions after the name entry.
                                                    pDispRepID = CInt(pValueArr(i + 2).Value)
                                                Case "ISHXOOC_DispRepAnno"
                                                    pDispRepID = CInt(pValueArr(i + 2).Value)
                                                Case "ISHXOOC_OOCInfo"
                                                    ' For ISHXOOC_OOCInfo, the object ID is the value
                                                    ' right after the name; the theme is matched through
                                                    ' that object's ThemeVID in the configuration's
                                                    ' OOCObjectColl and stays unmatched when the object
                                                    ' is not configured there.
                                                    Dim pOOCObjectID As Integer = CInt(pValueArr(i + 1).Value)
                                                    If Not OOCObjectID_NotDefined Then OOCObjectID_NotDefined = OOCObjectID = pOOCObjectID
                                                    If Not OOCThemeID_NotDefined Then
                                                        Dim pOOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = TryCast(Me.pOOCConfigData.OOCObjectColl(pOOCObjectID.ToString), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
                                                        If pOOCObject IsNot Nothing Then
                                                            OOCThemeID_NotDefined = (OOCThemeID = pOOCObject.ThemeVID)
                                                        End If
                                                    End If

                                            End Select
                                            ' Any element of DispRepIDs may match; a -1 in a later
                                            ' position is compared like any other value.
                                            If pDispRepID >= 0 Then
                                                For y As Integer = 0 To DispRepIDs.GetUpperBound(0)
                                                    If DispRepIDs(y) = pDispRepID Then
                                                        DispRepID_NotDefined = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If
                                        ' The scan stops as soon as all three criteria are
                                        ' satisfied.
                                        If OOCThemeID_NotDefined AndAlso
                                            OOCObjectID_NotDefined AndAlso
                                            DispRepID_NotDefined Then Exit For
                                    Next i
                                    If OOCThemeID_NotDefined AndAlso
                                        OOCObjectID_NotDefined AndAlso
                                        DispRepID_NotDefined Then
                                        pDBObj.Erase()
                                    End If
                                End If
                            Catch ex As System.Exception
                                ' A missing or non-numeric value at i+1 or i+2 raises an
                                ' exception, which is reported; only this object is skipped and
                                ' the remaining candidates are still checked.
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei OOCEntityData von übergeordneten DispRep-Elementen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            End Try
                        End If
                        pDBObj = Nothing
                    End If
                Next
            End If

            ' The transaction is stopped with True after all erasures, and then AcadEventsActive
            ' is restored to the value saved on entry.
            If pActTransaction IsNot Nothing Then AcadDocDB_TransActionStop(pActTransaction, True, False)

            AcadEventsActive = pAcadEventsActive
        End Sub

    End Class
End Namespace
