' Shared command handlers of the partial OOCDocCommands class that link CAD editor interaction
' with the OOC kernel. They move attribute text of display and annotation blocks and store the
' offset, refresh area-balance report blocks, and create missing annotations inside a picked
' window. Highlight, grip, dissolve, island-search and drop requests are forwarded to the active
' document's kernel connection. Several routines take their parameters from shared fields (theme
' and object IDs, drop coordinates) that must be set before the command runs. Routines that edit
' the drawing save and clear AcadEventsActive, lock the document and use a transaction, restoring
' the flag in Finally.
#Region "Imports"

Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcJig
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel

#End Region


Partial Public Class OOCDocCommands

#Region "AttMove"

    ''' <summary>
    ''' Lets the user pick a nested attribute, drag it, and add the offset to the stored move values
    ''' of the related geometry info so the placement can be reproduced. Only point-theme display
    ''' blocks and annotation blocks are handled. The transaction is committed only after a
    ''' completed drag and a saved info record; otherwise disposing it in Finally discards the
    ''' attribute move.
    ''' </summary>
    Public Shared Sub AttMove()
        Dim AcadDoc As Document = OOCDocCommands.AcadDoc
        Dim tmpAcadEventsActive As Boolean

        Dim DocLock As DocumentLock = Nothing
        Dim Trans As Transaction = Nothing

        Dim Space As BlockTableRecord = Nothing

        Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

        Try
            ' The flag is saved before it is cleared so the outer Finally can restore the caller's
            ' state even after an exception, and the kernel does not react to this command's own
            ' edits.
            tmpAcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            DocLock = AcadDoc.LockDocument()
            Trans = AcadDoc.Database.TransactionManager.StartTransaction

            Try
                ' Buffer the selector fills with the pick point.
                Dim pointPick As Double() = New Double(2) {}
                Dim OOC_Attribute As AttributeReference =
                        selectSingleNested_byGeomName(Trans, AcadDoc, "Attribut wählen: ", GetType(AttributeReference).ToString(), OpenMode.ForWrite, "", pointPick)

                If Not OOC_Attribute Is Nothing Then
                    ' The geometry info is read from the owning block reference, so the branch
                    ' below is chosen by the block, not by the attribute.
                    Dim oocGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, OOC_Attribute.OwnerId, Trans)

                    '---> verschieben OOC-DispRep
                    If Not oocGeomInfo Is Nothing AndAlso oocGeomInfo.IsDispGeom AndAlso oocGeomInfo.OOCThemeGeomType = GeomType.geomtypePoint Then
                        Dim OOC_AttributeOwner = CType(Trans.GetObject(OOC_Attribute.OwnerId, OpenMode.ForRead), BlockReference)
                        ' In this branch the first attribute of the owner block is the one
                        ' dragged, whichever attribute was picked.
                        Dim OOC_Attribute_ObjId As ObjectId = OOC_AttributeOwner.AttributeCollection.Item(0)
                        Dim OOC_AttributeEnt As AttributeReference = CType(Trans.GetObject(OOC_Attribute_ObjId, OpenMode.ForWrite), AttributeReference)
                        Dim insPointOrg = getTextPositionPoint(OOC_AttributeEnt)
                        Dim insPointNew = Point3d.Origin
                        If moveEnt(Trans, AcadDoc.Editor, OOC_AttributeEnt, "Neue Position: ", insPointOrg, insPointNew) Then
                            Dim moveVector = TORTERIOGetVectorTo(insPointOrg, insPointNew)
                            ' The offset is stored in block units: a drag of (10, 4) on a block
                            ' with X scale 2 adds (5, 2).
                            Dim moveVectorUnified = moveVector.DivideBy(OOC_AttributeOwner.ScaleFactors.X)
                            ' The offset is accumulated on the info record reached through
                            ' GisGeomHandle, not on the display block's own info.
                            Dim oocGeomInfo_Anno As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, oocGeomInfo.GisGeomHandle), Trans)
                            With oocGeomInfo_Anno
                                .AttMoveX += moveVectorUnified.X
                                .AttMoveY += moveVectorUnified.Y
                            End With

                            oocGeomInfo_Anno.setOOCGeomInfo_OOCInfoAll(Trans)

                            ' Commit sits inside the successful-drag branch; if moveEnt returns
                            ' False, the uncommitted transaction is disposed in Finally.
                            Trans.Commit()
                        End If

                        '---> verschieben OOC-AnnoRep
                    ElseIf Not oocGeomInfo Is Nothing AndAlso oocGeomInfo.IsDispAnno Then
                        ' For annotation blocks the info that receives the offset is found through
                        ' GisAnnoHandle.
                        Dim oocGeomInfoAnno As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, oocGeomInfo.GisAnnoHandle), Trans)
                        Dim OOC_AnnoBlockRef = CType(Trans.GetObject(OOC_Attribute.OwnerId, OpenMode.ForRead), BlockReference)
                        ' Guarded so UpgradeOpen is called only when the attribute is not already
                        ' open for write.
                        If Not OOC_Attribute.IsWriteEnabled Then OOC_Attribute.UpgradeOpen()
                        Dim insPointOrg = getTextPositionPoint(OOC_Attribute)
                        Dim insPointNew = Point3d.Origin
                        If moveEnt(Trans, AcadDoc.Editor, OOC_Attribute, "Neue Position: ", insPointOrg, insPointNew) Then
                            Dim moveVector = TORTERIOGetVectorTo(insPointOrg, insPointNew)
                            Dim moveVectorUnified = moveVector.DivideBy(OOC_AnnoBlockRef.ScaleFactors.X)
                            '-> welcher AttIndex ist diser? --> gegen ObjektID prüfen
                            Dim AttIndex As Integer = 0
                            ' The picked attribute's position in the block decides which of the
                            ' three stored offset pairs it updates; if its ObjectId is not found,
                            ' AttIndex ends equal to the collection size.
                            For Each AttObjId As ObjectId In OOC_AnnoBlockRef.AttributeCollection
                                If OOC_Attribute.ObjectId = AttObjId Then
                                    Exit For
                                Else
                                    AttIndex += 1
                                End If
                            Next

                            Dim moveInfoValid As Boolean = True
                            ' Only indices 0 to 2 have storage. A fourth attribute (index 3) sets
                            ' moveInfoValid to False, so nothing is saved or committed and the
                            ' drag is rolled back.
                            Select Case AttIndex
                                Case 0
                                    With oocGeomInfoAnno
                                        .AttMoveX0 += moveVectorUnified.X
                                        .AttMoveY0 += moveVectorUnified.Y
                                    End With
                                Case 1
                                    With oocGeomInfoAnno
                                        .AttMoveX1 += moveVectorUnified.X
                                        .AttMoveY1 += moveVectorUnified.Y
                                    End With
                                Case 2
                                    With oocGeomInfoAnno
                                        .AttMoveX2 += moveVectorUnified.X
                                        .AttMoveY2 += moveVectorUnified.Y
                                    End With
                                Case Else
                                    moveInfoValid = False
                                    MessageAdd2("Attribut-Schieben für diesen Block/dieses Attribut (AttIndex=" & AttIndex.ToString & ", max=2) nicht unterstützt, bitte diese DWG mit diesem Hinweis an hotline@support.example senden.", Nothing, MsgTypes.All, False, Nothing)
                            End Select

                            If moveInfoValid Then
                                oocGeomInfoAnno.setOOCGeomInfo_OOCInfoAll(Trans)

                                Trans.Commit()
                            End If
                        End If
                    Else
                        MessageAdd2("Selektiertes Element ist kein OoC-Darstellungselement oder Thema ist kein Punktthema", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If
            Catch ex As System.Exception
                MessageAdd2("Fehler bei Selektierten eines OoC-DispRep-Blocks", ex, MsgTypes.All, False, Nothing)
            Finally
                ' Trans is set to Nothing here so the outer Finally does not dispose it a second
                ' time.
                If Not Trans Is Nothing Then Trans.Dispose() : Trans = Nothing
            End Try

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Selektierten eines OoC-DispRep-Blocks", ex, MsgTypes.All, False, Nothing)
        Finally
            If Not Trans Is Nothing Then Trans.Dispose() : Trans = Nothing
            ' The lock is released only after the transaction has been disposed.
            If Not DocLock Is Nothing Then DocLock.Dispose() : DocLock = Nothing

            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tmpAcadEventsActive
        End Try

    End Sub

#End Region

#Region "OOC-Geometry: Highlight"

    ''' <summary>
    ''' Forwards the shared OOCGeom_Highlight theme and object IDs to the active kernel connection;
    ''' the fields are left unchanged.
    ''' </summary>
    Public Shared Sub OOCGeom_Highlight()
        Try
            Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

            KernelConnDoc.OOCGeom_Highlight(OOCGeom_Highlight_OOCThemeID, OOCGeom_Highlight_OOCObjectID)

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Highlight der OOC-Basiselemente", ex, MsgTypes.All, False, Nothing)
        End Try
    End Sub

#End Region

#Region "OOC-Geometry: Grip"

    ''' <summary>
    ''' Selects the GIS objects of OOCGeom_Grip_OOCThemeID / OOCGeom_Grip_OOCObjectID (-1: all),
    ''' offering the attribute filter dialog.
    ''' </summary>
    Public Shared Sub OOCGeom_Grip()
        Try
            Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

            KernelConnDoc.OOCGeom_Grip(OOCGeom_Grip_OOCThemeID, OOCGeom_Grip_OOCObjectID, True)

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Select/Grip der OOC-Basiselemente", ex, MsgTypes.All, False, Nothing)
        End Try
    End Sub

#End Region

#Region "Interior: OOC-Geometry: Dissolve"

    Public Shared Sub OOCGeom_Dissolve()
        Try
            Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

            ' Uses the shared OOCGeom_Dissolve_ThemeID, which this command does not reset.
            KernelConnDoc.OOCGeom_Dissolve(OOCGeom_Dissolve_ThemeID)

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Grenzen-Auflösen der OOC-Basiselemente", ex, MsgTypes.All, False, Nothing)
        End Try

    End Sub

#End Region

#Region "util: AreaBal-AreaReport: nachträgliches Aktualisieren der Ergebnisse im DWG"

    ''' <summary>
    ''' Recomputes the SUMME attribute of selected report sum-line blocks. For each block reference
    ''' named like OOCReportSumLine*, it reads the OOCOBJIDS and OOCOBJFILTER attributes and asks
    ''' the kernel for the area balance of every listed object under the combined filter. It then
    ''' writes the scaled, formatted total with prefix and suffix from the settings.
    ''' </summary>
    Public Shared Sub OOCAreaReport_Update()

        Dim AcadDoc As Document = OOCDocCommands.AcadDoc
        Dim tmpAcadEventsActive As Boolean
        Dim DocLock As DocumentLock = Nothing
        Dim Trans As Transaction = Nothing

        Try
            tmpAcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            Dim OOCConfigData As OOCConfig.OOCConfigData = OOC_UiMain.OOCConfigData

            DocLock = AcadDoc.LockDocument()
            Trans = AcadDoc.Database.TransactionManager.StartTransaction

            Dim SelSet As SelectionSet = getSelectionSet(AcadDoc.Editor, "*", False, True, "Flächenbilanzblock(-blöcke) selektieren: ")

            If Not SelSet Is Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
                For Each SelObject As SelectedObject In SelSet
                    Dim Ent As Entity = CType(Trans.GetObject(SelObject.ObjectId, OpenMode.ForRead), Entity)

                    ' Exact type-name comparison, so only plain BlockReference entities pass, not
                    ' derived types.
                    If Ent.GetType.ToString = GetType(BlockReference).ToString Then
                        Dim BlockRef = CType(Ent, BlockReference)
                        Dim Blockname As String = getBlockName(Trans, BlockRef, True)

                        ' Both sides are uppercased so the Like match ignores case.
                        If Blockname.ToUpper Like "OOCReportSumLine*".ToUpper Then
                            Dim AreaBalance As Double = 0
                            Dim AttColl As AttributeCollection = CType(Ent, BlockReference).AttributeCollection
                            Dim OOCObjIds As String = ""
                            Dim OOCObjFilter As String = ""
                            For Each AttributeObjId As ObjectId In AttColl
                                Dim AttributeRef = CType(Trans.GetObject(AttributeObjId, OpenMode.ForRead), AttributeReference)
                                If AttributeRef.Tag.ToUpper = "OOCOBJIDS" Then
                                    OOCObjIds = CType(AttributeRef, DBText).TextString.Trim
                                ElseIf AttributeRef.Tag.ToUpper = "OOCOBJFILTER" Then
                                    OOCObjFilter = CType(AttributeRef, DBText).TextString.Trim
                                End If
                                ' Scanning stops once both tags are found; if one is missing, the
                                ' loop runs to the end and that value stays empty.
                                If OOCObjIds.Length > 0 AndAlso OOCObjFilter.Length > 0 Then Exit For
                            Next

                            If OOCObjIds.Length > 0 Then
                                AreaBalance = 0
                                ' Entries are ";"-separated, each an object name optionally
                                ' followed by a bracketed filter. For "12(a>1)" the name is "12"
                                ' and OOCObjFilter2 is "(a>1)"; with block filter "b" it becomes
                                ' "((a>1)) && (b)".
                                Dim OOCObjId_Areas As String() = OOCObjIds.Split(";"c)

                                For Each OOCObjId As String In OOCObjId_Areas
                                    Dim OOCObjName As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(OOCObjId, 0, "(").Trim
                                    Dim OOCObjFilter2 As String = Mid(OOCObjId.Trim, OOCObjName.Length + 1).Trim
                                    If OOCObjFilter.Length > 0 Then
                                        OOCObjFilter2 = "(" & OOCObjFilter2 & ") && (" & OOCObjFilter & ")"
                                    End If
                                    ' An entry without its own filter gives "() && (b)"; cutting
                                    ' from the sixth character and trimming leaves "(b)".
                                    If OOCObjFilter2.StartsWith("() && ") Then
                                        OOCObjFilter2 = Mid(OOCObjFilter2, 6).Trim
                                    End If
                                    ' Val yields 0 for non-numeric text, so such names and "0" are
                                    ' skipped, as are names missing from OOCObjectColl; skipped
                                    ' entries add nothing to the sum.
                                    If CInt(Val(OOCObjName)) > 0 Then
                                        If OOCConfigData.OOCObjectColl.Contains(OOCObjName) Then
                                            Dim OOCObj As OOCConfig.OOCConfigData.OOCObject = CType(OOCConfigData.OOCObjectColl(OOCObjName), OOCConfig.OOCConfigData.OOCObject)
                                            AreaBalance += KernelConnDoc.OOCKernel.GetAreaBalance(New OOCKernel.OOCKernelMessage, OOCObj.OOCTheme.ID, OOCObj.ID, OOCObjFilter2)
                                        End If
                                    End If
                                Next

                            End If

                            ' Attributes are reopened for write. If no SUMME tag exists nothing is
                            ' written, though the transaction is still committed.
                            For Each AttributeObjId As ObjectId In AttColl
                                Dim AttributeRef = CType(Trans.GetObject(AttributeObjId, OpenMode.ForWrite), AttributeReference)
                                If AttributeRef.Tag.ToUpper = "SUMME" Then
                                    Dim FormatPattern As String = "#0"
                                    ' With AreaBal_DecPlaces = 2 the pattern becomes "#0.00". A
                                    ' total of 1234.567 with factor 1 formats as "1234.57", or
                                    ' "1234,57" under a comma culture, which is normalised to "."
                                    ' and then replaced by AreaBal_DecChar.
                                    If My.Settings.AreaBal_DecPlaces > 0 Then FormatPattern = FormatPattern & "." & Space(My.Settings.AreaBal_DecPlaces).Replace(" "c, "0"c)
                                    Dim areaNr As String = Format(AreaBalance * My.Settings.AreaBal_Factor, FormatPattern).Replace(","c, "."c).Replace(".", My.Settings.AreaBal_DecChar)
                                    CType(AttributeRef, DBText).TextString = My.Settings.AreaBal_Prefix & areaNr & My.Settings.AreaBal_Suffix

                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            Trans.Commit()

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Löschen von Elementen auf Hilfslayer", ex, MsgTypes.All, False, Nothing)
        Finally
            If Not Trans Is Nothing Then Trans.Dispose() : Trans = Nothing
            If Not DocLock Is Nothing Then DocLock.Dispose() : DocLock = Nothing

            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tmpAcadEventsActive
        End Try

    End Sub

#End Region

#Region "OOCFindIslands"

    ''' <summary>
    ''' Runs only when a theme ID has been set (greater than -1). Each kernel check returning False
    ''' logs a message, one for holes and one for overlapping areas.
    ''' </summary>
    Public Shared Sub OOCFindIslands()
        Try
            If OOCGeom_FindIslands_ThemeID > -1 Then
                Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

                If Not KernelConnDoc.OOCFindIslands(OOCGeom_FindIslands_ThemeID) Then
                    MessageAdd2("Topologie-Löcher gefunden", Nothing, MsgTypes.All, False, Nothing)
                End If
                If Not KernelConnDoc.OOCFindDoublePolys(OOCGeom_FindIslands_ThemeID) Then
                    MessageAdd2("Topologie-Überlagerungsflächen gefunden", Nothing, MsgTypes.All, False, Nothing)
                End If

                ' Reset so the next call does nothing until a new theme is set; it is skipped if
                ' either kernel call throws.
                OOCGeom_FindIslands_ThemeID = -1
            End If

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Insel/Löcher-Analyse", ex, MsgTypes.All, False, Nothing)
        End Try

    End Sub

#End Region

#Region "Drop/OOCDropIdentify (FlexOOCTree)"

    Public Shared Sub OOCDropTarget()
        Try
            ' The drop coordinates are reset to -1 only after a successful forward; on an
            ' exception they keep their values.
            OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCObjectDropped(OOCLastDropped_OOCObject, OOCLastDroppedX, OOCLastDroppedY)
            OOCLastDroppedX = -1
            OOCLastDroppedY = -1

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Drop von OOCObject", ex, MsgTypes.All, False, Nothing)
        End Try

    End Sub

#End Region

#Region "Erzeugen von Annotations für ein Teil-Gebiet"

    ''' <summary>
    ''' Asks for a window and a list of object IDs to exclude. For each theme it refreshes the
    ''' annotation visibility marks, gets the coordinates of missing annotations inside the window,
    ''' and creates geometry for each one. All created annotations are registered in one batch call,
    ''' and the count is reported.
    ''' </summary>
    Public Shared Sub CreateAnnoByWindow()

        Dim AcadDoc As Document = OOCDocCommands.AcadDoc
        Dim tmpAcadEventsActive As Boolean
        Try
            tmpAcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

            Dim WindowCorners As Point3dCollection = Nothing

            ' getWindow fills WindowCorners with the two picked corners, used below as
            ' WindowCorners(0) and WindowCorners(1).
            If getWindow(AcadDoc.Editor, vbCrLf & "Fenster für Annotation-Erzeugen zeigen: ", vbCrLf & "Fenster für Annotation-Erzeugen zeigen, Punkt2: ", WindowCorners) Then
                Dim OOCObjIDsNOT As String = ""
                Dim NoObjIds = New TORTERIOArray
                Dim PromptResult As PromptResult
                ' Prompts repeat until empty input or a non-OK status. Duplicates are skipped by
                ' comparing with ";" around both sides: with ";5;7" and input "7", ";;5;7;"
                ' contains ";7;", so nothing is added.
                Do
                    PromptResult = AcadDoc.Editor.GetString(vbCrLf & "OOCObjectID des Elementtyps, die nicht mitgerechnet werden sollen: ")
                    If PromptResult.Status = PromptStatus.OK AndAlso PromptResult.StringResult.Length > 0 Then
                        If (";" & OOCObjIDsNOT & ";").IndexOf(";" & PromptResult.StringResult.Trim & ";") < 0 Then OOCObjIDsNOT = OOCObjIDsNOT & ";" & PromptResult.StringResult.Trim
                    Else
                        Exit Do
                    End If
                Loop
                If OOCObjIDsNOT.Length > 0 Then
                    ' Commas let one prompt hold several IDs. Collapsing ";;" and trimming the
                    ' ends avoids empty entries: ";5,7" becomes "5;7" and splits into "5" and "7".
                    OOCObjIDsNOT = OOCObjIDsNOT.Replace(",", ";")
                    Do Until OOCObjIDsNOT.IndexOf(";;") < 0
                        OOCObjIDsNOT = Replace(OOCObjIDsNOT, ";;", ";")
                    Loop
                    If OOCObjIDsNOT.StartsWith(";") Then OOCObjIDsNOT = Mid(OOCObjIDsNOT, 2)
                    If OOCObjIDsNOT.EndsWith(";") Then OOCObjIDsNOT = Left(OOCObjIDsNOT, OOCObjIDsNOT.Length - 1)
                    Dim OOCObjIds = OOCObjIDsNOT.Split(";"c)
                    For Each ObjId As String In OOCObjIds
                        ' Each excluded ID is wrapped in its own collection holding one
                        ' OOCObjectID attribute keyed by att.Key, the element shape passed as
                        ' NoObjIds.
                        Dim coll = New Collection
                        Dim att = New TORTERIOAttribute("OOCObjectID", ObjId.Trim)
                        coll.Add(att, att.Key)
                        NoObjIds.Add(coll)
                    Next
                End If

                ' Parallel arrays: the same index holds the theme ID, the created geometry ID and
                ' the source coordinate wrapped in its own array.
                Dim OOCObjectIDs = New TORTERIOArray
                Dim AnnoCoords = New TORTERIOArray
                Dim AnnoCoords_BlockCoords = New TORTERIOArray

                Dim ActiveScales = getActiveScales(KernelConnDoc)
                Dim newAnnos As Integer = 0
                For Each Theme As OOCConfig.OOCConfigData.OOCTheme In KernelConnDoc.pOOCConfigData.OOCThemeColl
                    ' Must run before Kernel_GetMissingAnnotationsCoords, because it sets each
                    ' existing annotation's tempStr mark according to the active scales.
                    setKernelAnnotationVisibleStatus(KernelConnDoc, Theme, ActiveScales)

                    Dim MissAnnos = KernelConnDoc.Kernel_GetMissingAnnotationsCoords(Theme.ID, WindowCorners(0), WindowCorners(1), NoObjIds)

                    If MissAnnos IsNot Nothing AndAlso MissAnnos.Count > 0 Then
                        For Each MissAnnoCoord As OOCGeomBaseXYZR In MissAnnos
                            Dim MissAnnoP = New Point3d(MissAnnoCoord.X, MissAnnoCoord.Y, MissAnnoCoord.Z)
                            Dim GeomId = KernelConnDoc.OOCGeomToKernel_SingleAnnotationObj(MissAnnoP, MissAnnoCoord.Rotation, Theme)
                            ' Only a positive geometry ID counts as created; other results are
                            ' left out of all three arrays.
                            If GeomId > 0 Then
                                OOCObjectIDs.Add(Theme.ID)
                                AnnoCoords.Add(GeomId)
                                Dim tmpAnnoCoord_BlockCoords = New TORTERIOArray : tmpAnnoCoord_BlockCoords.AddP(MissAnnoCoord)
                                AnnoCoords_BlockCoords.Add(tmpAnnoCoord_BlockCoords)
                            End If
                        Next
                    End If
                Next

                If OOCObjectIDs.Count > 0 Then
                    ' newAnnos stays 0 when no theme yielded a created geometry, and that 0 is
                    ' still reported.
                    newAnnos = KernelConnDoc.Kernel_GeomAnnotationAdd(OOCObjectIDs, AnnoCoords, AnnoCoords_BlockCoords, False, Nothing, Nothing, Nothing)
                End If

                AcSendMessage(newAnnos.ToString & " Annotations erzeugt", True, False, True)
            Else
                AcSendMessage("ungültige Fensterposition", True, False, True)
            End If

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Erstellung von Annotations", ex, MsgTypes.All, False, Nothing)
        Finally
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tmpAcadEventsActive
            ' Runs on every exit path so the command line is returned to the user after the
            ' message.
            AcSendCommandPrompt()
        End Try

    End Sub

    ''' <summary>
    ''' Marks each annotation of the kernel theme matching Theme.ID with tempStr "V", then clears
    ''' the mark when its drawing info says it is not shown at the active scales. Annotations
    ''' without valid annotation info keep "V" and a message is logged. The transaction is only read
    ''' through, never committed, and is ended by Dispose in Finally.
    ''' </summary>
    Private Shared Sub setKernelAnnotationVisibleStatus(ByRef KernelConnDoc As OOCKernelConnDoc, ByRef Theme As OOCConfig.OOCConfigData.OOCTheme, ByVal ActiveScales As List(Of Double))

        Dim Trans As Transaction = Nothing

        Try
            Dim Theme_Code = OOCKernel.TORTERIOArray.Theme_GetByID(KernelConnDoc.OOCKernel.Themes, Theme.ID)
            If Theme_Code IsNot Nothing AndAlso Theme_Code.AnnotationObjects IsNot Nothing AndAlso Theme_Code.AnnotationObjects.Count > 0 Then
                ' Started only when the theme has annotations, so themes without any open no
                ' transaction.
                Trans = AcadDoc.TransactionManager.StartTransaction
                For Each Anno_Code As OOCGeomAnnotation In Theme_Code.AnnotationObjects
                    Anno_Code.tempStr = "V"
                    ' ExternalID is turned into a hexadecimal handle string to find the drawing
                    ' object and its stored info.
                    Dim AnnoInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, Hex(Anno_Code.ExternalID)), Trans)
                    If AnnoInfo IsNot Nothing AndAlso AnnoInfo.IsGisAnno Then
                        If Not AnnoInfo.getShowByScale(ActiveScales) Then
                            Anno_Code.tempStr = ""
                        End If
                    Else
                        MessageAdd2("Fehler bei Annotations-Sichtbarkeitserkennung, getGeomInfo liefert falschen oder keinen Wert", Nothing, MsgTypes.All, False, Nothing)
                    End If
                Next
            End If

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Annotations-Sichtbarkeitserkennung", ex, MsgTypes.All, False, Nothing)
        Finally
            If Not Trans Is Nothing Then Trans.Dispose() : Trans = Nothing
        End Try
    End Sub


#End Region

End Class
