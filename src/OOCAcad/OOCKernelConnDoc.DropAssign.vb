' Turns CAD entities into kernel objects after a drag-and-drop from the object dialog, and creates
' annotation blocks for kernel elements found at given points. OOCObjectDropped is the entry
' point: it may let the user edit attribute values in a modal dialog, then picks an assign, split
' or join routine from the main UI's current action type. OOCModify_Assign keeps asking the user
' for picks until the user cancels or an error message is logged. Each assignment goes through
' OOCGeomToKernel_SingleGeomObject. The shared AcadEventsActive flag is switched off while the
' drawing is changed and restored afterwards, and the deleteCadObject overloads erase an entity
' unless one of its XData application names contains OOC.
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Namespace OOCAcad
    Partial Public Class OOCKernelConnDoc

#Region "Declarations"


#Region "Variables"

        '******************************************************************************
        '****** Public Variables
        '******************************************************************************

        '****** INSERT-options
        '************************
        '************************

        '******************************************************************************
        '****** Private Variables
        '******************************************************************************
#End Region

#End Region ' Declarations

#Region "Functions"

#Region "OOCKernel / AnnotationAdd"
        ''' <summary>
        ''' Places one annotation block per point that hits a kernel element of the theme, then
        ''' reports all new annotations to the kernel in one call. Returns the kernel call's result,
        ''' or 0 when the collection is Nothing or empty, the theme is Nothing, no point hits an
        ''' element, or an exception is swallowed before the kernel call.
        ''' </summary>
        Friend Function OOCGeomToKernel_MultipleAnnotationsObj(ByRef PntColl As Point3dCollection, ByRef OOCTheme As OOCConfigData.OOCTheme) As Integer
            'Brauch dies noch???? -> diese Fct. wird innerhalb editOOCGeomFromSDFtoKernel benötigt....

            Dim RetVal As Integer = 0

            ' An empty or missing point collection skips all work, so the result stays 0.
            If Not PntColl Is Nothing AndAlso PntColl.Count > 0 Then

                If Not OOCTheme Is Nothing Then
                    'add textobjects to textlayer
                    Dim tActiv As Transaction = Nothing
                    Dim ModelSpace As BlockTableRecord = Nothing
                    Try
                        ' These three arrays are filled in step, one entry per created annotation:
                        ' the theme ID, the new block's handle value, and a list holding the
                        ' source point as parent key. The kernel call pairs them by position, so
                        ' each must grow by exactly one item per annotation.
                        Dim AnnoThemeIDColl As New TORTERIOArray
                        Dim AnnoThemeKeyColl As New TORTERIOArray
                        Dim AnnoThemeParentColl As New TORTERIOArray

                        tActiv = AcadDocDB_TransActionAdd(True)
                        ' Model space is opened for write because OOCAnnotation_BlockCreate adds
                        ' the annotation block reference to it.
                        ModelSpace = TORTERIOAcTools.getModelSpace(tActiv, AcadDocDB(), OpenMode.ForWrite)
                        ' Each point becomes a kernel XYZR point used to look up elements of this
                        ' theme that lie at that location.
                        For Each Pnt As Point3d In PntColl
                            Dim EnvPnt As New OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z)
                            Dim ParentOOCGeoms As TORTERIOArray = Kernel_GetElementsByPoint(OOCTheme.ID, EnvPnt)
                            If Not ParentOOCGeoms Is Nothing Then
                                ' When several elements match a point, only the first is used, and
                                ' its ExternalID is passed to the block creation. Points with no
                                ' match add nothing to the arrays.
                                If ParentOOCGeoms.Count > 0 Then

                                    ' The block is placed at the point with rotation 0, a zero
                                    ' vector, the "notDefined" text and -1.0 as the last argument.
                                    Dim OOCInfo As OOCGeomInfo = OOCAnnotation_BlockCreate(tActiv, ModelSpace, CType(ParentOOCGeoms(0), OOC.OOCKernel.OOCGeom.OOCGeomBase).ExternalID, Pnt, 0.0#, OOCTheme, New Vector3d(0.0#, 0.0#, 0.0#), "notDefined", -1.0#)
                                    If Not OOCInfo Is Nothing Then
                                        AnnoThemeIDColl.Add(OOCTheme.ID)
                                        ' The entity handle is stored as its numeric value, so the
                                        ' kernel can later identify the block through its handle.
                                        AnnoThemeKeyColl.Add(OOCInfo.AcadEnt.Handle.Value)
                                        Dim ParentKeyList As New TORTERIOArray
                                        ' The parent key is the lookup point, not the element's
                                        ' ID, so the kernel associates the annotation with the
                                        ' element found at that position.
                                        ParentKeyList.AddP(EnvPnt)
                                        AnnoThemeParentColl.Add(ParentKeyList)
                                    End If
                                End If
                            End If
                        Next
                        ' The CAD transaction is stopped before the kernel call, so the kernel
                        ' receives handles of blocks the transaction has already finished with.
                        If Not tActiv Is Nothing Then AcadDocDB_TransActionStop(tActiv, True, False)
                        ' The kernel is called only when at least one annotation was created.
                        ' Otherwise RetVal keeps its initial 0.
                        If AnnoThemeIDColl.Count > 0 Then
                            'Annotationobjekte an Kernel übergeben, update existing object, add new and associations
                            RetVal = Kernel_GeomAnnotationAdd(AnnoThemeIDColl, AnnoThemeKeyColl, AnnoThemeParentColl, True, Nothing, Nothing, Nothing)
                        End If
                    Catch ex As Exception
                        'Do nothing
                    Finally
                        ' Runs on every exit from the Try block, including after an exception
                        ' thrown during block creation.
                        If Not tActiv Is Nothing Then AcadDocDB_TransActionStop(tActiv, False, False)
                    End Try
                Else
                End If
            Else
            End If

            Return RetVal
        End Function

#End Region ' OOCKernel / AnnotationAdd

#Region "OOCKernel / deleteCadObject"
        ''' <summary>
        ''' Erases the entity behind ObjID inside the caller's transaction, unless the entity
        ''' carries XData registered under an application name that contains "OOC". Kernel-linked
        ''' entities therefore survive this call.
        ''' </summary>
        Private Function OOCGeomToKernel_deleteCadObject(ByRef TrAct As Transaction, ByRef ObjID As ObjectId) As Boolean
            'CAD-Objekt löschen, sofern es keine OOC-XData trägt
            Dim RetVal As Boolean = True
            ' Holds the caller's event state so it can be restored in Finally, even when opening
            ' or erasing the entity throws.
            Dim tmpAcadEventActive As Boolean = False

            Try
                tmpAcadEventActive = AcadEventsActive
                ' Event handling is switched off while the entity is erased, so code that checks
                ' AcadEventsActive does not react to this erase.
                AcadEventsActive = False

                ' The entity is opened for write because Erase needs write access.
                Dim Ent As Entity = TORTERIOAcTools.getEntityByObjectID(TrAct, ObjID, OpenMode.ForWrite)
                If Not Ent Is Nothing Then
                    Dim EraseEnt As Boolean = True
                    If Not Ent.XData Is Nothing Then
                        For Each XDataValue As TypedValue In Ent.XData.AsArray()
                            ' Group code 1001 marks the registered application name in an XData
                            ' chain. The name is uppercased before the Like pattern "*OOC*" is
                            ' applied, so "ooc_geom" becomes "OOC_GEOM", matches, and keeps the
                            ' entity. Other group codes are never tested.
                            If XDataValue.TypeCode = 1001 AndAlso XDataValue.Value.ToString().ToUpper() Like "*OOC*" Then
                                EraseEnt = False
                                Exit For
                            End If
                        Next
                    End If
                    ' Erase(True) marks the entity as erased within the transaction. Whether that
                    ' sticks depends on how the caller ends the transaction.
                    If EraseEnt Then Ent.Erase(True)
                End If
            Catch ex As Exception
                'Do nothing
            Finally
                ' Restores exactly the value saved on entry, so a caller that had events switched
                ' off keeps them off.
                AcadEventsActive = tmpAcadEventActive
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Convenience overload for callers without a transaction: it opens its own, delegates to
        ''' the transaction-taking overload, and stops the transaction itself.
        ''' </summary>
        Private Function OOCGeomToKernel_deleteCadObject(ByRef ObjID As ObjectId) As Boolean
            Dim RetVal As Boolean = True
            Dim tActiv As Transaction = Nothing

            Try
                tActiv = AcadDocDB_TransActionAdd(True)
                OOCGeomToKernel_deleteCadObject(tActiv, ObjID)
            Catch ex As Exception
                'Do nothing
            Finally
                ' The transaction is stopped with both flags True in Finally, also when the inner
                ' call throws. The inner overload already catches its own exceptions.
                AcadDocDB_TransActionStop(tActiv, True, True)
            End Try

            Return RetVal
        End Function
#End Region ' OOCKernel / deleteCadObject

#Region "DragSelect-Methods"
        ''' <summary>
        ''' Entry point after an object is dropped from the objects dialog. DropX and DropY are the
        ''' screen coordinates of the drop and are passed on to the assign and join routines.
        ''' </summary>
        Public Sub OOCObjectDropped(ByRef OOCObject As OOCConfigData.OOCObject, _
                                    ByVal DropX As Integer, _
                                    ByVal DropY As Integer)
            'wird nach dem DragDrop vom Dlg_OOCObjects ausgelöst (übergibt Object mit aktuellen AttributeWerten)
            'Schaue nach was für Aktion ausgelöst werden muss ob Assign Split Join etc...
            On Error Resume Next

            Dim MsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

            Dim AttValuesChecked As Boolean = True

            'Acad-Event disable
            pKernel.GeomDrawEnable = True
            ' Both kernel switches are turned on before any modify routine runs. They are not
            ' switched back at the end of this method.
            pKernel.GeomAdd_CalcParentEnable = True
            Dim tmpAcadEventActive As Boolean = AcadEventsActive
            ' Events stay off for the whole dispatch below and are restored from
            ' tmpAcadEventActive just before the method ends.
            AcadEventsActive = False

            ' The attribute dialogs are skipped for Join and both multiple-split actions, and also
            ' when the object or its theme is missing or the object has no attributes. In those
            ' cases AttValuesChecked stays True and the dispatch runs with the object as dropped.
            If Not (OOC_UiMain.OOCMainUI.ActionType = OOCKernelConnDoc.OOCActionType.Join OrElse _
                OOC_UiMain.OOCMainUI.ActionType = OOCKernelConnDoc.OOCActionType.SplitMultipleByLayer OrElse _
                OOC_UiMain.OOCMainUI.ActionType = OOCKernelConnDoc.OOCActionType.SplitMultipleBySelect) AndAlso _
                Not OOCObject Is Nothing AndAlso _
                Not OOCObject.OOCTheme Is Nothing AndAlso _
                Not OOCObject.OOCAttributeColl(False) Is Nothing AndAlso OOCObject.OOCAttributeColl(False).Count > 0 Then
                'add OOCAttributeValues to the object
                If OOCObject.HoldsSubObjectsSameTheme OrElse OOCObject.HoldsSubObjectsOtherThemes Then
                    ' Objects that hold sub-objects use the multiple-objects dialog instead of the
                    ' attribute dialog. Only an OK that also returns an object replaces OOCObject.
                    ' Any other close cancels the dispatch by setting AttValuesChecked to False.
                    Dim FormOOCMultipleObjects As New F_OOCMultipleObjects
                    FormOOCMultipleObjects.setLocation(Bricscad.ApplicationServices.Application.MainWindow)
                    FormOOCMultipleObjects.OOCObject = OOCObject
                    FormOOCMultipleObjects.myShowAsDialog(Nothing)
                    ' The dialog may already be disposed after closing. In that case
                    ' AttValuesChecked keeps its True value and the original object is used.
                    If Not FormOOCMultipleObjects Is Nothing AndAlso Not FormOOCMultipleObjects.IsDisposed Then
                        If FormOOCMultipleObjects.ButtonPressed_OK AndAlso Not FormOOCMultipleObjects.OOCObject Is Nothing Then
                            'objedt übernehmen
                            OOCObject = FormOOCMultipleObjects.OOCObject
                            AttValuesChecked = True
                        Else
                            'Abbruch
                            AttValuesChecked = False
                        End If
                        FormOOCMultipleObjects.Dispose()
                    End If
                    If Not FormOOCMultipleObjects Is Nothing Then FormOOCMultipleObjects = Nothing
                Else
                    'Abfrage erfolgt nur wenn nicht der Fall ohne
                    If My.Settings.OOCAttReq AndAlso OOC_UiMain.OOCMainUI.ActionType <> OOCKernelConnDoc.OOCActionType.AssignOOCFromConfig AndAlso _
                        (OOCObject.OOCAttributeColl(False).Count > OOCObject.OOCAttributesGlobalCount(False) OrElse My.Settings.OOCAttReq_IfOnlyGlobalAtts) Then

                        Dim FormOOCAttributes As New F_OOCAttributes
                        FormOOCAttributes.setLocation(Bricscad.ApplicationServices.Application.MainWindow)
                        ' Size and column widths come from user settings and are written back
                        ' after the dialog closes, so the layout persists between drops.
                        FormOOCAttributes.setSize(My.Settings.OOCAttForm_Size)
                        FormOOCAttributes.UC_OOCAttributes.restorePropGridColWidthPercent()
                        FormOOCAttributes.OOCObject = OOCObject
                        FormOOCAttributes.ShowAsFilter = F_OOCAttributes.ShowAsFilterEnum.None
                        FormOOCAttributes.CMDVisible_getDataFromExistingObject = True 'If paramr CMDVisible is true in Settings
                        Call FormOOCAttributes.ShowDialog()
                        If Not FormOOCAttributes Is Nothing AndAlso Not FormOOCAttributes.IsDisposed Then
                            ' OK takes over the object edited in the dialog. Cancel sets
                            ' AttValuesChecked to False, which skips the whole dispatch below.
                            If FormOOCAttributes.ButtonPressed_OK Then
                                'objedt übernehmen
                                OOCObject = FormOOCAttributes.OOCObject
                                AttValuesChecked = True
                            Else
                                'Abbruch
                                AttValuesChecked = False
                            End If
                            ' The settings are saved on OK and on cancel alike, before the form is
                            ' disposed.
                            My.Settings.OOCAttForm_Size = FormOOCAttributes.Size
                            My.Settings.Save()
                            FormOOCAttributes.UC_OOCAttributes.savePropGidColWidthPercent()
                            FormOOCAttributes.Dispose()
                        End If
                        If Not FormOOCAttributes Is Nothing Then FormOOCAttributes = Nothing
                    Else
                        'Attributewerte zurücksetzen
                        OOCObject.resetAttValues()
                    End If
                End If
            End If

            ' The dispatch reads the action type from the main UI, not from a parameter, so that
            ' type must be set before the drop happens.
            If AttValuesChecked AndAlso Not OOCObject Is Nothing Then
                Select Case OOC_UiMain.OOCMainUI.ActionType
                    Case OOCActionType.AssignCAD, _
                        OOCActionType.AssignOOC  '---> Modify objects passed to OOC
                        OOCModify_Assign(OOCObject, OOC_UiMain.OOCMainUI.ActionType, DropX, DropY)

                    Case OOCActionType.AssignOOCFromConfig
                        OOCModify_AssignFromConfig(OOCObject)

                    Case OOCActionType.AssignCADmultipleByLayer, _
                        OOCActionType.AssignCADmultipleBySelect
                        OOCModify_AssignMultiple(OOCObject, OOC_UiMain.OOCMainUI.ActionType)
                    ' For polygon themes the FDO multiple-select assignment goes to a separate
                    ' routine, which per the existing note must be callable several times because
                    ' only one area may be merged at a time.
                    Case OOCActionType.AssignFDOmultipleBySelect
                        'bei Polygon muss mehrmals aufrufbar sein, da nur eine Fläche zusammengefasst werden darf.....
                        If OOCObject.OOCTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Polygon Then
                            OOCModify_AssignMultiple(OOCObject, OOC_UiMain.OOCMainUI.ActionType)
                        Else
                            OOCModify_AssignMultiple_FDOPolygon(OOCObject, OOC_UiMain.OOCMainUI.ActionType)
                        End If

                    Case OOCActionType.Split '---> Modify objects passed to OOC
                        OOCModify_Split(OOCObject, Nothing, Nothing)

                    Case OOCActionType.SplitMultipleByLayer, OOCActionType.SplitMultipleBySelect '---> Modify objects passed to OOC
                        OOCModify_SplitMultiple(OOCObject, OOC_UiMain.OOCMainUI.ActionType)

                    Case OOCActionType.Join '---> Modify objects passed to OOC
                        OOCModify_Join(OOCObject, DropX, DropY)
                End Select
            Else
                ' Reached on cancel as well. A message is added only when the object itself is
                ' Nothing, so a user cancel stays silent.
                If OOCObject Is Nothing Then

                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObject not correct transmitted with DragDrop", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            End If

            'Acad-Event enable
            AcadEventsActive = tmpAcadEventActive

            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Lets the user assign CAD or kernel geometry to OOCObject in a loop. Each pass either
        ''' picks geometry or places a point block, then hands the result to the kernel. The loop
        ''' ends when a pick is cancelled or when new error messages appear after a kernel
        ''' hand-over.
        ''' </summary>
        Public Sub OOCModify_Assign(ByRef OOCObject As OOCConfigData.OOCObject, _
                                    ByVal ActionType As OOCActionType, _
                                    ByVal DropX As Integer, _
                                    ByVal DropY As Integer)

            'Objekt an Kernel übergeben
            'Voraussetzung ist dass OOCObject.OOCTheme bekannt

            If Not OOCObject Is Nothing Then
                ' tmpActionType is set once and never changed inside the loop, so the branch
                ' chosen on the first pass is kept for every pass.
                Dim tmpActionType As OOCActionType = ActionType

                Dim ErrFlg As Boolean = False
                ' ErrFlg is the only exit besides Exit Do. It is set when the user picks nothing.
                Do While Not ErrFlg

                    If tmpActionType = OOCActionType.AssignOOC AndAlso OOCObject.OOCTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Point Then
                        'Ausnahme, der Drop kommt von ausserhalb des Kernels unter diesen beiden Bedindungen
                        'muss über den Point die richtige Stelle moduziert werden, damit wieder der Punkt gefunden werden kann
                        'von wo der Drag erfolgt ist. Sonst wird irgendeines der Objekte gefunden.

                        '--- Objekt wurde von ausserhalb der Zeichnung  eingebracht, muss derum an richtige
                        '        Stelle gesetzt werden
                        Dim DropPosValid As Boolean = DropX > 0 AndAlso DropY > 0
                        Do While Not ErrFlg
                            Dim objectID As ObjectId
                            If DropPosValid Then
                                ' The first pick uses the world point under the drop position, so
                                ' the kernel element that was dragged is found at the same place
                                ' rather than any other element of the theme.
                                objectID = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl zeigen: ", False, TORTERIOAcConn.getWorldCoordsFromScreenCoords(DropX, DropY))
                            Else
                                objectID = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl zeigen: ", False, 0)
                            End If
                            ' Each valid pick is handed over with False as the second argument, so
                            ' existing theme geometry is updated rather than created anew.
                            If objectID.IsValid Then
                                Call OOCGeomToKernel_SingleGeomObject(objectID, False, OOCObject, False, "")
                            Else
                                'DragDrop ausserhalb der Zeichnungsfläche prüfen
                                If Not DropPosValid Then
                                    'Objekt zu Ende OOC zugewiesen
                                    ErrFlg = True
                                End If
                            End If
                            'Drop-Position nur bei der ersten Wahl verwenden
                            If DropPosValid Then DropPosValid = False
                        Loop
                    Else
                        Dim countAddUpdate As Integer = 0
                        Dim AddBlkObj As Boolean = False

                        ' Stays ObjectId.Null when no branch assigns it, for example when the
                        ' theme type is none of Point, Line or Polygon. The Else branch below then
                        ' ends the loop.
                        Dim PolyLineId As ObjectId = ObjectId.Null
                        Select Case OOCObject.OOCTheme.DefThemeTypeVID
                            Case TORTERIOTypeDescVIDBase.DefThemeType.Point
                                '---Catchobjekterstellen
                                Dim dblRotAngle As Double = 0.0
                                Dim StartPnt As Point3d

                                Dim CurUCSMatrix As Matrix3d
                                Dim TmpUCSMatrix As Matrix3d
                                ' Only a picked position leads to a block insert. A cancelled
                                ' point prompt leaves PolyLineId Null, which ends the loop.
                                If TORTERIOAcadConn.TORTERIOAcTools.getPoint(AcadDocED, Space(79) & vbCr & "Position zeigen: ", StartPnt) Then

                                    CurUCSMatrix = pAcadDoc.Editor.CurrentUserCoordinateSystem
                                    Dim C3d1 As CoordinateSystem3d = CurUCSMatrix.CoordinateSystem3d
                                    ' Builds the matrix that maps the current UCS onto world axes.
                                    ' The picked point, given in UCS coordinates, is transformed
                                    ' into world coordinates before the block is inserted.
                                    TmpUCSMatrix = Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, C3d1.Origin, C3d1.Xaxis, C3d1.Yaxis, C3d1.Zaxis)
                                    StartPnt = StartPnt.TransformBy(TmpUCSMatrix)

                                    'Rotieren
                                    If CBool(pDrawingInfo("DocRotateReq")) Then dblRotAngle = TORTERIOAcadConn.TORTERIOAcTools.getRotAngle(AcadDocED, "Drehung: ", StartPnt, True, -1)
                                    ' The full block path is resolved from the configured block
                                    ' paths, searching all directories when
                                    ' BlInsert_SearchAllDirectories is set. The stored block name
                                    ' therefore is not limited to the local drawing.
                                    Dim BlkPath As String = TORTERIOAcTools.BlockNameToFullName(Nothing, AcadDocDB(), OOCPoint_BlockName, OOCConfig_BlockPaths(), BlInsert_SearchAllDirectories)
                                    ' AddBlkObj is set before the insert, so a failed insert still
                                    ' skips the selection branch below. The invalid id then leads
                                    ' to the cancel branch.
                                    AddBlkObj = True
                                    Dim BlkRefID As ObjectId = TORTERIOAcTools.BlockRefInsert(Nothing, AcadDoc, Nothing, BlkPath, StartPnt, Nothing, OOCPoint_BlockScale, dblRotAngle, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                                    If BlkRefID.IsValid Then
                                        'alles ok
                                        PolyLineId = BlkRefID
                                    Else
                                        'Fehler Erzeugen des Punktblockes
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block konnte nicht eingefuegt werden ('" & BlkPath & "," & OOCPoint_BlockName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    End If
                                End If

                            Case TORTERIOTypeDescVIDBase.DefThemeType.Line
                                'Linienobjekt wählen
                                Dim transActiv As Transaction = Nothing
                                Try
                                    transActiv = AcadDocDB_TransActionAdd(False)
                                    ' The Line and Polygon branches accept the same three entity
                                    ' types, Polyline, Polyline2d and Circle; only the prompt text
                                    ' differs. The selection runs in a transaction opened with
                                    ' False that is stopped in Finally.
                                    PolyLineId = TORTERIOAcTools.selectSingle_byGeomName_asID(transActiv, AcadDoc, _
                                                                               "Polylinie/Kreis wählen", _
                                                                               {GetType(Polyline).ToString,
                                                                                GetType(Polyline2d).ToString,
                                                                                GetType(Circle).ToString
                                                                                })
                                Catch ex As Exception
                                    'Do nothing
                                Finally
                                    If Not transActiv Is Nothing Then AcadDocDB_TransActionStop(transActiv, False, False)
                                End Try

                            Case TORTERIOTypeDescVIDBase.DefThemeType.Polygon
                                'Flächenobjekt wählen
                                Dim transActiv As Transaction = Nothing
                                Try
                                    transActiv = AcadDocDB_TransActionAdd(False)
                                    PolyLineId = TORTERIOAcTools.selectSingle_byGeomName_asID(transActiv, AcadDoc, _
                                                                               "Polylinie (geschlossen)/Kreis wählen", _
                                                                               {GetType(Polyline).ToString,
                                                                                GetType(Polyline2d).ToString,
                                                                                GetType(Circle).ToString
                                                                                })
                                Catch ex As Exception
                                    'Do nothing
                                Finally
                                    If Not transActiv Is Nothing Then AcadDocDB_TransActionStop(transActiv, False, False)
                                End Try
                        End Select

                        ' Three cases follow. A selected entity is handled as existing GIS
                        ' geometry, as point display geometry of the theme, or as new geometry. A
                        ' freshly inserted block goes to the second branch. Nothing valid selected
                        ' ends the loop.
                        If PolyLineId.IsValid AndAlso Not PolyLineId.IsErased AndAlso Not AddBlkObj Then
                            ' The last message ID is captured before the hand-over, so the check
                            ' below reacts only to errors raised by this pass.
                            Dim msgIDsub As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

                            Dim GeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, PolyLineId, Nothing)

                            ' Theme IDs are compared as strings. A GIS geometry of the same theme
                            ' is only updated (second argument False) and is never deleted.
                            If Not GeomInfo Is Nothing AndAlso GeomInfo.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString AndAlso GeomInfo.IsGisGeom Then
                                '--- Es ist bereits ein GIS-Geom, hier gleich die ID-Updaten
                                countAddUpdate += OOCGeomToKernel_SingleGeomObject(PolyLineId, False, OOCObject, False, "")
                            Else
                                If Not GeomInfo Is Nothing _
                                AndAlso GeomInfo.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString _
                                AndAlso GeomInfo.OOCThemeGeomType = TORTERIOTypeDescVIDBase.DefThemeGeomTyp.Point _
                                AndAlso GeomInfo.IsDispGeom Then

                                    'Assign from Kernel Display to Kernel Geom
                                    Dim ObjIDRes As ObjectId = AcadDocDB.GetObjectId(False, New Handle(GeomInfo.ExternalID), 0)
                                    If ObjIDRes.IsValid Then
                                        countAddUpdate += OOCGeomToKernel_SingleGeomObject(ObjIDRes, False, OOCObject, False, "")
                                    Else
                                        'Geom wurde nicht gefunden
                                        countAddUpdate += OOCGeomToKernel_SingleGeomObject(PolyLineId, True, OOCObject, My.Settings.CadGeom_Delete, "")
                                    End If

                                Else
                                    '--- Ist noch kein Geom, muss zu Geom gemacht weden und gelöscht werden
                                    countAddUpdate += OOCGeomToKernel_SingleGeomObject(PolyLineId, True, OOCObject, My.Settings.CadGeom_Delete, "") '---> Add new object
                                End If
                            End If

                            ' Any error logged during this pass stops the loop with Exit Do, so a
                            ' failing assignment is not repeated on the next pick.
                            If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgIDsub) Then
                                Exit Do
                            End If
                        ElseIf PolyLineId.IsValid AndAlso Not PolyLineId.IsErased AndAlso AddBlkObj Then
                            '******************************************************************************
                            '****** Der BlockName wird gespeichert. es darf aber nicht der lokale genommen werden
                            '****** => der BlockName könnte in einem andern File geholt werden als dasjenige wo
                            '****** er gezogen worden ist
                            '******************************************************************************
                            countAddUpdate += OOCGeomToKernel_SingleGeomObject(PolyLineId, True, OOCObject, True, "") '---> Add new Kompo object

                        Else
                            'Objekt nicht gewählt (Abbruch)
                            ErrFlg = True
                        End If

                        ' The count is reported on the command line only when something was handed
                        ' over in this pass.
                        If countAddUpdate > 0 Then
                            'Kompoobjekte an Kernel übergeben
                            TORTERIOAcConn.AcSendMessage(countAddUpdate & " Element(e) an Kernel übergeben", True, False, True)
                        End If
                    End If
                Loop
            Else
                ' Nothing is done for a missing object. Callers get no message from this method.
                Exit Sub
            End If

        End Sub

        ''' <summary>
        ''' Assigns an existing entity to the configured object with ID OOCObjectID and returns how
        ''' many elements OOCGeomToKernel_SingleGeomObject reported. OOCAttsStr is passed through
        ''' unchanged, so attribute values can come from a template string.
        ''' </summary>
        Public Function OOCModify_AssignByLinkTemplate(ByVal OOCObjectID As Long, _
                                                       ByRef ObjID As ObjectId, _
                                                       Optional ByVal OOCAttsStr As String = "") As Integer
            Dim RetVal As Integer = 0

            ' The object collection is keyed by the ID's string form, so 42 is looked up as "42".
            If pOOCConfigData.OOCObjectColl.Contains(OOCObjectID.ToString) Then

                Dim OOCObject As OOCConfigData.OOCObject = pOOCConfigData.OOCObjectColl.Item(OOCObjectID.ToString)

                '--- Geometrie hat richtige Theme?
                Dim GeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ObjID, Nothing)
                ' An entity already bound to the object's theme is updated in place (second
                ' argument False). Any other entity, including one from another theme, is first
                ' turned into geometry of this theme (True).
                If Not GeomInfo Is Nothing AndAlso GeomInfo.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString Then

                    '--- Übergebe Geom an Kernel
                    RetVal += OOCGeomToKernel_SingleGeomObject(ObjID, False, OOCObject, False, OOCAttsStr)

                Else
                    '--- muss zuerst zu Geom gemacht werden
                    '--- objekt zu OOCGeom machen und übergeben
                    RetVal += OOCGeomToKernel_SingleGeomObject(ObjID, True, OOCObject, False, OOCAttsStr)
                End If

            Else
                ' An unknown ID only logs a message, and the function returns 0.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectID (" & OOCObjectID.ToString & ") nicht gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

            Return RetVal
        End Function


#End Region

#End Region ' Functions

#Region "Properties"


#Region "Interne Props"


#End Region

#End Region ' Properties

    End Class ' OOCKernelConnDoc
End Namespace ' TORTERIO.OOC.OOCAcad
