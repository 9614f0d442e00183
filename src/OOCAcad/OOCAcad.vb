' Connects the BricsCAD host to the kernel layer. A drop target captures a dropped library object
' and its screen position into shared command state, then starts an internal command. Two
' list-item classes carry display-scale and theme rows; the display-scale row resolves its numeric
' scale lazily from the configured scale collection. An application-level connector keeps a
' shared, keyed collection of per-drawing connection objects. Document-manager events drive it:
' creation is deferred to the next Idle, activation pushes the drawing into the UI, and
' destruction finalizes the matching connection; the collection exists only after InitializeValues
' and is torn down by myFinalize.
#Region "Imports Statements"
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports STH = TORTERIO.TORTERIOTools.TORTERIOStringLib
Imports TDT = TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TDT2 = TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc
Imports ACAD = Bricscad.ApplicationServices.Application


#End Region

Namespace OOCAcad

''' <summary>
''' Handles drops onto the drawing window by storing the dropped object and position; placement
''' happens later in the command started by name.
''' </summary>
Public Class OOCDropTarget
    Inherits Bricscad.Windows.DropTarget

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnDrop(e As System.Windows.Forms.DragEventArgs)
        ' Because errors resume, a failing GetData or cast leaves xDroppedObject as Nothing, so a
        ' drop carrying any other payload type is ignored.
        On Error Resume Next
        Dim xDroppedObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
        'hier Bibliotheksobjekt aus der Ablage lesen
        xDroppedObject = CType( e.Data.GetData( GetType( TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject ) ),  _
              TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject )

        If Not xDroppedObject Is Nothing Then
            ' The shared fields are written before the command starts so that the command handler
            ' can read the object and the drop coordinates.
            OOCDocCommands.OOCLastDropped_OOCObject = xDroppedObject
            OOCDocCommands.OOCLastDroppedX = e.X
            OOCDocCommands.OOCLastDroppedY = e.Y

            ' The command runs only for a recognised library object; the string passed identifies
            ' this source to OOCCommandStartFromInternal.
            OOCDocCommands.OOCCommandStartFromInternal( "OOCDropTarget" )
        End If
        On Error GoTo 0
    End Sub
End Class

