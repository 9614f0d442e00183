' Removes, highlights, selects and dissolves drawing entities tagged with OOC extended data
' (XData) inside a drawing transaction. Two removal routines scan XData and erase
' display-representation entities that belong to given external IDs. They also follow the
' "ISHXOOC_ParentHandles" xrecord in an entity's extension dictionary to catch entities built from
' several parents. Highlight and Grip both start from every entity whose XData application name
' matches "ISHXOOC_GIS*" and filter by theme or object ID through OOCGeomInfo. Grip can
' additionally filter by polyline area or by an attribute dialog before raising the
' selection-changed handler. Dissolve gathers object IDs to exclude, clears existing display
' representations and then dissolves polygons theme by theme.
Imports System.Data.OleDb
Imports Bricscad.ApplicationServices
Imports BricscadApp
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports TORTERIO.OOC.OOCKernel
Imports BricscadDb
Imports Teigha.GraphicsInterface

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.AcadVersionSpecific
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

Namespace OOCAcad
    Partial Public Class OOCKernelConnDoc
        ''' <summary>
        ''' Erases the display-representation entities in DispRepObjectIDColl that belong to one GIS
        ''' object. An entity is erased when its "ISHXOOC_DispRep" or "ISHXOOC_DispRepAnno" XData
        ''' value equals the object's ID. An entity marked "ISHXOOC_DispRepBaseHandles" is erased
        ''' when its parent-handle xrecord lists that ID. The AcadEventsActive flag is switched off
        ''' while erasing and restored afterwards.
        ''' </summary>
        Private Sub OOCDispRepObjectsRemoveSingle(ByRef TrAct As Transaction, ByVal GisObjExternalID As Long, ByRef DispRepObjectIDColl As ObjectIdCollection)
            ' With Resume Next, a failing statement continues at the next one. An entity without
            ' XData leaves ThTypValAr as Nothing, so it simply falls through to the dictionary
            ' check.
            On Error Resume Next
            If Not DispRepObjectIDColl Is Nothing AndAlso DispRepObjectIDColl.Count > 0 Then
                Dim TmpAcadEventsActive As Boolean = AcadEventsActive
                AcadEventsActive = False
                ' The ID is compared as unsigned uppercase hex text, so 4660 and -4660 both become
                ' "1234".
                Dim GisObjExternalIDHex As String = Hex(Math.Abs(GisObjExternalID))
                Dim ThObjID As ObjectId
                For Each ThObjID In DispRepObjectIDColl
                    If ThObjID.IsValid And (Not ThObjID.IsErased) Then
                        Dim ThDBObj As DBObject = TrAct.GetObject(ThObjID, OpenMode.ForRead)
                        If Not ThDBObj Is Nothing Then
                            Dim erased_DispRepBaseHandlesFound As Boolean = False
                            Dim ThResultBuf As ResultBuffer = ThDBObj.XData
                            Dim ThTypValAr As TypedValue() = ThResultBuf.AsArray
                            If Not ThTypValAr Is Nothing Then
                                If ThTypValAr.GetLength(0) > 0 Then
                                    For i As Integer = 0 To ThTypValAr.GetLength(0) - 1
                                        ' Group code 1001 is the registered application name in
                                        ' XData. The element right after it (i + 1) is expected to
                                        ' hold the hex ID.
                                        If ThTypValAr(i).TypeCode = 1001 Then
                                            Select Case ThTypValAr(i).Value.ToString
                                                Case "ISHXOOC_DispRep"
                                                    If ThTypValAr(i + 1).Value.ToString = GisObjExternalIDHex Then
                                                        ' The entity is reopened for write only on a match.
                                                        ' Exit For then stops scanning the rest of its
                                                        ' XData.
                                                        TrAct.GetObject(ThObjID, OpenMode.ForWrite).Erase()
                                                        Exit For
                                                    End If
                                                Case "ISHXOOC_DispRepAnno"
                                                    If ThTypValAr(i + 1).Value.ToString = GisObjExternalIDHex Then
                                                        TrAct.GetObject(ThObjID, OpenMode.ForWrite).Erase()
                                                        Exit For
                                                    End If
                                                ' The base-handles marker only sets a flag. Whether
                                                ' to erase is decided afterwards from the extension
                                                ' dictionary, because the ID is not stored in the
                                                ' XData itself.
                                                Case "ISHXOOC_DispRepBaseHandles"
                                                    erased_DispRepBaseHandlesFound = True
                                            End Select
                                        End If
                                    Next
                                End If
                            End If
                            If erased_DispRepBaseHandlesFound Then
                                ' Entities already erased by the XData match above skip the
                                ' dictionary lookup.
                                If Not ThDBObj.IsErased Then
                                    Dim ThObjID1 As ObjectId = ThDBObj.ExtensionDictionary
                                    If ThObjID1.IsValid Then
                                        ' The four-argument GetObject also opens erased objects
                                        ' and objects on locked layers, so the lookup does not
                                        ' fail on those states.
                                        Dim ThDBDict1 As DBDictionary = TrAct.GetObject(ThObjID1, OpenMode.ForRead, True, True)
                                        If Not ThDBDict1 Is Nothing Then
                                            Dim ThObjID2 As ObjectId = ThDBDict1.GetAt("ISHXOOC_ParentHandles")
                                            If ThObjID2.IsValid Then
                                                Dim ThXRec As Xrecord = TrAct.GetObject(ThObjID2, OpenMode.ForRead, True, True)
                                                If Not ThXRec Is Nothing Then
                                                    Dim arr As TypedValue() = ThXRec.Data.AsArray
                                                    If arr.GetUpperBound(0) >= 0 Then
                                                        For zz As Integer = 0 To arr.GetUpperBound(0)
                                                            ' Every value stored in the parent-handles xrecord
                                                            ' is checked. The first one equal to the hex ID
                                                            ' erases the entity and ends the loop.
                                                            If arr(zz).Value.ToString = GisObjExternalIDHex Then
                                                                TrAct.GetObject(ThObjID, OpenMode.ForWrite).Erase()
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                    ThXRec.Dispose()
                                                End If
                                            End If
                                            ThDBDict1.Dispose()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Thanks to Resume Next this line is reached even after an error inside the loop,
                ' so the event flag is always restored when the collection was non-empty.
                AcadEventsActive = TmpAcadEventsActive
            End If
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Erases display representations from a selection set according to two sets of external
        ''' IDs. Keys in both collections are the decimal string of the ID. "ISHXOOC_DispRep"
        ''' entries are erased when their ID is in the full-update set. They are also erased when
        ''' the ID is in the neighbour-update set and a later flag is non-zero. With
        ''' LookForDissolvedEnts set, entities with parent handles are erased when any parent is in
        ''' the full-update set.
        ''' </summary>
        Private Sub OOCDispRepObjectsRemove(ByRef TrAct As Transaction, _
                                            ByRef ExternalIDsFullUpdate As Microsoft.VisualBasic.Collection, _
                                            ByRef ExternalIDsNeighbourUpdate As Microsoft.VisualBasic.Collection, _
                                            ByRef DispRepSelSet As SelectionSet, _
                                            ByRef LookForDissolvedEnts As Boolean)
            On Error Resume Next
            If Not DispRepSelSet Is Nothing AndAlso DispRepSelSet.GetObjectIds.Length > 0 Then
                Dim TmpAcadEventsActive As Boolean = AcadEventsActive
                AcadEventsActive = False
                ' Captures the current pickfirst (implied) selection so that an entity about to be
                ' erased can be removed from it first.
                Dim ExistingImpliedObjectIDsColl As New ObjectIdCollection
                Dim SiSelRes As PromptSelectionResult = AcadDocED.SelectImplied
                If SiSelRes.Status = PromptStatus.OK AndAlso Not SiSelRes.Value Is Nothing AndAlso SiSelRes.Value.GetObjectIds.Length > 0 Then
                    ExistingImpliedObjectIDsColl = New ObjectIdCollection(SiSelRes.Value.GetObjectIds)
                End If
                Dim ThObjID As ObjectId
                For Each ThObjID In DispRepSelSet.GetObjectIds
                    If ThObjID.IsValid AndAlso (Not ThObjID.IsErased) Then
                        Dim ThDBObj As DBObject = TrAct.GetObject(ThObjID, OpenMode.ForRead)
                        If Not ThDBObj Is Nothing Then
                            Dim erased_DispRepBaseHandlesFound As Boolean = False
                            Dim ThResultBuf As ResultBuffer = ThDBObj.XData
                            Dim ThTypValAr As TypedValue() = ThResultBuf.AsArray
                            If Not ThTypValAr Is Nothing Then
                                If ThTypValAr.GetLength(0) > 0 Then
                                    For i As Integer = 0 To ThTypValAr.GetLength(0) - 1
                                        If ThTypValAr(i).TypeCode = 1001 Then
                                            Select Case ThTypValAr(i).Value.ToString
                                                Case "ISHXOOC_DispRep"
                                                    ' The stored hex text is converted back to a number,
                                                    ' e.g. "FF" becomes 255, so it matches the
                                                    ' collection key "255".
                                                    Dim GisObjExternalID As Long = CLng("&h" & ThTypValAr(i + 1).Value.ToString)
                                                    Dim delTheObj As Boolean = False
                                                    If ExternalIDsFullUpdate.Contains(CStr(GisObjExternalID)) Then
                                                        delTheObj = True
                                                    Else
                                                        If ExternalIDsNeighbourUpdate.Contains(CStr(GisObjExternalID)) Then
                                                            'Masseinheit nur löschen, wenn zum Längenabschnitt gehört und nicht zum Flächennachbarn
                                                            If ThTypValAr.GetUpperBound(0) >= i + 5 AndAlso CShort(ThTypValAr(i + 5).Value) <> 0 Then
                                                                delTheObj = True
                                                            End If
                                                        End If
                                                    End If
                                                    If delTheObj Then
                                                        ' When an erased entity is part of the implied
                                                        ' selection, the whole implied selection is cleared
                                                        ' and the local copy emptied, so this clearing
                                                        ' happens at most once per call.
                                                        If ExistingImpliedObjectIDsColl.Contains(ThObjID) Then
                                                            AcadDocED.SetImpliedSelection(New ObjectId() {})
                                                            ExistingImpliedObjectIDsColl.Dispose()
                                                            ExistingImpliedObjectIDsColl = New ObjectIdCollection
                                                        End If
                                                        TrAct.GetObject(ThObjID, OpenMode.ForWrite).Erase()
                                                        Exit For
                                                    Else
                                                        ' Without LookForDissolvedEnts there is no reason to
                                                        ' keep scanning this entity's XData. With it,
                                                        ' scanning continues so a later
                                                        ' "ISHXOOC_DispRepBaseHandles" marker can still be
                                                        ' found.
                                                        If Not LookForDissolvedEnts Then Exit For
                                                    End If
                                                ' Annotation entries are left untouched here, unlike
                                                ' in OOCDispRepObjectsRemoveSingle.
                                                Case "ISHXOOC_DispRepAnno"
                                                Case "ISHXOOC_DispRepBaseHandles"
                                                    erased_DispRepBaseHandlesFound = True
                                            End Select
                                        End If
                                    Next
                                End If
                            End If
                            If LookForDissolvedEnts Then
                                If erased_DispRepBaseHandlesFound Then
                                    If Not ThDBObj.IsErased Then
                                        Dim ThObjID1 As ObjectId = ThDBObj.ExtensionDictionary
                                        If ThObjID1.IsValid Then
                                            Dim ThDBDict1 As DBDictionary = TrAct.GetObject(ThObjID1, OpenMode.ForRead, True, True)
                                            If Not ThDBDict1 Is Nothing Then
                                                Dim ThObjID2 As ObjectId = ThDBDict1.GetAt("ISHXOOC_ParentHandles")
                                                If ThObjID2.IsValid Then
                                                    Dim ThXRec As Xrecord = TrAct.GetObject(ThObjID2, OpenMode.ForRead, True, True)
                                                    If Not ThXRec Is Nothing Then
                                                        Dim arr As TypedValue() = ThXRec.Data.AsArray
                                                        If arr.GetUpperBound(0) >= 0 Then
                                                            For zz As Integer = 0 To arr.GetUpperBound(0)
                                                                ' Parent handles are checked only against the
                                                                ' full-update set, not the neighbour-update set.
                                                                Dim GisObjExternalID As Long = CLng("&h" & arr(zz).Value.ToString)
                                                                If ExternalIDsFullUpdate.Contains(CStr(GisObjExternalID)) Then
                                                                    TrAct.GetObject(ThObjID, OpenMode.ForWrite).Erase()
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                        ThXRec.Dispose()
                                                    End If
                                                End If
                                                ThDBDict1.Dispose()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Resume Next ensures the saved event flag is written back even if an entity
                ' raised an error.
                AcadEventsActive = TmpAcadEventsActive
            End If
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Highlights tagged entities. With OOCThemeID and OOCObjID both -1 every entity matched by
        ''' "ISHXOOC_GIS*" is highlighted. Otherwise OOCObjID takes precedence when it is not -1,
        ''' and OOCThemeID is used only when OOCObjID is -1.
        ''' </summary>
        Public Sub OOCGeom_Highlight(ByVal OOCThemeID As Integer, ByVal OOCObjID As Integer)
            Dim ActTrans As Transaction = Nothing

            Try
                ActTrans = AcadDocDB_TransActionAdd(True)

                'aller Objekte mit OOCXData (Flag geht verloren)
                Dim OOCObjIDColl As ObjectIdCollection = getSelectionObjIDs_ByEEDAppName _
                                                        (AcadDocED, _
                                                         "ISHXOOC_GIS*")

                ' An empty or missing collection yields no enumerator, which skips the loop
                ' entirely.
                Dim tmpEnum As IEnumerator
                If Not OOCObjIDColl Is Nothing AndAlso OOCObjIDColl.Count > 0 _
                    Then tmpEnum = OOCObjIDColl.GetEnumerator Else tmpEnum = Nothing
                If Not tmpEnum Is Nothing Then
                    While tmpEnum.MoveNext
                        Dim AcadID As ObjectId = CType(tmpEnum.Current, ObjectId)

                        If AcadID.IsValid AndAlso (Not AcadID.IsErased) Then
                            If OOCThemeID = -1 AndAlso OOCObjID = -1 Then
                                setObjectHighlight(ActTrans, AcadID, True)
                            Else
                                Dim ThOOCGeomInfo As OOCGeomInfo
                                If OOCObjID <> -1 Then
                                    ' Each lookup has its own Try so that one entity whose
                                    ' OOCGeomInfo cannot be read does not stop highlighting the
                                    ' others.
                                    Try
                                        ThOOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcadID, ActTrans)
                                        If Not ThOOCGeomInfo Is Nothing AndAlso ThOOCGeomInfo.OOCObjectID = OOCObjID Then
                                            setObjectHighlight(ActTrans, AcadID, True)
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Else
                                    Try
                                        ThOOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcadID, ActTrans)
                                        If Not ThOOCGeomInfo Is Nothing AndAlso ThOOCGeomInfo.OOCThemeID = OOCThemeID Then
                                            setObjectHighlight(ActTrans, AcadID, True)
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    End While
                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Highlight der OOC-Basiselemente", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                ' The transaction opened at the start is always stopped here, whether or not an
                ' error was reported.
                If Not ActTrans Is Nothing Then AcadDocDB_TransActionStop(ActTrans, False, False)
            End Try

        End Sub

        ''' <summary>
        ''' Builds a selection of tagged entities by theme or object ID and hands it to
        ''' pNEW_SelectionChanged. It can ask for an area filter first and, when
        ''' ShowExtendedFilterDialog is set, narrow candidates through F_OOCAttributesFilter. Errors
        ''' are collected as messages and shown once at the end.
        ''' </summary>
        Public Sub OOCGeom_Grip(ByVal OOCThemeID As Integer, _
                                            ByVal OOCObjID As Integer, _
                                            ByVal ShowExtendedFilterDialog As Boolean, _
                                            Optional ByVal AskAreaFilter As Boolean = False)
            ' Remembers the last message ID so that only messages added during this call are shown
            ' at the end.
            Dim LastMessageID As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim AcadDocCOM As AcadDocument = getAcadDocCOM(AcadDoc, False)
            Dim ActTrans As Transaction = Nothing
            Dim SelectAcadIDColl As New ObjectIdCollection
            Dim ExtendedFilterObjIDColl As New Microsoft.VisualBasic.Collection

            Try
                ActTrans = AcadDocDB_TransActionAdd(True)

                Dim ThSQLCond As String = ""
                Dim ThAreaValue As Double = -1
                If AskAreaFilter Then
                    Dim ThAskRes As PromptResult
