' Assigns kernel object definitions and attribute values to drawing entities in bulk, by three
' routes: matching model-space entities against the records of a chosen configuration file, taking
' a selection of polylines, points, blocks or texts, or converting FDO polygons into temporary
' polylines. Each routine opens one write transaction, walks the entities and fills parallel
' TORTERIOArrays with theme ID, handle, points and attribute collection per element. The arrays go
' to Kernel_GeomAdd, Kernel_GeomModified, Kernel_GeomModified_Attributes or
' Kernel_GeomAnnotationAdd only after that transaction has been stopped with True. Errors are
' logged through MessageAdd2 rather than rethrown, and each Finally block stops the transaction
' again with False.
Imports TORTERIO.Oracle.DM
Imports System.Runtime.InteropServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOMasterDataGui.TORTERIOMasterDataFormTools
Imports TORTERIO.ISHMFieldDef
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.OOC.OOCKernel


Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "Public Methods"
    ''' <summary>
    ''' Attribute zuweisen nach KonfigurationsFile
    ''' </summary>
    Public Sub OOCModify_AssignFromConfig(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject)

        Dim cntKernelGeomModified = 0
        Dim cntKernelGeomAnno As Integer = 0

        ' Declared outside the Try so the error messages in both Catch blocks can name the chosen
        ' file; it stays empty if the dialog is not confirmed.
        Dim ConfigFile As String = ""
        ' Holds one OOCAutoAssignMatch per configuration line that getAssignMatchItem accepted, in
        ' file order; this order decides which record wins when several records match one entity.
        Dim pAssignRecColl As New Microsoft.VisualBasic.Collection()

        Try
            ' The dialog starts from the path stored in My.Settings.OOCAssignConfigFile, proposes
            ' CFG and allows any extension; without OK the routine ends without a message.
            Dim pOpenFileDialog As New Bricscad.Windows.OpenFileDialog("Konfigurationsdatei wählen", My.Settings.OOCAssignConfigFile, "CFG", "CDLG_ConfigFileOpen", Bricscad.Windows.OpenFileDialog.OpenFileDialogFlags.AllowAnyExtension)
            Dim dRes As System.Windows.Forms.DialogResult = pOpenFileDialog.ShowDialog()

            If dRes = System.Windows.Forms.DialogResult.OK Then
                ConfigFile = pOpenFileDialog.Filename

                If FileIO.FileSystem.FileExists(ConfigFile) Then
                    ' Read with Encoding.Default, the system's ANSI code page, then split on CR LF
                    ' only, so each CR LF separated line becomes one record.
                    Dim cText As String = My.Computer.FileSystem.ReadAllText(ConfigFile, System.Text.Encoding.Default)
                    Dim pTextList As String() = Split(cText, vbCrLf)

                    ' i is the 1-based line number of configRec and goes to getAssignMatchItem
                    ' with the line text; lines for which it returns Nothing are skipped, so the
                    ' collection can hold fewer records than the file has lines.
                    Dim i As Integer = 0
                    For Each configRec As String In pTextList
                        i += 1
                        Dim pAssignRecObj = OOCAutoAssignMatch.getAssignMatchItem(OOCKernelConnApp.OOCObjectColl, configRec, i)
                        If Not pAssignRecObj Is Nothing Then
                            pAssignRecColl.Add(pAssignRecObj)
                        End If
                    Next

                    ' With no accepted record the transaction is never opened and only an error
                    ' message is written.
                    If pAssignRecColl.Count > 0 Then
                        'Übernahme von Änderungen in Kernelobjekte
                        Dim tActiveSaC As Transaction = Nothing

                        'TORTERIOArrays für KernelGeomModified (Zuweisen von Attributen - 'Anpassungen')
                        ' pRefGeomIDs, pElementExtIDs and pOOCAttColls are parallel arrays: entry
                        ' n of each describes the same kernel element. They are filled together
                        ' for every accepted match. The attribute step between them catches its
                        ' own errors, so the three always stay the same length.
                        Dim pElementExtIDs As New TORTERIOArray
                        Dim pRefGeomIDs As New TORTERIOArray
                        Dim pOOCAttColls As New TORTERIOArray
                        'TORTERIOArrays für KernelGeomAnnotationAdd (Anlage Annotationen)
                        Dim pOOCThemeIDs_Annos As New TORTERIOArray
                        Dim pGisGeomHandleList_Annos As New TORTERIOArray
                        Dim pGisGeomPoints_Annos As New TORTERIOArray
                        Try

                            ' A write transaction and a model space opened ForWrite are needed
                            ' because annotation blocks may be appended to model space inside the
                            ' loop.
                            tActiveSaC = AcadDocDB_TransActionAdd(True)
                            Dim btrMS_SaC As BlockTableRecord = getModelSpace(tActiveSaC, AcadDocDB, OpenMode.ForWrite)
                            If Not btrMS_SaC Is Nothing Then

                                Dim BtrMenum_SaC As System.Collections.IEnumerator = btrMS_SaC.GetEnumerator()
                                If Not BtrMenum_SaC Is Nothing Then

                                    ' Every model-space entity is tested against the records in
                                    ' file order; the inner loop is left after the first record
                                    ' that leads to exactly one kernel element, so an entity is
                                    ' assigned at most once.
                                    While BtrMenum_SaC.MoveNext()
                                        Dim Bo_ObjectID_SaC As ObjectId = CType(BtrMenum_SaC.Current, ObjectId)
                                        Dim Ent_SaC As DBObject = tActiveSaC.GetObject(Bo_ObjectID_SaC, OpenMode.ForRead)

                                        'für jeden geladenen Datensatz des ConfigFiles
                                        For Each pAssignRecObj As OOCAutoAssignMatch In pAssignRecColl

                                            ' pAnnoObj and pAnnoPoint carry initialisers and are
                                            ' therefore reset on every pass of the record loop;
                                            ' pAnnoRotation has none, so by VB rules it keeps its
                                            ' value from the previous pass unless MatchingInfo
                                            ' sets it.
                                            Dim pAnnoObj As OOCConfig.OOCConfigData.OOCObject = Nothing
                                            Dim pAnnoPoint As New Point3d
                                            Dim pAnnoRotation As Double

                                            'MatchingInfo: Zuweisobjekt kommt in Frage für AutoZuweisung, wenn besitzt mehrere Key-und Value-Pairs, die alle matchen
                                            If pAssignRecObj.MatchingInfo(tActiveSaC, Ent_SaC, pAnnoObj, pAnnoPoint, pAnnoRotation) Then

                                                ' Looks up kernel elements of the record's theme at
                                                ' pAnnoPoint, taking X, Y and Z; no rotation is
                                                ' passed to this lookup.
                                                Dim pGisGeomIDs_SaC As TORTERIOArray = Kernel_GetElementsByPoint(pAssignRecObj.pOOCObj.OOCTheme.ID, New TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(pAnnoPoint.X, pAnnoPoint.Y, pAnnoPoint.Z))

                                                'genau ein passendes Geometrie-Objekt
                                                If Not pGisGeomIDs_SaC Is Nothing AndAlso pGisGeomIDs_SaC.Count = 1 Then
                                                    ' The kernel element's ExternalID is recorded here,
                                                    ' not the drawing handle of Ent_SaC, so the later
                                                    ' update addresses the existing kernel element.
                                                    pRefGeomIDs.Add(pAssignRecObj.pOOCObj.OOCTheme.ID)
                                                    pElementExtIDs.Add(CType(pGisGeomIDs_SaC(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase).ExternalID) 'Handle des Kernelobjekts

                                                    ' A fresh OOCGeomInfo bound to the record's object
                                                    ' supplies the attribute collection that is edited
                                                    ' below and finally stored in pOOCAttColls.
                                                    Dim pElementInfo As New OOCGeomInfo(Me)
                                                    pElementInfo.OOCObject = pAssignRecObj.pOOCObj

                                                    ' pOOCAttDef must have the form key:=source; without
                                                    ' the separator no attribute is written and the
                                                    ' collection goes to the kernel as the new
                                                    ' OOCGeomInfo provides it.
                                                    If pAssignRecObj.pOOCAttDef.Length > 0 _
                                                    AndAlso pAssignRecObj.pOOCAttDef.IndexOf(":=") >= 0 Then
                                                        Try
                                                            ' The key part is looked up below as "TORTERIOKey_"
                                                            ' & key in the element's attribute collection.
                                                            Dim pDefString As String = TORTERIO_StringPart(pAssignRecObj.pOOCAttDef, 0, ":=")
                                                            Dim pDefInfo As String = TORTERIO_StringPart(pAssignRecObj.pOOCAttDef, 1, ":=")
                                                            Dim pDefValue As String = TORTERIO_StringPart(pAssignRecObj.pOOCAttDef, 1, ":=")

                                                            ' Sources that do not start with << are used as the
                                                            ' attribute value itself.
                                                            If pDefInfo.StartsWith("<<") Then 'WEnn Abfrage durch DefInfo, d.h. kommt aus Layout nicht aus Autolisp-Funktion

                                                                ' <<TEXTSTRING>> is compared case-insensitively and
                                                                ' takes the entity's own text: TextString for DBText
                                                                ' and the Text property for MText, chosen by
                                                                ' comparing type names.
                                                                If pDefInfo.ToUpper = "<<TEXTSTRING>>" Then
                                                                    Select Case Ent_SaC.GetType.Name
                                                                        Case GetType(DBText).Name
                                                                            pDefValue = CType(Ent_SaC, DBText).TextString()
                                                                        Case GetType(MText).Name
                                                                            pDefValue = CType(Ent_SaC, MText).Text
                                                                    End Select

                                                                ElseIf Ent_SaC.GetType.Equals(GetType(BlockReference)) Then
                                                                    pDefInfo = pDefInfo.Replace("<<", "").Replace(">>", "")
                                                                    Dim pDefInfoList As String() = pDefInfo.Split("|"c)
                                                                    Dim pAttValue As String = BlockRefGetAttValue(tActiveSaC, CType(Ent_SaC, BlockReference).AttributeCollection, pDefInfoList(0))

                                                                    ' start and length are optional; an empty part or a
                                                                    ' value below 1 skips that cut, and Val of text that
                                                                    ' is not a number yields 0.
                                                                    If pDefInfoList.GetUpperBound(0) >= 1 AndAlso pDefInfoList(1).Trim.Length > 0 AndAlso Val(pDefInfoList(1)) >= 1 Then
                                                                        pAttValue = Mid(pAttValue, CInt(Val(pDefInfoList(1).Trim)))
                                                                    End If

                                                                    If pDefInfoList.GetUpperBound(0) >= 2 AndAlso pDefInfoList(2).Trim.Length > 0 AndAlso Val(pDefInfoList(2)) >= 1 Then
                                                                        pAttValue = Left(pAttValue, CInt(Val(pDefInfoList(2).Trim)))
                                                                    End If

                                                                    pDefValue = pAttValue
                                                                End If
                                                            End If
                                                            ' Blank or Nothing values never overwrite the
                                                            ' attribute, and a key missing from the collection
                                                            ' is ignored silently instead of raising an error.
                                                            If Not pDefValue Is Nothing AndAlso pDefValue.Trim.Length > 0 AndAlso _
                                                            pElementInfo.OOCAttributes.Contains("TORTERIOKey_" & pDefString) Then
                                                                CType(pElementInfo.OOCAttributes.Item("TORTERIOKey_" & pDefString), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value = pDefValue
                                                            End If
                                                        Catch ex As Exception
                                                            ' A failure here is logged only as a warning, so the
                                                            ' element is still collected for the kernel update.
                                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Attributswert konnte nicht zugewiesen werden", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Warning, False, Nothing)
                                                        End Try
                                                    End If

                                                    ' For records flagged for annotation, a block is
                                                    ' created in model space at the matched point and
                                                    ' rotation and is linked through the kernel
                                                    ' element's ExternalID; the remaining arguments are
                                                    ' passed as fixed values.
                                                    If pAssignRecObj.pCreateAsAnnotation Then

                                                        Dim pAnnoBlockInfo As OOCGeomInfo = OOCAnnotation_BlockCreate(tActiveSaC, btrMS_SaC, CType(pGisGeomIDs_SaC(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase).ExternalID, pAnnoPoint, pAnnoRotation, pAssignRecObj.pOOCObj.OOCTheme, New Vector3d(0, 0, 0), "notDefined", -1)

                                                        ' The three annotation arrays are parallel as well:
                                                        ' theme ID, drawing handle of the new block, and a
                                                        ' one-point array with position and rotation. If
                                                        ' creation returns Nothing, none of the three is
                                                        ' filled.
                                                        If Not pAnnoBlockInfo Is Nothing Then
                                                            pOOCThemeIDs_Annos.Add(pAssignRecObj.pOOCObj.OOCTheme.ID)
                                                            pGisGeomHandleList_Annos.Add(pAnnoBlockInfo.AcadEnt.Handle.Value)

                                                            Dim pAnnoPoints As New TORTERIOArray
                                                            Dim pAnnoPoint3dr As New TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(pAnnoPoint.X, pAnnoPoint.Y, pAnnoPoint.Z, pAnnoRotation)
                                                            pAnnoPoints.AddP(pAnnoPoint3dr)

                                                            pGisGeomPoints_Annos.Add(pAnnoPoints)
                                                        End If
                                                    End If

                                                    ' Added only after the attribute edits above so that
                                                    ' they are included; Exit For then stops testing
                                                    ' further records for this entity.
                                                    pOOCAttColls.Add(pElementInfo.OOCAttributes)
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End While
                                End If
                            End If
                            ' The transaction is committed before the kernel calls, so new
                            ' annotation blocks already exist in the drawing with their handles.
                            AcadDocDB_TransActionStop(tActiveSaC, True, True)

                            'geänderte GeometrieObjekte übernehmen
                            If pRefGeomIDs.Count > 0 Then
                                ' Nothing is passed as the point argument, so only theme IDs,
                                ' external IDs and attribute collections reach the kernel here.
                                cntKernelGeomModified = Kernel_GeomModified(pRefGeomIDs, pElementExtIDs, Nothing, pOOCAttColls, False)
                            End If

                            If pOOCThemeIDs_Annos.Count > 0 Then
                                cntKernelGeomAnno = Kernel_GeomAnnotationAdd(pOOCThemeIDs_Annos, pGisGeomHandleList_Annos, pGisGeomPoints_Annos, True, Nothing, Nothing, Nothing)
                            End If

                        Catch ex As Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zuweisung durch Informationen aus ConfigFile ('" & ConfigFile & "')", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
                        Finally
                            ' This also runs after the commit above; if an exception skipped that
                            ' commit, this call ends the transaction with False.
                            If Not tActiveSaC Is Nothing Then
                                AcadDocDB_TransActionStop(tActiveSaC, False, True)
                            End If
                        End Try
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("keine gültigen Konfigurationsdaten in ('" & ConfigFile & "')", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Datei existiert nicht ('" & ConfigFile & "')", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
                End If
            End If

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zuweisung durch Informationen aus ConfigFile ('" & ConfigFile & "')", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Zuweisen von Attributen zu BrxObjekten, per Auswählen (Layer- oder Typauswahl)
    ''' </summary>
    Public Sub OOCModify_AssignMultiple(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject, ActionType As OOCActionType)

        ' Drawing events are switched off while entities are appended, read and deleted here; the
        ' previous state is restored at the end, also when OOCObject is Nothing.
        Dim currEventsActive As Boolean = AcadEventsActive
        AcadEventsActive = False

        If Not OOCObject Is Nothing Then
            Dim cntKernelGeomAddedMod As Integer = 0

            Dim pGeomCollection As DBObjectCollection = Nothing

            'Zuweisen von Geometrie vom Typ Acad (Mehrfach)
            Dim BoIDs_SaC As New ObjectIdCollection()
            Dim tActiveSaC As Transaction = Nothing
            Try
                ' One write transaction covers selection, appending of FDO geometry and the
                ' optional deletion of CAD objects, and it stays open until every entity has been
                ' collected.
                tActiveSaC = AcadDocDB_TransActionAdd(True)
                ' FDO route: objects picked from the external source are converted into new CAD
                ' entities, with mode 1 for point themes and 2 for line themes; other theme types
                ' leave pGeomCollection as Nothing and nothing is assigned.
                If ActionType = OOCActionType.AssignFDOmultipleBySelect Then
                    'neu 24.07.08: Zuweisen von Fdo-Objekten nach Auswahl aus externer Datenbank (Fdo-Datenbank)
                    Dim pFdoObjectsArray As Object = OOCFdoLink_internal.getFdoObjects(AcadDoc, vbCrLf & "FDO-Elemente wählen: ", False)
                    Select Case OOCObject.OOCTheme.DefThemeTypeVID
                        Case TORTERIOTypeDescVIDBase.DefThemeType.Point
                            pGeomCollection = OOCFdoLink_internal.convertFdoGeomToAcadGeom(pFdoObjectsArray, 1, Tolerance)
                        Case TORTERIOTypeDescVIDBase.DefThemeType.Line
                            pGeomCollection = OOCFdoLink_internal.convertFdoGeomToAcadGeom(pFdoObjectsArray, 2, Tolerance)
                    End Select
                    If Not pGeomCollection Is Nothing AndAlso pGeomCollection.Count > 0 Then
                        'Gefundenes über Collecion IDCollection Übungsgrafik übertragen
                        Dim btrMS_SaC As BlockTableRecord = getModelSpace(tActiveSaC, AcadDocDB, OpenMode.ForWrite)

                        ' Converted entities are placed on layer 0, appended and registered with
                        ' the transaction, which gives them the ObjectIds that the common
                        ' assignment loop below reads.
                        For Each pAcEnt As Entity In pGeomCollection
                            pAcEnt.Layer = "0"
                            btrMS_SaC.AppendEntity(pAcEnt)
                            tActiveSaC.AddNewlyCreatedDBObject(pAcEnt, True)
                            BoIDs_SaC.Add(pAcEnt.ObjectId)
                        Next pAcEnt

                    End If
                Else
                    ' CAD route: point themes accept only a pre-selection, line and polygon themes
                    ' use a selection by layer or by polyline type, and other theme types collect
                    ' nothing.
                    Select Case OOCObject.OOCTheme.DefThemeTypeVID
                        Case TORTERIOTypeDescVIDBase.DefThemeType.Point 'Punktobjekte: nur durch Vorauswahl
                            ' SelectImplied reads the pick-first set without prompting. Only
                            ' BlockReference, DBPoint and DBText, compared by full type name, are
                            ' kept; any other type is reported and skipped while the rest are
                            ' still processed.
                            Dim oldAcObjectIDs As Bricscad.EditorInput.PromptSelectionResult = AcadDoc.Editor.SelectImplied()
                            If oldAcObjectIDs.Status = PromptStatus.OK AndAlso Not oldAcObjectIDs.Value Is Nothing AndAlso oldAcObjectIDs.Value.GetObjectIds.Length > 0 Then
                                For Each idSaC As ObjectId In oldAcObjectIDs.Value.GetObjectIds
                                    Dim ObjSaC As Entity = tActiveSaC.GetObject(idSaC, OpenMode.ForRead)

                                    Select Case ObjSaC.GetType().ToString
                                        Case GetType(Teigha.DatabaseServices.BlockReference).ToString
                                            BoIDs_SaC.Add(idSaC)
                                        Case GetType(Teigha.DatabaseServices.DBPoint).ToString
                                            BoIDs_SaC.Add(idSaC)
                                        Case GetType(Teigha.DatabaseServices.DBText).ToString
                                            BoIDs_SaC.Add(idSaC)
                                        Case Else
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Elementtyp '" & ObjSaC.GetType().Name & "' ungültig für Zuweisung 'mehrfach' - Punktobjekt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
                                    End Select

                                Next
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zuweisung 'mehrfach' für Punktobjekte nur gültig durch Vorauswahl", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
                            End If
                        Case TORTERIOTypeDescVIDBase.DefThemeType.Line, TORTERIOTypeDescVIDBase.DefThemeType.Polygon 'für Linien wie Flächen: Gesamtpolylinie(n) übergeben

                            Dim pCADpolyLineObjsColl As Bricscad.EditorInput.SelectionSet = Nothing
                            ' AssignCADmultipleByLayer selects by picking an object that fixes the
                            ' layer; every other action type prompts for entities whose type
                            ' matches *Polyline*.
                            If ActionType = OOCActionType.AssignCADmultipleByLayer Then
                                pCADpolyLineObjsColl = selectMultiple_byLayerShow(tActiveSaC, AcadDoc, vbCr & "Layer durch Objekt auswählen: ", True, False, Nothing)
                            Else
                                pCADpolyLineObjsColl = getSelectionSet_ByObjectType(AcadDocED, "*Polyline*", "*", True, True, vbCrLf & _
                                                                                    "Polylinie wählen: ") 'nur Linien und geschlossene Flächen 
                            End If

                            If Not pCADpolyLineObjsColl Is Nothing AndAlso pCADpolyLineObjsColl.GetObjectIds.Length > 0 Then
                                'Gefundenes über Collection IDCollection 
                                pGeomCollection = SelectionSet_to_DBObjectCollection(pCADpolyLineObjsColl, tActiveSaC, OpenMode.ForRead)

                                If Not pGeomCollection Is Nothing AndAlso pGeomCollection.Count > 0 Then
                                    For Each pAcObj As DBObject In pGeomCollection
                                        ' The Like "*POLYLINE*" test on the type name admits
                                        ' Polyline, Polyline2d and Polyline3d alike; line themes
                                        ' take open and closed ones, while polygon themes take
                                        ' only curves whose Closed is true.
                                        If pAcObj.GetType().ToString.ToUpper Like "*POLYLINE*" Then
                                            If OOCObject.OOCTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Line OrElse CType(pAcObj, Curve).Closed() Then
                                                BoIDs_SaC.Add(pAcObj.ObjectId)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                    End Select
                End If

                If Not BoIDs_SaC Is Nothing AndAlso BoIDs_SaC.Count > 0 Then
                    'Zunächst alte Objekte mit Infos erfassen

                    'TORTERIOArrays für KernelGeomModified (Zuweisen von Attributen - 'Anpassungen')
                    Dim pGisGeomPoints_AssModified As New TORTERIOArray
                    Dim pGisGeomHandle_AssModified As New TORTERIOArray
                    Dim pRefGeomIDs_AssModified As New TORTERIOArray
                    Dim pOOCAttColls_AssModified As New TORTERIOArray
                    'TORTERIOArrays für KernelGeomAdd (Zuweisen von Attributen - 'Neuanlagen')
                    Dim pOOCThemeIDs_AssAdd As New TORTERIOArray
                    Dim pGisGeomHandleList_AssAdd As New TORTERIOArray
                    Dim pGisGeomPoints_AssAdd As New TORTERIOArray
                    Dim pOOCAttVals_AssAdd As New TORTERIOArray


                    For Each vIdSaC As ObjectId In BoIDs_SaC

                        ' The ID of the latest error message is remembered so that
                        ' MessagesErrOccured below can tell whether handling this entity logged a
                        ' new error.
                        Dim LastErrMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error)

                        ' getOOCGeomInfo finds the entity's existing kernel link; a result with
                        ' the same theme ID means a modification, and Nothing or another theme
                        ' means a new assignment.
                        Dim pGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, vIdSaC, Nothing)


                        Dim pElementInfo As OOCGeomInfo = Nothing
                        ' Both IDs are compared as strings, so the test does not depend on the
                        ' numeric types of the two properties.
                        If Not pGeomInfo Is Nothing AndAlso pGeomInfo.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString Then
                            ' Existing point elements are not reassigned here; the error logged in
                            ' the Else branch also ends the loop through the check further down.
                            If OOCObject.OOCTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Point Then
                                pRefGeomIDs_AssModified.Add(OOCObject.OOCTheme.ID)
                                ' GisGeomHandle is a hexadecimal string, and the &h prefix lets
                                ' CLng parse it: "1A3" becomes 419.
                                pGisGeomHandle_AssModified.Add(CLng("&h" & pGeomInfo.GisGeomHandle))
                                'Punktpositionen immer vom Kernelobjekt holen
                                pGisGeomPoints_AssModified.Add(pGeomInfo.KernelPointColl)

                                ' The existing info object is pointed at the new object
                                ' definition, while a separate fresh OOCGeomInfo supplies the
                                ' attribute collection that is sent to the kernel.
                                pGeomInfo.OOCObject = OOCObject
                                pElementInfo = New OOCGeomInfo(Me)
                                pElementInfo.OOCObject = OOCObject
                                pOOCAttColls_AssModified.Add(pElementInfo.OOCAttributes)

                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zuweisung 'mehrfach' für Punktobjekte nur gültig für Elemente, die " & _
                                                         "noch nicht Bestandteil der OoC-Daten sind", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
                            End If

                        Else
                            'Element wird neu zugewiesen: in GeomAdd aufnehmen
                            If OOCObject.OOCTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Point Then
                                'nicht Punktobjekte
                                pOOCThemeIDs_AssAdd.Add(OOCObject.OOCTheme.ID)
                                ' New elements are recorded with the entity's drawing handle and
                                ' with points read from the entity now, before the deletion
                                ' further down may remove it.
                                pElementInfo = New OOCGeomInfo(Me)
                                pElementInfo.OOCObject = OOCObject
                                pGisGeomHandleList_AssAdd.Add(vIdSaC.Handle.Value)
                                pGisGeomPoints_AssAdd.Add(OOCDrawFunc.getPointsFromEntity(getEntityByObjectID(tActiveSaC, vIdSaC, OpenMode.ForRead), Tolerance))
                                pOOCAttVals_AssAdd.Add(pElementInfo.OOCAttributes)

                            Else
                                '- Alt: Zuweisungen Punktobjekte mit AutoCAD-Typ Mehrfach nicht mehr gewollt --> Neu ab 31.07.09:
                                pOOCThemeIDs_AssAdd.Add(OOCObject.OOCTheme.ID)
                                pElementInfo = New OOCGeomInfo(Me)
                                pElementInfo.OOCObject = OOCObject
                                pGisGeomHandleList_AssAdd.Add(vIdSaC.Handle.Value)
                                pGisGeomPoints_AssAdd.Add(OOCDrawFunc.getPointsFromEntity(getEntityByObjectID(tActiveSaC, vIdSaC, OpenMode.ForRead), Tolerance))
                                pOOCAttVals_AssAdd.Add(pElementInfo.OOCAttributes)
                            End If

                        End If

                        ' Exit For also skips the deletion step for the entity that caused the
                        ' error; entities handled before it are still committed below.
                        If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(LastErrMsgID) Then
                            Exit For
                        End If

                        ' Deletion comes only after the handle and points have been copied into
                        ' the arrays, which are all that the kernel calls below use; IsValid and
                        ' IsErased skip IDs that are already gone.
                        If My.Settings.CadGeom_Delete Then
                            'Wenn 'sofort', dann hier löschen
                            ' Wenn abgehkt in Properties ('Automatische Kernelübernahme', gespeichert in .My.Settings.CadGeom_Delete), löschen
                            If vIdSaC.IsValid AndAlso Not vIdSaC.IsErased Then
                                'Kernel - Handle übernehmen, altes BricsCad- Element löschen!
                                OOCGeomToKernel_deleteCadObject(tActiveSaC, vIdSaC)
                            End If
                        End If

                    Next
                    ' Committed before the kernel calls, as in OOCModify_AssignFromConfig.
                    AcadDocDB_TransActionStop(tActiveSaC, True, True)

                    'alte Objekte, deren Metig- oder Attribut-Informationen geändert wurden: Werte in Kernel-Datei aktualisieren
                    If pRefGeomIDs_AssModified.Count > 0 Then
                        ' Every modification entry carries the same theme ID from OOCObject, so
                        ' entry 0's theme ID and attribute collection are passed once, together
                        ' with the full list of handles.
                        cntKernelGeomAddedMod = Kernel_GeomModified_Attributes(CInt(pRefGeomIDs_AssModified(0)), pGisGeomHandle_AssModified, CType(pOOCAttColls_AssModified(0), Microsoft.VisualBasic.Collection))
                    End If

                    'neue GeometrieObjekte übernehmen
                    If pOOCThemeIDs_AssAdd.Count > 0 Then

                        Dim addChangeParam As TORTERIOArray = Nothing
                        ' The add count is summed with the modification count, so the message at
                        ' the end reports both together.
                        cntKernelGeomAddedMod += Kernel_GeomAdd(pOOCThemeIDs_AssAdd, pGisGeomHandleList_AssAdd, pGisGeomPoints_AssAdd, pOOCAttVals_AssAdd, addChangeParam, Nothing, False)

                    End If

                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Mehrfachzuweisung", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
            Finally
                If Not tActiveSaC Is Nothing Then
                    AcadDocDB_TransActionStop(tActiveSaC, False, True)
                End If
            End Try

            ' The summary goes to the command line only when the kernel reported at least one
            ' element.
            If cntKernelGeomAddedMod > 0 Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(cntKernelGeomAddedMod & " Element(e) an Kernel übergeben", True, False, True)
        End If
        AcadEventsActive = currEventsActive
    End Sub

    ''' <summary>
    ''' Zuweisen von FdoPolygon
    ''' </summary>
    Public Sub OOCModify_AssignMultiple_FDOPolygon(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject, _
                                                    ActionType As OOCActionType)
        ' Events are suppressed as in OOCModify_AssignMultiple and restored after the Try block,
        ' also when OOCObject is Nothing.
        Dim currEventsActive As Boolean = AcadEventsActive
        AcadEventsActive = False

        If Not OOCObject Is Nothing Then
            Dim cntKernelGeomAddedMod As Integer = 0

            Dim pGeomCollectionQuery As Microsoft.VisualBasic.Collection = Nothing
            Dim pGeomCollection As DBObjectCollection = Nothing

            'Zuweisen von Geometrie vom Typ Acad (Mehrfach)
            Dim tActiveSaC As Transaction = Nothing
            Try

                tActiveSaC = AcadDocDB_TransActionAdd(True)
                ' If no FDO objects come back, the routine ends without a message and without
                ' touching the drawing.
                Dim pFdoObjectsArray As Object = OOCFdoLink_internal.getFdoObjects(AcadDoc, vbCrLf & "FDO-Elemente wählen: ", False)
                If Not pFdoObjectsArray Is Nothing Then
                    ' The converter returns a Collection, which is used only when it holds exactly
                    ' two items and item 1 (VB Collections count from 1) is a non-empty
                    ' DBObjectCollection; item 2 is not read here.
                    pGeomCollectionQuery = OOCFdoLink_internal.convertFdoPolygonToAcadPolylines(pFdoObjectsArray, Tolerance)

                    If Not pGeomCollectionQuery Is Nothing AndAlso pGeomCollectionQuery.Count = 2 _
                       AndAlso Not pGeomCollectionQuery(1) Is Nothing _
                       AndAlso CType(pGeomCollectionQuery(1), DBObjectCollection).Count > 0 Then

                        Dim btrMS_SaC As BlockTableRecord = getModelSpace(tActiveSaC, AcadDocDB, OpenMode.ForWrite)
                        'Polyline1 übernehmen mit Geometry Holes

                        'TORTERIOArrays KernelGeomAdd (Zuweisen von Attributen - 'Neuanlagen')
                        Dim pOOCThemeIDs_AssAdd As New TORTERIOArray
                        Dim pGisGeomHandleList_AssAdd As New TORTERIOArray
                        Dim pGisGeomPoints_AssAdd As New TORTERIOArray
                        Dim pOOCAttVals_AssAdd As New TORTERIOArray

                        For Each pAcEnt As Entity In CType(pGeomCollectionQuery(1), DBObjectCollection)
                            ' Each polyline is appended and registered so that it gets a drawing
                            ' handle and its point list can be read; it is then erased and
                            ' disposed, so the drawing keeps no copy and the kernel receives the
                            ' handle of an erased entity.
                            btrMS_SaC.AppendEntity(pAcEnt)
                            tActiveSaC.AddNewlyCreatedDBObject(pAcEnt, True)

                            ' Four parallel arrays with one entry per polyline, all holding the
                            ' same theme ID and a fresh attribute collection from OOCGeomInfo.
                            pOOCThemeIDs_AssAdd.Add(OOCObject.OOCTheme.ID)
                            Dim pElementInfo As New OOCGeomInfo(Me)
                            pElementInfo.OOCObject = OOCObject
                            pGisGeomHandleList_AssAdd.Add(pAcEnt.Handle.Value)
                            pGisGeomPoints_AssAdd.Add(OOCDrawFunc.getPointsFromEntity(pAcEnt, Tolerance))
                            pOOCAttVals_AssAdd.Add(pElementInfo.OOCAttributes)

                            pAcEnt.Erase()
                            pAcEnt.Dispose()
                            pAcEnt = Nothing
                        Next pAcEnt

                        ' Committed first; the collected polylines then go to Kernel_GeomAdd with
                        ' the same flags as the add call in OOCModify_AssignMultiple.
                        AcadDocDB_TransActionStop(tActiveSaC, True, True)

                        'neue GeometrieObjekte übernehmen
                        If pOOCThemeIDs_AssAdd.Count > 0 Then
                            Dim addChangeParam As TORTERIOArray = Nothing
                            cntKernelGeomAddedMod = Kernel_GeomAdd(pOOCThemeIDs_AssAdd, pGisGeomHandleList_AssAdd, pGisGeomPoints_AssAdd, pOOCAttVals_AssAdd, addChangeParam, Nothing, False)

                        End If


                    End If

                End If
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zuweisung von FDO-Polygonen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_Error, False, Nothing)
            Finally
                If Not tActiveSaC Is Nothing Then
                    ' This ends the transaction with False also after the commit above, and it is
                    ' the only end call when an exception skipped that commit.
                    AcadDocDB_TransActionStop(tActiveSaC, False, True)
                End If
            End Try

            ' The count comes only from Kernel_GeomAdd, so no message appears when no polyline was
            ' collected.
            If cntKernelGeomAddedMod > 0 Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(cntKernelGeomAddedMod & " Element(e) an Kernel übergeben", True, False, True)
        End If
        AcadEventsActive = currEventsActive

    End Sub

#End Region

End Class
End Namespace