''' <summary>
''' A list row for a display representation: M1 holds the scale as text, M2 the ID of its entry in
''' OOCDispScaleColl, and DrawScale returns the numeric scale for that ID, cached after the first
''' successful lookup.
''' </summary>
Public Class LstItemDispRep
    Private pID As String = "-1"
    Private pName As String = ""
    Private pDesc As String = ""
    Private pM1 As String = "5000"
    ''' <summary>
    ''' pM2 (ID 10) and pM2Evaluated (5000) are separate defaults; neither is derived from the
    ''' other.
    ''' </summary>
    Private pM2 As Integer = 10
    Private pM2Evaluated As Double = 5000
    ''' <summary>
    ''' False means pM2Evaluated is stale and DrawScale must look the value up again.
    ''' </summary>
    Private pM2IsEvaluated As Boolean = False
    Private pActive As Integer = 0

    Private pIsForExchange As Boolean = False

    Public Sub New()


    End Sub

    ''' <summary>
    ''' Resolves M2 by scanning OOCDispScaleColl for the first entry whose DispScale text equals M1
    ''' exactly as a string. For example, M1 "1000" matching an entry with ID 2 gives pM2 = 2, while
    ''' "1000.0" would not match. With no match pM2 stays 10.
    ''' </summary>
    Public Sub New( ByVal ID As String, _
                    ByVal Name As String, _
                    ByVal Desc As String, _
                    ByVal M1 As String, _
                    ByVal OnlyForExchange As Boolean )

        pID = ID
        pName = Name
        pDesc = Desc
        pM1 = M1
        Dim xOOCDispScale As OOC.OOCConfig.OOCConfigData.OOCDispScale
        For Each xOOCDispScale In OOC_UiMain.OOCConfigData.OOCDispScaleColl
            If xOOCDispScale.Item( "DispScale" ).ToString = pM1 Then
                pM2 = xOOCDispScale.Item( "ID" )
                Exit For
            End If
        Next
        pActive = 0
        pIsForExchange = OnlyForExchange
    End Sub

    ''' <summary>
    ''' Chains to the five-argument constructor, then overwrites the looked-up pM2 with the explicit
    ''' M2; the cache flag is still False from construction, so DrawScale will follow the new ID.
    ''' </summary>
    Public Sub New( ByVal ID As String, _
                      ByVal Name As String, _
                      ByVal Desc As String, _
                      ByVal M1 As String, _
                      ByVal M2 As Integer, _
                      ByVal Active As Integer, _
                      ByVal OnlyForExchange As Boolean )

        Me.New( ID, Name, Desc, M1, OnlyForExchange )
        pM2 = M2
        pActive = Active

    End Sub


    Public Property ID() As String
        Get
            Return pID
        End Get
        Set( ByVal value As String )
            pID = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set( ByVal value As String )
            pName = value
        End Set
    End Property

    Public Property Desc() As String
        Get
            Return pDesc
        End Get
        Set( ByVal value As String )
            pDesc = value
        End Set
    End Property

    Public Property M1() As String
        Get
            Return pM1
        End Get
        Set( ByVal value As String )
            ' Changing M1 does not touch pM2 or the cache, so DrawScale keeps following M2 only.
            pM1 = value
        End Set
    End Property

    Public Property M2() As Integer
        Get
            Return pM2
        End Get

        'setzen vom Massstab (zugeh. ID, nicht Wert (als Beispiel 2 für Ort (1000))
        Set( ByVal value As Integer )
            pM2 = value
            pM2IsEvaluated = False 'dann wird beim lesen von DrawScale neu geholt
        End Set
    End Property
    ''' <summary>
    ''' Hidden from property grids. On a stale cache it looks up pM2 as a string key; a missing key
    ''' or item yields 5000 without caching, so the lookup is repeated on every read. For example,
    ''' pM2 = 2 with entry "2" having DispScale 1000 returns 1000 and caches it.
    ''' </summary>
    <ComponentModel.Browsable( False )> _
    Public ReadOnly Property DrawScale() As Double
        Get
            On Error Resume Next
            Dim xDrawScale As Double
            If Not pM2IsEvaluated Then
                xDrawScale = 5000
                If OOC_UiMain.OOCConfigData.OOCDispScaleColl.Contains( pM2.ToString ) Then
                    Dim xOOCDispScale As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCDispScale
                    xOOCDispScale = OOC_UiMain.OOCConfigData.OOCDispScaleColl.Item( pM2.ToString )
                    If Not xOOCDispScale Is Nothing Then

                        ' The read runs under Resume Next; the Err check that follows decides
                        ' whether the value is trusted and cached.
                        pM2Evaluated = xOOCDispScale( "DispScale" )

                        If Err.Number = 0 Then
                            'hier nur setzen, ansonsten wird es das nächste mal versucht
                            pM2IsEvaluated = True
                            xDrawScale = pM2Evaluated
                        Else
                            Debug.WriteLine( "duerfte nicht vorkommen LstItemDispRep.DrawScale(1)" )
                        End If
                    End If
                End If

                Return xDrawScale
            Else
                Return Me.pM2Evaluated
            End If
            On Error GoTo 0
        End Get
    End Property

    Public Property Active() As Integer
        Get
            Return pActive
        End Get
        Set( ByVal value As Integer )
            pActive = value
        End Set
    End Property


    ''' <summary>
    ''' Hidden from property grids; set only from the constructor argument or this setter.
    ''' </summary>
    <ComponentModel.Browsable( False )> _
    Public Property IsForExchange() As Boolean
        Get
            Return pIsForExchange
        End Get
        Set( ByVal value As Boolean )
            pIsForExchange = value
        End Set
    End Property
End Class

''' <summary>
''' A list row for a theme. Its constructors chain, each adding one field on top of the previous
''' one, so unspecified fields keep their defaults: "-1" for ID and DispRepVID, 0 for Status.
''' </summary>
Public Class LstItemTheme
    Private pID As String = "-1"
    Private pName As String = ""
    Private pName2 As String = ""
    Private pStatus As Integer = 0
    Private pDispRepVID As String = "-1"

    Public Sub New()
    End Sub

    Public Sub New( ByVal ID As String, _
                    ByVal Name As String, _
                    ByVal Name2 As String )

        Me.New()
        pID = ID
        pName = Name
        pName2 = Name2
    End Sub

    Public Sub New( ByVal ID As String, _
                    ByVal Name As String, _
                    ByVal Name2 As String, _
                    ByVal DispRepVID As String )

        Me.New( ID, Name, Name2 )
        pDispRepVID = DispRepVID

    End Sub

    Public Sub New( ByVal ID As String, _
                    ByVal Name As String, _
                    ByVal Name2 As String, _
                    ByVal DispRepVID As String, _
                    ByVal Status As Integer )
        Me.New( ID, Name, Name2, DispRepVID )
        pStatus = Status
    End Sub

    Public Property ID() As String
        Get
            Return pID
        End Get
        Set( ByVal value As String )
            pID = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return pName
        End Get
        Set( ByVal value As String )
            pName = value
        End Set
    End Property
    Public Property Name2() As String
        Get
            Return pName2
        End Get
        Set( ByVal value As String )
            pName2 = value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return pStatus
        End Get
        Set( ByVal value As Integer )
            pStatus = value
        End Set
    End Property

    Public Property DispRepVID() As String
        Get
            Return pDispRepVID
        End Get
        Set( ByVal value As String )
            pDispRepVID = value
        End Set
    End Property

End Class

''' <summary>
''' The first instance constructed registers itself in OOCKernelConnApp_Shared. The collection, the
''' last-applied document ID and the DGM flag are Shared, so every instance sees the same state.
''' </summary>
Public Class OOCKernelConnApp

    'Klasse zur Verbindung zwischen der Acad-Ebene (Drawing-Objekt) und der Kernel-Dokument-Klasse
    Public Shared OOCKernelConnApp_Shared As OOCKernelConnApp

    ''' <summary>
    ''' Declared WithEvents so that assigning it in New wires up the Handles clauses for document
    ''' creation, activation and destruction.
    ''' </summary>
    Private WithEvents pAcadDocMan As DocumentCollection
    ''' <summary>
    ''' Keyed by OOCKernelConnDoc.Key; it is Nothing until InitializeValues runs and again after
    ''' FinalizeKernelConnDocColl.
    ''' </summary>
    Private Shared pKernelConnDocColl As Collection
    ''' <summary>
    ''' ID of the connection last pushed into the UI; UpdateDrawingProperties uses it to skip repeat
    ''' updates and sets it to -1 when no connection is found.
    ''' </summary>
    Private Shared pKernelConnDocPreviousID As Int64
    Private Shared pHMapDgmEnabled As Boolean = False
    ''' <summary>
    ''' Ensures only one Idle handler is pending for newly created documents.
    ''' </summary>
    Private pEventHandlerActivated_DocumentCreated As Boolean = False

    Public Event KernelDoc_Added(ByRef Doc As OOCKernelConnDoc)
    Public Event KernelDoc_Removed( _
            ByVal DocID As Integer, _
            ByVal DocKey As String, _
            ByVal DocName As String, _
            ByVal DocUIListID As Integer)

    ''' <summary>
    ''' Records the last message ID first, so any error message added during construction is
    ''' detected afterwards and triggers myFinalize. A Nothing document manager therefore leaves
    ''' this instance unwired and unregistered as the shared instance.
    ''' </summary>
    Public Sub New(ByRef AcadDocMan As DocumentCollection)
        On Error Resume Next
        If OOCKernelConnApp_Shared Is Nothing Then
            OOCKernelConnApp_Shared = Me
        End If

        'Messages-Info für Fehlerkontrolle holen
        Dim errLastNumberBefore As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll)
        If AcadDocMan Is Nothing Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd2( "ISHOOCKernel kann nicht initialisiert werden (AcadDocumentManager is nothing)", _
                                                Err(), _
                                                TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                                False, _
                                                Nothing)
            Me.myFinalize()
        Else
            pAcadDocMan = AcadDocMan
        End If

        'Now looking if errors are occured during initialization
        If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured( errLastNumberBefore ) Then
            'remove everything from KernelConnDocColl
            Call myFinalize()
            Exit Sub
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Shuts down the DGM part, the shared document-editor state and every connection document in
    ''' that order; resumed errors let each step run even if an earlier one fails. The shared
    ''' pointer is cleared only when it refers to this instance.
    ''' </summary>
    Public Sub myFinalize()
        '#doResMan#
        On Error Resume Next
        Call HMap.HMapDGM.myFinalize()
        Call TORTERIO.TORTERIOAcadConn.TORTERIOAcDocED.SharedExit()
        Call FinalizeKernelConnDocColl()
        If OOCKernelConnApp_Shared Is Me Then OOCKernelConnApp_Shared = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Builds the collection only when it is Nothing, so a repeat call without ReInit does nothing.
    ''' ReInit first finalizes a non-empty collection; for example, with 3 connections all are
    ''' finalized and the collection is rebuilt from the open drawings.
    ''' </summary>
    Public Sub InitializeValues(ByVal ReInit As Boolean)
        '#doResMan#
        If ReInit AndAlso Not pKernelConnDocColl Is Nothing AndAlso pKernelConnDocColl.Count > 0 Then
            Me.FinalizeKernelConnDocColl()
        End If

        If pKernelConnDocColl Is Nothing Then
            pKernelConnDocColl = New Collection
            Me.InitializeKernelConnDocCollFromAcadDocs()
            ' Runs after the collection is filled so that the current drawing's connection is
            ' pushed to the UI.
            Me.UpdateDrawingProperties()

            'DGM-Funktionalitaet
            Try
                ' Any exception from the COM application access or the availability check leaves
                ' DGM functionality disabled.
                Dim x As BricscadApp.AcadApplication = TORTERIOAcadConn.TORTERIOAcConn.AcadAppCOM
                pHMapDgmEnabled = HMap.HMapDGM.isDgmFunctionalityAvailable()
            Catch ex As Exception
                pHMapDgmEnabled = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates one OOCKernelConnDoc per open drawing, passing False so no add events are raised. It
    ''' stops at the first drawing whose construction adds an error message; connections built
    ''' before it are kept.
    ''' </summary>
    Private Sub InitializeKernelConnDocCollFromAcadDocs()
        On Error Resume Next

        'Messages-Info für Fehlerkontrolle holen
        Dim errLastNumberBefore As Int64 = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll)
        If pAcadDocMan Is Nothing Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd2( "KernelDoc-Connection could not be built (AcadDocumentManager is nothing)", _
                                                Nothing, _
                                                TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                                False, _
                                                Nothing)
        Else
            Dim xAcadDoc As Document
            Dim y As OOCKernelConnDoc
            Dim DoAddEvent As Boolean = False   'hier bewusst so gemacht, dass keine Events ausgelöst werden
            For Each xAcadDoc In pAcadDocMan
                y = New OOCKernelConnDoc(Me, xAcadDoc, DoAddEvent)
                'Now looking if errors are occured during initialization
                If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured( errLastNumberBefore ) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2( "KernelDoc-Connection for '" & xAcadDoc.Name & _
                                        "' could not be built, complete collection-building stopped", _
                                                       Nothing, _
                                                       TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                                       False, _
                                                       Nothing)

                    Exit Sub
                End If
            Next
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Walks the 1-based Collection from the last index down, which keeps the remaining indices
    ''' valid even if a finalizer removes entries. It then clears the collection and sets it to
    ''' Nothing, so InitializeValues will rebuild it.
    ''' </summary>
    Private Sub FinalizeKernelConnDocColl()
        'remove everything from KernelConnDocColl

        On Error Resume Next
        If Not pKernelConnDocColl Is Nothing Then
            Dim cnt As Integer = pKernelConnDocColl.Count
            Dim i As Integer
            For i = cnt To 1 Step -1
                Dim z As OOCKernelConnDoc = pKernelConnDocColl.Item( i )
                If Not z Is Nothing Then z.myFinalize()
                z = Nothing
            Next
            pKernelConnDocColl.Clear()
            pKernelConnDocColl = Nothing
        End If
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Uses the given connection, or else the current drawing's, and pushes it to the UI only when
    ''' its ID differs from the last one applied. For example, activating document 3 twice updates
    ''' once; finding no connection resets the ID to -1 so the next connection is always applied.
    ''' </summary>
    Public Sub UpdateDrawingProperties( _
            Optional ByRef KernelConnDoc As OOCKernelConnDoc = Nothing)
        On Error Resume Next
        Dim z As OOCKernelConnDoc = Nothing
        If KernelConnDoc Is Nothing Then
            z = getKernelConnDoc( TORTERIOAcConn.AcadDocument_Current )
        Else
            z = KernelConnDoc
        End If

        If Not z Is Nothing Then
            If Not z.ID = pKernelConnDocPreviousID Then
                z.Kernel_setActive()

                ' The main UI is fed from the drawing-properties object, so this assignment must
                ' come first.
                OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc = z
                OOC_UiMain.OOCMainUI.OOCKernelConnDoc = OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc
                pKernelConnDocPreviousID = z.ID
            End If
        Else
            If z Is Nothing Then
                pKernelConnDocPreviousID = -1
            End If
        End If
        On Error GoTo 0
    End Sub

    Public ReadOnly Property OOCThemeColl() As Collection
        '#doResMan#
        Get
            Return OOC_UiMain.OOCConfigData.OOCThemeColl
        End Get
    End Property

    Public ReadOnly Property OOCObjectColl() As Collection
        '#doResMan#
        Get
            Return OOC_UiMain.OOCConfigData.OOCObjectColl
        End Get
    End Property

    ''' <summary>
    ''' Matches names case-insensitively: the search text is trimmed and upper-cased, stored names
    ''' only upper-cased. For example, " roads " finds "Roads" but not " Roads". A blank name
    ''' returns Nothing, and the first match wins.
    ''' </summary>
    Public Function getThemeByName( _
                ByVal ThemeName As String) As OOC.OOCConfig.OOCConfigData.OOCTheme
        '#doResMan#
        Dim xOOCTheme As OOC.OOCConfig.OOCConfigData.OOCTheme = Nothing

        On Error Resume Next
        If ThemeName.Trim.Length > 0 Then
            Dim id As String = ThemeName.Trim.ToUpper
            If Not Me.OOCThemeColl Is Nothing Then
                Dim z As OOC.OOCConfig.OOCConfigData.OOCTheme
                For Each z In OOCThemeColl
                    If z.Name.ToUpper = id Then
                        xOOCTheme = z
                        Exit For
                    End If
                Next
            End If
        End If
        On Error GoTo 0
        Return xOOCTheme

    End Function


    ''' <summary>
    ''' Shared because it reads only the shared collection. It compares each connection's Name with
    ''' the name derived from the document's database and returns the first match, or Nothing when
    ''' the collection or document is Nothing.
    ''' </summary>
    Private Shared Function getKernelConnDoc(ByRef Doc As Document) As OOCKernelConnDoc
        '#doResMan#
        Dim xOOCKernelConnDoc As OOCKernelConnDoc = Nothing

        On Error Resume Next
        If Not pKernelConnDocColl Is Nothing AndAlso Not Doc Is Nothing Then
            Dim y As OOCKernelConnDoc
            For Each y In pKernelConnDocColl
                If y.Name = OOCKernelConnDoc.DocName_FromDocDB(Doc) Then
                    xOOCKernelConnDoc = y
                    Exit For
                End If
            Next
        End If
        On Error GoTo 0
        Return xOOCKernelConnDoc

    End Function

    ''' <summary>
    ''' Returns the live shared collection itself, so callers see later additions and removals.
    ''' </summary>
    Public ReadOnly Property KernelConnDocColl() As Collection
        '#doResMan#
        Get
            Return pKernelConnDocColl
        End Get
    End Property

    Public ReadOnly Property KernelConnDocActive() As OOCKernelConnDoc
        '#doResMan#
        Get
            Return getKernelConnDoc( TORTERIOAcConn.AcadDocument_Current() )
        End Get
    End Property

    ''' <summary>
    ''' Shared counterpart of KernelConnDocActive for callers without an instance; both resolve the
    ''' current drawing at each read.
    ''' </summary>
    Public Shared ReadOnly Property KernelConnDocActive_shared() As OOCKernelConnDoc
        '#doResMan#
        Get
            Return getKernelConnDoc( TORTERIOAcConn.AcadDocument_Current() )
        End Get
    End Property

    ''' <summary>
    ''' Adds the connection under Doc.Key only when the key is absent, then sends a redraw. With a
    ''' duplicate key nothing is added or redrawn, but KernelDoc_Added is still raised. An error,
    ''' such as the collection not yet existing, suppresses the event and logs a message.
    ''' </summary>
    Public Sub DocColl_AddDoc(ByRef Doc As OOCKernelConnDoc)
        On Error Resume Next
        If Not pKernelConnDocColl.Contains( Doc.Key ) Then
            pKernelConnDocColl.Add( Doc, Doc.Key )
            TORTERIOAcConn.AcSendCommand( "_redraw" & vbCr )
        End If

        'Raise Events
        If ( Err.Number = 0 ) Then
            RaiseEvent KernelDoc_Added(Doc)
        End If

        'Now looking if errors are occured during initialization
        If Not Err.Number = 0 Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd2( "Document could not be added to KernelConnDoc-Collection", _
                                        Err, _
                                        TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                        False, _
                                        Nothing)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Raises KernelDoc_Removed before removing the entry, so handlers can still find it in the
    ''' collection; the event fires even when the key is absent.
    ''' </summary>
    Public Sub DocColl_RemoveDoc(ByRef Doc As OOCKernelConnDoc)
        On Error Resume Next
        RaiseEvent KernelDoc_Removed( _
            Doc.ID, Doc.Key, Doc.Name, Doc.UIListID)

        If pKernelConnDocColl.Contains( Doc.Key ) Then
            pKernelConnDocColl.Remove( Doc.Key )
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Set only by InitializeValues when the collection is built.
    ''' </summary>
    Public ReadOnly Property DgmEnabled() As Boolean
        Get
            Return pHMapDgmEnabled
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the current drawing's connection and logs a message naming the drawing when
    ''' none is registered.
    ''' </summary>
    Public Shared Sub Kernel_FormShow()
        '#doResMan#
        On Error Resume Next

        Dim currKernelConnDoc As OOCKernelConnDoc
        currKernelConnDoc = getKernelConnDoc( TORTERIOAcConn.AcadDocument_Current )
        If Not currKernelConnDoc Is Nothing Then
            currKernelConnDoc.Kernel_FormShow()
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2( "Kernelobject for current drawing not found ('" & TORTERIOAcConn.AcadDocument_Current.Name & "')", _
                                        Err, _
                                        TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                        False, _
                                        Nothing)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Same lookup as Kernel_FormShow, forwarding the debug-draw flag to the current drawing's
    ''' connection.
    ''' </summary>
    Public Shared Sub Kernel_setDebugDrawEnable(ByVal Value As Boolean)
        '#doResMan#
        On Error Resume Next

        Dim currKernelConnDoc As OOCKernelConnDoc
        currKernelConnDoc = getKernelConnDoc( TORTERIOAcConn.AcadDocument_Current )
        If Not currKernelConnDoc Is Nothing Then
            currKernelConnDoc.Kernel_setDebugDrawEnable( Value )
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2( "Kernelobject for current drawing not found ('" & TORTERIOAcConn.AcadDocument_Current.Name & "')", _
                                        Err, _
                                        TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                        False, _
                                        Nothing)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Finalizes the closing drawing's connection and the DGM part. The UI's drawing reference is
    ''' cleared only when the sender's document count is at most 1; otherwise it is left for the
    ''' next activation event to update.
    ''' </summary>
    Private Sub AcadDocMan_DocumentToBeDestroyed( _
                sender As Object, _
                e As DocumentCollectionEventArgs ) Handles pAcadDocMan.DocumentToBeDestroyed
        On Error Resume Next
        Dim currKernelConnDoc As OOCKernelConnDoc = getKernelConnDoc( e.Document() )

        If Not currKernelConnDoc Is Nothing Then
            currKernelConnDoc.myFinalize()
            Call HMap.HMapDGM.myFinalize()
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2( "There was an AcadDoc which was not registered within the KernelDocColl (" & e.Document.Name & ")", _
                                        Err, _
                                        TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                        False, _
                                        Nothing)
        End If

        If CType( sender, DocumentCollection ).Count > 1 Then
            'do never overwrite the updatedrawingproperties is there's nothing to do...
        Else
            OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc = Nothing
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Connection is deferred to the next Idle. The flag prevents a second handler when several
    ''' documents are created before that Idle, so one pass then connects the active document only.
    ''' </summary>
    Private Sub AcadDocMan_DocumentCreated(
                sender As Object, _
                e As DocumentCollectionEventArgs) Handles pAcadDocMan.DocumentCreated

        If Not e.Document Is Nothing AndAlso Not pEventHandlerActivated_DocumentCreated Then
            'move the following "handling" one to a later Moment (AcadDocMan_DocumentCreatedFinished)
            'trying to avoid an error with .activeLayout-access
            AddHandler ACAD.Idle, AddressOf AcadDocMan_DocumentCreatedFinished
            pEventHandlerActivated_DocumentCreated = True
        End If
    End Sub

    ''' <summary>
    ''' Bound to both BecameCurrent and Activated. When both fire for the same drawing, the ID check
    ''' in UpdateDrawingProperties makes the second call do nothing.
    ''' </summary>
    Private Sub AcadDocMan_DocumentBecameCurrent(
                sender As Object,
                e As DocumentCollectionEventArgs) Handles pAcadDocMan.DocumentBecameCurrent, pAcadDocMan.DocumentActivated

        On Error Resume Next
        If Not e.Document Is Nothing Then
            If e.Document.IsActive Then
                Dim currKernelConnDoc As OOCKernelConnDoc = getKernelConnDoc(e.Document)
                If Not currKernelConnDoc Is Nothing Then
                    UpdateDrawingProperties(currKernelConnDoc)
                End If
            End If
        End If

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Unhooks itself and resets the flag before doing any work, so it runs once per creation
    ''' burst. It connects MdiActiveDocument rather than the document from the creation event; any
    ''' exception is logged instead of reaching the host's Idle loop.
    ''' </summary>
    Public Sub AcadDocMan_DocumentCreatedFinished(sender As Object, e As System.EventArgs)
        'handler gets executed only once
        Try
            If pEventHandlerActivated_DocumentCreated Then
                'next line added 10.08.2010
                RemoveHandler ACAD.Idle, AddressOf AcadDocMan_DocumentCreatedFinished
                pEventHandlerActivated_DocumentCreated = False
                ' the above didn't help to avoid an error in some cases with following line...
                If Not ACAD.DocumentManager.MdiActiveDocument Is Nothing Then
                    Dim xNewKernelConnDoc As New OOCKernelConnDoc(Me, ACAD.DocumentManager.MdiActiveDocument, False)

                    If Not xNewKernelConnDoc Is Nothing Then 'irgenwo hier kommt es zur Exception Key-doesn't exist in the Col
                        If xNewKernelConnDoc.AcadDoc.IsActive Then 'funktioniert! ich geh aber schon einmal davon aus...
                            Call UpdateDrawingProperties(xNewKernelConnDoc)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2( "Document could not be connected to OOCKernel", _
                                        ex, _
                                        TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgTypeAll, _
                                        False, _
                                        Nothing)
        End Try

    End Sub

End Class

End Namespace
