' Wraps one drawing entity that carries OOC extended entity data (XData) and caches what was read
' from it: the configuration object, its attributes, the display representation, the GIS and
' display handles, a scale list and move offsets. getOOCGeomInfo parses the XData sections, each
' headed by a registered application name, into a new instance. setOOCGeomInfo_OOCInfoAll and the
' shared setOOCGeomInfoSub_* functions write each section back, one application name per
' ResultBuffer, so that each write replaces only its own section. RegisterEEDAppNames has to
' register those names in the drawing's RegApp table before XData under them can be written. The
' save* functions measure how a display entity sits relative to its GIS counterpart, store that
' offset in XData and return a freshly read instance. AttChanged and AttChangedMultiple push
' attribute edits first into XData and then to the kernel connection.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCExChange
Imports Teigha.Runtime
Imports TORTERIO.TORTERIOAcadConn

Namespace OOCAcad
''' <summary>
''' An instance is either filled field by field after New or built by getOOCGeomInfo from an
''' entity's XData. Its GIS/display type, handles and offsets then decide which XData sections
''' setOOCGeomInfo_OOCInfoAll writes back.
''' </summary>
Public Class OOCGeomInfo
    Private pOOCKernelConnDoc As OOCKernelConnDoc
    Private pOOCObject As OOCConfigData.OOCObject
    Private pOOCTheme As OOCConfigData.OOCTheme
    ''' <summary>
    ''' The OOCObject setter keys main-object attributes as "TORTERIOKey_&lt;name&gt;". Sub-object
    ''' marker and attribute entries are added without a key, so Contains and Item by key only find
    ''' main-object attributes.
    ''' </summary>
    Private pOOCAttributes As Collection
    Private pOOCDispRep As OOCConfigData.OOCDispRep
    ''' <summary>
    ''' -1 means no display representation. The OOCDispRepID setter only accepts IDs that exist in
    ''' the configuration, so this field and pOOCDispRep always change together.
    ''' </summary>
    Private pOOCDispRepID As Integer
    ''' <summary>
    ''' -1 until set from DispRep XData. saveAnnoMoveVector uses it as a string key into the
    ''' object's draw function collection.
    ''' </summary>
    Private pOOCDispRepDrawFuncID As Integer
    Private pOOCDispRepIsNeighbourDepending As Boolean

    ''' <summary>
    ''' -1 means not yet known. The OOCThemeGeomType getter then fills it once from the theme's
    ''' DefThemeTypeVID.
    ''' </summary>
    Private pOOCThemeGeomType As Integer
    ''' <summary>
    ''' The values are distinct bits, so they could be combined. The Is* properties each test a
    ''' single bit with And. getOOCGeomInfo assigns one plain value per section it finds, and the
    ''' last matching section wins.
    ''' </summary>
    Public Enum OOCGisDispTypes
        [unknown] = 0
        [GIS_Geom] = 1
        [GIS_Annotation] = 2
        [DISP_Geom] = 4
        [DISP_Annotation] = 8
    End Enum
    Private pGisDispType As OOCGisDispTypes

    ''' <summary>
    ''' Hex handle string of the GIS geometry. It is empty until it is read from XData or derived by
    ''' the GisGeomHandle getter.
    ''' </summary>
    Private pGisGeomHandle As String
    ''' <summary>
    ''' Signals that parent handles are stored in the extension dictionary Xrecord. getOOCGeomInfo
    ''' and setOOCGeomInfo_OOCInfoAll only touch that Xrecord when this is True.
    ''' </summary>
    Private pDispRepBaseHandlesExists As Boolean
    ''' <summary>
    ''' Parent handles as one ";"-separated string, for example "1A;2B". This is the format the
    ''' Xrecord reader builds and the writer splits.
    ''' </summary>
    Private pDispRepBaseHandles As String
    ''' <summary>
    ''' Draw order of the display geometry. 50 is the default here, in New and in getOOCGeomInfo
    ''' when the XData has no 1070 value at that slot.
    ''' </summary>
    Private pDispRepDrawOrderFinal As Short = 50

    Private pGisAnnoHandle As String

    ''' <summary>
    ''' Normalized scale list. Empty means the entity is shown at every scale in getShowByScale.
    ''' </summary>
    Private pScalesToShow As String = ""

    ''' <summary>
    ''' Vector from the GIS annotation block's insertion point to the display annotation. It is
    ''' written as the two doubles after the DispRep ID in the GISAnno section.
    ''' </summary>
    Private pAnnoMoveX As Double
    Private pAnnoMoveY As Double
    ''' <summary>
    ''' Vector from the GIS point block's insertion point to the display symbol. It is written as
    ''' the first two doubles of the GISGeom section.
    ''' </summary>
    Private pSymbMoveX As Double
    Private pSymbMoveY As Double
    ''' <summary>
    ''' Offset of the symbol attribute. It is written as the last two doubles of the GISGeom
    ''' section.
    ''' </summary>
    Private pAttMoveX As Double
    Private pAttMoveY As Double
    ''' <summary>
    ''' Three offset pairs (0, 1, 2) for annotation attributes. They are written as the final six
    ''' doubles of the GISAnno section in the order X0, Y0, X1, Y1, X2, Y2.
    ''' </summary>
    Private pAttMoveX0 As Double
    Private pAttMoveY0 As Double
    Private pAttMoveX1 As Double
    Private pAttMoveY1 As Double
    Private pAttMoveX2 As Double
    Private pAttMoveY2 As Double

    ''' <summary>
    ''' Puts every field into its "not set" state: IDs at -1, type unknown, empty handles and
    ''' scales, draw order 50 and an empty attribute collection. The AttMove fields are not touched
    ''' and keep the Double default of 0.0.
    ''' </summary>
    Public Sub New(ByRef KernelConnDoc As OOCKernelConnDoc)
        pOOCKernelConnDoc = KernelConnDoc
        pOOCObject = Nothing
        pOOCDispRep = Nothing
        pOOCDispRepID = -1
        pOOCDispRepDrawFuncID = -1
        pOOCDispRepIsNeighbourDepending = False
        pOOCThemeGeomType = -1
        pGisDispType = OOCGisDispTypes.unknown
        pGisGeomHandle = ""
        pDispRepBaseHandlesExists = False
        pDispRepBaseHandles = ""
        pDispRepDrawOrderFinal = 50
        pGisAnnoHandle = ""

        pOOCAttributes = New Collection
        pScalesToShow = ""

        pAnnoMoveX = 0.0
        pAnnoMoveY = 0.0

        pSymbMoveX = 0.0
        pSymbMoveY = 0.0
    End Sub

    ''' <summary>
    ''' Drops the references this instance holds, with errors ignored. Assigning pAcadEnt goes
    ''' through its setter, so the stored handle value and type are reset as well. Afterwards
    ''' OOCAttributes and the kernel connection are Nothing, so members that use them return
    ''' defaults or fail.
    ''' </summary>
    Public Sub myFinalize()
        On Error Resume Next
        '-> 10.07.2009 no "End" for object release
        pAcadEnt = Nothing
        If pOOCAttributes IsNot Nothing Then
            pOOCAttributes.Clear()
            pOOCAttributes = Nothing
        End If
        pOOCObject = Nothing
        pOOCKernelConnDoc = Nothing
        On Error GoTo 0
    End Sub

#Region "Autocad Objekte"

#Region "Entity"

    Private ppAcadEnt As Entity = Nothing
    ''' <summary>
    ''' Handle value of the cached entity, kept separately so the entity can be reopened by handle
    ''' when the cached wrapper can no longer be read.
    ''' </summary>
    Private ppAcadEntExternalID As Int64 = -1
    ''' <summary>
    ''' Runtime type of the entity, recorded by the setter and only exposed through AcadEntType
    ''' while an entity is cached.
    ''' </summary>
    Private ppAcadEntType As System.Type = Nothing

    ''' <summary>
    ''' Returns the cached entity and tries to keep it usable. A wrapper that is disposed is
    ''' dropped. A wrapper whose handle cannot be read is reopened by its stored handle value.
    ''' Errors never leave this getter; they are only shown while a debugger is attached.
    ''' </summary>
    Private Property pAcadEnt() As Entity
        Get
            '02.09.2010 another approach
            Try
                If ppAcadEnt IsNot Nothing Then
                    If Not ppAcadEnt.IsDisposed Then
                        Dim pExtID As Int64 = -1
                        Try
                            ' Reading the handle serves as a probe. If it throws, the wrapper is
                            ' no longer readable and the Catch branch reopens the entity from the
                            ' database.
                            pExtID = ppAcadEnt.Handle.Value
                            ' Assigning through the setter refreshes the stored handle value and
                            ' type from the same entity.
                            pAcadEnt = ppAcadEnt
                        Catch ex As Exception
                            ' The running top transaction is used first, so the reopened entity
                            ' stays valid for as long as the caller's work lasts.
                            If TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.TopTransaction IsNot Nothing Then
                                Try
                                    ' GetObjectId(False, handle, 0) maps the stored handle value
                                    ' back to an ObjectId in the current document's database,
                                    ' which is then opened for read only.
                                    ppAcadEnt = CType(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.TopTransaction.GetObject(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.GetObjectId(False, New Teigha.DatabaseServices.Handle(ppAcadEntExternalID), 0), OpenMode.ForRead), Entity)
                                    pAcadEnt = ppAcadEnt
                                Catch ex2 As Exception
                                    ' On failure the old cached value is kept and returned.
                                    If Debugger.IsAttached Then MsgBox("Error accessing Ent while no transaction is active 1A")
                                End Try 'ignore
                            Else
                                ' This transaction is disposed right after reading, also when
                                ' reading fails, so the returned entity comes from a transaction
                                ' that is already closed.
                                Dim pTransact As Transaction = TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.StartTransaction()
                                Try
                                    ppAcadEnt = CType(pTransact.GetObject(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.GetObjectId(False, New Teigha.DatabaseServices.Handle(ppAcadEntExternalID), 0), OpenMode.ForRead), Entity)
                                    pAcadEnt = ppAcadEnt
                                Finally
                                    pTransact.Dispose()
                                End Try
                                pTransact = Nothing
                                If Debugger.IsAttached Then MsgBox("Error accessing Ent while no transaction is active 1B")
                            End If
                        End Try
                    Else
                        'Ent disposed/erased
                        ppAcadEnt = Nothing
                        ' The handle value is cleared too, so ExternalID and Key report -1 from
                        ' now on.
                        ppAcadEntExternalID = -1
                    End If
                End If
            Catch ex As Exception
                If Debugger.IsAttached Then MsgBox("Error accessing Ent while no transaction is active 1C")
            End Try
            ' May return Nothing when nothing is cached or the entity was disposed.
            Return ppAcadEnt
        End Get
        Set(ByVal value As Entity)
            ' Nothing clears the entity, the handle value and the type together, which is how
            ' myFinalize releases the entity.
            If value Is Nothing Then
                ppAcadEnt = Nothing
                ppAcadEntExternalID = -1
                ppAcadEntType = Nothing
            ElseIf value.IsErased Then
                Try
                    ' For an erased entity a Clone copy is stored instead of the object itself.
                    ' The handle value and type still come from the original, so a later reopen by
                    ' handle targets the original entity.
                    ppAcadEnt = CType(value.Clone, Entity)
                    ppAcadEntExternalID = value.Handle.Value
                    ppAcadEntType = value.GetType
                Catch ex As Exception
                    'ignorieren
                End Try
            Else
                ' A live entity is stored by reference. Any error while reading its handle leaves
                ' whatever was assigned up to that point.
                Try
                    ppAcadEnt = value
                    ppAcadEntExternalID = value.Handle.Value
                    ppAcadEntType = value.GetType
                Catch ex As Exception
                    'ignorieren
                End Try
            End If
        End Set
    End Property

    Private ReadOnly Property pAcadEntExternalID() As Int64
        Get
            Return ppAcadEntExternalID
        End Get
    End Property
    ''' <summary>
    ''' -1 whenever no entity is cached, even if a handle value is still stored.
    ''' </summary>
    Public ReadOnly Property ExternalID() As Int64
        Get
            ExternalID = -1
            If ppAcadEnt IsNot Nothing Then
                ExternalID = ppAcadEntExternalID
            End If
        End Get
    End Property
    ''' <summary>
    ''' Decimal form of ExternalID: handle value 47 (hex 2F) gives "47". Every instance without an
    ''' entity gets "-1", so the key is only unique among instances that hold an entity.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Key = CStr(ExternalID)
        End Get
    End Property
    Public Property AcadEnt() As Entity
        Get
            Return pAcadEnt
        End Get
        Set(ByVal value As Entity)
            pAcadEnt = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike ExternalID, returns the stored handle value without checking whether an entity is
    ''' cached.
    ''' </summary>
    Public ReadOnly Property AcadEntExternalID() As Int64
        Get
            Return pAcadEntExternalID
        End Get
    End Property
    Public ReadOnly Property AcadEntType() As System.Type
        Get
            AcadEntType = Nothing
            If ppAcadEnt IsNot Nothing Then
                AcadEntType = ppAcadEntType
            End If
        End Get
    End Property
    ''' <summary>
    ''' Recomputed on each read from the entity with this handle value in the kernel connection's
    ''' database, using the kernel tolerance. On any error the property returns Nothing.
    ''' AttChangedMultiple uses item 0 as the point for its element lookup.
    ''' </summary>
    Public ReadOnly Property KernelPointColl() As TORTERIOArray
        Get
            On Error Resume Next
            KernelPointColl = OOCDrawFunc.getPointsFromEntity(pOOCKernelConnDoc.AcadDocDB, pAcadEntExternalID, pOOCKernelConnDoc.Tolerance)
            On Error GoTo 0
        End Get
    End Property
#End Region

#End Region

#Region "OOCKernel"

#Region "OOCConfig"

    ''' <summary>
    ''' On assignment, the attributes are rebuilt from the configuration. Values from the old
    ''' collection are kept where the key TORTERIOKey_&lt;name&gt; matches, and configured defaults
    ''' fill the rest. Errors are passed over, so a failure can leave the collection only partly
    ''' rebuilt.
    ''' </summary>
    Public Property OOCObject() As OOCConfigData.OOCObject
        Get
            Return pOOCObject
        End Get
        Set(ByVal value As OOCConfigData.OOCObject)
            ' Resume Next skips only the failing statement, which is why the doc comment above
            ' warns about a partly rebuilt collection.
            On Error Resume Next
            pOOCObject = value
            '24.05.2010 new
            If pOOCObject IsNot Nothing Then
                'Hauptobject

                'Attributes neu
                Dim myOOCAttributeColl As New Collection
                ' OOCAttributes still returns the old collection inside this loop because
                ' pOOCAttributes is only replaced after it. That is what lets old values carry
                ' over by key.
                If pOOCObject.OOCAttributeColl(False) IsNot Nothing AndAlso pOOCObject.OOCAttributeColl(False).Count > 0 Then
                    For Each OOCAttribute As OOCObjectAttribute In pOOCObject.OOCAttributeColl(False)
                        'nur Hauptobjektattribute

                        Dim nAttrib As TORTERIOAttribute = Nothing
                        'Wert nur vom alten Attribut übernehmen, wenn key gleich:
                        If OOCAttributes IsNot Nothing AndAlso OOCAttributes.Contains("TORTERIOKey_" & OOCAttribute.Item("Name").ToString) Then nAttrib = CType(OOCAttributes("TORTERIOKey_" & OOCAttribute.Item("Name").ToString), TORTERIOAttribute)
                        If nAttrib IsNot Nothing Then
                            myOOCAttributeColl.Add(nAttrib, nAttrib.Key)
                        Else
                            myOOCAttributeColl.Add(New TORTERIOAttribute(OOCAttribute.Item("Name").ToString, OOCAttribute.Item("ValDefault").ToString), "TORTERIOKey_" & OOCAttribute.Item("Name").ToString)
                        End If
                        nAttrib = Nothing
                    Next OOCAttribute
                End If

                ' Keeps the object's ID as an attribute. It is added only when no attribute with
                ' that key came from the configuration loop.
                Dim mAttrib As New TORTERIOAttribute("OOCObjectID", pOOCObject.ID.ToString)
                If Not myOOCAttributeColl.Contains(mAttrib.Key) Then myOOCAttributeColl.Add(Key:=mAttrib.Key, Item:=mAttrib)
                pOOCAttributes = myOOCAttributeColl

                'Neue Attributes- SubObjekte 
                If pOOCObject.OOCSubObjects IsNot Nothing AndAlso pOOCObject.OOCSubObjects.Count > 0 Then

                    ' Old sub-object entries are recognised by the SubObjPrefix name prefix. The
                    ' loop runs backwards so that Remove(i) does not shift the indexes still to be
                    ' visited.
                    If OOCAttributes Is Nothing Then
                        OOCAttributes = New Collection
                    Else
                        Dim lCount As Integer = OOCAttributes.Count
                        For i As Integer = lCount To 1 Step -1
                            Dim curAttrib As TORTERIOAttribute = CType(OOCAttributes.Item(i), TORTERIOAttribute)
                            If curAttrib.Name.StartsWith(OOCGeomInfo.SubObjPrefix) Then
                                'Attribute zu SubObjekte entfernen
                                OOCAttributes.Remove(i)
                            End If
                        Next i
                    End If

                    ' For each sub-object, a marker named "OOCSubObj||||<id>" with an empty value
                    ' is added, followed by one entry "OOCSubObj||||<id>||||<name>" per attribute
                    ' with its default. Example: sub-object 12 with attribute Depth defaulting to
                    ' "0" yields "OOCSubObj||||12"="" and "OOCSubObj||||12||||Depth"="0".
                    ' Sub-object values are always reset to defaults here. This is the layout
                    ' setOOCGeomInfoSub_Attributes writes and getOOCGeomInfo parses.
                    For Each tmpSubObj As OOCConfigData.OOCObject In pOOCObject.OOCSubObjects
                        Dim tmpSubObjAttribName As String = SubObjPrefix & SubObjSep & tmpSubObj.ID.ToString
                        OOCAttributes.Add(New TORTERIOAttribute(tmpSubObjAttribName, ""))

                        'Attribut-SubObjekt neu
                        If tmpSubObj.OOCAttributeColl(False) IsNot Nothing AndAlso tmpSubObj.OOCAttributeColl(False).Count > 0 Then
                            For Each OOCAttribute As OOCObjectAttribute In tmpSubObj.OOCAttributeColl(False)
                                OOCAttributes.Add(New TORTERIOAttribute(tmpSubObjAttribName & SubObjSep & OOCAttribute.Item("Name").ToString, OOCAttribute.Item("ValDefault").ToString))
                            Next OOCAttribute
                        End If

                    Next tmpSubObj
                End If
            End If
            On Error GoTo 0
        End Set
    End Property
    ''' <summary>
    ''' -1 when no configuration object is assigned.
    ''' </summary>
    Public ReadOnly Property OOCObjectID() As Integer
        Get
            If pOOCObject IsNot Nothing Then
                OOCObjectID = pOOCObject.ID
            Else : OOCObjectID = -1
            End If
        End Get
    End Property
    ''' <summary>
    ''' The theme is taken from the object on first access and then cached. Reassigning OOCObject
    ''' later does not refresh it.
    ''' </summary>
    Public ReadOnly Property OOCTheme() As OOCConfigData.OOCTheme
        Get
            If pOOCTheme Is Nothing AndAlso pOOCObject IsNot Nothing Then pOOCTheme = pOOCObject.OOCTheme
            Return pOOCTheme
        End Get
    End Property
    ''' <summary>
    ''' Without a theme this returns "" and posts a core error message instead of throwing.
    ''' </summary>
    Public ReadOnly Property OOCThemeName() As String
        Get
            On Error Resume Next
            If OOCTheme IsNot Nothing Then
                OOCThemeName = OOCTheme.Name
            Else
                OOCThemeName = ""
                TORTERIOMessaging.MessageAdd2("Kein Thema definiert, um Themenname anzufragen" & vbCrLf & _
                    "Zeichnung/bearbeitetes Objekt war möglicherweise mit anderer OoC-Konfiguration/-Verordnung bereits 'in Kontakt'", Nothing, CType(An.Core + An.Error, TORTERIOTools.TORTERIOMessaging.MsgTypes))
            End If
            On Error GoTo 0
        End Get
    End Property
    ''' <summary>
    ''' Without a theme this returns -1 and posts the same core error message.
    ''' </summary>
    Public ReadOnly Property OOCThemeID() As Integer
        Get
            If OOCTheme IsNot Nothing Then
                OOCThemeID = OOCTheme.ID
            Else
                OOCThemeID = -1
                TORTERIOMessaging.MessageAdd2("Kein Thema definiert, um ThemenID anzufragen" & vbCrLf & _
                    "Zeichnung/bearbeitetes Objekt war möglicherweise mit anderer OoC-Konfiguration/-Verordnung bereits 'in Kontakt'", Nothing, CType(An.Core + An.Error, TORTERIOTools.TORTERIOMessaging.MsgTypes))
            End If
        End Get
    End Property