' Re-prompt target. Valid input such as "<1000" sets ThAreaValue to 1000 and ThSQLCond to "<". ">
' 12,5" becomes 12.5 because the comma is replaced before Val.
lbl_ReEnter_Area:
                    ThAskRes = AcadDoc.Editor.GetString("Flächenfilter (z.B. '<1000' oder z.B. '>200' (ohne Hochkomma)): ")
                    ' Input must be at least two characters after trimming. The leading sign is
                    ' tested on the untrimmed text, so a leading space fails and leads to a
                    ' re-prompt.
                    If ThAskRes.Status = PromptStatus.OK AndAlso ThAskRes.StringResult.Trim.Length > 1 Then
                        If ThAskRes.StringResult.StartsWith("<") OrElse ThAskRes.StringResult.StartsWith(">") Then
                            ThAreaValue = Val(Mid(ThAskRes.StringResult, 2).Trim.Replace(",", "."))
                            ' Val returns 0 for non-numeric text, so both that and non-positive
                            ' values are rejected and asked again.
                            If ThAreaValue > 0 Then
                                ThSQLCond = Left(ThAskRes.StringResult, 1)
                            Else
                                ThAreaValue = -1
                                AcSendMessage("ungültiger Zahlenwert", True, False, True)
                                GoTo lbl_ReEnter_Area
                            End If
                        Else
                            AcSendMessage("Flächenfilter muss mit '<' oder '>' beginnen und nachfolgend ein Zahlenwert", True, False, True)
                            GoTo lbl_ReEnter_Area
                        End If
                    Else
                        AcSendMessage("ungültige Eingabe", True, False, True)
                        ' Cancel, Error and None end the prompting with ThAreaValue still -1,
                        ' meaning no area filter. Any other status, including OK with too short
                        ' text, asks again.
                        If ThAskRes.Status <> PromptStatus.Cancel _
                        AndAlso ThAskRes.Status <> PromptStatus.[Error] _
                        AndAlso ThAskRes.Status <> PromptStatus.None Then GoTo lbl_ReEnter_Area
                    End If
                End If

                'aller Objekte mit OOCXData (Flag geht verloren)
                Dim OOCObjIDColl As ObjectIdCollection = getSelectionObjIDs_ByEEDAppName _
                                                        (AcadDocED, _
                                                         "ISHXOOC_GIS*")

                Dim tmpEnum As IEnumerator
                If Not OOCObjIDColl Is Nothing AndAlso OOCObjIDColl.Count > 0 _
                    Then tmpEnum = OOCObjIDColl.GetEnumerator Else tmpEnum = Nothing
                If Not tmpEnum Is Nothing Then
                    While tmpEnum.MoveNext
                        Dim AcadID As ObjectId = CType(tmpEnum.Current, ObjectId)

                        If AcadID.IsValid AndAlso (Not AcadID.IsErased) Then
                            If OOCThemeID = -1 AndAlso OOCObjID = -1 Then
                                ' In the select-all case the dialog path collects only GIS
                                ' geometry for later attribute filtering. Without the dialog every
                                ' tagged entity is selected directly and the area filter is not
                                ' applied.
                                If ShowExtendedFilterDialog Then
                                    Dim ThOOCGeomInfo As OOCGeomInfo
                                    ThOOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcadID, ActTrans)
                                    If Not ThOOCGeomInfo Is Nothing AndAlso ThOOCGeomInfo.IsGisGeom Then
                                        ExtendedFilterObjIDColl.Add(ThOOCGeomInfo)
                                    End If
                                Else
                                    SelectAcadIDColl.Add(AcadID)
                                End If
                            Else
                                If OOCObjID <> -1 Then
                                    Try
                                        Dim ThOOCGeomInfo As OOCGeomInfo
                                        ThOOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcadID, ActTrans)
                                        If Not ThOOCGeomInfo Is Nothing AndAlso ThOOCGeomInfo.OOCObjectID = OOCObjID Then
                                            If ShowExtendedFilterDialog Then
                                                ' With the dialog, matching GIS geometries are only
                                                ' collected here. The area filter is not applied on
                                                ' this path.
                                                If ThOOCGeomInfo.IsGisGeom Then ExtendedFilterObjIDColl.Add(ThOOCGeomInfo)
                                            Else
                                                If ThOOCGeomInfo.IsGisGeom Then
                                                    If ThAreaValue < 0 Then
                                                        SelectAcadIDColl.Add(AcadID)
                                                    Else
                                                        'WID-Fläche vorhanden, um so filtern
                                                        If ThOOCGeomInfo.OOCThemeGeomType = OOCConfig.OOCConfigData.OOCThemeGeomTypes.Polygon Then
                                                            Dim ThAreaVal As Double = CType(ThOOCGeomInfo.AcadEnt, Teigha.DatabaseServices.Polyline).Area
                                                            If ThSQLCond = "<" Then
                                                                If ThAreaVal < ThAreaValue Then SelectAcadIDColl.Add(AcadID)
                                                            ElseIf ThSQLCond = ">" Then
                                                                If ThAreaVal > ThAreaValue Then SelectAcadIDColl.Add(AcadID)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ' The theme branch never adds to ExtendedFilterObjIDColl.
                                    ' Without an area filter it selects matching entities even if
                                    ' they are not GIS geometry.
                                    Try
                                        Dim ThOOCGeomInfo As OOCGeomInfo
                                        ThOOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcadID, ActTrans)
                                        If Not ThOOCGeomInfo Is Nothing AndAlso ThOOCGeomInfo.OOCThemeID = OOCThemeID Then
                                            If ThAreaValue < 0 Then
                                                SelectAcadIDColl.Add(AcadID)
                                            Else
                                                'WID-Fläche vorhanden, um so filtern
                                                If ThOOCGeomInfo.OOCThemeGeomType = OOCConfig.OOCConfigData.OOCThemeGeomTypes.Polygon AndAlso ThOOCGeomInfo.IsGisGeom Then
                                                    Dim ThAreaVal As Double = CType(ThOOCGeomInfo.AcadEnt, Teigha.DatabaseServices.Polyline).Area
                                                    If ThSQLCond = "<" Then
                                                        If ThAreaVal < ThAreaValue Then SelectAcadIDColl.Add(AcadID)
                                                    ElseIf ThSQLCond = ">" Then
                                                        If ThAreaVal > ThAreaValue Then SelectAcadIDColl.Add(AcadID)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    End While
                End If

                ' The dialog is shown only when candidates were collected. That happens only in
                ' the select-all case or when OOCObjID is not -1, so the Else branch below always
                ' has a real object ID.
                If ExtendedFilterObjIDColl.Count > 0 Then
                    Dim NewFilter As New F_OOCAttributesFilter
                    NewFilter.setLocation(Bricscad.ApplicationServices.Application.MainWindow)
                    If OOCThemeID = -1 AndAlso OOCObjID = -1 AndAlso ShowExtendedFilterDialog Then
                        'Auswahl mehrerer OOC-Geometrien
                        'Verfügbare Facilities und Themen im Fälle einer Treeview-Selektion vorgeben
                        Dim tmpOOCObjColl As New Microsoft.VisualBasic.Collection
                        For Each ThOOCGeomInfo As OOCGeomInfo In ExtendedFilterObjIDColl
                            ' Distinct object definitions are keyed by their ID string, so the
                            ' dialog lists each object type once even when many geometries share
                            ' it.
                            If Not tmpOOCObjColl.Contains(CType(ThOOCGeomInfo.OOCObject, OOCConfig.OOCConfigData.OOCBaseClass).ID.ToString) Then _
                                tmpOOCObjColl.Add(ThOOCGeomInfo.OOCObject, CType(ThOOCGeomInfo.OOCObject, OOCConfig.OOCConfigData.OOCBaseClass).ID.ToString)
                        Next
                        NewFilter.OOCObjects = tmpOOCObjColl
                    Else
                        NewFilter.OOCObject = CType(OOCKernelConnApp.OOCObjectColl(OOCObjID.ToString), OOCConfig.OOCConfigData.OOCObject)
                    End If
                    NewFilter.ShowDialog()
                    'Wenn OK gedrückt worden ist, SQL-Condition allgemein setzen und auswerten
                    If NewFilter.ButtonPressed_OK Then
                        For Each ThOOCGeomInfo As OOCGeomInfo In ExtendedFilterObjIDColl
                            If NewFilter.compareAsFilter(ThOOCGeomInfo.OOCAttributes) Then
                                ' The entity is resolved again from its ExternalID, which is used
                                ' here as the drawing handle in hex.
                                SelectAcadIDColl.Add(getObjectIDByHandle(AcadDocDB, Hex(ThOOCGeomInfo.ExternalID)))
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Select/Grip der OOC-Basiselemente", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                If Not ActTrans Is Nothing Then AcadDocDB_TransActionStop(ActTrans, False, False)
            End Try

            'Selektionsereignis auslösen, wenn Objekte vorhanden sind
            If Not SelectAcadIDColl Is Nothing AndAlso SelectAcadIDColl.Count > 0 Then
                ' The collected IDs are copied to an array for the selection handler.
                Dim tmpSelectedIDs(SelectAcadIDColl.Count - 1) As ObjectId
                SelectAcadIDColl.CopyTo(tmpSelectedIDs, 0)
                Dim TmpSelectAsGis As Boolean = OOC_UiMain.OOCMainUI.SelectAsGIS
                ' SelectAsGIS is forced to True only for this call and restored in Finally, even
                ' when the handler throws.
                OOC_UiMain.OOCMainUI.SelectAsGIS = True
                Try
                    pNEW_SelectionChanged(tmpSelectedIDs)
                Catch ex As Exception
                Finally
                    OOC_UiMain.OOCMainUI.SelectAsGIS = TmpSelectAsGis
                End Try
            End If
            ' Shows only the messages raised since the start of this method.
            If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > LastMessageID Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(LastMessageID, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
            AcSendCommandPrompt()
        End Sub

        ''' <summary>
        ''' Dissolves polygons of one theme, or of all themes when OOCThemeID is -1. Object IDs to
        ''' leave out can be entered first, when the setting asks for them. Each one becomes a
        ''' one-attribute collection in Excludes. Existing display representations of the affected
        ''' themes are removed before Kernel_DissolvePolys runs.
        ''' </summary>
        Public Sub OOCGeom_Dissolve(ByVal OOCThemeID As Integer)
            ' ThObjIDs holds just -1 and is passed to the removal call below.
            Dim ThObjIDs() As Integer = {-1} 'Objekt-ID des Themas, die nicht mitgerechnet werden sollen
            Dim ExcludeObjIDStr As String = ""
            Dim Excludes As New OOCKernel.TORTERIOArray
            If My.Settings.OOCDissolve_AskForExcludes Then
                'OOCObjektID abfragen..., bis keine OOCThemeID mehr eingegeben wird
                Dim ThAskRes As PromptResult
                Do While True
                    ThAskRes = AcadDoc.Editor.GetString(vbCrLf & "OOCObjectID des Elementtyps, die nicht mitgerechnet werden sollen: ")
                    ' Prompting repeats until an empty answer or any status other than OK. An
                    ' answer is appended only if the same trimmed text was not entered before.
                    If ThAskRes.Status = PromptStatus.OK AndAlso ThAskRes.StringResult.Length > 0 Then
                        If (";" & ExcludeObjIDStr & ";").IndexOf(";" & ThAskRes.StringResult.Trim & ";") < 0 Then
                            ExcludeObjIDStr &= ";" & ThAskRes.StringResult.Trim
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                If ExcludeObjIDStr.Length > 0 Then
                    ' The input is normalised to single semicolons without leading or trailing
                    ' ones. For example, answers "12" and "5,7" give ";12;5,7", then ";12;5;7",
                    ' then "12;5;7", and split into "12", "5" and "7".
                    ExcludeObjIDStr = ExcludeObjIDStr.Replace(",", ";")
                    Do While ExcludeObjIDStr.IndexOf(";;") >= 0
                        ExcludeObjIDStr = Replace(ExcludeObjIDStr, ";;", ";")
                    Loop
                    If ExcludeObjIDStr.StartsWith(";") Then ExcludeObjIDStr = Mid(ExcludeObjIDStr, 2)
                    If ExcludeObjIDStr.EndsWith(";") Then ExcludeObjIDStr = Left(ExcludeObjIDStr, ExcludeObjIDStr.Length - 1)
                    Dim ObjId() As String = ExcludeObjIDStr.Split(";"c)
                    For Each ThObjID As String In ObjId
                        Dim tmpOOCObjIDColl As New Microsoft.VisualBasic.Collection
                        ' Each excluded ID becomes its own collection with one "OOCObjectID"
                        ' attribute, keyed by the attribute's Key.
                        Dim tmpIDAttr As New OOCKernel.TORTERIOAttribute("OOCObjectID", ThObjID.Trim)
                        tmpOOCObjIDColl.Add(tmpIDAttr, tmpIDAttr.Key)
                        Excludes.Add(tmpOOCObjIDColl)
                    Next
                End If
            End If

            If OOCThemeID = -1 Then
                ' All display representations are removed once before the per-theme dissolve.
                OOCDispRepObjectsRemove(ThObjIDs, -1, -1) 'alle Masseinheiten löschen
                For Each ThTheme As OOCConfig.OOCConfigData.OOCTheme In pOOCConfigData.OOCThemeColl
                    ' When entities without a WID are not to be included, the theme's default
                    ' object ID is added to the exclusions.
                    If My.Settings.OOCDissolve_IncludeNoWid = False Then
                        Dim TmpOOCObjID As Microsoft.VisualBasic.Collection = OOCGeom_Dissolve_getDefaultOOCObjectID(ThTheme.ID)
                        If Not TmpOOCObjID Is Nothing Then
                            ' Excludes is shared across iterations, so later themes also receive
                            ' the default object IDs added for earlier themes.
                            Excludes.Add(TmpOOCObjID)
                        End If
                    End If
                    Kernel_DissolvePolys(ThTheme.ID, Nothing, True, Excludes)
                Next
            Else
                OOCDispRepObjectsRemove(ThObjIDs, OOCThemeID, -1) 'alle Masseinheiten des Themas löschen
                If My.Settings.OOCDissolve_IncludeNoWid = False Then
                    Dim TmpOOCObjID As Microsoft.VisualBasic.Collection = OOCGeom_Dissolve_getDefaultOOCObjectID(OOCThemeID)
                    If Not TmpOOCObjID Is Nothing Then
                        Excludes.Add(TmpOOCObjID)
                    End If
                End If
                ' Dissolves only the requested theme, using the exclusions gathered above.
                Kernel_DissolvePolys(OOCThemeID, Nothing, True, Excludes)
            End If
        End Sub

        ''' <summary>
        ''' Returns a one-attribute "OOCObjectID" collection holding the theme's DefaultObjectVID.
        ''' It returns Nothing when the theme is unknown or DefaultObjectVID is not above 0, and
        ''' callers skip Nothing.
        ''' </summary>
        Private Function OOCGeom_Dissolve_getDefaultOOCObjectID(ByVal ThemeID As Integer) As Microsoft.VisualBasic.Collection
            Dim retColl As Microsoft.VisualBasic.Collection = Nothing
            If Me.pOOCConfigData.OOCThemeColl.Contains(ThemeID.ToString) Then
                Dim DefThemeLayer As OOCConfig.OOCConfigData.OOCTheme = CType(Me.pOOCConfigData.OOCThemeColl(ThemeID.ToString), OOCConfig.OOCConfigData.OOCTheme)
                If Not DefThemeLayer Is Nothing AndAlso DefThemeLayer.DefaultObjectVID > 0 Then
                    Dim TmpAttr As New OOCKernel.TORTERIOAttribute("OOCObjectID", DefThemeLayer.DefaultObjectVID.ToString)
                    retColl = New Microsoft.VisualBasic.Collection
                    retColl.Add(TmpAttr, TmpAttr.Key)
                End If
            End If
            Return retColl

        End Function

    End Class
End Namespace
