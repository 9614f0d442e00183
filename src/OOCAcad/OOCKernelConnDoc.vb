' Ties one open CAD document to its own geometry kernel instance. The constructor measures the
' drawing's extents, creates the kernel with them, hands the kernel its callbacks, builds the
' drawing settings, applies tolerances and calls OOCGeomToKernel; only then does it register with
' the application object and switch database events on. myFinalize works in roughly reverse order:
' events go off first, then collections, settings and document references are released, and the
' kernel is disposed last. The geometry draw, add, remove and modify wrappers pass through
' Kernel_BeforeStartFunction, so setting pOOCKernelActive to False turns them into no-ops.
' Failures are mostly swallowed by On Error Resume Next and detected afterwards by comparing the
' message log against a baseline ID taken at the start.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCAcad.OOC_mdiMain
Imports System.Runtime.InteropServices.Marshal

Namespace OOCAcad
    Partial Public Class OOCKernelConnDoc

        Const BricsCAD_DebugPrint As Boolean = False

#Region "Property Definitions"
        ''' <summary>
        ''' Read elsewhere in the partial class; it starts True and nothing in this file changes it.
        ''' </summary>
        Friend BlInsert_SearchAllDirectories As Boolean = True
#End Region


#Region "Private Variables"
        '
        Private pKernelConnApp As OOCKernelConnApp
        '
        Private pKernel As OOC.OOCKernel.Application
        Private pAcadDoc As Bricscad.ApplicationServices.Document
        Private pAcadDocDB As Teigha.DatabaseServices.Database
        ''' <summary>
        ''' Created once in InitializeAcadDoc. AcadEventsActive can only switch events while this
        ''' object exists, so it must be created before the constructor enables events.
        ''' </summary>
        Private WithEvents pAcadDocEvents As OOCAcadDocEvents = Nothing
        Private pAcadDocLock As Bricscad.ApplicationServices.DocumentLock
        Private pAcadTransActionAlwaysCommit As Boolean = False
        ''' <summary>
        ''' Shared by all instances, so every document created in the process gets a distinct ID;
        ''' the counter is raised even when construction later fails.
        ''' </summary>
        Private Shared pLastUsedID As Integer
        Private pID As Integer
        '
        Private pUIListID As Integer
        '
        Private pOOCKernelActive As Boolean = True
        Private pEnableEvents_DebugWrite As Boolean = False
        Private pEnableEvents_DebugAcadWrite As Boolean = False
        Private pShowRegenTime As Boolean = False
        '
        Private pAcadModified_OOCObjInfoColl As Collection
        ''' <summary>
        ''' The four document-state collections are created together in the constructor and emptied
        ''' and released together in myFinalize.
        ''' </summary>
        Private pAcadAdded_OOCObjInfoColl As Collection
        Private pAcadErased_OOCObjInfoColl As Collection
        Private pAcadPickFirst_OOCObjInfoColl As Collection
        Private pKernelSendGeomModifiedWhenGripped As Boolean = False
        Friend pCalcDissolvedOutline As Boolean = True
        Private pDispRepDraw As Boolean = True
        Friend pGeomIsInRepair As Boolean = False
        Friend pCalcedDissolvedBaseHandles As Collection
        Friend pGeomDrawDoneHandles As Collection
        ''' <summary>
        ''' ReDim to -1 in the constructor, which gives an empty array rather than Nothing, so code
        ''' can take its length without a null check.
        ''' </summary>
        Friend pDispRepCreateFilter() As Integer
        Friend pDispRepSearchDisabled As Boolean = False
        ''' <summary>
        ''' Holds the per-drawing settings that are read by string key, such as DocTolerance or
        ''' DocSegment_MaxBulgeDist. It is Nothing until InitializeDrawingInfo succeeds, and several
        ''' members return defaults or skip work while it is missing.
        ''' </summary>
        Private WithEvents pDrawingInfo As OOCDrawingInfo
        '
        Private pAcadDocDB_NumberOfActiveTrAct_OoC As Integer = 0
        '
        Friend pTimeDraw As Double = 0
        ''' <summary>
        ''' Counts transactions opened through this class. The setter clamps it at zero, and
        ''' myFinalize warns when it is still above zero.
        ''' </summary>
        Friend pTimeTransAction As Double = 0
        Private pOOCEntRegenCounter As Integer = 0
        '
        Private pEventHandlerSet_CommandEnded As Boolean = False
        '


#End Region