#End Region

#End Region

    ''' <summary>
    ''' The setter replaces the collection as a whole. Unlike the OOCObject setter, it does no
    ''' rebuild or merge with configured defaults.
    ''' </summary>
    Public Property OOCAttributes() As Collection
        Get
            Return pOOCAttributes
        End Get
        Set(ByVal value As Collection)
            pOOCAttributes = value
        End Set
    End Property
    Public Property OOCDispRepID() As Integer
        Get
            Return pOOCDispRepID
        End Get
        Set(ByVal value As Integer)
            ' Only IDs of 0 or more that exist as string keys in the configured DispRep collection
            ' are taken. Anything else is ignored and the previous ID stays. Example: XData
            ' holding 7 while the configuration has no "7" leaves the ID at -1.
            If value >= 0 AndAlso OOC_UiMain.OOCConfigData.OOCDispRepColl.Contains(CStr(value)) Then
                pOOCDispRepID = value
                pOOCDispRep = TryCast(OOC_UiMain.OOCConfigData.OOCDispRepColl.Item(CStr(value)), OOCConfigData.OOCDispRep)
            End If
        End Set
    End Property

    Public Property OOCThemeGeomType() As Integer
        Get
            ' Lazy default: while the value is still -1, the theme's DefThemeTypeVID is taken. An
            ' explicit assignment (also of -1) resets that.
            If pOOCThemeGeomType = -1 AndAlso OOCTheme IsNot Nothing Then pOOCThemeGeomType = OOCTheme.DefThemeTypeVID
            Return pOOCThemeGeomType
        End Get
        Set(ByVal value As Integer)
            pOOCThemeGeomType = value
        End Set
    End Property
    Public Property OOCGisDispType() As OOCGisDispTypes
        Get
            Return pGisDispType
        End Get
        Set(ByVal value As OOCGisDispTypes)
            pGisDispType = value
        End Set
    End Property

#Region "GISGeometrie"
    ''' <summary>
    ''' An empty handle is derived on read, but only for GIS geometry: the own entity's handle as
    ''' hex, so handle value 47 gives "2F". When ExternalID is zero or less, the hex of that value
    ''' is cached instead. Once the field is non-empty it is kept until it is assigned again.
    ''' </summary>
    Public Property GisGeomHandle() As String
        Get
            '02.09.2010 dispose-check
            'adaption for Geomobject 
            If pGisGeomHandle.Length = 0 Then
                If IsGisGeom Then
                    If ExternalID <= 0 Then
                        pGisGeomHandle = Hex(ExternalID)
                    ElseIf AcadEnt IsNot Nothing Then
                        pGisGeomHandle = Hex(AcadEnt.Handle.Value)
                    End If
                End If
            End If
            Return pGisGeomHandle
        End Get
        Set(ByVal value As String)
            pGisGeomHandle = value
        End Set
    End Property
    Public Property DispRepBaseHandlesExists() As Boolean
        Get
            Return pDispRepBaseHandlesExists
        End Get
        Set(ByVal value As Boolean)
            pDispRepBaseHandlesExists = value
        End Set
    End Property
    ''' <summary>
    ''' A ";"-separated list of hex handles. The setter sets the Exists flag only when something
    ''' other than ";" and spaces remains. For example "1A;2B" sets it, while ";;" leaves the flag
    ''' as it was. Nothing clears both the list and the flag.
    ''' </summary>
    Public Property DispRepBaseHandles() As String
        Get
            Return pDispRepBaseHandles
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                pDispRepBaseHandles = value
                If value.Replace(";", "").Trim.Length > 0 Then pDispRepBaseHandlesExists = True
            Else : pDispRepBaseHandles = "" : pDispRepBaseHandlesExists = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Written as a 16-bit (1070) value in the DispRep section. That is why it is a Short.
    ''' </summary>
    Public Property DispRepDrawOrderFinal() As Short
        Get
            Return pDispRepDrawOrderFinal
        End Get
        Set(ByVal value As Short)
            pDispRepDrawOrderFinal = value
        End Set
    End Property
    ''' <summary>
    ''' Written as the fourth value of the DispRep section. saveAnnoMoveVector uses it to find the
    ''' draw function whose configured rotation is subtracted.
    ''' </summary>
    Public Property OOCDispRepDrawFuncID() As Integer
        Get
            Return pOOCDispRepDrawFuncID
        End Get
        Set(ByVal value As Integer)
            pOOCDispRepDrawFuncID = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as 1 or 0 (1070) after the draw function ID in the DispRep section.
    ''' </summary>
    Public Property OOCDispRepIsNeighbourDepending() As Boolean
        Get
            Return pOOCDispRepIsNeighbourDepending
        End Get
        Set(ByVal value As Boolean)
            pOOCDispRepIsNeighbourDepending = value
        End Set
    End Property
