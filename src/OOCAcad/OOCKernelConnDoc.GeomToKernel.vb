Option Strict On
Option Explicit On 

Imports Bricscad.ApplicationServices

Imports Bricscad.EditorInput

Imports Teigha.DatabaseServices

Imports Teigha.Geometry

Imports Teigha.Colors

Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

    Public Sub EventHandler_DebugDrawPline(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As OOCKernel.TORTERIOArray, ByVal ColorInd As Short)

        ' Errors in drawing continue at the next statement instead of reaching the kernel event
        ' source.
        On Error Resume Next

        'Wird in der Kernel-Klasse händisch mit AddHandler angemeldet!!!
        If Me.Kernel_BeforeStartFunction() Then

            Dim pCount As Integer = 0

            ' ColorInd is used as an AutoCAD Color Index value.
            Dim aColor As Color = Color.FromColorIndex(ColorMethod.ByAci, ColorInd)
            If GeomObjects IsNot Nothing AndAlso GeomObjects.Count > 0 Then
                Dim pTrans As Transaction = Me.AcadDocDB_TransActionAdd(True)

                If pTrans IsNot Nothing Then
                    For Each aGeom As OOCGeomBase In GeomObjects
                        ' pCount adds up the value returned for each object, so the message
                        ' reports the total.
                        pCount += Me.DebugDrawObjectSingle_PLine(pTrans, aGeom, aColor)
                    Next
                    Me.AcadDocDB_TransActionStop(pTrans, True)
                End If
            End If

            Call TORTERIOAcConn.AcSendMessage(pCount & " Objects drawn", True, False)
        End If

        On Error GoTo 0
    End Sub

    Public Sub EventHandler_DebugDrawPoints(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As OOCKernel.TORTERIOArray, ByVal ColorInd As Short)

        On Error Resume Next

        'Wird in der Kernel-Klasse händisch mit AddHandler angemeldet!!!
        If Me.Kernel_BeforeStartFunction() Then
            Dim pCount As Integer = 0

            Dim aColor As Color = Color.FromColorIndex(ColorMethod.ByAci, ColorInd)
            If GeomObjects IsNot Nothing AndAlso GeomObjects.Count > 0 Then
                Dim pTrans As Transaction = Me.AcadDocDB_TransActionAdd(True)

                If pTrans IsNot Nothing Then
                    ' The typed loop variable casts every element, so the array must hold
                    ' OOCGeomBaseXYZR objects.
                    For Each aGeom As OOCGeomBaseXYZR In GeomObjects
                        pCount += Me.DebugDrawObjectSingle_Point(pTrans, aGeom, aColor)
                    Next
                    Me.AcadDocDB_TransActionStop(pTrans, True)
                End If
            End If

            Call TORTERIOAcConn.AcSendMessage(pCount & " Objects drawn", True, False)
        End If

        On Error GoTo 0
    End Sub

    Public Sub EventHandler_DebugDrawTexts(ByVal MsgID As OOCKernelMessage, ByVal GeomObjs As OOCKernel.TORTERIOArray, ByVal TextHeight As Double, ByVal ColorInd As Short)

        On Error Resume Next

        'Wird in der Kernel-Klasse händisch mit AddHandler angemeldet!!!
        If Me.Kernel_BeforeStartFunction() Then

            Dim pCount As Integer = 0

            Dim aColor As Color = Color.FromColorIndex(ColorMethod.ByAci, ColorInd)
            If GeomObjs IsNot Nothing AndAlso GeomObjs.Count > 0 Then
                Dim pTrans As Teigha.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)

                If pTrans IsNot Nothing Then
                    For Each aGeom As OOCGeomBaseXYZR In GeomObjs
                        pCount += Me.DebugDrawObjectSingle_Text(pTrans, aGeom, TextHeight, aColor)
                    Next
                    Me.AcadDocDB_TransActionStop(pTrans, True)
                End If
            End If

            Call TORTERIOAcConn.AcSendMessage(pCount & " Objects drawn", True, False)
        End If

        On Error GoTo 0
    End Sub

    Public Sub OOCGeomToKernel(Optional ByVal ThemeIDStr As String = "", Optional ByVal GeomModifyEnable As Boolean = True, Optional ByVal doRestoreAtts As Boolean = False)
        'Update OOC-Data-Points in Kernel from Graphic-Elements for Selected Objects    

        On Error Resume Next

        '-----------------------------------
        Dim pMsgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        '-----------------------------------
        Dim pRet As Integer
        ' These four lists run in parallel. Entry i in each belongs to the same entity, so every
        ' branch must add to all four, in this order, or to none.
        Dim pGeomThemeIDColl As New OOCKernel.TORTERIOArray
        Dim pGeomIDColl As New OOCKernel.TORTERIOArray
        Dim pGeomPointsColl As New OOCKernel.TORTERIOArray
        Dim pGeomAttributesColl As New OOCKernel.TORTERIOArray

        ' The annotation lists also run in parallel, but they carry no attribute list.
        Dim pAnnoThemeIDColl As New OOCKernel.TORTERIOArray
        Dim pAnnoIDColl As New OOCKernel.TORTERIOArray
        Dim pAnnoPointsColl As New OOCKernel.TORTERIOArray

        Dim pObj As OOCGeomInfo

        'Set Default from selected Theme
        Dim OOCConfigDataOOCObjDefault As OOCConfigData.OOCObject = Nothing
        Dim aOOCTheme As OOCConfigData.OOCTheme = Nothing
        If ThemeIDStr.Length > 0 Then
            aOOCTheme = CType(pOOCConfigData.OOCThemeColl.Item(ThemeIDStr), OOCConfigData.OOCTheme)
            If aOOCTheme IsNot Nothing Then
                If aOOCTheme.DefaultObject IsNot Nothing Then
                    OOCConfigDataOOCObjDefault = aOOCTheme.DefaultObject
                End If
            End If
        End If

        'Open actual Transaction for Processing Selected Objects
        Dim pTransAct As Transaction = Me.AcadDocDB_TransActionAdd(True)

        If pTransAct IsNot Nothing Then
            'Open Modelspace
            Dim pModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(pTransAct, Me.AcadDocDB)

            If pModelSpace IsNot Nothing Then
                Dim aObjIDList As New ArrayList
                Dim aIDCollEnum As IEnumerator = Nothing

                ' An empty ThemeIDStr means collect the existing OOC entities. If the document is
                ' active with a visible window, a selection filtered by the EED application name
                ' pattern is used. Otherwise every entity in model space is scanned.
                If ThemeIDStr = "" Then
                    'Easy and fast way if only Elements with Objects Data should be in seleted Objects
                    If Me.AcadDoc.IsActive = True AndAlso
                        Me.AcadDoc.Window IsNot Nothing AndAlso Me.AcadDoc.Window.Visible = True Then
                        'All CAD-Select with Special Filter
                        Dim pAcIDColl As Teigha.DatabaseServices.ObjectIdCollection = TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(Me.AcadDocED, "ISHXOOC_GIS*")
                        If pAcIDColl IsNot Nothing AndAlso
                            pAcIDColl.Count > 0 Then
                            aIDCollEnum = pAcIDColl.GetEnumerator
                        End If
                    Else
                        'AllObjects, more time-cosuming
                        aIDCollEnum = pModelSpace.GetEnumerator
                    End If
                Else
                    'Only Selected Objects
                    ' USER-Select
                    Dim pAcIDColl As Teigha.DatabaseServices.ObjectIdCollection = TORTERIOAcTools.getSelectionSet_byUser_asIDs(Me.AcadDocED, "Objekte zur Themenbildung selektieren: ", False, "")
                    If pAcIDColl IsNot Nothing AndAlso
                        pAcIDColl.Count > 0 Then
                        aIDCollEnum = pAcIDColl.GetEnumerator
                    End If
                End If

                If aIDCollEnum IsNot Nothing Then
                    Do While aIDCollEnum.MoveNext
                        ' Both the selection set and the model space record enumerate ObjectIds,
                        ' so one cast serves both sources.
                        Dim pAcObjID As ObjectId = CType(aIDCollEnum.Current, Teigha.DatabaseServices.ObjectId)

                        If pAcObjID.IsValid = True AndAlso
                            pAcObjID.IsErased = False Then

                            If ThemeIDStr = "" Then
                                '-----------------------------------------------------------
                                'OOC-Info Check
                                pObj = OOCGeomInfo.getOOCGeomInfo(Me, pAcObjID, pTransAct)
                                If pObj IsNot Nothing Then
                                    ' Normal pass: GIS geometries and GIS annotations are both
                                    ' collected. Repair pass: only GIS geometries whose theme is
                                    ' not a Point theme are taken, each source entity is erased
                                    ' after its data is read, and annotations are ignored.
                                    If Me.pGeomIsInRepair = False Then
                                        If pObj.IsGisGeom Then
                                            'GIS-Geom-handling
                                            pGeomThemeIDColl.Add(pObj.OOCThemeID)

                                            'Try to write ExternalID to AutoCAD-Geom
                                            pGeomIDColl.Add(pAcObjID.Handle.Value)

                                            pGeomPointsColl.Add(pObj.KernelPointColl)

                                            pGeomAttributesColl.Add(pObj.OOCAttributes)
                                        Else
                                            If pObj.IsGisAnno = True Then
                                                'GIS-Anno-handeling
                                                pAnnoThemeIDColl.Add(pObj.OOCThemeID)

                                                'Try to write ExternalID to AutoCAD-Geom
                                                pAnnoIDColl.Add(pAcObjID.Handle.Value)

                                                pAnnoPointsColl.Add(pObj.KernelPointColl)

                                            End If
                                        End If
                                    Else
                                        If pObj.IsGisGeom = True AndAlso
                                            pObj.OOCThemeGeomType <> OOCConfigData.OOCBaseClass.GeomType.Point Then
                                            'GIS-Geom-handling
                                            pGeomThemeIDColl.Add(pObj.OOCThemeID)

                                            'Try to write ExternalID to AutoCAD-Geom
                                            pGeomIDColl.Add(pAcObjID.Handle.Value)

                                            pGeomPointsColl.Add(pObj.KernelPointColl)

                                            pGeomAttributesColl.Add(pObj.OOCAttributes)
                                            'Fire Delete of pGeom

                                            TORTERIOAcTools.getEntityByObjectID(pTransAct, pAcObjID, OpenMode.ForWrite).Erase(True)

                                        End If
                                    End If
                                Else
                                    'eingewählte Geometrie hat keine OOC-Info --> neue Objekte (geht noch nicht) oder falsche Geometrie (nicht Elemente vom Tupel)
                                End If
                            Else
                                ' Without a DefaultObject on the selected theme, theme mode adds
                                ' nothing at all.
                                If Not OOCConfigDataOOCObjDefault Is Nothing Then
                                    '-----------------------------------------------------------
                                    'NoObjectInfo in Selected Objects
                                    'Check if Objects have to be new inserted
                                    pObj = OOCGeomInfo.getOOCGeomInfo(Me, pAcObjID, pTransAct)
                                    ' An entity is inserted when it has no OOC info, or when it is
                                    ' a GIS geometry of another theme. Entities already in this
                                    ' theme, and non-GIS OOC entities such as annotations, are
                                    ' skipped.
                                    If pObj Is Nothing OrElse
                                        (pObj.OOCThemeID.ToString <> ThemeIDStr AndAlso pObj.IsGisGeom = True) Then

                                        Dim mOOCGeomInfoData As New OOCGeomInfo(Me)
                                        mOOCGeomInfoData.OOCObject = OOCConfigDataOOCObjDefault

                                        ' GIS-Theme
                                        pGeomThemeIDColl.Add(CType(ThemeIDStr, Integer))  'like INSERT

                                        'Try to write ExternalID to AutoCAD-Geom
                                        pGeomIDColl.Add(pAcObjID.Handle.Value)  'like INSERT

                                        'Get Points from GeomObj
                                        pGeomPointsColl.Add(OOCDrawFunc.getPointsFromEntity(TORTERIOAcTools.getEntityByObjectID(pTransAct, pAcObjID, Teigha.DatabaseServices.OpenMode.ForRead), Me.Tolerance))

                                        'Get OOCInfo from GeomObj
                                        pGeomAttributesColl.Add(mOOCGeomInfoData.OOCAttributes)

                                    Else
                                        'pObj.OOCThemeID.ToString = ThemeIDStr ( OOCObj nothing to do)
                                    End If
                                Else
                                    '----- Default-OOCObject aus Theme-Config für alle Objekte prüfen (InsertObj, DBText bei Import)
                                    'Let out ATT for Attributes replaced DBText
                                End If
                            End If
                        End If
                    Loop
                End If
            Else
                Call TORTERIOMessaging.MessageAdd2("Opening 'Modelspace.BlockTableRecord' failed", Err)
            End If

            ' The commit flag is pGeomIsInRepair, the same flag that enables the Erase calls
            ' above. So the erasures made in repair mode are kept, and in the normal pass this
            ' transaction is stopped with False.
            If Not pTransAct Is Nothing Then Me.AcadDocDB_TransActionStop(pTransAct, Me.pGeomIsInRepair)
        Else
            Call TORTERIOMessaging.MessageAdd2("Creating TransAction failed", Err)
        End If

        'Geometrie ins Kernel übertragen 
        'greifen auf Kernel zu (Kernel-Probleme werden vom Kernel angezeigt
        '-------------------------
        Dim pModifyEnable As Boolean = Me.pKernel.GeomModifyEnable
        Me.pKernel.GeomModifyEnable = GeomModifyEnable

        'Add GeomObjects into Kernel
        If pGeomIDColl.Count > 0 Then
            pRet = 0

            If ThemeIDStr.Length = 0 Then
                ' In collection mode, drawing and parent calculation in the kernel follow
                ' GeomModifyEnable for the geometry add.
                Me.pKernel.GeomDrawEnable = GeomModifyEnable
                Me.pKernel.GeomAdd_CalcParentEnable = GeomModifyEnable
                Me.pKernel.GeomModifyEnable = GeomModifyEnable
            End If

            pRet = Me.Kernel_GeomAdd(pGeomThemeIDColl, pGeomIDColl, pGeomPointsColl, pGeomAttributesColl, Nothing, Nothing, doRestoreAtts)
            
            Me.pKernel.GeomAdd_CalcParentEnable = True
            Me.pKernel.GeomDrawEnable = True

            Call TORTERIOAcConn.AcSendMessage("OOC-Objects transmitted to Kernel (finished): " & pRet, False, True, True)
        End If

        'Add Annotations into Kernel
        If pAnnoIDColl.Count > 0 Then
            pRet = 0

            If ThemeIDStr.Length = 0 Then
                ' Annotations in collection mode are added with drawing and parent calculation
                ' off, whatever GeomModifyEnable is.
                Me.pKernel.GeomDrawEnable = False
                Me.pKernel.GeomAdd_CalcParentEnable = False
                Me.pKernel.GeomModifyEnable = GeomModifyEnable
            End If

            'Call Add with kind of direct object transmit for Dop-Info        
            pRet = Me.Kernel_GeomAnnotationAdd(pAnnoThemeIDColl, pAnnoIDColl, pAnnoPointsColl, False)

            Me.pKernel.GeomAdd_CalcParentEnable = True
            Me.pKernel.GeomDrawEnable = True

            Call TORTERIOAcConn.AcSendMessage("OOC-Annotations transmitted to Kernel (finished): " & pRet, False, True, True)
        End If

        Me.pKernel.GeomModifyEnable = pModifyEnable

        TORTERIOAcConn.AcSendCommandPrompt()

        ' Only messages logged since pMsgLastID, taken at the start, are checked and shown. Older
        ' messages are not shown again.
        If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(pMsgLastID) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgLastID)
        End If

        On Error GoTo 0
    End Sub

    Friend Function OOCGeomToKernel_SingleGeomObject(ByRef ObjID As ObjectId, ByVal IsNew As Boolean, ByVal NewOOCObject As OOCConfigData.OOCObject, ByVal DeleteGisSourceObj As Boolean, Optional ByVal OOCAttsStr As String = "") As Integer
        'IsNew: NewOBject with Note from User in GISGUI and Button after Selection of Geometrie (no Attributes and OOCobject, but Theme is enf) --> Create ExternalID on CAD-Env
        'NewOOCObject: selected OOCOBject in CAD-Gui
        'otherwise from Kernel-FuncExe or from ExternalEvents --> Acad-Env is primary

        On Error GoTo 0

        Dim pRet As Integer = 0
        Dim pTransAct As Transaction = Me.AcadDocDB_TransActionAdd(True)
        ' The entity is opened read-only and only for the type check. forceOpenOnLockedLayer is
        ' True, so entities on locked layers are accepted.
        Dim pGeomObj As Entity = CType(pTransAct.GetObject(ObjID, OpenMode.ForRead, False, True), Entity)    'ForRead only for Proof of GeomType
        Dim pGeomType As String

        If IsNew = True Then

            ' The full type name is compared exactly, so subclasses of the listed entity types do
            ' not match.
            pGeomType = pGeomObj.GetType.ToString

            ' Check OK
            Dim pGeomTypeOK As Boolean = True

            'New Object to add must have OOCObject and Theme and Geomtype must fit Theme
            If NewOOCObject IsNot Nothing Then
                'Check with ExtID in AutoCAD-Env obj as Link to Kernel
                'Assign ExternalID for not 1:1 Elements
                Dim pInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ObjID, pTransAct)
                ' An entity that is already a GIS geometry of another theme is accepted only if
                ' the kernel already holds an object with this handle as external ID. Otherwise it
                ' counts as a theme type change and is rejected.
                If pInfo IsNot Nothing AndAlso
                    pInfo.IsGisGeom = True AndAlso
                    pInfo.OOCThemeID <> CType(NewOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID Then
                    'Prüfungen: geht Objekt als Element in andere Themen zu übertragen, Falls neuer Kernel-Call mit FuncExe als direkt-Executcommand o.ä.

                    'Check if there is an ExtID for DifferntOOCObject in Env (in Kernel Cache)
                    If Me.Kernel_GetObjectByExternalID(ObjID.Handle.Value) IsNot Nothing Then
                        '\\ Kopie zu anderem Element (neu anlegen)
                        ' primary external call via Kernel-FuncExe or ExernalEvent
                        ' ExtID already unique (all KernelCache-Objs with ExtID in CadEnv = OK)
                    Else
                        '\\ Theme - Type-Change (anypoint)
                        pGeomTypeOK = False
                    End If
                Else
                    'pInfo Nothing or NoGisGeom (no OOC-Info)

                    'NoOOCInfo in NOT new selected Object (distinct other Red-Marker)
                End If

                'Check OOCTheme Element-Type --> Geomtype must fit with Theme
                If pGeomTypeOK = True Then
                    'OOCObjects to Single Geoms
                    Dim pThemeTypeID As Long = CType(CType(NewOOCObject.OOCTheme.OOCDefThemeType, TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("ID"), Long)

                    Select Case pThemeTypeID
                        Case OOCConfigData.OOCBaseClass.GeomType.Point
                            If pGeomType <> GetType(DBPoint).ToString AndAlso
                            pGeomType <> GetType(BlockReference).ToString AndAlso
                            pGeomType <> GetType(DBText).ToString Then
                                pGeomTypeOK = False
                            End If
                        Case OOCConfigData.OOCBaseClass.GeomType.Line
                            If pGeomType <> GetType(Polyline).ToString AndAlso
                            pGeomType <> GetType(Polyline2d).ToString AndAlso
                            pGeomType <> GetType(Line).ToString AndAlso
                            pGeomType <> GetType(Circle).ToString Then
                                pGeomTypeOK = False
                            End If
                        Case OOCConfigData.OOCBaseClass.GeomType.LineClosed
                            If pGeomType <> GetType(Polyline).ToString AndAlso
                            pGeomType <> GetType(Polyline2d).ToString AndAlso
                            pGeomType <> GetType(Circle).ToString Then
                                pGeomTypeOK = False
                            Else
                                ' A closed-line theme also needs the curve to count as closed
                                ' within Tolerance. A result of 0 rejects it.
                                If TORTERIOAcTools.CurveClosedType(CType(pGeomObj, Curve), Me.Tolerance) = 0 Then
                                    pGeomTypeOK = False
                                End If
                            End If
                        ' Poly, PolyLine, PolyLineClosed and Anno themes never accept a new object
                        ' through this function.
                        Case OOCConfigData.OOCBaseClass.GeomType.Poly
                            pGeomTypeOK = False
                        Case OOCConfigData.OOCBaseClass.GeomType.PolyLine
                            pGeomTypeOK = False
                        Case OOCConfigData.OOCBaseClass.GeomType.PolyLineClosed
                            pGeomTypeOK = False
                        Case OOCConfigData.OOCBaseClass.GeomType.Anno
                            pGeomTypeOK = False
                    End Select

                    If pGeomTypeOK = False Then
                        TORTERIOAcConn.AcSendMessage("gewählte Geometrie nicht passend zu ThemenTyp (OOCTheme: '" & CType(NewOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).Name & "', Elementtyp: '" & pGeomType & "', Handle: '" & Hex(pGeomObj.Handle.Value) & "')", True, False)
                    End If
                End If
            Else
                TORTERIOMessaging.MessageAdd2("New Object to add to Kernel without OOCObject-Info")
                pGeomTypeOK = False
            End If

            'New Object to add into Kernel
            If pGeomTypeOK = True Then

                Dim pGeomInfoData As New OOCGeomInfo(Me)
                pGeomInfoData.OOCObject = NewOOCObject

                ' Points are read before the source entity may be erased and before the
                ' transaction ends.
                Dim pGeomPoints As OOCKernel.TORTERIOArray = OOCDrawFunc.getPointsFromEntity(pGeomObj, Me.Tolerance)

                Dim pGeomAttributesColl As Microsoft.VisualBasic.Collection
                pGeomAttributesColl = pGeomInfoData.OOCAttributes

                ' Einarbeiten der InputMask-Atts in OOCAttColl
                If pGeomAttributesColl IsNot Nothing AndAlso
                    pGeomAttributesColl.Count > 0 AndAlso
                    OOCAttsStr Is Nothing = False AndAlso OOCAttsStr.Length > 0 Then
                    'ATT_NAME: Value|||ATT_NAME: Value|||ATT_NAME: Value ... Split to Name, Value: Loop and Test on \\= or without = --> Eval Calc if necessary
                    'Situation: OOCEditFrame ist eingeblendet und gewährt kein Zugriff auf Geom im Oracle

                    Dim pAttsSplit() As String = Split(OOCAttsStr, "|||", , CompareMethod.Binary)

                    Dim pAtt As OOCKernel.TORTERIOAttribute
                    For Each pAtt In pGeomAttributesColl
                        ' For each attribute, the entries are scanned in order and the first entry
                        ' with a matching name wins. Names are compared in upper case. Entries
                        ' without ":" are skipped.
                        For Each aAttsSplitSingle As String In pAttsSplit
                            '"NAME: Wert" --> voherigen Split testen auf ":"
                            'ACHTUNG: Kommunikationsverlust zwischen inputMaskEinlesefunktion geht von Name: Wert todn und weg sind die 
                            'possible Traps/AttributeTest
                            '"\attF:30+\attB:20: Wert" --> voherigen Split testen auf ":"
                            If aAttsSplitSingle.IndexOf(":"c) >= 0 Then
                                Dim aAttNameSingle As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(aAttsSplitSingle, 0, ":").ToUpper
                                Dim aAttValueSingle As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(aAttsSplitSingle, 1, ":")
                                Dim aFormel As String

                                ' Auswerten Formeln nur, wenn "=" am Anfang steht
                                If aAttValueSingle.StartsWith("=") Then
                                    On Error Resume Next
                                    Err.Clear()
                                    aFormel = aAttValueSingle.Substring(1)
                                    aAttValueSingle = Me.Kernel_FormulaEval(aFormel,,, ,)
                                    If Err.Number <> 0 Then
                                        TORTERIOMessaging.MessageAdd2("Fehler bei Formelauswertung", Err.Description)
                                        ' When Err reports a failure, the attribute receives "???"
                                        ' instead of the formula text.
                                        aAttValueSingle = "???"
                                        Err.Clear()
                                    End If
                                    On Error GoTo 0
                                End If
                                'Übergabe in Wert für OOCAtt
                                If pAtt.Name.ToUpper = aAttNameSingle Then
                                    pAtt.Value = aAttValueSingle
                                    Exit For
                                End If
                            End If
                            'Case: ATT-Name selbst ist in CompObjectZeile = TEST, also keine weitere Verarbeitung, Name und Value bleiben(Drop-Syntax)
                        Next
                    Next
                End If

                ' Delete after Convert
                If DeleteGisSourceObj = True Then
                    ' The erase happens in the same transaction and is committed together with it
                    ' on the next line.
                    Call OOCGeomToKernel_deleteCadObject(pTransAct, ObjID)
                End If

                ' The CAD changes are committed before the kernel add. The new object is passed
                ' with external ID -1.
                Me.AcadDocDB_TransActionStop(pTransAct, True)

                ' ...und das Objekt einfügen
                If Me.Kernel_GeomAdd(CType(NewOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID, -1, pGeomPoints, pGeomAttributesColl) = 0 Then pRet = 1

                pGeomInfoData = Nothing
            Else
                'eingewählte Geometrie passt nicht zu ThemenTyp --> dann auch keine Übergabe aus Kernel -->Ende Kernel-Call (ohne TAtt-Value)
                Me.AcadDocDB_TransActionStop(pTransAct, False)
            End If
        Else    
            'Update Selected Objects in Kernel from Selected Better OOCObject
            'DiffMarker Aktuell or by Value (on Kernel-Side) for Color
            'SEL_OOCPoint hates to update Himself or from kernel AttributeEvent
            'primary internal Call 1Obj from DA:User_DB_PtrMouse
            Dim pGeomInfoData As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ObjID, pTransAct)
            If pGeomInfoData IsNot Nothing Then
                If pGeomInfoData.IsGisGeom = True OrElse
                    pGeomInfoData.IsDispGeom = True Then
                    If NewOOCObject IsNot Nothing AndAlso
                        CType(NewOOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID.ToString = pGeomInfoData.OOCThemeID.ToString Then
                        'OOCObject as Object with Theme for Switch
                        ' Set OOCObject via Update Copy to selected Object without OOC-Info
                        ' OOC-Info should be able to Copy Multipe-Linewise with kind of Save
                        pGeomInfoData.OOCAttributes = Nothing
                        pGeomInfoData.OOCObject = NewOOCObject

                        ' The OOC info is written to the entity first. The transaction is stopped
                        ' only on success, before the kernel receives the attributes.
                        If pGeomInfoData.setOOCGeomInfo_OOCInfoAll(pTransAct) = True Then
                            Me.AcadDocDB_TransActionStop(pTransAct, True)
                            'Transact must bestopped before
                            Call Me.Kernel_GeomModified_Attributes(CType(pGeomInfoData.OOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID, CLng("&h" & pGeomInfoData.GisGeomHandle), pGeomInfoData.OOCAttributes)     'GeomObjKernelAtts must set after Draw-Regen
                        Else
                            TORTERIOMessaging.MessageAdd2("Failed to Assign OOCData to Geometry")
                        End If
                    Else
                        'Update Attributes ExternalID in AutoCAD-Env from Current KernelOOC-Info
                        'Update Attributes from KernelOOCObj in AcadEnv (FAO Kernel-Send out of FuncExe (OOCGeomID_Set (GeomID, CompObjID))
                        ' !!!!!! OOC-Info must be able to Copy Multipe-Linewise with kind of Save
                        If NewOOCObject Is Nothing Then
                            '----- Update Attributes ExternalID in AutoCAD-Env from Current KernelOOC-Info
                            Me.AcadDocDB_TransActionStop(pTransAct, True)   '-->GIS_write_Handle isn't there until Transact is open
                            ' The result of Kernel_GeomAdd is read as follows: -1 means a
                            ' duplicate, 0 means success (this function then returns 1), and any
                            ' other value is a failure.
                            Dim pAddRet As Integer = Me.Kernel_GeomAdd(pGeomInfoData.OOCThemeID, pGeomInfoData.ExternalID, pGeomInfoData.KernelPointColl, pGeomInfoData.OOCAttributes)
                            If pAddRet <> -1 Then
                                If pAddRet = 0 Then
                                    pRet = 1
                                Else
                                    TORTERIOMessaging.MessageAdd2("Geometryimport into Kernel failed (2)", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Kernel)
                                End If
                            Else
                                TORTERIOMessaging.MessageAdd2("Geometryimport into Kernel failed (Duplicates) (2)", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Kernel)
                            End If
                        Else
                            'OOCInfoDifferntThemeID --> Update as Copy for SearchAttributes on AllObjects as Kind of New for each OOCTheme to Select PerObject as KernelInfo
                            'VL: Ausgabe Duplikat oder Old von Kernel-Merkliste von  OOCUseEvent_PrimaryEXternal zu OOCAttCollUpdate
                        End If
                    End If
                Else
                    If pGeomInfoData.IsGisAnno = True Then
                        'Kein Update von Annotations möglich in OOCUseEvent_GeomModified_Annotations (not existent)
                    End If
                End If
            Else
                'Objekte ohne OOC-Daten --> VL sollten nicht teil der Pointmoving-Selektions-Auswahl sein 
            End If
        End If

        ' This runs on every path, including paths that already stopped the transaction above. On
        ' those paths a second stop reaches the same transaction.
        If pTransAct IsNot Nothing Then Me.AcadDocDB_TransActionStop(pTransAct, False)
        OOCGeomToKernel_SingleGeomObject = pRet

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Only IsNew with both a theme and a kernel geometry does any work. The block is linked to the
    ''' geometry's ExternalID, the transaction is committed, and then the point and rotation go to
    ''' the kernel. Exceptions are swallowed and the result stays 0.
    ''' </summary>
    Friend Function OOCGeomToKernel_SingleAnnotationObj(ByVal Pnt As Teigha.Geometry.Point3d, ByVal Rot As Double, ByVal IsNew As Boolean, ByVal OOCTheme As OOCConfigData.OOCTheme, ByVal KernelGisGeom As OOCGeomBase) As Integer
        'No NewOOCObject/Atts --> only with Theme(IDStr) up to Kernel in Env. depending of primery access
        'primary internal Call in User_DB_EvotHandlerEntrye
        'primary external call

        Dim pRet As Integer = 0

        'New Anno
        If IsNew = True Then
            If OOCTheme IsNot Nothing AndAlso Not KernelGisGeom Is Nothing Then
                Dim pTransAct As Teigha.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)
                Dim pModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(pTransAct, AcadDoc.Database, OpenMode.ForWrite)

                Try
                    Dim pOOCGeomInfoAnno As OOCGeomInfo = OOCAnnotation_BlockCreate(pTransAct, pModelSpace, KernelGisGeom.ExternalID, Pnt, Rot, OOCTheme)
                    If pOOCGeomInfoAnno IsNot Nothing Then
                        Me.AcadDocDB_TransActionStop(pTransAct, True)
                        Dim pGeomData As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, Rot)
                        'Transmit New OOCInfoData of new Annotatio to Kernel
                        pRet = Me.Kernel_GeomAnnotationAdd(CType(OOCTheme, OOCConfigData.OOCBaseClass).ID, pOOCGeomInfoAnno.AcadEntExternalID, pGeomData)
                    End If
                Catch ex As Exception
                    'set Annotationmerker??
                End Try
                If Not pTransAct Is Nothing Then Me.AcadDocDB_TransActionStop(pTransAct, False)
            End If
        Else
            'Folie: nach DA nix zu tun (wird von ObjMod behandlet 
            'SEL_POINT hats in DA:User_DB_PtrMouse unter Createif Annottion anders behandelt (Modfiy) (keine Ahnung warum)
            'wichtig:, dass Layout gleich bleibt wie auch immer das aussieht    
        End If

        Return pRet
    End Function
    ''' <summary>
    ''' Returns the numeric handle of the new annotation block, or -1 when the theme has no element
    ''' at the point or anything throws.
    ''' </summary>
    Friend Function OOCGeomToKernel_SingleAnnotationObj(ByVal Pnt As Teigha.Geometry.Point3d, ByVal Rot As Double, ByVal OOCTheme As OOCConfigData.OOCTheme) As Long
        'ATTENTION: here is used by Kernel call with Return-Wert to get back the GeomID
        ' primary external call via Kernel-FuncExe or ExernalEvent
        Dim pRet As Long = -1

        If OOCTheme IsNot Nothing Then
            Dim pTransAct As Teigha.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)
            Dim pModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(pTransAct, AcadDoc.Database, OpenMode.ForWrite)
            Try
                Dim pPoint3dData As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z)
                ' The lookup point carries no rotation; Rot is used only for the block.
                Dim pPoint3dDataColl As OOCKernel.TORTERIOArray = Kernel_GetElementsByPoint(CType(OOCTheme, OOCConfigData.OOCBaseClass).ID, pPoint3dData)

                If pPoint3dDataColl IsNot Nothing AndAlso pPoint3dDataColl.Count > 0 Then
                    'Elemente im Kernel finden
                    Dim pOOCGeomInfoAnno As OOCGeomInfo = OOCAnnotation_BlockCreate(pTransAct, pModelSpace, CType(pPoint3dDataColl(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID, Pnt, Rot, OOCTheme)
                    If pOOCGeomInfoAnno IsNot Nothing Then
                        Me.AcadDocDB_TransActionStop(pTransAct, True)
                        ' GisAnnoHandle is a hex string, for example "2B" gives 43.
                        pRet = CType("&h" & pOOCGeomInfoAnno.GisAnnoHandle, Integer)
                    End If
                End If
            Catch ex As Exception
                pRet = -1
            End Try
            If Not pTransAct Is Nothing Then Me.AcadDocDB_TransActionStop(pTransAct, False)
        End If

        Return pRet
    End Function

End Class
End Namespace
