' Turns kernel geometry objects into CAD entities inside the caller's transaction and links each
' entity to its configuration data. OOCDrawObjects walks the given objects. New ones are created
' by OOCDrawObjectSingle_CreateGISGraphic as a point block or a polyline, and changed ones are
' reshaped by OOCDrawObjectSingle_UpdateGISGraphic. In both cases an OOCGeomInfo holding the
' config object, the attributes and the offsets is written to the entity. The method then creates
' or refreshes the object's annotation blocks and, when display representations are enabled, draws
' them and collects the returned OOCGeomInfo items as its result. OFFSETGAPTYPE is switched to the
' configured value for the pass and restored afterwards, and from the drawing section on, runtime
' errors are passed over by On Error Resume Next.
Option Strict Off
Option Explicit On

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOCommon
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

Namespace OOCAcad


    Partial Public Class OOCKernelConnDoc


#Region "draw Objects"


        ''' <summary>
        ''' Returns the OOCGeomInfo items produced by the display-representation drawing, in drawing
        ''' order. It returns an empty collection when GeomObjects is Nothing or empty. StartCounter
        ''' is only added to the progress count, so a caller drawing in batches can show a running
        ''' total. The transaction must remain uncommitted while the caller still uses the returned
        ''' entities.
        ''' </summary>
        Private Function OOCDrawObjects(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef MsgID As OOCKernelMessage, ByRef GeomObjects As TORTERIOArray, ByVal StartCounter As Integer) As Microsoft.VisualBasic.Collection
            ' draws the object with createing or entity update

            Dim ObjID As Long
            Dim GeomObjID As Teigha.DatabaseServices.ObjectId
            Dim TimeNow As Date

            Dim GeomEnt As Teigha.DatabaseServices.Entity

            Dim curAttCollSngl As TORTERIOAttribute
            Dim curOOCObject As OOCConfigData.OOCObject
            Dim ThemeGeom As OOCGeomInfo

            Dim GeomComp As OOCGeomBase

            Dim retval As Boolean

            Dim drawObjectColl_Anno As TORTERIOArray

            OOCDrawObjects = New Microsoft.VisualBasic.Collection

            ObjID = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)

            Dim myAcadDoc As BricscadApp.AcadDocument = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
            ' The current value is kept so the system variable can be put back at the end of the
            ' pass, after it has been forced to the configured setting.
            Dim oldVarSymbOffsetGapTypeValue As Integer = myAcadDoc.GetVariable("OFFSETGAPTYPE")

            ' A missing transaction only raises a message box under the debugger, or a log entry
            ' otherwise. Execution still goes on into the drawing code.
            If TrAct Is Nothing Then
                If System.Diagnostics.Debugger.IsAttached Then
                    MsgBox("BricsCAD invalid TransAction usage, object return after TrAct.commit results in crashes")
                Else
                    TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            End If

            '----------------------------------------------------------------------------------------------------------------------------------------------------
            '   DRAW GEOM
            '----------------------------------------------------------------------------------------------------------------------------------------------------

            On Error Resume Next

            ' With no objects, nothing below runs, so OFFSETGAPTYPE is neither changed nor
            ' restored.
            If GeomObjects IsNot Nothing AndAlso GeomObjects.Count > 0 Then ' Then draw
                ' The variable is written only when it differs from the configured value, so no
                ' write happens when it already matches.
                If Not CInt(myAcadDoc.GetVariable("OFFSETGAPTYPE")) = My.Settings.OOCOffsetGapType Then myAcadDoc.SetVariable("OFFSETGAPTYPE", My.Settings.OOCOffsetGapType)

                'UPDATE COMPLEX BLOCKS FIRST !!
                Dim pAnnotationUpdatingObjColl As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                Dim pAnnotationsToDelObjectColl As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                Dim pComplexBlocksFromGeom As SelectionSet

                ' Objects are keyed by ExternalID as text. A second object with the same
                ' ExternalID makes Collection.Add raise an error, which is passed over, so only
                ' the first object with that key stays in the collection.
                If Not pDispRepSearchDisabled And Not pGeomIsInRepair Then
                    For Each GeomComp In GeomObjects
                        pAnnotationUpdatingObjColl.Add(GeomComp, GeomComp.ExternalID.ToString)
                    Next
                    ' The selection set and both collections go to OOCDispRepObjectsRemove.
                    ' pAnnotationsToDelObjectColl starts empty here, so whatever it holds later
                    ' comes from that call, and it is redrawn as neighbours after the main loop.
                    pComplexBlocksFromGeom = getSelectionSet_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep", False, "", False)
                    OOCDispRepObjectsRemove(TrAct, pAnnotationUpdatingObjColl, pAnnotationsToDelObjectColl, pComplexBlocksFromGeom, pDrawingInfo("OOCUpdateComlexDispReps"))
                Else
                End If

                ' These two fields live only for this pass. They are created fresh before any
                ' object is drawn and are cleared and dropped once all drawing is done.
                pCalcedDissolvedBaseHandles = New Microsoft.VisualBasic.Collection
                pGeomDrawDoneHandles = New Microsoft.VisualBasic.Collection

                Dim t As Boolean = False

RetryDebugPrint:
                ' t stays False in this method, so this trace line prints only when t is switched
                ' on, for example from a debugger.
                If t Then System.Diagnostics.Debug.Print("Gesamt: " & GeomObjects.Count.ToString)

                For Each geomobject As OOCGeomBase In GeomObjects

                    ' Nothing entries jump straight to the label in front of Next, skipping all
                    ' drawing and flag resets.
                    If geomobject Is Nothing Then GoTo ErrExit_Handle_Next

                    Dim tHandle As Boolean = False
#If Debug Then
Retry_Handle:
#End If

                    If tHandle Then System.Diagnostics.Debug.Print("   Handle: " & geomobject.ExternalID.ToString)

                    ' retval gates everything after the create/update step: annotation handling,
                    ' display-representation drawing and the reset of IsNew and IsChanged.
                    retval = False

                    ' And binds tighter than OrElse. The object counts as new if it is flagged
                    ' new, if its ExternalID is negative, or if its ExternalID, read as a hex
                    ' handle, no longer opens an object.
                    ' A point's GIS entity is the point block: a point or text whose handle the kernel
                    ' took over (shape import, multiple assignment) gets its block as a new object.
                    If geomobject.IsNew OrElse Not geomobject.IsNew And geomobject.ExternalID < 0 OrElse TrAct.GetObject(getObjectIDByHandle(AcadDocDB, Hex(geomobject.ExternalID)), OpenMode.ForRead) Is Nothing OrElse
                        geomobject.Theme.Type = cOOCTheme.OOCThemeType.Node AndAlso Not TypeOf TrAct.GetObject(getObjectIDByHandle(AcadDocDB, Hex(geomobject.ExternalID)), OpenMode.ForRead) Is BlockReference Then
                        ' NEW

                        GeomObjID = OOCDrawObjectSingle_CreateGISGraphic(TrAct, geomobject)
                        ' The create helper returns ObjectId.Null when nothing was made, for
                        ' example for theme type 0, a missing theme or a polyline that could not
                        ' be built. Such an object is only reported.
                        If GeomObjID.IsValid Then
                            GeomEnt = getObjectByObjectID(TrAct, GeomObjID, OpenMode.ForWrite)

                            If GeomEnt IsNot Nothing Then
                                ' The kernel receives the new entity's handle value next to the
                                ' object's current ExternalID and its theme ID.
                                Kernel_GeomModified_ID(MsgID, geomobject.Theme.ID, GeomObjID.Handle.Value, geomobject.ExternalID) '------------------

                                '----------------------------------------------------------------------------------------------------------------------------------------------------
                                '   NEW ATTRIBUTES
                                '----------------------------------------------------------------------------------------------------------------------------------------------------

                                'Attributes showing informations about the graphic objects linked to as data

                                ' GEOM ATTRIBUTES
                                curAttCollSngl = geomobject.Attributes.Item("TORTERIOKey_OOCObjectID")


                                ' Without the "TORTERIOKey_OOCObjectID" attribute, or when its
                                ' value names no config object, no link is written and retval
                                ' stays False. The object then keeps IsNew and gets no annotations
                                ' or display representation in this pass.
                                If curAttCollSngl IsNot Nothing Then
                                    curOOCObject = pOOCConfigData.OOCObjectColl(curAttCollSngl.Value.ToString)

                                    If curOOCObject IsNot Nothing Then

                                        ThemeGeom = New OOCGeomInfo(Me)
                                        ThemeGeom.AcadEnt = GeomEnt
                                        ThemeGeom.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Geom
                                        ThemeGeom.OOCObject = curOOCObject

                                        ' bereinigen der Attribute. Aus irgendeinem Grund waren falsche Attribute drin, obwohl diese nicht in der Config waren. Als Workaround nun neu zusammensetzen, wenn die Anzahl stimmt
                                        If curOOCObject.OOCAttributeColl.Count + 1 < geomobject.Attributes.Count Then
                                            Dim newAttColl As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                                            For Each curAtt As TORTERIOAttribute In geomobject.Attributes
                                                ' Kept are the OOCObjectID attribute by name,
                                                ' attributes whose key is in the config object, and
                                                ' sub-object attributes whose key contains
                                                ' SubObjSep, which are added through
                                                ' addAttributeToCollection. Every other attribute is
                                                ' dropped with a warning.
                                                If curAtt.Name = "OOCObjectID" OrElse ThemeGeom.OOCObject.OOCAttributeColl.Contains(curAtt.Key) Then
                                                    newAttColl.Add(curAtt, curAtt.Key)
                                                ElseIf curAtt.Key.Contains(OOCGeomInfo.SubObjSep) Then
                                                    OOCDeclarations.addAttributeToCollection(newAttColl, curAtt)
                                                Else
                                                    TORTERIOMessaging.MessageAdd2("Attribut vorhanden, welches in Config-DB nicht vorhanden war, im Zuge der Bereinigung entfernt (Attributname: '" & curAtt.Name & "' / Handle: '&h" & Hex(ThemeGeom.ExternalID) & "')", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                End If
                                            Next
                                            ThemeGeom.OOCAttributes = newAttColl
                                        Else
                                            ThemeGeom.OOCAttributes = geomobject.Attributes
                                        End If

                                        ' Point geometry must be an OOCGeomNode for the offset
                                        ' casts below. If the cast fails, the error is passed over
                                        ' and the symbol offsets keep their defaults.
                                        If ThemeGeom.OOCThemeGeomType = TORTERIOTypeDescVIDBase.DefThemeGeomTyp.Point Then
                                            ' The scale list from the settings is applied only
                                            ' when it is non-empty. Otherwise OOCGeomInfo keeps
                                            ' its own default.
                                            If My.Settings.OOCScalesToShowDefault.Length > 0 Then
                                                ThemeGeom.ScalesToShow = My.Settings.OOCScalesToShowDefault
                                            End If
                                            ' gedrehte Insert-Symbole: Drehung der symboloffset richtig ausführen, damit es bis zum nächsten regen halt !
                                            ThemeGeom.SymbMoveX = CType(geomobject, OOCGeomNode).OffsetX
                                            ThemeGeom.SymbMoveY = CType(geomobject, OOCGeomNode).OffsetY

                                        End If

                                        ' Only a successful write of the link data marks a new
                                        ' object as done.
                                        If ThemeGeom.setOOCGeomInfo_OOCInfoAll(TrAct) Then
                                            retval = True
                                        End If

                                    End If
                                End If
                            Else
                                TORTERIOMessaging.MessageAdd2("Kernel-ObjectInfo had no Attributes", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            End If
                        Else
                            TORTERIOMessaging.MessageAdd2("Kernel-Object (new GeomObj) could not be created", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If

                    Else
                        ' An object that is neither new nor changed skips the update but still
                        ' sets retval, so its annotations and display representation are drawn
                        ' again.
                        If geomobject.IsChanged Then
                            ' UPDATE
                            Dim acadObj As Teigha.DatabaseServices.DBObject = getObjectByHandle(TrAct, AcadDocDB, Hex(geomobject.ExternalID), OpenMode.ForRead)
                            ' The existing link data is read before the update helper changes the
                            ' entity, so offsets the user placed earlier can be carried over to
                            ' the new link.
                            Dim currentACADGISLinkInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, acadObj.ObjectId, TrAct)
                            ' An entity without extended data (a CAD polyline whose handle the kernel
                            ' took over, as the multiple assignment does) becomes the GIS entity here.
                            If acadObj IsNot Nothing Then
                                ' The helper returns Nothing when the entity or the theme cannot
                                ' be found. In that case retval stays False and the object keeps
                                ' its flags.
                                GeomEnt = OOCDrawObjectSingle_UpdateGISGraphic(TrAct, geomobject)
                                If GeomEnt IsNot Nothing Then
                                    ' GEOM ATTRIBUTES
                                    Dim curAttCollSingl As TORTERIOAttribute = geomobject.Attributes.Item("TORTERIOKey_OOCObjectID")

                                    If curAttCollSingl IsNot Nothing Then
                                        curOOCObject = pOOCConfigData.OOCObjectColl(curAttCollSingl.Value.ToString)
                                        If curOOCObject IsNot Nothing Then

                                            '   THEMEGEOM ENTITY

                                            ThemeGeom = New OOCGeomInfo(Me)
                                            ThemeGeom.AcadEnt = GeomEnt
                                            ThemeGeom.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Geom
                                            ThemeGeom.OOCObject = curOOCObject

                                            ThemeGeom.OOCAttributes = geomobject.Attributes

                                            ' When the entity had no link data yet, the new
                                            ' OOCGeomInfo keeps its default offsets and scales.
                                            If Not currentACADGISLinkInfo Is Nothing Then

                                                ' Geometry Information
                                                ThemeGeom.SymbMoveX = currentACADGISLinkInfo.SymbMoveX
                                                ThemeGeom.SymbMoveY = currentACADGISLinkInfo.SymbMoveY
                                                ThemeGeom.AttMoveX = currentACADGISLinkInfo.AttMoveX
                                                ThemeGeom.AttMoveY = currentACADGISLinkInfo.AttMoveY

                                                ThemeGeom.AttMoveX0 = currentACADGISLinkInfo.AttMoveX0
                                                ThemeGeom.AttMoveY0 = currentACADGISLinkInfo.AttMoveY0

                                                ThemeGeom.AttMoveX1 = currentACADGISLinkInfo.AttMoveX1
                                                ThemeGeom.AttMoveY1 = currentACADGISLinkInfo.AttMoveY1

                                                ThemeGeom.AttMoveX2 = currentACADGISLinkInfo.AttMoveX2
                                                ThemeGeom.AttMoveY2 = currentACADGISLinkInfo.AttMoveY2

                                                ThemeGeom.ScalesToShow = currentACADGISLinkInfo.ScalesToShow
                                            End If

                                            If ThemeGeom.setOOCGeomInfo_OOCInfoAll(TrAct) Then
                                                retval = True
                                            End If

                                        End If
                                    End If

                                    ' In this branch a successful geometry update alone marks the
                                    ' object as done, whatever the link write returned.
                                    retval = True

                                End If
                            End If
                        Else
                            retval = True
                        End If
                    End If

                    If retval Then

                        ' Model space is opened for write because new annotation blocks are
                        ' appended to it.
                        Dim MS As Teigha.DatabaseServices.BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
                        drawObjectColl_Anno = Kernel_GetAnnotations(geomobject.Theme.ID, geomobject.ExternalID)
                        If drawObjectColl_Anno IsNot Nothing AndAlso drawObjectColl_Anno.Count > 0 Then
                            Dim curObject As OOCGeomAnnotation
                            Dim geomObjectAcadLink As OOCGeomInfo

                            Dim AnnoComp_OOCObject As OOCConfigData.OOCObject = Nothing
                            For Each curObject In drawObjectColl_Anno
                                ' A block is created only for a new annotation with exactly one
                                ' vertex. A new annotation with zero or several vertices falls
                                ' into the Else branch and is handled only if it is also flagged
                                ' changed.
                                If curObject.IsNew AndAlso Not curObject.Vertizes Is Nothing AndAlso curObject.Vertizes.Count = 1 Then
                                    Dim curObjPointStart As OOCGeomBaseXYZR = curObject.Vertizes(0)

                                    ' The block is placed at the annotation's single vertex and
                                    ' uses that vertex's rotation. The offset vector, scale filter
                                    ' and scale factor are handed to OOCAnnotation_BlockCreate
                                    ' unchanged.
                                    Dim vectorStart As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d(curObjPointStart.X, curObjPointStart.Y, curObjPointStart.Z)
                                    Dim vectorOffset As Teigha.Geometry.Vector3d = New Teigha.Geometry.Vector3d(curObject.OffsetX, curObject.OffsetY, curObject.OffsetZ)
                                    Dim curDispScaleFilter As String = curObject.DisplayScaleFilter
                                    Dim curScaleFactor As Double = curObject.ScaleFactor

                                    geomObjectAcadLink = OOCAnnotation_BlockCreate(TrAct, MS, geomobject.ExternalID,
                                                                                   vectorStart, curObjPointStart.Rotation, pOOCConfigData.OOCThemeColl.item(geomobject.Theme.ID.ToString),
                                                                                   vectorOffset, curDispScaleFilter, curScaleFactor)

                                    ' The kernel gets the new block's handle value for the
                                    ' annotation's ExternalID. IsNew is then cleared so the block
                                    ' is not created again in a later pass.
                                    Kernel_GeomAnnotationModifiedID(geomobject.Theme.ID, geomObjectAcadLink.AcadEnt.Handle.Value, curObject.ExternalID)

                                    curObject.IsNew = False

                                Else
                                    If curObject.IsChanged Then
                                        ' wenn zuweisung im Objekt erfolgt ist, ist Annotationobjekt schon vorhanden
                                        ' Änderung der Anmerkungsobjekte

                                        If AnnoComp_OOCObject Is Nothing Then
                                            Dim curAttColl As TORTERIOAttribute = geomobject.Attributes.Item("TORTERIOKey_OOCObjectID")
                                            If curAttColl IsNot Nothing Then
                                                AnnoComp_OOCObject = pOOCConfigData.OOCObjectColl(curAttColl.Value.ToString)
                                            End If
                                        End If
                                        If AnnoComp_OOCObject IsNot Nothing Then

                                            ' The annotation entity is found through its
                                            ' ExternalID read as a hex handle, and the entity is
                                            ' opened for write.
                                            Dim acadEnt As Teigha.DatabaseServices.Entity = getObjectByHandle(TrAct, AcadDocDB, Hex(curObject.ExternalID), OpenMode.ForWrite)
                                            Dim currentACADGISLinkInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, acadEnt.ObjectId, TrAct)

                                            geomObjectAcadLink = New OOCGeomInfo(Me)
                                            geomObjectAcadLink.AcadEnt = acadEnt
                                            geomObjectAcadLink.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Annotation
                                            geomObjectAcadLink.OOCObject = AnnoComp_OOCObject

                                            ' Annotations carry the parent geometry's attributes,
                                            ' so their labels follow the parent's data.
                                            geomObjectAcadLink.OOCAttributes = geomobject.Attributes

                                            If Not currentACADGISLinkInfo Is Nothing Then

                                                ' Annotation, attribute and scale offsets stored on
                                                ' the entity are copied so a refresh keeps the
                                                ' user's placement.
                                                geomObjectAcadLink.AnnoMoveX = currentACADGISLinkInfo.AnnoMoveX
                                                geomObjectAcadLink.AnnoMoveY = currentACADGISLinkInfo.AnnoMoveY

                                                geomObjectAcadLink.AttMoveX0 = currentACADGISLinkInfo.AttMoveX0
                                                geomObjectAcadLink.AttMoveY0 = currentACADGISLinkInfo.AttMoveY0
                                                geomObjectAcadLink.AttMoveX1 = currentACADGISLinkInfo.AttMoveX1
                                                geomObjectAcadLink.AttMoveY1 = currentACADGISLinkInfo.AttMoveY1
                                                geomObjectAcadLink.AttMoveX2 = currentACADGISLinkInfo.AttMoveX2
                                                geomObjectAcadLink.AttMoveY2 = currentACADGISLinkInfo.AttMoveY2
                                                geomObjectAcadLink.ScalesToShow = currentACADGISLinkInfo.ScalesToShow
                                            End If

                                            If geomObjectAcadLink.setOOCGeomInfo_OOCInfoAll(TrAct) Then
                                                retval = True
                                            End If

                                        End If

                                        ' IsChanged is cleared even when no config object was
                                        ' found, so the annotation is not retried in the next
                                        ' pass.
                                        curObject.IsChanged = False
                                    End If
                                End If
                            Next
                        End If

                    End If

                    If retval Then
                        TimeNow = Now()
                        ' Display representations are drawn only when drawing is enabled and no
                        ' geometry repair is running. Neighbour redraws below pass True instead of
                        ' False as the last argument.
                        If pDispRepDraw AndAlso Not pGeomIsInRepair Then
                            Dim drawInfos As Microsoft.VisualBasic.Collection = OOCDrawFunc.OOCDrawObjectSingle(Me, TrAct, MsgID, geomobject, False)
                            If Not drawInfos Is Nothing Then
                                For Each currDrawInfo As OOCGeomInfo In drawInfos
                                    OOCDrawObjects.Add(currDrawInfo)
                                    ' And binds tighter than OrElse, so this reads (Count > 0 And
                                    ' Count Mod 50 = 0) OrElse elapsed. TotalMilliseconds is the
                                    ' whole span, so 1050 ms reads as 1050.
                                    If OOCDrawObjects.Count > 0 AndAlso OOCDrawObjects.Count Mod 50 = 0 OrElse Now.Subtract(TimeNow).Duration.TotalMilliseconds > 100 Then
                                        ' Example: 120 items drawn with StartCounter 380 gives
                                        ' "500 Objekte regeneriert", padded and cut to 79
                                        ' characters. The leading vbCr then overwrites the
                                        ' previous progress line completely.
                                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & Microsoft.VisualBasic.Left(OOCDrawObjects.Count + StartCounter & " Objekte regeneriert" & Space(79), 79), False, False, False)
                                        TimeNow = Now
                                    End If
                                Next
                            End If
                        End If
                        ' The flags are reset only for objects that were drawn, so failed objects
                        ' keep IsNew or IsChanged and are handled again in a later call.
                        geomobject.IsNew = False
                        geomobject.IsChanged = False
                    End If

                    ' The "isNeighbour" marker is cleared once an object has been handled, so it
                    ' does not leak into the next pass.
                    If Not geomobject.TempStr Is Nothing AndAlso geomobject.TempStr = "isNeighbour" Then
                        geomobject.TempStr = ""
                    End If

ErrExit_Handle_Next:

                Next geomobject

                '   NEIGHBOURS
                If pDispRepDraw AndAlso Not pGeomIsInRepair AndAlso Not pAnnotationsToDelObjectColl Is Nothing Then
                    ' Objects collected while the display representations were removed are redrawn
                    ' here, after every object in GeomObjects has been handled. TimeNow is reset
                    ' so the 100 ms throttle starts afresh.
                    If pAnnotationsToDelObjectColl.Count > 0 Then
                        TimeNow = Now


                        For Each geomobject As OOCGeomBase In pAnnotationsToDelObjectColl
                            Dim drawInfos As Microsoft.VisualBasic.Collection = OOCDrawFunc.OOCDrawObjectSingle(Me, TrAct, MsgID, geomobject, True)
                            If Not drawInfos Is Nothing Then
                                For Each currDrawInfo As OOCGeomInfo In drawInfos
                                    OOCDrawObjects.Add(currDrawInfo)
                                    If OOCDrawObjects.Count > 0 AndAlso OOCDrawObjects.Count Mod 50 = 0 OrElse Now.Subtract(TimeNow).Duration.TotalMilliseconds > 100 Then
                                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & Microsoft.VisualBasic.Left(OOCDrawObjects.Count + StartCounter & " Objekte regeneriert" & Space(79), 79), False, False, False)
                                        TimeNow = Now
                                    End If
                                Next
                            End If

                            If Not geomobject.TempStr Is Nothing AndAlso geomobject.TempStr = "isNeighbour" Then
                                geomobject.TempStr = ""
                            End If
                        Next
                    End If
                End If
                ' A final progress line is sent whenever anything was drawn, with its third flag
                ' set to True, unlike the intermediate updates.
                If OOCDrawObjects.Count > 0 Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & Microsoft.VisualBasic.Left(OOCDrawObjects.Count + StartCounter & " Objekte regeneriert" & Space(79), 79), False, True, False)

                If Not pCalcedDissolvedBaseHandles Is Nothing Then
                    pCalcedDissolvedBaseHandles.Clear()
                    pCalcedDissolvedBaseHandles = Nothing
                End If
                If Not pGeomDrawDoneHandles Is Nothing Then
                    pGeomDrawDoneHandles.Clear()
                    pGeomDrawDoneHandles = Nothing
                End If

                ' The value saved at the start is put back only if it differs from the current
                ' one.
                If Not CInt(myAcadDoc.GetVariable("OFFSETGAPTYPE")) = oldVarSymbOffsetGapTypeValue Then myAcadDoc.SetVariable("OFFSETGAPTYPE", oldVarSymbOffsetGapTypeValue)

            End If

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Creates the CAD entity for a new geometry object in model space. A Node becomes a point
        ''' block, and a Line or Polygon becomes a lightweight polyline. It returns the new
        ''' ObjectId, or the default ObjectId.Null when the theme or model space is missing, the
        ''' type is 0 or unlisted, or creation failed.
        ''' </summary>
        Private Function OOCDrawObjectSingle_CreateGISGraphic(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                                              ByRef GeomObject As OOCGeomBase) As Teigha.DatabaseServices.ObjectId
            Dim ret As Teigha.DatabaseServices.ObjectId

            Dim GeomObjectType As Integer
            Dim curOOCTheme As OOCTheme

            Dim MS As Teigha.DatabaseServices.BlockTableRecord


            On Error Resume Next

            ' The theme is looked up by its ID as text and supplies the layer name for the new
            ' entity.
            curOOCTheme = pOOCConfigData.OOCThemeColl.item(GeomObject.Theme.ID.ToString)
            MS = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)

            If Not curOOCTheme Is Nothing AndAlso Not MS Is Nothing Then

                Select Case GeomObject.Theme.Type
                    Case 0
                        ' no geom -> nothing to create
                    Case cOOCTheme.OOCThemeType.Node
                        ' A point uses only its first vertex. The block name is resolved through
                        ' the configured block paths, searching all directories.
                        Dim geomObjectX As OOCGeomBaseXYZR = GeomObject.Vertizes(0)

                        If Not geomObjectX Is Nothing Then
                            Dim vrtX As New Point3d(geomObjectX.X, geomObjectX.Y, geomObjectX.Z)
                            Dim layerId As ObjectId = createLayer(TrAct, AcadDocDB, curOOCTheme.OOCLayerName, 7, -1, 0, "", False, True, 0)
                            Dim rot As Double = geomObjectX.Rotation

                            ' The block is inserted at the vertex with its rotation and the
                            ' configured point block scale on the theme's layer.
                            ret = BlockRefInsert(TrAct, AcadDoc, MS, BlockNameToFullName(TrAct, AcadDocDB, OOCDeclarations.OOCPoint_BlockName, OOCDeclarations.OOCConfig_BlockPaths(), BlInsert_SearchAllDirectories),
                                                 vrtX, layerId, OOCDeclarations.OOCPoint_BlockScale, rot, True, TORTERIOMessaging.MsgTypes.All)

                            geomObjectX = Nothing

                        Else
                            TORTERIOMessaging.MessageAdd2("Point to add not defined", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)

                        End If
                    Case cOOCTheme.OOCThemeType.Line, cOOCTheme.OOCThemeType.Polygon
                        Dim myDBPline As Teigha.DatabaseServices.Polyline

                        ' The document tolerance is passed to the polyline builder. A Nothing
                        ' result leaves ret at ObjectId.Null.
                        myDBPline = OOCDrawFunc.createPLineFromVertArr(GeomObject.Vertizes, Me.Tolerance)

                        If Not myDBPline Is Nothing Then    ' Then Create Poly-Geometry From Vertizes of GeomObject

                            ' Polygons are closed here, while lines stay open.
                            If GeomObject.Theme.Type = cOOCTheme.OOCThemeType.Polygon Then
                                myDBPline.Closed = True
                            End If

                            myDBPline.LayerId = createLayer(TrAct, AcadDocDB, curOOCTheme.OOCLayerName, 7, -1, 0, "", False, True, 0)
                            ' The entity is first appended to model space and then registered with
                            ' the transaction, so it is committed or rolled back together with the
                            ' transaction.
                            ret = MS.AppendEntity(myDBPline)
                            TrAct.AddNewlyCreatedDBObject(myDBPline, True)
                            myDBPline = Nothing
                        End If
                End Select
            End If

            OOCDrawObjectSingle_CreateGISGraphic = ret

            On Error GoTo 0

        End Function

        ''' <summary>
        ''' Moves or reshapes the existing entity for a changed geometry object and returns it
        ''' opened for write. It returns Nothing when the entity cannot be opened, the theme is
        ''' missing or the type is 0.
        ''' </summary>
        Private Function OOCDrawObjectSingle_UpdateGISGraphic(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef GeomObject As OOCGeomBase) As Teigha.DatabaseServices.Entity

            Dim acadEnt As Teigha.DatabaseServices.Entity
            Dim curOOCTheme As OOCTheme

            Dim GeomObjectId As Teigha.DatabaseServices.ObjectId

            On Error Resume Next

            OOCDrawObjectSingle_UpdateGISGraphic = Nothing

            acadEnt = Nothing

            curOOCTheme = pOOCConfigData.OOCThemeColl.item(GeomObject.Theme.ID.ToString)
            GeomObjectId = getObjectIDByHandle(pAcadDocDB, GeomObject.ExternalID)

            If GeomObjectId.IsValid AndAlso Not GeomObjectId.IsErased Then
                ' Erased objects are not opened, and the last argument forces entities on locked
                ' layers open, so they can still be updated.
                acadEnt = TrAct.GetObject(getObjectIDByHandle(pAcadDocDB, GeomObject.ExternalID), Teigha.DatabaseServices.OpenMode.ForWrite, False, True)
            End If

            If Not curOOCTheme Is Nothing AndAlso Not acadEnt Is Nothing Then

                Select Case GeomObject.Theme.Type
                    Case 0
                        ' no geometry
                    Case cOOCTheme.OOCThemeType.Node
                        Dim geomObjectX As OOCGeomBaseXYZR = GeomObject.Vertizes(0)

                        If Not geomObjectX Is Nothing Then
                            ' Only the block position is changed. Rotation and scale stay as they
                            ' were.
                            CType(acadEnt, Teigha.DatabaseServices.BlockReference).Position = New Point3d(geomObjectX.X, geomObjectX.Y, geomObjectX.Z)
                        Else
                            TORTERIOMessaging.MessageAdd2("Position to modify point not defined", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        OOCDrawObjectSingle_UpdateGISGraphic = acadEnt
                    Case cOOCTheme.OOCThemeType.Line, cOOCTheme.OOCThemeType.Polygon
                        ' The polyline is rebuilt in place, not replaced, so its handle and with
                        ' it the ExternalID link stay the same.
                        Dim myDBPline As Teigha.DatabaseServices.Polyline = CType(acadEnt, Teigha.DatabaseServices.Polyline)
                        Dim myCount As Integer
                        Dim curVertex As OOCGeomBaseXYZR

                        If Not myDBPline Is Nothing AndAlso Not GeomObject.Vertizes Is Nothing AndAlso GeomObject.Vertizes.Count > 0 Then

                            'Before modifying Polyline, do the following:
                            'Set Closed property to false
                            'Remove all vertices except for the first one
                            myDBPline.Closed = False
                            ' One old vertex is kept as an anchor, and new vertices are appended
                            ' from index 1 before the anchor is removed. Example: an old 4-vertex
                            ' line with 3 new vertices is cut to 1 vertex, grows to 4, and ends
                            ' with 3.
                            Do While myDBPline.NumberOfVertices > 1
                                myDBPline.RemoveVertexAt(0)
                            Loop

                            'Add new vertices
                            myCount = 1
                            ' Nothing vertices are skipped, and myCount only advances on an added
                            ' vertex, so the insert positions stay consecutive. Each vertex takes
                            ' its bulge with zero start and end width.
                            For myVrtxIndex As Integer = 0 To GeomObject.Vertizes.Count - 1
                                curVertex = GeomObject.Vertizes(myVrtxIndex)
                                If Not curVertex Is Nothing Then
                                    myDBPline.AddVertexAt(myCount, New Point2d(curVertex.X, curVertex.Y), curVertex.Buldge, 0, 0)

                                    myCount += 1
                                    curVertex = Nothing
                                End If
                            Next
                            myDBPline.RemoveVertexAt(0)

                            ' Closed was cleared before the rebuild and is set again only for
                            ' polygons, so a line always ends up open.
                            If GeomObject.Theme.Type = cOOCTheme.OOCThemeType.Polygon Then
                                myDBPline.Closed = True
                            End If
                        Else
                            TORTERIOMessaging.MessageAdd2("Modifying gis-object failed", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If


                        ' The layer is set again on each update, so the entity follows the theme's
                        ' current layer name.
                        myDBPline.LayerId = createLayer(TrAct, AcadDocDB, curOOCTheme.OOCLayerName, 7, -1, 0, "", False, True, 0)
                        OOCDrawObjectSingle_UpdateGISGraphic = myDBPline
                End Select
            Else
                TORTERIOMessaging.MessageAdd2("No geom-entity found to update graphic", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

            On Error GoTo 0

        End Function

#End Region


    End Class

End Namespace