#End Region

#Region "GISAnnotation"
    ''' <summary>
    ''' Same lazy rule as GisGeomHandle, but only for GIS annotations. The own entity's hex handle
    ''' becomes the annotation handle.
    ''' </summary>
    Public Property GisAnnoHandle() As String
        Get
            '02.09.2010 dispose-check
            'adaption for Geomobject 
            If pGisAnnoHandle.Length = 0 Then
                If IsGisAnno Then
                    If ExternalID <= 0 Then
                        'Annotation
                        pGisAnnoHandle = Hex(ExternalID)
                    ElseIf AcadEnt IsNot Nothing Then
                        pGisAnnoHandle = Hex(AcadEnt.Handle.Value)
                    End If
                End If
            End If
            Return pGisAnnoHandle
        End Get
        Set(ByVal value As String)
            pGisAnnoHandle = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The setter normalizes the text: it trims, turns ";" into "," and removes spaces. For example
    ''' "500; 1000 - 2000" becomes "500,1000-2000", the form getShowByScale splits. Nothing becomes
    ''' "".
    ''' </summary>
    Public Property ScalesToShow() As String
        Get
            Return pScalesToShow
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                pScalesToShow = value.Trim.Replace(";", ",").Replace(" ", "")
            Else : pScalesToShow = ""
            End If
        End Set
    End Property

#Region "Verschiebevektoren"
    ''' <summary>
    ''' These offsets are only stored. The save functions compute new vectors themselves and do not
    ''' write the result back into this instance.
    ''' </summary>
    Public Property AnnoMoveX() As Double
        Get
            Return pAnnoMoveX
        End Get
        Set(ByVal value As Double)
            pAnnoMoveX = value
        End Set
    End Property
    Public Property AnnoMoveY() As Double
        Get
            Return pAnnoMoveY
        End Get
        Set(ByVal value As Double)
            pAnnoMoveY = value
        End Set
    End Property
    Public Property SymbMoveX() As Double
        Get
            Return pSymbMoveX
        End Get
        Set(ByVal value As Double)
            pSymbMoveX = value
        End Set
    End Property
    Public Property SymbMoveY() As Double
        Get
            Return pSymbMoveY
        End Get
        Set(ByVal value As Double)
            pSymbMoveY = value
        End Set
    End Property
#Region "Symbolattribut"
    ''' <summary>
    ''' Symbol attribute offset. It is read from GISGeom XData only when both values are present,
    ''' otherwise it is set to 0.
    ''' </summary>
    Public Property AttMoveX() As Double
        Get
            Return pAttMoveX
        End Get
        Set(ByVal value As Double)
            pAttMoveX = value
        End Set
    End Property
    Public Property AttMoveY() As Double
        Get
            Return pAttMoveY
        End Get
        Set(ByVal value As Double)
            pAttMoveY = value
        End Set
    End Property
#End Region
#Region "Annotationsattribute"
    ''' <summary>
    ''' First of the six annotation attribute offsets. getOOCGeomInfo only sets them when the
    ''' GISAnno section is long enough to hold all six.
    ''' </summary>
    Public Property AttMoveX0() As Double
        Get
            Return pAttMoveX0
        End Get
        Set(ByVal value As Double)
            pAttMoveX0 = value
        End Set
    End Property
    Public Property AttMoveY0() As Double
        Get
            Return pAttMoveY0
        End Get
        Set(ByVal value As Double)
            pAttMoveY0 = value
        End Set
    End Property
    Public Property AttMoveX1() As Double
        Get
            Return pAttMoveX1
        End Get
        Set(ByVal value As Double)
            pAttMoveX1 = value
        End Set
    End Property
    Public Property AttMoveY1() As Double
        Get
            Return pAttMoveY1
        End Get
        Set(ByVal value As Double)
            pAttMoveY1 = value
        End Set
    End Property
    Public Property AttMoveX2() As Double
        Get
            Return pAttMoveX2
        End Get
        Set(ByVal value As Double)
            pAttMoveX2 = value
        End Set
    End Property
    Public Property AttMoveY2() As Double
        Get
            Return pAttMoveY2
        End Get
        Set(ByVal value As Double)
            pAttMoveY2 = value
        End Set
    End Property
    ''' <summary>
    ''' True when at least one of the six annotation attribute offsets is non-zero. The chained
    ''' checks stop testing once one has matched.
    ''' </summary>
    Public ReadOnly Property AttMoveAnnoExists() As Boolean
        Get
            AttMoveAnnoExists = False
            If Not AttMoveAnnoExists AndAlso pAttMoveX0 <> 0.0 Then AttMoveAnnoExists = True
            If Not AttMoveAnnoExists AndAlso pAttMoveY0 <> 0.0 Then AttMoveAnnoExists = True
            If Not AttMoveAnnoExists AndAlso pAttMoveX1 <> 0.0 Then AttMoveAnnoExists = True
            If Not AttMoveAnnoExists AndAlso pAttMoveY1 <> 0.0 Then AttMoveAnnoExists = True
            If Not AttMoveAnnoExists AndAlso pAttMoveX2 <> 0.0 Then AttMoveAnnoExists = True
            If Not AttMoveAnnoExists AndAlso pAttMoveY2 <> 0.0 Then AttMoveAnnoExists = True
        End Get
    End Property
#End Region

#End Region

#Region "Prüffunktionen"
    ''' <summary>
    ''' Bit test. For example, a type of GIS_Annotation (2) And GIS_Geom (1) gives 0, so the result
    ''' is False.
    ''' </summary>
    Public ReadOnly Property IsGisGeom() As Boolean
        Get
            Return (pGisDispType And OOCGisDispTypes.GIS_Geom) = OOCGisDispTypes.GIS_Geom
        End Get
    End Property
    Public ReadOnly Property IsGisAnno() As Boolean
        Get
            Return (pGisDispType And OOCGisDispTypes.GIS_Annotation) = OOCGisDispTypes.GIS_Annotation
        End Get
    End Property
    Public ReadOnly Property IsDispGeom() As Boolean
        Get
            Return (pGisDispType And OOCGisDispTypes.DISP_Geom) = OOCGisDispTypes.DISP_Geom
        End Get
    End Property
    Public ReadOnly Property IsDispAnno() As Boolean
        Get
            Return (pGisDispType And OOCGisDispTypes.DISP_Annotation) = OOCGisDispTypes.DISP_Annotation
        End Get
    End Property
#End Region

#Region "qualifizierte Functionen"

    ''' <summary>
    ''' For a GIS annotation: opens its block for write by GisAnnoHandle inside a kernel
    ''' transaction, rewrites the GISAnno section with this instance's offsets, scale list and
    ''' attribute offsets, and returns an instance re-read from the block. When this is not an
    ''' annotation, or when anything fails, the result is Nothing and the transaction is stopped
    ''' with False.
    ''' </summary>
    Public Function saveScalesToShow() As OOCGeomInfo
        saveScalesToShow = Nothing
        If IsGisAnno Then
            Dim trAct As Transaction = Nothing
            Try
                trAct = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)
                'Anno updaten (MoveVektoren und Massstäbe )
                Dim bRef As BlockReference
                If IsGisAnno Then
                    '29.06.2010 now pOOCKernelConnDoc.AcadDocDB
                    bRef = CType(TORTERIOAcTools.getObjectByHandle(trAct, pOOCKernelConnDoc.AcadDocDB, GisAnnoHandle, OpenMode.ForWrite), BlockReference)
                    setOOCGeomInfoSub_GISAnnotation(CType(bRef, DBObject), Hex(bRef.Handle.Value), OOCDispRepID, AnnoMoveX, AnnoMoveY, ScalesToShow, AttMoveX0, AttMoveY0, AttMoveX1, AttMoveY1, AttMoveX2, AttMoveY2)
                    ' The re-read uses the same transaction, so it sees the XData that was just
                    ' written.
                    saveScalesToShow = getOOCGeomInfo(pOOCKernelConnDoc, bRef.ObjectId, trAct)
                ElseIf OOCThemeGeomType = TORTERIOTypeDescVIDBase.DefThemeGeomTyp.Point Then

                    '29.06.2010 now pOOCKernelConnDoc.AcadDocDB
                    Dim ent As Entity = CType(TORTERIOAcTools.getObjectByHandle(trAct, pOOCKernelConnDoc.AcadDocDB, GisGeomHandle, OpenMode.ForWrite), Entity)
                    setOOCGeomInfoSub_GISGeom(CType(ent, DBObject), Hex(ent.Handle.Value), SymbMoveX, SymbMoveY, ScalesToShow, AttMoveX, AttMoveY)
                    saveScalesToShow = getOOCGeomInfo(pOOCKernelConnDoc, ent.ObjectId, trAct)
                End If
                ' Stopping with True only after the write and the re-read means a failure in
                ' either skips this call.
                pOOCKernelConnDoc.AcadDocDB_TransActionStop(trAct, True)
            Catch ex As Exception
                If trAct IsNot Nothing Then pOOCKernelConnDoc.AcadDocDB_TransActionStop(trAct, False)
            Finally
                trAct = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Processes all infos in one transaction. Annotations rewrite their GISAnno section.
    ''' Point-theme geometries rewrite their GISGeom section. Other infos are skipped. The result is
    ''' the instance re-read for the last item written. An exception on any item stops the shared
    ''' transaction with False instead of True.
    ''' </summary>
    Public Shared Function saveScalesToShow(ByRef KernelConnDoc As OOCKernelConnDoc, ByRef GeomInfos As Collection) As OOCGeomInfo
        saveScalesToShow = Nothing
        Dim trAct As Transaction = Nothing
        Try
            trAct = KernelConnDoc.AcadDocDB_TransActionAdd(True)
            For Each GeomInfo As OOCGeomInfo In GeomInfos
                Dim bRef As BlockReference
                If GeomInfo.IsGisAnno Then
                    'Anno updaten (MoveVektoren und Massstäbe )
                    '29.06.2010 now KernelConnDoc.AcadDocDB
                    bRef = CType(TORTERIOAcTools.getObjectByHandle(trAct, KernelConnDoc.AcadDocDB, GeomInfo.GisAnnoHandle, OpenMode.ForWrite), BlockReference)
                    setOOCGeomInfoSub_GISAnnotation(CType(bRef, DBObject), Hex(bRef.Handle.Value), GeomInfo.OOCDispRepID, GeomInfo.AnnoMoveX, GeomInfo.AnnoMoveY, GeomInfo.ScalesToShow, GeomInfo.AttMoveX0, GeomInfo.AttMoveY0, GeomInfo.AttMoveX1, GeomInfo.AttMoveY1, GeomInfo.AttMoveX2, GeomInfo.AttMoveY2)
                    saveScalesToShow = getOOCGeomInfo(KernelConnDoc, bRef.ObjectId, trAct)
                ElseIf GeomInfo.OOCThemeGeomType = TORTERIOTypeDescVIDBase.DefThemeGeomTyp.Point Then
                    'Geomobjekt updaten
                    '29.06.2010 now KernelConnDoc.AcadDocDB
                    Dim ent As Entity = CType(TORTERIOAcTools.getObjectByHandle(trAct, KernelConnDoc.AcadDocDB, GeomInfo.GisGeomHandle, OpenMode.ForWrite), Entity)
                    setOOCGeomInfoSub_GISGeom(CType(ent, DBObject), Hex(ent.Handle.Value), GeomInfo.SymbMoveX, GeomInfo.SymbMoveY, GeomInfo.ScalesToShow, GeomInfo.AttMoveX, GeomInfo.AttMoveY)
                    saveScalesToShow = getOOCGeomInfo(KernelConnDoc, ent.ObjectId, trAct)
                End If
            Next GeomInfo
            KernelConnDoc.AcadDocDB_TransActionStop(trAct, True)
        Catch ex As Exception
            If trAct IsNot Nothing Then KernelConnDoc.AcadDocDB_TransActionStop(trAct, False)
        Finally
            trAct = Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when the current scale is listed or the list is empty. Entries are single values or
    ''' inclusive "from-to" ranges, read with Val. Example with "500,1000-2000": 1500 falls in the
    ''' range and gives True, 750 gives False. "ALL" accepts every scale except -99. With -99 the
    ''' list is parsed normally, and there an "ALL" entry reads as Val 0.
    ''' </summary>
    Public Function getShowByScale(ByVal CurrentScale As Double) As Boolean
        getShowByScale = True
        Dim ScaleListe As String = ScalesToShow.Trim.ToUpper
        If ScaleListe.Length = 0 OrElse (ScaleListe.IndexOf("ALL") >= 0 AndAlso CurrentScale <> -99.0) Then
            getShowByScale = True
        Else
            getShowByScale = False
            Dim Scales() As String = ScaleListe.Split(","c)
            For Each edit As String In Scales
                If edit.Trim.Length > 0 Then
                    If edit.IndexOf("-"c) >= 0 Then
                        Dim edits() As String = edit.Split("-"c)
                        ' Only the first two parts of a dash-split entry are used as the lower and
                        ' upper bound.
                        If Val(edits(0)) <= CurrentScale AndAlso Val(edits(1)) >= CurrentScale Then
                            getShowByScale = True
                            Exit For
                        End If
                    Else
                        If Val(edit) = CurrentScale Then
                            getShowByScale = True
                            Exit For
                        End If
                    End If 'range logic
                End If 'sensible Edit?
            Next edit
        End If
    End Function
    ''' <summary>
    ''' True as soon as one of the active scales is shown. An empty list gives False, even though an
    ''' empty ScalesToShow would show at any single scale.
    ''' </summary>
    Public Function getShowByScale(ByVal ActiveScales As List(Of Double)) As Boolean
        getShowByScale = False
        For Each CurrentScale As Double In ActiveScales
            If getShowByScale(CurrentScale) Then
                getShowByScale = True
                Exit For
            End If
        Next CurrentScale
    End Function

    ''' <summary>
    ''' Applies only to a display annotation that has a GIS annotation handle. It reads the position
    ''' and rotation of this display entity, opens the GIS annotation block, turns the block to the
    ''' display rotation minus the configured rotation, and stores the vector from the block's
    ''' insertion point to the display position as AnnoMoveX/Y in the block's GISAnno section. It
    ''' returns the instance re-read from the GIS block, not this one.
    ''' </summary>
    Public Function saveAnnoMoveVector() As OOCGeomInfo
        Dim fEnt_P As Point3d = New Point3d
        Dim fEnt_R As Double = 0.0
        Dim fEntExists As Boolean = True
        Dim lOOCRotation As Double = 0.0
        saveAnnoMoveVector = Nothing
        If GisAnnoHandle.Length > 0 AndAlso IsDispAnno Then
            Try
                ' The configured rotation comes from this object's draw function with
                ' pOOCDispRepDrawFuncID. When no object, function or property set is found, the
                ' error is ignored and 0 is used.
                Dim OOCObjDrawFuncA As OOCConfigData.OOCObjectDrawFuncPropA = CType(pOOCObject.OOCDrawFuncColl.Item(pOOCDispRepDrawFuncID.ToString), OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA
                If OOCObjDrawFuncA IsNot Nothing Then lOOCRotation = OOCObjDrawFuncA.RotationRad
            Catch ex As Exception 'ignorieren
            End Try
            'Vergleichsvektor START bestimmen 
            Using trAct As Transaction = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)
                ' The display entity is opened read-only by its own handle value. This first
                ' transaction only reads and is stopped with False.
                Dim EntCopy As Entity = CType(TORTERIOAcTools.getObjectByHandle(trAct, pOOCKernelConnDoc.AcadDocDB, AcadEntExternalID, OpenMode.ForRead), Entity)
                If TypeOf (EntCopy) Is BlockReference Then
                    fEnt_P = CType(EntCopy, BlockReference).Position
                    fEnt_R = CType(EntCopy, BlockReference).Rotation - lOOCRotation
                ElseIf TypeOf (EntCopy) Is DBText Then
                    Dim ent As DBText = CType(EntCopy, DBText)
                    ' Base-line text that is left, aligned or fitted is placed by Position. Other
                    ' justifications are placed by AlignmentPoint, so that point is taken as the
                    ' reference.
                    If (ent.VerticalMode = TextVerticalMode.TextBase) AndAlso (ent.HorizontalMode = TextHorizontalMode.TextLeft Or ent.HorizontalMode = TextHorizontalMode.TextAlign Or ent.HorizontalMode = TextHorizontalMode.TextFit) Then
                        fEnt_P = ent.Position
                    Else
                        fEnt_P = ent.AlignmentPoint
                    End If
                    ' Example: the display text at 0.5 rad with a configured rotation of 0.2 rad
                    ' gives the GIS block a rotation of 0.3 rad.
                    fEnt_R = ent.Rotation - lOOCRotation
                Else : fEntExists = False
                End If
                pOOCKernelConnDoc.AcadDocDB_TransActionStop(trAct, False)
            End Using
            'Annotationsattribute schreiben
            If fEntExists Then
                Using trAct As Transaction = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)
                    Dim GeoAnno As BlockReference = CType(TORTERIOAcTools.getObjectByHandle(trAct, pOOCKernelConnDoc.AcadDocDB, GisAnnoHandle, OpenMode.ForWrite), BlockReference)
                    Dim InsPoint As Point3d = GeoAnno.Position

                    'Vektoren updaten (MoveVektoren und Massstäbe )
                    Dim fVect As Vector3d = TORTERIOAcTools.TORTERIOGetVectorTo(InsPoint, fEnt_P) 'Punkte TORTERIOCoord übergeben
                    GeoAnno.Rotation = fEnt_R 'setzen der Rotation

                    'Zusätzlich Skala der Kerndruckdaten in Text-Sonderzeile übertragen
                    If ScalesToShow = "" Then
                        'wenn noch keine Skalierung definiert, aktuelle Skalierung in die Kerndruckdaten übertragen
                        Dim tmpOOCGeomInfo As OOCGeomInfo = getOOCGeomInfo(pOOCKernelConnDoc, GeoAnno.ObjectId, trAct)
                        If tmpOOCGeomInfo.ScalesToShow <> "" Then ScalesToShow = tmpOOCGeomInfo.ScalesToShow
                    End If

                    ' Writes the new vector directly. This instance's own AnnoMoveX/Y fields stay
                    ' unchanged, while its attribute offsets are written as they are.
                    setOOCGeomInfoSub_GISAnnotation(CType(GeoAnno, DBObject), Hex(GeoAnno.Handle.Value), OOCDispRepID, fVect.X, fVect.Y, ScalesToShow, AttMoveX0, AttMoveY0, AttMoveX1, AttMoveY1, AttMoveX2, AttMoveY2)
                    saveAnnoMoveVector = getOOCGeomInfo(pOOCKernelConnDoc, GeoAnno.ObjectId, trAct)
                    pOOCKernelConnDoc.AcadDocDB_TransActionStop(trAct, True)
                End Using
            End If
        End If
    End Function

    ''' <summary>
    ''' Applies to point themes shown as display geometry. OOCTheme has to be set, because its
    ''' DefThemeTypeVID is read first. The symbol offset is measured the same way saveAnnoMoveVector
    ''' measures annotations, but it is stored in the GIS block's GISGeom section as SymbMoveX/Y,
    ''' and the block takes the display rotation unchanged.
    ''' </summary>
    Public Function saveGeomMoveVector() As OOCGeomInfo
        saveGeomMoveVector = Nothing
        If OOCTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Point AndAlso IsDispGeom Then

            Dim fEnt_P As Point3d = New Point3d
            Dim fEnt_R As Double = 0
            Dim fEntExists As Boolean = True

            If fEntExists Then
                ' A plain database transaction is used only for reading. It ends with the Using
                ' block and is never committed.
                Using TORTERIOAcTransact As Transaction = pOOCKernelConnDoc.AcadDocDB.TransactionManager.StartTransaction
                    Dim ent As Entity = TryCast(TORTERIOAcTools.getObjectByHandle(TORTERIOAcTransact, pOOCKernelConnDoc.AcadDocDB, ExternalID, OpenMode.ForRead), Entity)
                    If ent IsNot Nothing Then
                        ' Exact type comparison, so subclasses of BlockReference or DBText do not
                        ' match. Any other type keeps the position at the origin and the rotation
                        ' at 0.
                        If ent.GetType.Equals(GetType(BlockReference)) Then
                            fEnt_P = CType(ent, BlockReference).Position
                            fEnt_R = CType(ent, BlockReference).Rotation
                        ElseIf ent.GetType.Equals(GetType(DBText)) Then
                            Dim curText As DBText = CType(ent, DBText)
                            fEnt_P = TORTERIOAcTools.getTextPositionPoint2(curText)
                            fEnt_R = curText.Rotation
                        End If
                    Else : fEntExists = False
                    End If
                End Using
            End If

            If fEntExists Then
                Using trAct As Transaction = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)
                    ' The GIS geometry has to be a BlockReference. Any other type makes CType
                    ' throw, and that exception is not caught here.
                    Dim GeoGeom As BlockReference = CType(TORTERIOAcTools.getObjectByHandle(trAct, pOOCKernelConnDoc.AcadDocDB, GisGeomHandle, OpenMode.ForWrite), BlockReference)
                    Dim InsPoint As Point3d = GeoGeom.Position

                    'Vektoren updaten (MoveVektoren und Massstäbe )
                    Dim fVect As Vector3d = TORTERIOAcTools.TORTERIOGetVectorTo(InsPoint, fEnt_P)
                    GeoGeom.Rotation = fEnt_R

                    ' As in saveAnnoMoveVector, an empty scale list is filled from the one already
                    ' stored on the GIS block before rewriting.
                    If ScalesToShow = "" Then
                        'wenn noch keine Skalierung definiert, aktuelle Skalierung in die Kerndruckdaten übertragen
                        Dim tmpOOCGeomInfo As OOCGeomInfo = getOOCGeomInfo(pOOCKernelConnDoc, GeoGeom.ObjectId, trAct)
                        If tmpOOCGeomInfo.ScalesToShow <> "" Then ScalesToShow = tmpOOCGeomInfo.ScalesToShow
                    End If

                    ' Unlike the annotation case, the stored GisGeomHandle string is written back
                    ' rather than the block's handle converted to hex.
                    setOOCGeomInfoSub_GISGeom(CType(GeoGeom, DBObject), GisGeomHandle, fVect.X, fVect.Y, ScalesToShow, AttMoveX, AttMoveY)
                    saveGeomMoveVector = getOOCGeomInfo(pOOCKernelConnDoc, GeoGeom.ObjectId, trAct)
                    pOOCKernelConnDoc.AcadDocDB_TransActionStop(trAct, True)
                End Using
            End If
        End If
    End Function

    ''' <summary>
    ''' Order matters here: the attributes are first written to XData in their own transaction, then
    ''' the kernel is told about the change, and finally focus goes back to the drawing.
    ''' </summary>
    Public Sub AttChanged()
        'pseudofunction
        setOOCGeomInfoSub_Attributes()
        pOOCKernelConnDoc.Kernel_GeomModified_Attributes(Me)
        TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
    End Sub

    ''' <summary>
    ''' Applies edits made to several infos at once. They all use the kernel connection of the first
    ''' item. InternalPropertiesModified rewrites offsets and scales and redraws the affected kernel
    ''' elements. OOCAttributesModified writes attribute XData in one transaction and then reports
    ''' the changes to the kernel theme by theme. Errors are posted as an information message, and
    ''' focus always returns to the drawing.
    ''' </summary>
    Public Shared Sub AttChangedMultiple(ByRef GeomInfos As Collection, ByVal OOCAttributesModified As Boolean, Optional ByVal InternalPropertiesModified As Boolean = False)
        Try
            If GeomInfos IsNot Nothing AndAlso GeomInfos.Count > 0 Then

                Dim oneGeomInfo As OOCGeomInfo = CType(GeomInfos.Item(1), OOCGeomInfo)
                Dim pOOCKernelConnDoc As OOCKernelConnDoc = oneGeomInfo.pOOCKernelConnDoc

                If InternalPropertiesModified Then
                    'Eine Liste der Element bilden
                    Dim ThemeArr As New TORTERIOArray
                    Dim ElementsArr As New TORTERIOArray
                    For Each curGeomInfo As OOCGeomInfo In GeomInfos
                        ' Each info's first kernel point is looked up in its theme. Only a lookup
                        ' that yields exactly one element counts. Elements are deduplicated by
                        ' ExternalID, and ThemeArr and ElementsArr grow together so that equal
                        ' indexes belong together.
                        Dim pOOCNewGeomElementsColl As TORTERIOArray = pOOCKernelConnDoc.Kernel_GetElementsByPoint(curGeomInfo.OOCThemeID, CType(curGeomInfo.KernelPointColl.Item(0), OOCGeomBaseXYZR))
                        If pOOCNewGeomElementsColl IsNot Nothing AndAlso pOOCNewGeomElementsColl.Count = 1 Then
                            If Not ElementsArr.Contains(CType(pOOCNewGeomElementsColl(0), OOCGeomBase).ExternalID) Then
                                ThemeArr.Add(curGeomInfo.OOCThemeID)
                                ElementsArr.Add(CType(pOOCNewGeomElementsColl(0), OOCGeomBase).ExternalID)
                            End If
                        End If
                    Next curGeomInfo

                    'Neu zeichnen ohne Attributaustausch
                    saveScalesToShow(pOOCKernelConnDoc, GeomInfos)
                    pOOCKernelConnDoc.Kernel_DrawIDs(ThemeArr, ElementsArr)

                End If

                If OOCAttributesModified Then
                    ' Groups the infos by theme ID as a string key. Example: infos in themes 3, 3
                    ' and 5 give two groups, and the group for theme 3 holds two IDs and two
                    ' attribute collections at matching indexes.
                    Dim myAttrib_Collection As New Collection

                    Dim TrAct As Transaction = Nothing
                    Try
                        'Attribute updaten
                        TrAct = pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)
                        For Each curGeomInfo As OOCGeomInfo In GeomInfos
                            curGeomInfo.setOOCGeomInfoSub_Attributes(TrAct)
                            'Attribut-Cache aktualisieren
                            Dim curGeomModifiedTheme As GeomModifiedTheme = Nothing
                            If Not myAttrib_Collection.Contains(curGeomInfo.OOCThemeID.ToString) Then
                                curGeomModifiedTheme = New GeomModifiedTheme(curGeomInfo.OOCThemeID)
                                myAttrib_Collection.Add(curGeomModifiedTheme, curGeomInfo.OOCThemeID.ToString)
                            Else
                                curGeomModifiedTheme = CType(myAttrib_Collection.Item(curGeomInfo.OOCThemeID.ToString), GeomModifiedTheme)
                            End If
                            curGeomModifiedTheme.ExternalIDArr.Add(curGeomInfo.ExternalID)
                            curGeomModifiedTheme.AttArr.Add(curGeomInfo.OOCAttributes)
                        Next curGeomInfo
                    Catch ex As Exception
                        If TrAct IsNot Nothing Then pOOCKernelConnDoc.AcadDocDB_TransActionStop(TrAct, False)
                    Finally
                        If TrAct IsNot Nothing Then pOOCKernelConnDoc.AcadDocDB_TransActionStop(TrAct, True)
                    End Try

                    ' The kernel is notified per theme only after the XData transaction has ended.
                    For Each curGeomModifiedTheme As GeomModifiedTheme In myAttrib_Collection
                        pOOCKernelConnDoc.Kernel_GeomModified_Attributes(curGeomModifiedTheme.ThemeID, curGeomModifiedTheme.ExternalIDArr, curGeomModifiedTheme.AttArr)
                    Next curGeomModifiedTheme

                End If
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Update von OOC-Attributen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Information, False)
        Finally
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
        End Try
    End Sub

    ''' <summary>
    ''' Holds one theme's batch for Kernel_GeomModified_Attributes: the theme ID and two parallel
    ''' arrays in which the external ID and the attribute collection of an entity share the same
    ''' index.
    ''' </summary>
    Private Class GeomModifiedTheme
        Private tThemeID As Integer
        Private tExternalIDArr As New TORTERIOArray
        Private tAttArr As New TORTERIOArray
        Friend Sub New(ByVal ThemeID As Integer)
            tThemeID = ThemeID
            tExternalIDArr = New TORTERIOArray
            tAttArr = New TORTERIOArray
        End Sub
        Friend ReadOnly Property ThemeID() As Integer
            Get
                Return tThemeID
            End Get
        End Property
        Friend ReadOnly Property ExternalIDArr() As TORTERIOArray
            Get
                Return tExternalIDArr
            End Get
        End Property
        Friend ReadOnly Property AttArr() As TORTERIOArray
            Get
                Return tAttArr
            End Get
        End Property
    End Class

#End Region

#Region "Extended Entity Data"

    ''' <summary>
    ''' XData can only be written under application names that are registered in the RegApp table,
    ''' so the seven OOC names are added here when missing. Names that already exist are left alone,
    ''' so repeated calls add nothing. Under Resume Next a failure only skips its own statement. The
    ''' Err.Number check at the end turns any failure into False plus a message.
    ''' </summary>
    Public Shared Function RegisterEEDAppNames(ByRef TrAct As Transaction, ByRef DocDB As Database) As Boolean
        On Error Resume Next
        Dim RetVal As Boolean = True
        Dim pRegAppDict As RegAppTable = CType(TrAct.GetObject(DocDB.RegAppTableId, OpenMode.ForWrite, False), RegAppTable)
        Dim pRegAppTableRec As RegAppTableRecord
        If Not pRegAppDict.Has("ISHXOOC_OOCInfo") Then
            pRegAppTableRec = New RegAppTableRecord
            pRegAppTableRec.Name = "ISHXOOC_OOCInfo"
            pRegAppDict.Add(pRegAppTableRec)
            TrAct.TransactionManager.AddNewlyCreatedDBObject(pRegAppTableRec, True)
        End If
        If Not pRegAppDict.Has("ISHXOOC_GISGeom") Then
            pRegAppTableRec = New RegAppTableRecord
            pRegAppTableRec.Name = "ISHXOOC_GISGeom"
            pRegAppDict.Add(pRegAppTableRec)
            TrAct.TransactionManager.AddNewlyCreatedDBObject(pRegAppTableRec, True)
        End If
        If Not pRegAppDict.Has("ISHXOOC_GISAnno") Then
            pRegAppTableRec = New RegAppTableRecord
            pRegAppTableRec.Name = "ISHXOOC_GISAnno"
            pRegAppDict.Add(pRegAppTableRec)
            TrAct.TransactionManager.AddNewlyCreatedDBObject(pRegAppTableRec, True)
        End If
        If Not pRegAppDict.Has("ISHXOOC_Attributes") Then
            pRegAppTableRec = New RegAppTableRecord
            pRegAppTableRec.Name = "ISHXOOC_Attributes"
            pRegAppDict.Add(pRegAppTableRec)
            TrAct.TransactionManager.AddNewlyCreatedDBObject(pRegAppTableRec, True)
        End If
        If Not pRegAppDict.Has("ISHXOOC_DispRep") Then
            pRegAppTableRec = New RegAppTableRecord
            pRegAppTableRec.Name = "ISHXOOC_DispRep"
            pRegAppDict.Add(pRegAppTableRec)
            TrAct.TransactionManager.AddNewlyCreatedDBObject(pRegAppTableRec, True)
        End If
        If Not pRegAppDict.Has("ISHXOOC_DispRepAnno") Then
            pRegAppTableRec = New RegAppTableRecord
            pRegAppTableRec.Name = "ISHXOOC_DispRepAnno"
            pRegAppDict.Add(pRegAppTableRec)
            TrAct.TransactionManager.AddNewlyCreatedDBObject(pRegAppTableRec, True)
        End If
        If Not pRegAppDict.Has("ISHXOOC_DispRepBaseHandles") Then
            pRegAppTableRec = New RegAppTableRecord
            pRegAppTableRec.Name = "ISHXOOC_DispRepBaseHandles"
            pRegAppDict.Add(pRegAppTableRec)
            TrAct.TransactionManager.AddNewlyCreatedDBObject(pRegAppTableRec, True)
        End If
        If Not pRegAppDict.IsDisposed Then pRegAppDict.Dispose()
        If Err.Number <> 0 Then
            TORTERIOMessaging.MessageAdd2("Could not register EED-AppName in Drawing", Err, TORTERIOMessaging.MsgTypes.Information, False)
            RetVal = False
        End If
        RegisterEEDAppNames = RetVal
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Builds an instance from an entity's XData. It returns Nothing when the ObjectId is invalid
    ''' or the entity has no ISHXOOC_OOCInfo section. When TrAct is Nothing, a kernel transaction is
    ''' opened here and stopped with False at the end. A caller's transaction is used and left open.
    ''' Errors are skipped statement by statement.
    ''' </summary>
    Public Shared Function getOOCGeomInfo(ByRef KernelConnDoc As OOCKernelConnDoc, ByVal ObjID As ObjectId, ByRef TrAct As Transaction) As OOCGeomInfo
        On Error Resume Next
        getOOCGeomInfo = Nothing
        If ObjID.IsValid Then

            Dim objDBO As DBObject = Nothing
            Dim MyTrAct As Transaction = Nothing
            If TrAct IsNot Nothing Then
                MyTrAct = TrAct
            Else : MyTrAct = KernelConnDoc.AcadDocDB_TransActionAdd(True)
            End If
            ' Opened for read with openErased and forceOpenOnLockedLayer set, so erased entities
            ' and entities on locked layers can be read as well.
            objDBO = MyTrAct.GetObject(ObjID, OpenMode.ForRead, True, True)
            If objDBO IsNot Nothing Then

                Dim pResBuff As ResultBuffer = objDBO.XData
                If pResBuff IsNot Nothing Then

                    Dim TypedValues() As TypedValue = pResBuff.AsArray
                    If TypedValues IsNot Nothing AndAlso TypedValues.GetLength(0) > 0 Then

                        Dim iOOCInfoStart As Integer = -1
                        Dim iGISGeomStart As Integer = -1
                        Dim iGISAnnoStart As Integer = -1
                        Dim iOOCAttribStart As Integer = -1
                        Dim iOOCDispRepStart As Integer = -1
                        Dim iOOCDispRepAnnoStart As Integer = -1
                        Dim iOOCDispRepBaseHandles As Integer = -1
                        Dim iLastTypedValue As Integer = TypedValues.GetLength(0) - 1
                        ' Records the index of each section's 1001 header. Every field is then
                        ' read at a fixed offset from its header. A name that occurs twice keeps
                        ' the later index.
                        For i As Integer = 0 To iLastTypedValue
                            If TypedValues(i).TypeCode = 1001 Then
                                Select Case CStr(TypedValues(i).Value)
                                    Case "ISHXOOC_OOCInfo" : iOOCInfoStart = i
                                    Case "ISHXOOC_GISGeom" : iGISGeomStart = i
                                    Case "ISHXOOC_GISAnno" : iGISAnnoStart = i
                                    Case "ISHXOOC_Attributes" : iOOCAttribStart = i
                                    Case "ISHXOOC_DispRep" : iOOCDispRepStart = i
                                    Case "ISHXOOC_DispRepAnno" : iOOCDispRepAnnoStart = i
                                    Case "ISHXOOC_DispRepBaseHandles" : iOOCDispRepBaseHandles = i
                                End Select
                            End If
                        Next i

                        ' Only an OOCInfo section produces an instance. Its entity and the type
                        ' unknown are set before the configuration lookup.
                        If iOOCInfoStart >= 0 Then
                            'Basis-Things creieren
                            getOOCGeomInfo = New OOCGeomInfo(KernelConnDoc)
                            getOOCGeomInfo.AcadEnt = CType(objDBO, Entity)
                            '27.11.2009 Sonderbedingung für Aussortierung von Verweiß-Linienobjekten
                            getOOCGeomInfo.OOCGisDispType = OOCGisDispTypes.unknown

                            ' The object ID at header+1 is looked up as a string key. An unknown
                            ' ID returns an instance that has its entity but no OOCObject, with
                            ' the type still unknown and no other section read.
                            If OOC_UiMain.OOCConfigData.OOCObjectColl.Contains(CStr(TypedValues(iOOCInfoStart + 1).Value)) Then
                                'OOC-Object definieren
                                getOOCGeomInfo.OOCObject = TryCast(OOC_UiMain.OOCConfigData.OOCObjectColl.Item(CStr(TypedValues(iOOCInfoStart + 1).Value)), OOCConfigData.OOCObject)

                                ' Objects with sub-objects drop the defaults the OOCObject setter
                                ' just created, so all attributes come from the Attributes section
                                ' below. The sub-objects are set to Nothing on the copy so that
                                ' they are rebuilt from the marker entries in that section.
                                If getOOCGeomInfo.OOCObject.OOCSubObjects IsNot Nothing Then
                                    'OOCSubObjecte auslesen
                                    'attributes löschen

                                    getOOCGeomInfo.pOOCAttributes.Clear()
                                    ' on a copy of its own: the configuration keeps its sub-objects
                                    getOOCGeomInfo.pOOCObject = getOOCGeomInfo.OOCObject.Clone
                                    getOOCGeomInfo.OOCObject.OOCSubObjects = Nothing
                                End If
                                'Themenabhängige Zeichnungsregel definieren
                                getOOCGeomInfo.OOCThemeGeomType = CType(TypedValues(iOOCInfoStart + 2).Value, Integer)

                                ' GISGeom layout: +1 handle, +2 and +3 symbol offset, then
                                ' optionally +4 the scale list, then the attribute offset pair. In
                                ' older data without the scale list, the attribute offset starts
                                ' at +4 instead of +5. Offsets are taken only when the value at
                                ' that slot has type code 1040 (real).
                                If iGISGeomStart >= 0 Then
                                    'GISGeometrie und Abhängigkeiten zuweisen
                                    'GID definieren
                                    getOOCGeomInfo.GisGeomHandle = CStr(TypedValues(iGISGeomStart + 1).Value)
                                    getOOCGeomInfo.OOCGisDispType = OOCGisDispTypes.GIS_Geom
                                    'Themenabhängige Abhängigkeiten zuweisen
                                    If getOOCGeomInfo.OOCTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Point Then
                                        'Theme: PointBase  
                                        If Not TypedValues.GetUpperBound(0) < iGISGeomStart + 3 Then
                                            If Not TypedValues.GetUpperBound(0) < iGISGeomStart + 3 Then
                                                'Koord. SymbVersatz, AttVersatz und Massstab auslesen
                                                If TypedValues(iGISGeomStart + 2).TypeCode = 1040 Then getOOCGeomInfo.SymbMoveX = CType(TypedValues(iGISGeomStart + 2).Value, Double)
                                                If TypedValues(iGISGeomStart + 3).TypeCode = 1040 Then getOOCGeomInfo.SymbMoveY = CType(TypedValues(iGISGeomStart + 3).Value, Double)
                                                'ab Verision 3.46
                                                Dim Index As Integer = 4
                                                ' A 1000 (string) value at +4 marks the layout that
                                                ' includes the scale list.
                                                If TypedValues.GetUpperBound(0) >= iGISGeomStart + 4 AndAlso TypedValues(iGISGeomStart + 4).TypeCode = 1000 Then
                                                    getOOCGeomInfo.ScalesToShow = CStr(TypedValues(iGISGeomStart + 4).Value)
                                                    Index = 5
                                                Else
                                                    getOOCGeomInfo.ScalesToShow = "" 'ALL
                                                    Index = 4
                                                End If
                                                ' Both attribute offset slots must exist and the
                                                ' first must be a real. Otherwise both offsets fall
                                                ' back to 0.
                                                If TypedValues.GetUpperBound(0) >= iGISGeomStart + Index + 1 AndAlso TypedValues(iGISGeomStart + Index).TypeCode = 1040 Then
                                                    getOOCGeomInfo.AttMoveX = CType(TypedValues(iGISGeomStart + Index + 0).Value, Double)
                                                    getOOCGeomInfo.AttMoveY = CType(TypedValues(iGISGeomStart + Index + 1).Value, Double)
                                                Else
                                                    getOOCGeomInfo.AttMoveX = 0.0
                                                    getOOCGeomInfo.AttMoveY = 0.0
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' GISAnno layout: +1 annotation handle, +2 DispRep ID, +3 and +4
                                ' move vector, +5 scale list, +6 to +11 the offsets X0, Y0, X1,
                                ' Y1, X2, Y2. This is the order setOOCGeomInfoSub_GISAnnotation
                                ' writes. The DispRep ID goes through its setter, so IDs unknown
                                ' to the configuration are ignored.
                                If iGISAnnoStart >= 0 Then
                                    'GIS-Annotation zuweisen
                                    'GAID, GAStyp, GAAnsType, 
                                    'GAVRX, GAVRY, ...

                                    'GID, OOCDispRepID, AnnoMove(X,Y,Scale,...
                                    getOOCGeomInfo.GisAnnoHandle = CStr(TypedValues(iGISAnnoStart + 1).Value)
                                    '04.02.2010 replace GAStyp - def
                                    getOOCGeomInfo.OOCDispRepID = CType(TypedValues(iGISAnnoStart + 2).Value, Integer)
                                    getOOCGeomInfo.AnnoMoveX = CType(TypedValues(iGISAnnoStart + 3).Value, Double)
                                    getOOCGeomInfo.AnnoMoveY = CType(TypedValues(iGISAnnoStart + 4).Value, Double)
                                    'ab Verision 3.46
                                    If TypedValues.GetUpperBound(0) >= iGISAnnoStart + 5 AndAlso TypedValues(iGISAnnoStart + 5).TypeCode = 1000 Then
                                        getOOCGeomInfo.ScalesToShow = CStr(TypedValues(iGISAnnoStart + 5).Value)
                                    Else
                                        getOOCGeomInfo.ScalesToShow = "" 'ALL
                                    End If

                                    'AttMoveVektoren auslesen. ab Version 4.45
                                    If TypedValues.GetUpperBound(0) >= iGISAnnoStart + 5 + 6 AndAlso TypedValues(iGISAnnoStart + 5).TypeCode = 1000 Then
                                        getOOCGeomInfo.AttMoveX0 = CType(TypedValues(iGISAnnoStart + 6).Value, Double)
                                        getOOCGeomInfo.AttMoveY0 = CType(TypedValues(iGISAnnoStart + 7).Value, Double)
                                        getOOCGeomInfo.AttMoveX1 = CType(TypedValues(iGISAnnoStart + 8).Value, Double)
                                        getOOCGeomInfo.AttMoveY1 = CType(TypedValues(iGISAnnoStart + 9).Value, Double)
                                        getOOCGeomInfo.AttMoveX2 = CType(TypedValues(iGISAnnoStart + 10).Value, Double)
                                        getOOCGeomInfo.AttMoveY2 = CType(TypedValues(iGISAnnoStart + 11).Value, Double)
                                    End If

                                    ' GIS_Annotation replaces a GIS_Geom set by an earlier
                                    ' section.
                                    getOOCGeomInfo.OOCGisDispType = OOCGisDispTypes.GIS_Annotation
                                End If

                                ' Reads every entry after the Attributes header up to the next
                                ' 1001 header. Each entry is a "name:value" string. Main-object
                                ' entries update the attribute with the same key or add a new one.
                                ' Sub-object entries rebuild the object's sub-objects and their
                                ' attributes.
                                If iOOCAttribStart >= 0 Then
                                    'Attribute auslesen , konvertieren und löschen
                                    'Key, Name, Value

                                    '01.02.2011 neue SubObjekt-Handlings Umsetzung mit ":" und "||||"
                                    'für die einen SubObjekte
                                    Dim tmpObj As OOCConfigData.OOCObject = Nothing
                                    '01.02.2011 Sucht alle Property-XData ab der Abfolge der xData-Eigenschaften
                                    For SprungIndex As Integer = iOOCAttribStart + 1 To TypedValues.GetLength(0) - 1
                                        ' A new 1001 header marks the start of the next section.
                                        If TypedValues(SprungIndex).TypeCode = 1001 Then Exit For
                                        Dim tmpProp As String = CType(TypedValues(SprungIndex).Value, String)
                                        If Not tmpProp.StartsWith(OOCGeomInfo.SubObjPrefix) Then
                                            ' Splits on every ":" and joins the value back
                                            ' together. For example "Note:a:b" gives name "Note"
                                            ' and value "a:b". An entry without ":" has one part
                                            ' and is ignored.
                                            Dim tmpOOCAttributePair() As String = Split(tmpProp, ":")
                                            If tmpOOCAttributePair.GetUpperBound(0) > 1 Then
                                                For j As Integer = 2 To tmpOOCAttributePair.GetUpperBound(0)
                                                    tmpOOCAttributePair(1) &= ":" & tmpOOCAttributePair(j)
                                                Next
                                                ReDim Preserve tmpOOCAttributePair(1)
                                            End If
                                            If tmpOOCAttributePair.GetUpperBound(0) = 1 Then
                                                Dim tmpOOCAttrib As New TORTERIOAttribute(tmpOOCAttributePair(0), tmpOOCAttributePair(1))
                                                If Not getOOCGeomInfo.OOCAttributes.Contains(tmpOOCAttrib.Key) Then
                                                    getOOCGeomInfo.OOCAttributes.Add(Item:=tmpOOCAttrib, key:=tmpOOCAttrib.Key)
                                                Else
                                                    ' An attribute that already exists gets the stored
                                                    ' value. This includes the "OOCObjectID:<id>" entry
                                                    ' that the writer puts first.
                                                    CType(getOOCGeomInfo.OOCAttributes.Item(tmpOOCAttrib.Key), TORTERIOAttribute).Value = tmpOOCAttrib.Value
                                                End If
                                            End If
                                            tmpOOCAttributePair = Nothing

                                        Else
                                            ' Sub-object entries come in two forms. A marker
                                            ' "OOCSubObj||||<subObjID>:" has two parts when split
                                            ' on the separator. An attribute
                                            ' "OOCSubObj||||<subObjID>||||<name>:value" has more
                                            ' than two. Example: "OOCSubObj||||12||||Depth:1.5"
                                            ' splits into three parts. Name and value part at the
                                            ' first ":", so a value keeps its colons.
                                            Dim tmpOOCAttributePair() As String = Split(tmpProp, ":", 2)
                                            If tmpOOCAttributePair.GetUpperBound(0) = 1 Then
                                                Dim tmpSubObjKey() As String = Split(tmpOOCAttributePair(0), OOCGeomInfo.SubObjSep)
                                                ' A marker clones the configured object with that
                                                ' ID, appends the clone to this object's sub-objects
                                                ' and adds a marker attribute with an empty value.
                                                ' The clone stays in tmpObj for the entries that
                                                ' follow, so a sub-object's attribute entries must
                                                ' come after its marker in the XData.
                                                If tmpSubObjKey.GetUpperBound(0) = 1 Then
                                                    tmpObj = Nothing
                                                    tmpObj = CType(OOC_UiMain.OOCConfigData.OOCObjectColl.Item(tmpSubObjKey(1)), OOCConfigData.OOCObject).Clone
                                                    If tmpObj IsNot Nothing Then
                                                        If getOOCGeomInfo.OOCObject.OOCSubObjects Is Nothing Then
                                                            getOOCGeomInfo.OOCObject.OOCSubObjects = New Collection
                                                        End If
                                                        getOOCGeomInfo.OOCObject.OOCSubObjects.Add(Item:=tmpObj)
                                                        getOOCGeomInfo.OOCAttributes.Add(New TORTERIOAttribute(tmpOOCAttributePair(0), ""))
                                                    Else
                                                        MessageAdd2("SubObjekt konnte nicht zugewiesen werden", _
                                                            Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
                                                    End If
                                                Else
                                                    ' An attribute entry that appears before any marker
                                                    ' is skipped because tmpObj is still Nothing.
                                                    ' Otherwise the value is stored as an attribute and
                                                    ' also copied into the clone's ValDefault when the
                                                    ' clone has a matching attribute key.
                                                    If tmpObj IsNot Nothing AndAlso tmpSubObjKey.GetUpperBound(0) > 1 Then
                                                        getOOCGeomInfo.OOCAttributes.Add(New TORTERIOAttribute(tmpOOCAttributePair(0), tmpOOCAttributePair(1)))
                                                        Dim tmpObjAttributeKey As String = "TORTERIOKey_" & TORTERIOString.TORTERIO_StringPart(tmpOOCAttributePair(0), 2, SubObjSep)
                                                        If tmpObj.OOCAttributeColl(False) IsNot Nothing AndAlso tmpObj.OOCAttributeColl(False).Contains(tmpObjAttributeKey) Then
                                                            CType(tmpObj.OOCAttributeColl(False).Item(tmpObjAttributeKey), OOCConfigData.OOCObjectAttribute).Item("ValDefault") = tmpOOCAttributePair(1)
                                                        End If
                                                    End If
                                                End If
                                            Else

                                            End If
                                            tmpOOCAttributePair = Nothing
                                        End If

                                    Next
                                End If

                                ' DispRep layout: +1 GIS geometry handle, +2 DispRep ID, +3 draw
                                ' order (1070), +4 draw function ID, +5 neighbour flag (1070). The
                                ' type becomes DISP_Geom here. A DispRepAnno section read
                                ' afterwards still turns it into DISP_Annotation.
                                If iOOCDispRepStart >= 0 Then
                                    'Dispgeometrie zuweisen, konvertieren und löschen
                                    'GID, DID, DOF, DRF, DRFND
                                    getOOCGeomInfo.GisGeomHandle = CStr(TypedValues(iOOCDispRepStart + 1).Value)
                                    getOOCGeomInfo.OOCDispRepID = CType(TypedValues(iOOCDispRepStart + 2).Value, Integer)

                                    If getOOCGeomInfo.OOCGisDispType <> OOCGisDispTypes.DISP_Annotation Then
                                        getOOCGeomInfo.OOCGisDispType = OOCGisDispTypes.DISP_Geom
                                    End If

                                    'Ab IMDB 5.1.4
                                    getOOCGeomInfo.DispRepDrawOrderFinal = 50
                                    ' The draw order is taken only when slot +3 exists and holds a
                                    ' 1070 value. Otherwise it stays 50.
                                    If Not TypedValues.GetUpperBound(0) < iOOCDispRepStart + 3 Then
                                        If TypedValues(iOOCDispRepStart + 3).TypeCode = 1070 Then
                                            getOOCGeomInfo.DispRepDrawOrderFinal = CType(TypedValues(iOOCDispRepStart + 3).Value, Short)
                                        End If
                                    End If
                                    'Ab IMDB 5.1.5
                                    If Not TypedValues.GetUpperBound(0) < iOOCDispRepStart + 5 Then
                                        getOOCGeomInfo.OOCDispRepDrawFuncID = CType(TypedValues(iOOCDispRepStart + 4).Value, Integer)
                                        getOOCGeomInfo.OOCDispRepIsNeighbourDepending = (CShort(TypedValues(iOOCDispRepStart + 5).Value) <> 0)
                                    End If
                                End If

                                ' DispRepAnno layout: +1 GIS annotation handle, +2 DispRep ID.
                                If iOOCDispRepAnnoStart >= 0 Then
                                    'Disprepanno zuweisen
                                    'DGID, DID
                                    getOOCGeomInfo.GisAnnoHandle = CStr(TypedValues(iOOCDispRepAnnoStart + 1).Value)
                                    getOOCGeomInfo.OOCDispRepID = CType(TypedValues(iOOCDispRepAnnoStart + 2).Value, Integer)
                                    getOOCGeomInfo.OOCGisDispType = OOCGisDispTypes.DISP_Annotation
                                End If

                                ' This section only carries the DispRep ID. The handles themselves
                                ' sit in an extension dictionary Xrecord, and setting the flag
                                ' makes the block below read it.
                                If iOOCDispRepBaseHandles >= 0 Then
                                    'DispRep-Basis-Handles und DispRepID
                                    getOOCGeomInfo.OOCDispRepID = CType(TypedValues(iOOCDispRepBaseHandles + 1).Value, Integer)
                                    getOOCGeomInfo.DispRepBaseHandlesExists = True 'Definiert, dass noch nach xed eingelesen werden muss
                                End If

                            End If

                        End If
                    End If

                    'XData aufräumen 
                    If TypedValues IsNot Nothing Then TypedValues = Nothing
                    pResBuff = Nothing

                    'Grundsätzlich Hosts - XRECORD aus Dictionary auslesen
                    If getOOCGeomInfo IsNot Nothing AndAlso getOOCGeomInfo.DispRepBaseHandlesExists AndAlso getOOCGeomInfo.IsDispGeom Then
                        Dim pExtDictID As ObjectId = objDBO.ExtensionDictionary
                        If pExtDictID.IsValid Then
                            Dim curDict As DBDictionary = CType(MyTrAct.GetObject(pExtDictID, OpenMode.ForRead, True, True), DBDictionary)
                            If curDict IsNot Nothing Then
                                Dim xRecID As ObjectId = curDict.GetAt("ISHXOOC_ParentHandles")
                                If xRecID.IsValid Then
                                    Dim xRec As DBObject = MyTrAct.GetObject(xRecID, OpenMode.ForRead, True, True)
                                    If xRec IsNot Nothing Then
                                        With CType(xRec, Xrecord)
                                            Dim HandleValues() As TypedValue = .Data.AsArray
                                            Dim pDispRepBaseHandles As String = ""
                                            If Not HandleValues.GetUpperBound(0) < 0 Then
                                                For i As Integer = 0 To HandleValues.GetUpperBound(0)
                                                    ' The handle values are joined with ";" and the
                                                    ' leading separator is cut off. For example "1A" and
                                                    ' "2B" become ";1A;2B" and then "1A;2B".
                                                    pDispRepBaseHandles &= ";" & CStr(HandleValues(i).Value)
                                                Next
                                                getOOCGeomInfo.DispRepBaseHandles = Mid(pDispRepBaseHandles, 2)
                                            End If
                                        End With
                                    End If
                                    xRec.Dispose()
                                End If
                                curDict.Dispose()
                            End If
                        End If
                    End If
                End If 'ResultBuffer nicht leer

            End If
            objDBO = Nothing
            ' Only a transaction opened by this function is closed, with False. A caller's
            ' transaction is left to the caller.
            If TrAct Is Nothing AndAlso MyTrAct IsNot Nothing Then KernelConnDoc.AcadDocDB_TransActionStop(MyTrAct, False)
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Writes every section that this instance's type calls for onto its entity, using the caller's
    ''' transaction. The entity is reopened there for write. Each setOOCGeomInfoSub_* call replaces
    ''' only its own application's section, and the chain stops at the first failure, so sections
    ''' written before it stay. Attributes are written only for GIS geometry. Display types get the
    ''' DispRep section, plus the base handles (geometry with the flag set) or the DispRepAnno
    ''' section.
    ''' </summary>
    Public Function setOOCGeomInfo_OOCInfoAll(ByRef TrAct As Transaction) As Boolean
        On Error Resume Next
        Dim RetVal As Boolean = False
        If AcadEnt IsNot Nothing AndAlso Not AcadEnt.IsErased Then
            Dim DBObj As DBObject = TrAct.GetObject(AcadEnt.ObjectId, OpenMode.ForWrite, False, True)
            If DBObj IsNot Nothing AndAlso DBObj.IsWriteEnabled Then
                Dim Success As Boolean = True
                If Success Then Success = setOOCGeomInfoSub_OOCInfo(DBObj, OOCObjectID, OOCThemeGeomType)
                If Success AndAlso IsGisGeom Then Success = setOOCGeomInfoSub_Attributes(DBObj, OOCObjectID, OOCAttributes)
                If Success AndAlso IsGisGeom Then Success = setOOCGeomInfoSub_GISGeom(DBObj, GisGeomHandle, SymbMoveX, SymbMoveY, ScalesToShow, AttMoveX, AttMoveY)
                If Success AndAlso IsGisAnno Then Success = setOOCGeomInfoSub_GISAnnotation(DBObj, GisAnnoHandle, OOCDispRepID, AnnoMoveX, AnnoMoveY, ScalesToShow, AttMoveX0, AttMoveY0, AttMoveX1, AttMoveY1, AttMoveX2, AttMoveY2)
                If Success AndAlso (IsDispGeom Or IsDispAnno) Then Success = setOOCGeomInfoSub_DispRep(DBObj, GisGeomHandle, OOCDispRepID, OOCDispRepDrawFuncID, OOCDispRepIsNeighbourDepending, DispRepDrawOrderFinal)
                If Success AndAlso IsDispGeom AndAlso DispRepBaseHandlesExists Then Success = setOOCGeomInfoSub_DispRepBaseHandles(TrAct, DBObj, OOCDispRepID, DispRepBaseHandles)
                If Success AndAlso IsDispAnno Then Success = setOOCGeomInfoSub_DispRepAnnotation(DBObj, GisAnnoHandle, OOCDispRepID)
                ' Err.Number also catches errors that Resume Next skipped inside this function.
                If Success AndAlso Err.Number = 0 Then
                    RetVal = True
                Else
                    MessageAdd2("Saving OOC-Data to entity failed", Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
                End If
            Else
                MessageAdd2("Entity is write-protected", Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            End If
            DBObj = Nothing
        Else
            If AcadEnt Is Nothing Then
                MessageAdd2("Entity does not exist", Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            Else
                If AcadEnt.IsErased Then
                    MessageAdd2("Entity was deleted", Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
                End If
            End If
        End If
        setOOCGeomInfo_OOCInfoAll = RetVal
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' OOCInfo layout: app name, object ID (1071, 32-bit), theme geometry type (1071).
    ''' getOOCGeomInfo reads them at header+1 and header+2.
    ''' </summary>
    Public Shared Function setOOCGeomInfoSub_OOCInfo(ByRef DBObj As DBObject, _
        ByVal OOCObjectID As Long, ByVal ThemeGeomType As Integer) As Boolean
        Try
            Dim rb As New ResultBuffer(New TypedValue(1001, "ISHXOOC_OOCInfo"), _
                                       New TypedValue(1071, OOCObjectID), _
                                       New TypedValue(1071, ThemeGeomType))
            DBObj.XData = rb
            rb = Nothing
            setOOCGeomInfoSub_OOCInfo = True
        Catch ex As Exception
            MessageAdd2("OOCObjectData (GeomInfo) could not be saved to entity", ex, _
                Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            setOOCGeomInfoSub_OOCInfo = False
        End Try
    End Function

    ''' <summary>
    ''' GISGeom layout: app name, handle (1005), symbol offset X and Y (1040), scale list (1000),
    ''' attribute offset X and Y (1040). The scale list is always written, so the reader takes its
    ''' longer layout. The function starts as True and is set to False only in the Catch.
    ''' </summary>
    Public Shared Function setOOCGeomInfoSub_GISGeom(ByRef DBObj As DBObject, _
        ByVal GisGeomHandle As String, _
        ByVal MoveX As Double, ByVal MoveY As Double, ByVal ScalesToShow As String, _
        ByVal AttMoveX As Double, ByVal AttMoveY As Double) As Boolean
        setOOCGeomInfoSub_GISGeom = True
        Try
            Dim rb As New ResultBuffer(New TypedValue(1001, "ISHXOOC_GISGeom"), _
                                       New TypedValue(1005, GisGeomHandle), _
                                       New TypedValue(1040, MoveX), New TypedValue(1040, MoveY), _
                                       New TypedValue(1000, ScalesToShow), _
                                       New TypedValue(1040, AttMoveX), New TypedValue(1040, AttMoveY))

            DBObj.XData = rb
            rb = Nothing
        Catch ex As Exception
            MessageAdd2("OOCObjectData (GisGeom) could not be saved to entity", ex, _
                Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            setOOCGeomInfoSub_GISGeom = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the DispRepBaseHandles section with only the DispRep ID. The handles go into an
    ''' Xrecord under "ISHXOOC_ParentHandles" in the entity's extension dictionary, as group code 5
    ''' (handle) values. A list that holds nothing but ";" and spaces writes nothing and returns
    ''' True.
    ''' </summary>
    Public Shared Function setOOCGeomInfoSub_DispRepBaseHandles(ByRef TrAct As Transaction, ByRef DBObj As DBObject, ByVal DispRepID As Integer, ByVal DispRepBaseHandles As String) As Boolean
        '16.09.2009 new
        '29.06.2010 Transaction
        setOOCGeomInfoSub_DispRepBaseHandles = True
        If DispRepBaseHandles IsNot Nothing AndAlso DispRepBaseHandles.Replace(";", "").Trim.Length > 0 Then
            setOOCGeomInfoSub_DispRepBaseHandles = False
            Try

                Dim rb As New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRepBaseHandles"), _
                                       New TypedValue(1071, DispRepID))
                DBObj.XData = rb
                rb = Nothing

                Dim CurDict As DBDictionary
                Try
                    'GetExtDic
                    DBObj.CreateExtensionDictionary()

                Catch ex As Exception
                    'ignore error
                Finally
                    CurDict = CType(TrAct.GetObject(DBObj.ExtensionDictionary, OpenMode.ForWrite, True, True), DBDictionary)
                End Try
                If CurDict IsNot Nothing Then
                    Dim CurXRec As New Xrecord
                    Dim myrb As New ResultBuffer
                    ' Blank parts are skipped and the rest are trimmed. For example "1A; ;2B"
                    ' stores the two handles "1A" and "2B".
                    Dim baseHandles() As String = DispRepBaseHandles.Split(";"c)
                    If baseHandles IsNot Nothing AndAlso Not baseHandles.GetUpperBound(0) < 0 Then
                        For j As Integer = 0 To baseHandles.GetUpperBound(0)
                            If baseHandles(j).Trim.Length > 0 Then myrb.Add(New TypedValue(5, baseHandles(j).Trim))
                        Next
                    End If
                    CurXRec.Data = myrb
                    ' SetAt puts the new Xrecord under this key in place of any earlier one.
                    ' AddNewlyCreatedDBObject then hands it to the transaction.
                    CurDict.SetAt("ISHXOOC_ParentHandles", CurXRec)
                    TrAct.AddNewlyCreatedDBObject(CurXRec, True)
                    myrb = Nothing
                    setOOCGeomInfoSub_DispRepBaseHandles = True
                    CurXRec.Dispose()
                    CurDict.Dispose()
                Else
                    MessageAdd2("OOCObjectData (DispRepBaseHandles) could not be saved to entity (Dictionary not available)", _
                        Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
                End If
            Catch ex As Exception
                MessageAdd2("OOCObjectData (DispRepBaseHandles) could not be saved to entity", ex, _
                    Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            End Try
        End If
    End Function

    ''' <summary>
    ''' GISAnno layout: app name, handle (1005), DispRep ID (1071), move X and Y, scale list (1000),
    ''' then the six attribute offsets. getOOCGeomInfo reads the same offsets from the header.
    ''' </summary>
    Public Shared Function setOOCGeomInfoSub_GISAnnotation(ByRef DBObj As DBObject, _
        ByVal GisAnnotationHandle As String, ByVal DispRepID As Integer, ByVal MoveX As Double, ByVal MoveY As Double, _
        ByVal ScalesToShow As String, _
        ByVal AnnoMoveX0 As Double, ByVal AnnoMoveY0 As Double, ByVal AnnoMoveX1 As Double, ByVal AnnoMoveY1 As Double, _
        ByVal AnnoMoveX2 As Double, ByVal AnnoMoveY2 As Double) As Boolean
        Try
            Dim rb As New ResultBuffer(New TypedValue(1001, "ISHXOOC_GISAnno"), _
                                New TypedValue(1005, GisAnnotationHandle), _
                                New TypedValue(1071, DispRepID), _
                                 New TypedValue(1040, MoveX), New TypedValue(1040, MoveY), _
                                 New TypedValue(1000, ScalesToShow), _
                                 New TypedValue(1040, AnnoMoveX0), New TypedValue(1040, AnnoMoveY0), _
                                 New TypedValue(1040, AnnoMoveX1), New TypedValue(1040, AnnoMoveY1), _
                                 New TypedValue(1040, AnnoMoveX2), New TypedValue(1040, AnnoMoveY2))
            DBObj.XData = rb
            rb = Nothing
            setOOCGeomInfoSub_GISAnnotation = True
        Catch ex As Exception
            MessageAdd2("OOCObjectData (GisAnnotation) could not be saved to entity", ex, _
                Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            setOOCGeomInfoSub_GISAnnotation = False
        End Try
    End Function

    ''' <summary>
    ''' Name prefix that marks sub-object entries in the attribute collection and XData.
    ''' </summary>
    Public Const SubObjPrefix As String = "OOCSubObj"
    ''' <summary>
    ''' Separates the prefix, the sub-object ID and the attribute name in entry names. ":" separates
    ''' name and value.
    ''' </summary>
    Public Const SubObjSep As String = "||||"

    ''' <summary>
    ''' Writes the Attributes section. "OOCObjectID:&lt;id&gt;" always comes first, and any
    ''' attribute named OOCObjectID is skipped so the ID appears only once. Every other attribute,
    ''' main or sub-object, is written in collection order as one "name:value" string. An empty or
    ''' missing collection writes nothing, posts a message and still returns True.
    ''' </summary>
    Public Shared Function setOOCGeomInfoSub_Attributes(ByRef DBObj As DBObject, _
        ByVal OOCObjectID As Integer, ByVal Attributes As Collection) As Boolean
        '01.02.2011 erweitert für subobjekte
        setOOCGeomInfoSub_Attributes = True
        If Attributes IsNot Nothing AndAlso Attributes.Count > 0 Then
            Try

                Dim rb As New ResultBuffer
                rb.Add(New TypedValue(1001, "ISHXOOC_Attributes"))
                rb.Add(New TypedValue(1000, "OOCObjectID:" & OOCObjectID.ToString))
                For Each Attrib As TORTERIOAttribute In Attributes
                    If Attrib.Name <> "OOCObjectID" Then rb.Add(New TypedValue(1000, Attrib.PairString(":")))
                Next
                DBObj.XData = rb
                rb = Nothing
                setOOCGeomInfoSub_Attributes = True
            Catch ex As Exception
                MessageAdd2("OOCObjectData (Attributes) could not be saved to entity", ex, _
                    Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
                setOOCGeomInfoSub_Attributes = False
            End Try
        Else
            MessageAdd2("OOCObjectData (Attributes) could not be saved to entity, no attributes present", _
            Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
        End If
    End Function

    ''' <summary>
    ''' Writes this instance's attributes. It uses the caller's transaction, or opens a kernel
    ''' transaction here that is stopped with True on success and False on error. The entity is
    ''' opened by ObjectId for write, with erased entities allowed.
    ''' </summary>
    Public Function setOOCGeomInfoSub_Attributes(Optional ByRef TrAct As Transaction = Nothing) As Boolean
        '01.02.2011 neue Funktionenparameter
        Dim MyTrAct As Transaction = Nothing
        Try
            If TrAct Is Nothing Then

                MyTrAct = Me.pOOCKernelConnDoc.AcadDocDB_TransActionAdd(True)

            Else : MyTrAct = TrAct
            End If
            setOOCGeomInfoSub_Attributes = setOOCGeomInfoSub_Attributes(MyTrAct.GetObject(Me.AcadEnt.ObjectId, OpenMode.ForWrite, True, True), Me.OOCObjectID, Me.OOCAttributes)
            If TrAct Is Nothing Then Me.pOOCKernelConnDoc.AcadDocDB_TransActionStop(MyTrAct, True)
        Catch ex As Exception
            If TrAct Is Nothing Then Me.pOOCKernelConnDoc.AcadDocDB_TransActionStop(MyTrAct, False)
            setOOCGeomInfoSub_Attributes = False
        End Try
    End Function

    ''' <summary>
    ''' DispRep layout: app name, GIS handle (1005), DispRep ID (1071), draw order (1070), draw
    ''' function ID (1071), neighbour flag as 1 or 0 (1070). This matches the offsets getOOCGeomInfo
    ''' reads.
    ''' </summary>
    Public Shared Function setOOCGeomInfoSub_DispRep(ByRef DBObj As DBObject, _
        ByVal GisGeomHandle As String, _
        ByVal DispRepID As Integer, ByVal DrawFuncID As Integer, ByVal DrawFuncNeighbourDepending As Boolean, _
        ByVal DrawOrderFinal As Short) As Boolean
        Try
            Dim rb As New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRep"), _
                                       New TypedValue(1005, GisGeomHandle), _
                                       New TypedValue(1071, DispRepID), _
                                       New TypedValue(1070, DrawOrderFinal), _
                                       New TypedValue(1071, DrawFuncID), New TypedValue(1070, CShort(IIf(DrawFuncNeighbourDepending, 1, 0))))
            DBObj.XData = rb
            rb = Nothing
            setOOCGeomInfoSub_DispRep = True
        Catch ex As Exception
            MessageAdd2("OOCObjectData (DispRep) could not be saved to entity", ex, _
                Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            setOOCGeomInfoSub_DispRep = False
        End Try
    End Function

    ''' <summary>
    ''' DispRepAnno layout: app name, handle (1005), DispRep ID (1071). setOOCGeomInfo_OOCInfoAll
    ''' passes GisAnnoHandle as the handle.
    ''' </summary>
    Public Shared Function setOOCGeomInfoSub_DispRepAnnotation(ByRef DBObj As DBObject, _
        ByVal GisGeomHandle As String, ByVal DispRepID As Integer) As Boolean
        Try
            Dim rb As New ResultBuffer(New TypedValue(1001, "ISHXOOC_DispRepAnno"), _
                                       New TypedValue(1005, GisGeomHandle), _
                                       New TypedValue(1071, DispRepID))
            DBObj.XData = rb
            rb = Nothing
            setOOCGeomInfoSub_DispRepAnnotation = True
        Catch ex As Exception
            MessageAdd2("OOCObjectData (DispRepAnnotation) could not be saved to entity", ex, _
                Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            setOOCGeomInfoSub_DispRepAnnotation = False
        End Try
    End Function

    ''' <summary>
    ''' Prefixes the handle with the DispRep application name and "$". For example "2F" gives
    ''' "ISHXOOC_DispRep$2F".
    ''' </summary>
    Public Shared Function getOOCDispRepSelectID(ByVal GisGeomHandle As String) As String
        getOOCDispRepSelectID = "ISHXOOC_DispRep$" & GisGeomHandle
    End Function

    ''' <summary>
    ''' Writing a buffer that holds only an application name and no data removes that application's
    ''' XData from the entity. This is done for six OOC sections. The entity is upgraded to write
    ''' when needed, so it must be open in a transaction. The DispRepBaseHandles section and its
    ''' dictionary Xrecord are not touched here.
    ''' </summary>
    Public Shared Sub removeOOCGeomInfo(ByRef Ent As Entity)
        On Error Resume Next
        If Ent IsNot Nothing Then
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            If Ent.IsWriteEnabled Then

                Dim rb01 As New ResultBuffer
                rb01.Add(New TypedValue(1001, "ISHXOOC_OOCInfo"))
                Ent.XData = rb01
                rb01 = Nothing

                Dim rb02 As New ResultBuffer
                rb02.Add(New TypedValue(1001, "ISHXOOC_GISGeom"))
                Ent.XData = rb02
                rb02 = Nothing

                Dim rb03 As New ResultBuffer
                rb03.Add(New TypedValue(1001, "ISHXOOC_GISAnno"))
                Ent.XData = rb03
                rb03 = Nothing

                Dim rb04 As New ResultBuffer
                rb04.Add(New TypedValue(1001, "ISHXOOC_Attributes"))
                Ent.XData = rb04
                rb04 = Nothing

                Dim rb05 As New ResultBuffer
                rb05.Add(New TypedValue(1001, "ISHXOOC_DispRep"))
                Ent.XData = rb05
                rb05 = Nothing

                Dim rb06 As New ResultBuffer
                rb06.Add(New TypedValue(1001, "ISHXOOC_DispRepAnno"))
                Ent.XData = rb06
                rb06 = Nothing
            Else
                MessageAdd2("Element not write-enabled", Typ:=TORTERIOMessaging.MsgTypes.Information, Forced:=False)
            End If
        End If
        On Error GoTo 0
    End Sub

#End Region

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The copy shares the attribute collection, the
    ''' configuration object, the cached entity and the kernel connection with the original, so an
    ''' attribute edited on one shows on the other.
    ''' </summary>
    Public Function Clone() As OOCGeomInfo
        Return DirectCast(MemberwiseClone(), OOCGeomInfo)
    End Function


End Class

End Namespace