#Region "Constructor/Destructor"
        ''' <summary>
        ''' Any runtime error inside is ignored, so success is judged only by whether new error
        ''' messages were logged after MsgLast. When that check fails, the half-built object tears
        ''' itself down through myFinalize instead of registering with the application.
        ''' </summary>
        Public Sub New(ByRef KernelConnApp As OOCKernelConnApp, ByRef AcadDoc As Bricscad.ApplicationServices.Document, Optional RepairGeom As Boolean = False)
            Dim MsgLast As Long
            '
            On Error Resume Next
            '
            ' Message zurücksetzen und aktuellen Text auslesen und merken
            MsgLast = MessagesLastID()
            '
            pLastUsedID = pLastUsedID + 1
            ' The ID is assigned before the null-document check, so even a rejected instance uses
            ' up a number.
            pID = pLastUsedID
            '
            If AcadDoc Is Nothing Then
                MessageAdd2("No AcadDocument to initialize OOCKernelConnDoc")
            Else
                pAcadDoc = AcadDoc
                pAcadDocDB = AcadDoc.Database
                pKernelConnApp = KernelConnApp
                ' The extents must be known before the kernel exists, because the kernel
                ' constructor takes them together with the shared configuration data.
                Dim ExtentsCords() As Double = Me.getOoCGeomExtents()
                pKernel = New OOC.OOCKernel.Application(Me.pOOCConfigData, ExtentsCords)
                pAcadModified_OOCObjInfoColl = New Collection
                pAcadAdded_OOCObjInfoColl = New Collection
                pAcadErased_OOCObjInfoColl = New Collection
                pAcadPickFirst_OOCObjInfoColl = New Collection
                ReDim pDispRepCreateFilter(-1)
                ' Runs before the IsInitialized check, so the kernel's values are reset even when
                ' the rest of the setup is skipped.
                Me.Kernel_InitializeValues()
                If Not pKernel Is Nothing Then
                    If pKernel.IsInitialized = True Then
                        ' Registers the callbacks first, so any geometry the kernel produces
                        ' during the steps below can already reach this document.
                        Me.InitializeKernel()
                        ' InitializeKernelTolerances reads tolerance values from pDrawingInfo, which only
                        ' exists after InitializeAcadDoc has run, so these three calls must stay
                        ' in this order.
                        Me.InitializeAcadDoc()
                        Me.InitializeKernelTolerances()
                        'Dokument nach Kernel übertragen
                        Me.OOCGeomToKernel("", RepairGeom, False)
                    End If
                End If
                ' One check covers every step since MsgLast, so an error from the extents, the
                ' drawing settings or the geometry transfer all produce this same summary message.
                If MessagesErrOccured(MsgLast) Then
                    MessageAdd2("Kernel.Application could not be initialized")
                End If
            End If
            '
            If MessagesErrOccured(MsgLast) = False Then
                ' Registration and event activation happen only at the very end. This keeps
                ' database events from reaching a document whose kernel or drawing settings are
                ' still incomplete.
                pKernelConnApp.DocColl_AddDoc(Me)
                Me.AcadEventsActive = True
            Else
                ' Klasse wieder deaktivieren:
                Me.myFinalize()
            End If
            ' Fehler-Abfang deaktivieren
            On Error GoTo 0
        End Sub
        '
        Public Sub myFinalize()
            ' Events are switched off first, so no database notification arrives while the
            ' collections and the kernel are being released below.
            On Error Resume Next
            Me.AcadEventsActive = False
            pKernelConnApp.DocColl_RemoveDoc(Me)
            ' Only the removal call can have raised this error, because Err is cleared right after
            ' this check and before the later steps.
            If Err.Number <> 0 Then
                Call MessageAdd2("Document could not be released from KernelConnDoc-Collection", Err)
            End If
            Err.Clear()
            '
            If AcadDocDB IsNot Nothing AndAlso AcadDocDB.TransactionManager.NumberOfActiveTransactions > 0 Then
                MsgBox("da sind noch transactions offen")
            End If
            If pAcadDocDB_NumberOfActiveTrAct_OoC > 0 Then
                MsgBox("da sind noch transactions offen (OOC)")
            End If
            If Not pAcadDocEvents Is Nothing Then
                pAcadDocEvents.myFinalize()
                pAcadDocEvents = Nothing
            End If
            If Not pAcadModified_OOCObjInfoColl Is Nothing Then
                pAcadModified_OOCObjInfoColl.Clear()
                pAcadModified_OOCObjInfoColl = Nothing
            End If
            If Not pAcadAdded_OOCObjInfoColl Is Nothing Then
                pAcadAdded_OOCObjInfoColl.Clear()
                pAcadAdded_OOCObjInfoColl = Nothing
            End If

            If Not pAcadErased_OOCObjInfoColl Is Nothing Then
                pAcadErased_OOCObjInfoColl.Clear()
                pAcadErased_OOCObjInfoColl = Nothing
            End If
            If Not pAcadPickFirst_OOCObjInfoColl Is Nothing Then
                pAcadPickFirst_OOCObjInfoColl.Clear()
                pAcadPickFirst_OOCObjInfoColl = Nothing
            End If

            If pDrawingInfo IsNot Nothing Then
                pDrawingInfo.myFinalize()
                pDrawingInfo = Nothing
            End If

            ' The document references are dropped before FinalizeKernel, which releases the kernel
            ' and the application reference last.
            pAcadDocDB = Nothing
            pAcadDoc = Nothing
            Me.FinalizeKernel()
            ' Fehler-Abfang deaktivieren
            On Error GoTo 0
        End Sub
        ''' <summary>
        ''' Returns the bounding box as {minX, minY, maxX, maxY}. With no matching entity the array
        ''' keeps its default zeros. If an exception occurs, the method falls back to the
        ''' database-wide extents from getExtents.
        ''' </summary>
        Private Function getOoCGeomExtents() As Double()
            Dim ext(3) As Double
            Dim myTa As Teigha.DatabaseServices.Transaction = Nothing
            Try
                'Select All from Modelspace, as Extents can not be calculated by OOCGeomObjects when they are divided by Blocks
                Dim erg As Boolean = True
                Dim docSelSet As Teigha.DatabaseServices.ObjectIdCollection = Nothing
                ' The transaction is stopped in the Finally block, so it is closed on the success
                ' path and on the exception path alike.
                myTa = Me.AcadDocDB_TransActionAdd(True)
                '
                erg = Not myTa Is Nothing
                ' For the active document, entities are picked through the editor by their
                ' extended-data application name. The names must be registered first, which is why
                ' RegisterEEDAppNames runs just before the selection.
                If erg = True AndAlso pAcadDoc.IsActive Then
                    If erg = True Then erg = OOCGeomInfo.RegisterEEDAppNames(myTa, pAcadDocDB)
                    If erg = True Then
                        docSelSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_GISGeom")
                        erg = Not docSelSet Is Nothing AndAlso docSelSet.Count > 0
                    End If
                ElseIf erg = True Then
                    'in kompletter Zeichnung
                    Dim docMs As Teigha.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(myTa, pAcadDocDB, Teigha.DatabaseServices.OpenMode.ForRead)
                    docSelSet = New Teigha.DatabaseServices.ObjectIdCollection
                    For Each Id As Teigha.DatabaseServices.ObjectId In docMs
                        If Id.ObjectClass.DxfName Like "*LINE*" Then docSelSet.Add(Id)
                    Next
                    erg = Not docSelSet Is Nothing AndAlso docSelSet.Count > 0
                End If
                If erg = True Then
                    ' The min slots start at Double.MaxValue and the max slots at Double.MinValue,
                    ' so the first usable entity sets all four. A slot that no entity sets is
                    ' reset to 0 after the loop.
                    ext(0) = Double.MaxValue
                    ext(1) = Double.MaxValue
                    ext(2) = Double.MinValue
                    ext(3) = Double.MinValue

                    For Each idObj As Object In docSelSet

                        Dim idLoop As Teigha.DatabaseServices.ObjectId = DirectCast(idObj, Teigha.DatabaseServices.ObjectId)
                        If idLoop.IsValid AndAlso Not idLoop.IsErased Then
                            Dim acEnt As Teigha.DatabaseServices.Entity
                            acEnt = myTa.GetObject(idLoop, Teigha.DatabaseServices.OpenMode.ForRead)
                            ' Block references are skipped because their extents are not usable
                            ' for this purpose. A failure on a single entity is swallowed so that
                            ' the remaining entities still count.
                            If Not TypeOf (acEnt) Is Teigha.DatabaseServices.BlockReference Then
                                'Teigha.DatabaseServices.BlockReference e.g. have extents but not usable, allows
                                Try
                                    Dim extTmp As Teigha.DatabaseServices.Extents3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(acEnt)
                                    ' A coordinate that is exactly 0 never updates its slot.
                                    ' Example: entities spanning (10,20)-(50,60) and
                                    ' (5,30)-(40,80) give {5, 20, 50, 80}; one spanning
                                    ' (0,20)-(50,60) alone gives {0, 20, 50, 60} only because of
                                    ' the reset below.
                                    If extTmp.MinPoint.X <> 0 AndAlso extTmp.MinPoint.X < ext(0) Then ext(0) = extTmp.MinPoint.X
                                    If extTmp.MinPoint.Y <> 0 AndAlso extTmp.MinPoint.Y < ext(1) Then ext(1) = extTmp.MinPoint.Y
                                    If extTmp.MaxPoint.X <> 0 AndAlso extTmp.MaxPoint.X > ext(2) Then ext(2) = extTmp.MaxPoint.X
                                    If extTmp.MaxPoint.Y <> 0 AndAlso extTmp.MaxPoint.Y > ext(3) Then ext(3) = extTmp.MaxPoint.Y
                                Catch ex As Exception
                                End Try
                            End If
                            acEnt = Nothing
                        End If
                    Next
                    ' Any slot still at its sentinel value was never set by an entity and becomes
                    ' 0, so the kernel never receives Double.MaxValue or Double.MinValue.
                    If ext(0) = Double.MaxValue Then ext(0) = 0
                    If ext(1) = Double.MaxValue Then ext(1) = 0
                    If ext(2) = Double.MinValue Then ext(2) = 0
                    If ext(3) = Double.MinValue Then ext(3) = 0

                End If


            Catch ex As System.Exception
                MessageAdd2("Fehler bei Ermittlung der GeomExtents", ex, MsgTypes.TaskCancel)
                ext = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getExtents(AcadDocDB, False)
            Finally
                Me.AcadDocDB_TransActionStop(myTa, False, False)
            End Try
            Return ext
        End Function
        ''' <summary>
        ''' Registers callbacks so the kernel calls back into this object to draw or delete geometry
        ''' and to draw debug polylines and points. It also enables geometry modification, drawing
        ''' and parent calculation on add, and leaves debug drawing off.
        ''' </summary>
        Private Sub InitializeKernel()
            On Error Resume Next
            'Eventhandler dem Kernel-App bekanntmachen:
            pKernel.GeomDrawHandlerAdress = New OOC.OOCKernel.Application.DelegateGeomDrawObjects(AddressOf EventHandler_GeomDraw)
            pKernel.GeomDeleteHandlerAdress = New OOC.OOCKernel.Application.DelegateGeomDeleteObjects(AddressOf EventHandler_GeomDelete)
            pKernel.DebugDrawPlineHandlerAdress = New OOC.OOCKernel.Application.DelegateDebugDrawPline(AddressOf EventHandler_DebugDrawPline)
            pKernel.DebugDrawPointsHandlerAdress = New OOC.OOCKernel.Application.DelegateDebugDrawPoints(AddressOf EventHandler_DebugDrawPoints)
            pKernel.GeomModifyEnable = True
            pKernel.GeomDrawEnable = True
            pKernel.GeomAdd_CalcParentEnable = True
            pKernel.DebugDrawEnable = False

            If Err.Number <> 0 Then
                MessageAdd2("Error initializig Eventhandling with Kernel", Err)
            End If
            On Error GoTo 0
        End Sub
        ''' <summary>
        ''' Does nothing unless both the drawing settings and the kernel exist. The tolerance comes
        ''' through the Tolerance property, which reads DocTolerance.
        ''' </summary>
        Private Sub InitializeKernelTolerances()
            'Kernel + aktuelle zeichnungsabhängige Einstellungen (pOOCSettings) initialisieren
            If Not pDrawingInfo Is Nothing AndAlso Not pKernel Is Nothing Then
                'Kernel mit Tolerance initialisieren:
                Me.Kernel_setGeomTolerance(Me.Tolerance)
                Me.Kernel_setGeomTol_MaxBulgeDist(pDrawingInfo("DocSegment_MaxBulgeDist"))
                Me.Kernel_setGeomTol_MinCircleSegments(pDrawingInfo("DocSegment_MinCircleSegments"))

            End If
        End Sub
        ''' <summary>
        ''' Clears pKernelConnApp as well, so OOCKernelConnApp and DgmEnabled are no longer usable
        ''' after teardown.
        ''' </summary>
        Private Sub FinalizeKernel()
            On Error Resume Next
            pKernel.Dispose()
            pKernel = Nothing
            pKernelConnApp = Nothing

            If Err.Number <> 0 Then
                MessageAdd2("Error initializig Eventhandling with Kernel", Err, MsgTypes.TaskCancel)
            End If
            On Error GoTo 0
        End Sub
        ''' <summary>
        ''' The transaction is stopped with the combined result erg, so its outcome depends on both
        ''' the drawing-info creation and the name registration having succeeded.
        ''' </summary>
        Private Sub InitializeAcadDoc()
            Dim erg As Boolean = True
            '
            On Error Resume Next
            '
            ' Defaults definieren und DrawingTolerance initialisieren :
            Dim acDocDB_TransAction As Teigha.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)
            erg = Not acDocDB_TransAction Is Nothing
            If erg = True Then erg = InitializeDrawingInfo()
            If erg = True Then erg = OOCGeomInfo.RegisterEEDAppNames(acDocDB_TransAction, pAcadDocDB)
            '
            Me.AcadDocDB_TransActionStop(acDocDB_TransAction, erg, False)
            ' The event object is created only once, even if this method runs again, so existing
            ' event wiring is not duplicated.
            If pAcadDocEvents Is Nothing Then
                'initialize AcadConnDB:
                pAcadDocEvents = New OOCAcadDocEvents(pAcadDoc, False)
            End If
            ' Fehler-Abfang deaktivieren
            On Error GoTo 0
        End Sub
        ''' <summary>
        ''' Success means that constructing OOCDrawingInfo added no error message after the
        ''' baseline; runtime errors themselves are suppressed.
        ''' </summary>
        Private Function InitializeDrawingInfo() As Boolean
            Dim Erg As Boolean
            Dim MsgLast As Long

            On Error Resume Next
            ' Message zurücksetzen und aktuellen Text auslesen und merken
            MsgLast = MessagesLastID()
            '
            pDrawingInfo = New OOCDrawingInfo(Me)
            '
            'Fehler bei Ini Datei-Zugriff ?
            Erg = Not MessagesErrOccured(MsgLast)
            '
            ' Fehler-Abfang deaktivieren
            On Error GoTo 0
            Return Erg
            '
        End Function

        Public ReadOnly Property ID() As Integer
            Get
                Return pID
            End Get
        End Property

        ''' <summary>
        ''' The string form of ID, unique within the process because of the shared counter.
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return pID.ToString
            End Get
        End Property
        '
        '
        Public Property UIListID() As Integer
            Get
                Return pUIListID
            End Get
            Set(ByVal value As Integer)
                pUIListID = value
            End Set
        End Property
        '
        'Darstellungsergebnis siehe: pDrawingInfo (OOCDrawingInfo)
        '
        Friend ReadOnly Property pOOCConfigData As OOC.OOCConfig.OOCConfigData
            Get
                ' Every document reads the same shared configuration object from the UI module.
                Return OOCAcad.OOC_UiMain.OOCConfigData
            End Get
        End Property
        Public ReadOnly Property OOCDrawingInfo As OOCDrawingInfo
            Get
                Return pDrawingInfo
            End Get
        End Property

        Public ReadOnly Property OOCScalesToShow_DispRepShowAll As Boolean
            Get
                Return pDrawingInfo("OOCScalesToShow_DispRepShowAll")
            End Get
        End Property
        '
        Public ReadOnly Property OOCKernel() As OOC.OOCKernel.Application
            Get
                Return pKernel
            End Get
        End Property
        '
        Public ReadOnly Property OOCKernelConnApp() As OOCKernelConnApp
            Get
                Return pKernelConnApp
            End Get
        End Property

        Public ReadOnly Property DgmEnabled() As Boolean
            Get
                Return pKernelConnApp.DgmEnabled
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return DocName_FromDocDB(pAcadDoc)
            End Get
        End Property
        '
        Public ReadOnly Property NameShort() As String
            Get
                Dim Res As String = Me.Name
                ' Keeps only the text after the last backslash; for example "x\y\plan.dwg" becomes
                ' "plan.dwg". A name with no backslash, or whose only backslash is the first
                ' character, is returned unchanged.
                If Res.IndexOf("\") > 0 Then
                    Res = Res.Substring(Res.LastIndexOf("\") + 1)
                End If
                Return Res
            End Get
        End Property
        '
        Public ReadOnly Property AcadDoc() As Bricscad.ApplicationServices.Document
            Get
                Return pAcadDoc
            End Get
        End Property

        Public ReadOnly Property AcadDocDB() As Teigha.DatabaseServices.Database
            Get
                Return pAcadDocDB
            End Get
        End Property

        Public ReadOnly Property AcadDocED() As Bricscad.EditorInput.Editor
            Get
                If Not pAcadDoc Is Nothing Then
                    AcadDocED = pAcadDoc.Editor
                Else
                    AcadDocED = Nothing
                End If
            End Get
        End Property
        '
        Public Property AcadDocDB_NumberOfActiveTrAct_OoC() As Integer
            Get
                Return pAcadDocDB_NumberOfActiveTrAct_OoC
            End Get
            Set(ByVal value As Integer)
                ' A negative value is clamped to 0 and a message is logged. For example,
                ' decrementing from 0 stores 0 rather than -1.
                If value < 0 Then
                    Call MessageAdd2("Fehler bei TransAction-OoC, Wert für pAcadDocDB_NumberOfActiveTrAct_OoC wäre kleiner 0.")
                    pAcadDocDB_NumberOfActiveTrAct_OoC = 0
                Else
                    pAcadDocDB_NumberOfActiveTrAct_OoC = value
                End If
            End Set
        End Property
        '
        Public Property AcadEventsActive() As Boolean
            Get
                ' Reports False and ignores assignments while no event object exists, for instance
                ' before InitializeAcadDoc or after myFinalize.
                If Not pAcadDocEvents Is Nothing Then
                    AcadEventsActive = pAcadDocEvents.DatabaseEventHandlingActive
                Else
                    AcadEventsActive = False
                End If
            End Get
            Set(ByVal value As Boolean)
                If Not pAcadDocEvents Is Nothing Then
                    pAcadDocEvents.DatabaseEventHandlingActive = value
                End If
            End Set
        End Property
        '
        Public ReadOnly Property Tolerance() As Double
            Get
                Dim erg As Double = 0
                ' Returns 0 while no drawing settings are loaded.
                If Not pDrawingInfo Is Nothing Then
                    erg = pDrawingInfo("DocTolerance")
                End If
                Return erg
            End Get
        End Property
#End Region

#Region "Error Checking"
        ''' <summary>
        ''' The gate for the geometry draw, add, remove and modify wrappers below. When it returns
        ''' False they skip the kernel and return 0, the default value of their result type.
        ''' </summary>
        Private Function Kernel_BeforeStartFunction() As Boolean
            If pOOCKernelActive = True Then
                Return True
            Else
                Return False
            End If
        End Function
#End Region

#Region "Sich selbst welche events schickende Kernel-Function Kapseln"
        Public Sub Kernel_InitializeValues()

            pKernel.InitializeValues()
        End Sub
        ''' <summary>
        ''' A fresh kernel message object is created for each call.
        ''' </summary>
        Public Sub Kernel_ClearAll(ByVal doBackup As Boolean)
            '
            pKernel.Empty_All(New OOC.OOCKernel.OOCKernelMessage, doBackup)
            '
        End Sub
        Public Sub Kernel_FormShow()
            Dim MsgLast As Long

            ' Message zurücksetzen und aktuellen Text auslesen und merken
            MsgLast = MessagesLastID()
            '
            If Not pKernel Is Nothing Then
                pKernel.KernelFormShow()
            Else
                MessageAdd2("Kernel not initialized")
            End If
        End Sub

        '
        Public Sub Kernel_setActive()
            If Not pKernel Is Nothing Then
                pKernel.Activate()
            End If
        End Sub
        '
        Public Sub Kernel_setGeomTolerance(ByVal Value As Double)

            On Error Resume Next
            If Not pKernel Is Nothing Then
                pKernel.GeomTolerance = Value
            End If
            On Error GoTo 0
        End Sub
        Public Sub Kernel_setGeomTol_MinCircleSegments(ByVal Value As Integer)
            On Error Resume Next
            If Not pKernel Is Nothing Then
                pKernel.MinCircleSegments = Value
            End If
            On Error GoTo 0
        End Sub
        ''' <summary>
        ''' Like the other setters here, it ignores a missing kernel and suppresses any error raised
        ''' by the kernel property.
        ''' </summary>
        Public Sub Kernel_setGeomTol_MaxBulgeDist(ByVal Value As Double)
            On Error Resume Next
            If Not pKernel Is Nothing Then
                pKernel.MaxBulgeDist = Value
            End If
            On Error GoTo 0
        End Sub
        '
        Public Sub Kernel_setSegmentPolyAngleSpeed(ByVal Value As Double)
            On Error Resume Next
            If Not pKernel Is Nothing Then
                pKernel.SegmentPolyAngleSpeed = Value
            End If
            On Error GoTo 0
        End Sub
        '
        Public Sub Kernel_setKernelActive(ByVal Value As Boolean)
            pOOCKernelActive = Value
        End Sub
        '
        Public Sub Kernel_setDebugDrawEnable(ByVal Value As Boolean)
            If Not pKernel Is Nothing Then
                pKernel.DebugDrawEnable = Value
            Else
                MessageAdd2("No Kernel active for current Drawing")
            End If

        End Sub
        '
        Public Function Kernel_DrawIDs(ByVal ThemeIDs As OOC.OOCKernel.TORTERIOArray,
            ByVal ExternalIDs As OOC.OOCKernel.TORTERIOArray,
            Optional ByVal IsChanged As Boolean = False,
            Optional ByVal IsNew As Boolean = False) As Long
            '
            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.Draw_ID(New OOC.OOCKernel.OOCKernelMessage, ThemeIDs, ExternalIDs, IsChanged, IsNew)
            End If
            '
        End Function

        ''' <summary>
        ''' For a polygon, area and length are placed into the object's attributes just for this one
        ''' evaluation, and for an arc only the length. Any earlier entry with the same key is
        ''' removed first, because Collection.Add fails on a duplicate key. The type check is exact,
        ''' so derived types take the plain branch. The trimmed result of the script evaluation is
        ''' returned.
        ''' </summary>
        Friend Function Kernel_FormulaEval(ByVal FormulaStr As String, Optional ByRef OOCAttributes As Collection = Nothing, Optional ByVal Pnt As OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing, Optional ByVal OOCDispRepScale As Double = 0, Optional ByRef OOCGeomObj As OOC.OOCKernel.OOCGeom.OOCGeomBase = Nothing) As String
            Dim buf As String = ""
            If Not OOCGeomObj Is Nothing AndAlso OOCGeomObj.GetType.Equals(GetType(OOC.OOCKernel.OOCGeom.OOCGeomPoly)) Then
                Dim myattr As New OOC.OOCKernel.TORTERIOAttribute("OOCEntArea", OOCGeomObj.AreaNetto)
                If OOCGeomObj.Attributes.Contains(myattr.Key) Then OOCGeomObj.Attributes.Remove(myattr.Key)
                OOCGeomObj.Attributes.Add(myattr, myattr.Key)

                myattr = New OOC.OOCKernel.TORTERIOAttribute("OOCEntLength", OOCGeomObj.Length2D)
                If OOCGeomObj.Attributes.Contains(myattr.Key) Then OOCGeomObj.Attributes.Remove(myattr.Key)
                OOCGeomObj.Attributes.Add(myattr, myattr.Key)

                buf = Trim(pKernel.OOCFormulaEvalJS(FormulaStr, OOCAttributes, Pnt, OOCDispRepScale))

                ' The temporary entries are removed under their TORTERIOKey_ prefixed keys once
                ' the formula has been evaluated.
                If OOCGeomObj.Attributes.Contains("TORTERIOKey_OOCEntArea") Then OOCGeomObj.Attributes.Remove("TORTERIOKey_OOCEntArea")
                If OOCGeomObj.Attributes.Contains("TORTERIOKey_OOCEntLength") Then OOCGeomObj.Attributes.Remove("TORTERIOKey_OOCEntLength")


            ElseIf Not OOCGeomObj Is Nothing AndAlso OOCGeomObj.GetType.Equals(GetType(OOC.OOCKernel.OOCGeom.OOCGeomArc)) Then
                Dim myattr As New OOC.OOCKernel.TORTERIOAttribute("OOCEntLength", OOCGeomObj.Length2D)
                If OOCGeomObj.Attributes.Contains(myattr.Key) Then OOCGeomObj.Attributes.Remove(myattr.Key)
                OOCGeomObj.Attributes.Add(myattr, myattr.Key)
                buf = Trim(pKernel.OOCFormulaEvalJS(FormulaStr, OOCAttributes, Pnt, OOCDispRepScale))
                If OOCGeomObj.Attributes.Contains("TORTERIOKey_OOCEntLength") Then OOCGeomObj.Attributes.Remove("TORTERIOKey_OOCEntLength")
            Else
                buf = Trim(pKernel.OOCFormulaEvalJS(FormulaStr, OOCAttributes, Pnt, OOCDispRepScale))
            End If
            Return buf
        End Function

        '
        Private Overloads Function Kernel_GeomAdd(ByVal ThemeID As Integer,
            ByVal ExternalID As Long,
            ByVal PointArr As OOC.OOCKernel.TORTERIOArray,
            ByVal Attributes As Collection,
            Optional ByVal GeomArea As Double = 0.0) As Integer
            '
            Dim UpdateComplexDispReps As Boolean

            If Kernel_BeforeStartFunction() = True Then
                ' The complex display-representation flag is read from the drawing settings at
                ' each call, and the annotation flag from the application settings, so changes
                ' take effect on the next add.
                UpdateComplexDispReps = pDrawingInfo("OOCUpdateComlexDispReps")
                Return pKernel.GeomAdd(New OOC.OOCKernel.OOCKernelMessage, ThemeID, ExternalID, PointArr, Attributes, GeomArea, UpdateComplexDispReps, My.Settings.GeomAdd_AutoSetAnno)
            End If
            '
        End Function
        '
        Public Overloads Function Kernel_GeomAdd(ByRef ThemeIDArr As OOC.OOCKernel.TORTERIOArray,
                                                ByRef ExternalIDArr As OOC.OOCKernel.TORTERIOArray,
                                                ByRef PointArrArr As OOC.OOCKernel.TORTERIOArray,
                                                ByRef AttributesArr As OOC.OOCKernel.TORTERIOArray,
                                                Optional ByRef GeomAreaArr As OOC.OOCKernel.TORTERIOArray = Nothing,
                                                Optional ByVal OffsetArr As OOC.OOCKernel.TORTERIOArray = Nothing,
                                                Optional ByVal doRestoreAtts As Boolean = False) As Integer
            '
            Dim UpdateComplexDispReps As Boolean

            If Kernel_BeforeStartFunction() = True Then
                'Effizienter mit >5 OOCGeomBase.add. GeomAdd-Calls
                UpdateComplexDispReps = pDrawingInfo("OOCUpdateComlexDispReps")
                ' Geometry data arrives as parallel arrays, one entry per object, and is passed on
                ' in a single kernel call. Optional area and offset arrays and doRestoreAtts are
                ' forwarded as given.
                Return pKernel.GeomAdd(New OOC.OOCKernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr, PointArrArr, AttributesArr, GeomAreaArr, UpdateComplexDispReps, My.Settings.GeomAdd_AutoSetAnno, doRestoreAtts, OffsetArr)
            End If
            '
        End Function
        '
        Private Overloads Function Kernel_GeomRemoved(ByVal ExternalID As Long) As Integer
            '
            If Kernel_BeforeStartFunction() = True Then
                ' The True argument is passed on the same way by all three removal overloads.
                Return pKernel.GeomRemoved(New OOC.OOCKernel.OOCKernelMessage, ExternalID, True)
            End If
            '
        End Function
        Private Overloads Function Kernel_GeomRemoved(ByVal ExternalIDs As OOC.OOCKernel.TORTERIOArray) As Integer
            '
            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.GeomRemoved(New OOC.OOCKernel.OOCKernelMessage, ExternalIDs, True)
            End If
            '
        End Function
        Private Overloads Function Kernel_GeomRemoved(ByRef KernelMsgID As OOC.OOCKernel.OOCKernelMessage, ByVal ExternalID As Long) As Integer
            '
            If Kernel_BeforeStartFunction() = True Then
                ' IIf evaluates both branches, so a new message object is built even when the
                ' caller supplies one. The caller's message is used whenever it is not Nothing.
                Return pKernel.GeomRemoved(IIf(KernelMsgID Is Nothing, New OOC.OOCKernel.OOCKernelMessage, KernelMsgID), ExternalID, True)
            End If
            '
        End Function
        '
        Public Overloads Function Kernel_GeomModified(ByVal ThemeID As Integer,
                                                        ByVal ExternalID As Long,
                                                        ByVal PointArr As OOC.OOCKernel.TORTERIOArray,
                                                        ByVal Attributes As Collection,
                                                        ByVal doCutting As Boolean) As Integer
            '
            If Kernel_BeforeStartFunction() = True Then
                ' doCutting is forwarded unchanged; each call gets a fresh kernel message object.
                Return pKernel.GeomModified(New OOC.OOCKernel.OOCKernelMessage, ThemeID, ExternalID, PointArr, Attributes, doCutting)
            End If
            '
        End Function
        '
        Public Overloads Function Kernel_GeomModified(ByVal ThemeIDArr As OOC.OOCKernel.TORTERIOArray,
                                                ByVal ExternalIDArr As OOC.OOCKernel.TORTERIOArray,
                                                ByVal PointArrArr As OOC.OOCKernel.TORTERIOArray,
                                                ByVal AttributesArr As OOC.OOCKernel.TORTERIOArray,
                                                 ByVal doCutting As Boolean) As Integer
            '
            If Kernel_BeforeStartFunction() = True Then
                'Effizienter mit >5 OOCGeomBase.add. GeomAdd-Calls
                Return pKernel.GeomModified(New OOC.OOCKernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr, PointArrArr, AttributesArr, doCutting)
            End If
            '
        End Function

#End Region

    End Class
End Namespace
