Imports Teigha.DatabaseServices
Public Class OOCAcadDocEvents

    '*************************************************************************************************
    'OOCAcadDocEvents
    ' - Zusammenfassung der unterschiedlichen Events einer Anwendung
    ' - Enthält alle verfügbaren TORTERIO_Acad_Doc_Events mit Filterung auf definierte OOC-Events
    '*************************************************************************************************


    '*************************************************************************************************
    'Declarations
    '*************************************************************************************************

    '--- Referenz auf das AcadDocument
    Private pAcadDoc As Bricscad.ApplicationServices.Document = Nothing
    ''' <summary>
    ''' Not Nothing exactly while the database and command handlers are attached.
    ''' </summary>
    Private pAcadDocDB As Teigha.DatabaseServices.Database = Nothing
    'Falls ein AcadCommand aktiv ist, wird dies hier in einem String festgehalten
    Public pAcadCommandActive As String = ""
    ''' <summary>
    ''' Set when AUDIT starts and cleared when AUDIT ends, is cancelled or fails.
    ''' </summary>
    Private pAcadCommandActive_AUDIT As Boolean = False

    'EditorSeitige Events
    Private pAcadDocED As Bricscad.EditorInput.Editor = Nothing
    ''' <summary>
    ''' True exactly while the quiescent handler is attached.
    ''' </summary>
    Private pAcadDocED_WaitingForQuiescent As Boolean = False

    '--- Command-Start-Watchliste (STRING)
    Private Const pAcadCommandWatch_CommandStart As String =
                                                     ";GRIP_STRETCH" &
                                                     ";GRIP_MOVE" &
                                                     ";GRIP_ROTATE" &
                                                     ";GRIP_MIRROR" &
                                                     ";GRIP_SCALE" &
                                                     ";STRETCH" &
                                                     ";MOVE" &
                                                     ";ROTATE" &
                                                     ";SCALE" &
                                                     ";CHAMFER" &
                                                     ";COPY" &
                                                     ";OFFSET" &
                                                     ";PASTECLIP" &
                                                     ";PASTEORIG" &
                                                     ";ERASE" &
                                                     ";UNDO" &
                                                     ";U" &
                                                     ";"

    '--- Command-Objekt-Append-Watchliste (STRING)
    Private Const pAcadCommandWatch_ObjectAppend As String =
                                                     ";GRIP_STRETCH" &
                                                     ";GRIP_MOVE" &
                                                     ";GRIP_ROTATE" &
                                                     ";GRIP_MIRROR" &
                                                     ";GRIP_SCALE" &
                                                     ";COPY" &
                                                     ";OFFSET" &
                                                     ";PASTECLIP" &
                                                     ";PASTEORIG" &
                                                     ";"

    '--- Command-Objekt-Modified-Watchliste (STRING)
    Private Const pAcadCommandWatch_ObjectModified As String =
                                                     ";GRIP_STRETCH" &
                                                     ";GRIP_MOVE" &
                                                     ";GRIP_ROTATE" &
                                                     ";GRIP_MIRROR" &
                                                     ";GRIP_SCALE" &
                                                     ";STRETCH" &
                                                     ";MOVE" &
                                                     ";ROTATE" &
                                                     ";SCALE" &
                                                     ";CHAMFER" &
                                                     ";UNDO" &
                                                     ";U" &
                                                     ";"

    '--- Für jedes von OOC benötigte Datenbankevent muss ein Handler deklariert werden
    '*** ObjectAppended
    Public Shadows Event ObjectAppended(DBObject As Teigha.DatabaseServices.DBObject)
    '*** ObjectModified
    Public Shadows Event ObjectModified(DBObject As Teigha.DatabaseServices.DBObject)
    '*** ObjectErased
    Public Shadows Event ObjectErased(DBObject As Teigha.DatabaseServices.DBObject)


    '--- Für jedes von OOC benötigte Applikationsevent muss ein Handler deklariert werden
    '*** CommandEnded
    Public Shadows Event CommandEnded(CommandName As String)

    '--- Für jedes benötigte Editorevent muss ein Handler deklariert werden
    '*** SelectionChanged
    Public Shadows Event SelectionChanged(ByVal ObjIDs() As Teigha.DatabaseServices.ObjectId)

    '--- Eventflags
    'DatenbankEvents aktiv
    Private pDBEventsActive As Boolean = False

    '*************************************************************************************************
    'Methoden
    '*************************************************************************************************

    Public Sub New(ByRef AcadDoc As Bricscad.ApplicationServices.Document, StartWithEventsEnabled As Boolean)

        '--- AcadDocumentreferenz sichern; Initiale Prüfung auf Document fehlt, da abgeschaltetes Event möglich
        pAcadDoc = AcadDoc

        '--- Test auf gültigkeit von AcadDoc
        '(Fehlerabfang und nacharbreitung findet direkt nach Erstellung eines Events statt!)
        If pAcadDoc Is Nothing Then
            '--- Aktivstatus nicht gültig
            removeDatabaseEvents()
            ' With no document both fields are still Nothing, so these calls change nothing.
            ' They only keep the object in a defined, inactive state.
            removeEditorEvents()
        Else
            '--- Events aktivieren
            activateDatabaseEvents()
            ' No document check is needed here, because the Else branch already ensures a
            ' document is set.
            activateEditorEvents()
            ' This must run after activateDatabaseEvents, because that method always sets the
            ' flag to True. Here the caller's choice overrides it.
            pDBEventsActive = StartWithEventsEnabled
        End If
    End Sub

    'Alles entfernen
    Public Sub myFinalize()
        ' pAcadDoc is cleared last because both remove methods still need it to detach the
        ' document events.
        removeEditorEvents()
        removeDatabaseEvents()
        pAcadDoc = Nothing
    End Sub

    'Database-Eventhandling aktivieren / deaktivieren
    Public Property DatabaseEventHandlingActive As Boolean
        Get
            Return pDBEventsActive
        End Get
        Set(value As Boolean)
            ' This only switches the filter in the handlers. The database and command handlers
            ' stay attached, so command tracking goes on while it is off.
            pDBEventsActive = value
        End Set
    End Property

    'Editor-Eventhandling aktivieren / deaktivieren
    Public Property EditorEventHandlingActive As Boolean
        Get
            ' Editor events count as active exactly while an editor reference is held.
            Return Not pAcadDocED Is Nothing
        End Get
        Set(value As Boolean)
            ' Leaving early when nothing changes prevents the selection handlers from being
            ' attached twice.
            If value = (Not pAcadDocED Is Nothing) Then Exit Property
            If value Then
                activateEditorEvents()
            Else
                removeEditorEvents()
            End If
        End Set
    End Property


    'Database-Events aktivieren
    Private Sub activateDatabaseEvents()

        ' A held database reference means the handlers are already attached. Attaching again
        ' would raise every event twice.
        If Not pAcadDocDB Is Nothing Then Exit Sub

        '--- Events aktivieren
        Try
            pAcadDocDB = pAcadDoc.Database
            ' Any command recorded earlier is discarded, so no stale name can let events
            ' through.
            pAcadCommandActive = ""

            'DocumentEvents
            AddHandler pAcadDocDB.ObjectAppended, AddressOf AcadObject_Appended
            AddHandler pAcadDocDB.ObjectModified, AddressOf AcadObject_Modified
            AddHandler pAcadDocDB.ObjectErased, AddressOf AcadObject_Erased
            AddHandler pAcadDoc.CommandWillStart, AddressOf AcadCommandWillStart
            AddHandler pAcadDoc.CommandCancelled, AddressOf AcadCommandCancelled
            AddHandler pAcadDoc.CommandFailed, AddressOf AcadCommandFailed
            AddHandler pAcadDoc.CommandEnded, AddressOf AcadCommandEnded
            pDBEventsActive = True
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei EventHandler-Aktiviertung", ex, CType(255, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End Try

    End Sub

    'Database-Events löschen
    Private Sub removeDatabaseEvents()

        If Not pAcadDocDB Is Nothing Then
            Try
                RemoveHandler pAcadDocDB.ObjectAppended, AddressOf AcadObject_Appended
                RemoveHandler pAcadDocDB.ObjectModified, AddressOf AcadObject_Modified
                RemoveHandler pAcadDocDB.ObjectErased, AddressOf AcadObject_Erased
                RemoveHandler pAcadDoc.CommandWillStart, AddressOf AcadCommandWillStart
                RemoveHandler pAcadDoc.CommandCancelled, AddressOf AcadCommandCancelled
                RemoveHandler pAcadDoc.CommandFailed, AddressOf AcadCommandFailed
                RemoveHandler pAcadDoc.CommandEnded, AddressOf AcadCommandEnded
                ' The reference is cleared only after all handlers have been removed. A later
                ' activation depends on this to attach them again.
                pAcadDocDB = Nothing
                pDBEventsActive = False
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei EventHandler-DeAktiviertung", ex, CType(255, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            End Try
        End If

    End Sub

    'Editorevents aktivieren
    Private Sub activateEditorEvents()
        If Not pAcadDocED Is Nothing Then Exit Sub
        pAcadDocED = pAcadDoc.Editor
        AddHandler pAcadDocED.SelectionAdded, AddressOf AcadDocED_SelSetObjectAdded
        AddHandler pAcadDocED.SelectionRemoved, AddressOf AcadDocED_SelSetObjectRemoved
    End Sub

    'Editorevents entfernen
    Private Sub removeEditorEvents()
        If Not pAcadDocED Is Nothing Then
            RemoveHandler pAcadDocED.SelectionAdded, AddressOf AcadDocED_SelSetObjectAdded
            RemoveHandler pAcadDocED.SelectionRemoved, AddressOf AcadDocED_SelSetObjectRemoved
            ' A pending wait for the quiescent state must be detached as well, or it would
            ' fire after the editor was released.
            If pAcadDocED_WaitingForQuiescent Then
                pAcadDocED_WaitingForQuiescent = False
                RemoveHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState
            End If
            pAcadDocED = Nothing
        End If
    End Sub

    'Acad-AddObject-Event empfangen und verarbeiten
    Private Sub AcadObject_Appended(sender As Object, e As ObjectEventArgs)

        '* Abschalten des DatabaseEventens
        If Not pDBEventsActive OrElse pAcadCommandActive.Length <= 0 OrElse pAcadCommandWatch_ObjectAppend.IndexOf(pAcadCommandActive) < 0 Then Exit Sub
        ' We get here only when database events are on and a command from the append list is
        ' running. The Length check is needed because IndexOf with an empty string returns 0
        ' and would pass every list.
        If TypeOf e.DBObject Is Teigha.DatabaseServices.Entity Then
            '--- Erzeugtes Objekt muss im Modelbereich erzeugt werden
            Dim pObjEntity As Teigha.DatabaseServices.Entity = e.DBObject
            Select Case pObjEntity.GetType().Name
                Case "BlockBegin"
                Case "BlockEnd"
                Case Else
                    ' BlockBegin and BlockEnd are skipped. Only entities whose owner is model
                    ' space are reported. The model space id is looked up once and then reused
                    ' for every later object.
                    If pObjEntity.OwnerId.IsValid Then
                        If Not pModelSpaceObjectID.IsValid Then
                            pModelSpaceObjectID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(pObjEntity.Database)
                        End If
                        If pObjEntity.OwnerId = Me.pModelSpaceObjectID Then
                            RaiseEvent ObjectAppended(e.DBObject)
                        End If
                    End If
            End Select
        Else
            '--- Nur Modellraumobjekte erzeugen (kein Symboltafelobjekt)

        End If

    End Sub
    '--- ObjectAppended - LastModelSpace
    Private pModelSpaceObjectID As Teigha.DatabaseServices.ObjectId = Teigha.DatabaseServices.ObjectId.Null

    'Acad-ModifyObject-Ereignis empfangen und verarbeiten
    Private Sub AcadObject_Modified(sender As Object, e As ObjectEventArgs)
        '* Abschalten des DatabaseEventens
        If Not pDBEventsActive OrElse pAcadCommandActive.Length <= 0 OrElse pAcadCommandWatch_ObjectModified.IndexOf(pAcadCommandActive) < 0 Then Exit Sub

        '--- OOC-Event auslösen
        RaiseEvent ObjectModified(e.DBObject)
    End Sub

    'Acad-EraseObject-Event empfangen und verarbeiten
    Private Sub AcadObject_Erased(sender As Object, e As ObjectErasedEventArgs)
        '* Abschalten des DatabaseEventens
        ' An unerase (UNDO of an erase) raises this event too, with Erased False: it is no erase.
        If Not pDBEventsActive OrElse Not e.Erased OrElse e.DBObject Is Nothing OrElse e.DBObject.XData Is Nothing OrElse pAcadCommandActive.Length <= 0 OrElse e.DBObject.XData.AsArray().GetUpperBound(0) < 0 Then Exit Sub

        '--- Erase-Event verarbeitung
        pDBEventsActive = False
        ' The flag is cleared while listeners run, so erasures or changes they cause are not
        ' passed on again. Afterwards it is always set back to True, so a listener that
        ' switches database events off here is overridden.
        RaiseEvent ObjectErased(e.DBObject)
        pDBEventsActive = True
    End Sub

    'Acad-CommandWillStart-Event empfangen und verarbeiten
    Private Sub AcadCommandWillStart(sender As Object, e As Bricscad.ApplicationServices.CommandEventArgs)

        ' The name is wrapped in semicolons on both sides so that IndexOf only matches whole
        ' list entries. For example, ";MOVE;" is not found inside ";GRIP_MOVE;", and STRETCH
        ' cannot match GRIP_STRETCH.
        Dim pAcadCommand As String = ";" & e.GlobalCommandName.ToUpper & ";"
        ' STRETCH, MOVE, ROTATE, SCALE, CHAMFER, ERASE, UNDO and U are watched here but are missing
        ' from the append list, so objects appended during them are ignored. An unwatched
        ' command leaves a command that is already active unchanged.
        If pAcadCommandWatch_CommandStart.IndexOf(pAcadCommand) >= 0 Then
            pAcadCommandActive = pAcadCommand
        Else
            If pAcadCommand = ";AUDIT;" Then pAcadCommandActive_AUDIT = True
        End If

    End Sub

    'Acad-CommandCancelled-Event empfangen und verarbeiten
    Private Sub AcadCommandCancelled(sender As Object, e As Bricscad.ApplicationServices.CommandEventArgs)
        ' A cancelled command is treated exactly like an ended one, so listeners also get
        ' CommandEnded for it.
        AcadCommandEnded(sender, e)
    End Sub

    'Acad-CommandFailed-Event empfangen und verarbeiten
    Private Sub AcadCommandFailed(sender As Object, e As Bricscad.ApplicationServices.CommandEventArgs)
        ' A failed command only resets the active command and raises no CommandEnded. A failed
        ' AUDIT clears its flag, as its end does.
        If e.GlobalCommandName.ToUpper = "AUDIT" Then pAcadCommandActive_AUDIT = False
        pAcadCommandActive = ""
    End Sub

    'Acad-CommandEnded-Event empfangen und verarbeiten
    Private Sub AcadCommandEnded(sender As Object, e As Bricscad.ApplicationServices.CommandEventArgs)

        'OOC-AcadCommandEnded
        '----------------------------------------------------
        If Me.pAcadCommandActive_AUDIT = False Then
            RaiseEvent CommandEnded(e.GlobalCommandName)
        ElseIf e.GlobalCommandName.ToUpper = "AUDIT" Then
            pAcadCommandActive_AUDIT = False
        End If

        'AcadCommandEndEvents - zurücksetzen
        '----------------------------------------------------
        pAcadCommandActive = ""

    End Sub

    'Selektionsänderung empfangen und auf Ruhezustand des Editors warten
    Private Sub AcadDocED_SelSetObjectAdded(sender As Object, e As Bricscad.EditorInput.SelectionAddedEventArgs)
        ' Adding or removing selected objects fires many times in a row. The quiescent handler
        ' is attached only once, so each burst gives one SelectionChanged.
        If Not pAcadDocED_WaitingForQuiescent Then
            AddHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState
        End If
        pAcadDocED_WaitingForQuiescent = True
    End Sub
    Private Sub AcadDocED_SelSetObjectRemoved(sender As Object, e As Bricscad.EditorInput.SelectionRemovedEventArgs)
        If Not pAcadDocED_WaitingForQuiescent Then
            AddHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState
        End If
        pAcadDocED_WaitingForQuiescent = True
    End Sub
    'Wird aufgerufen, sobald ein Command beendet wird
    Private Sub AcadDocED_EnteringQuiescentState(sender As Object, e As System.EventArgs)

        pAcadDocED_WaitingForQuiescent = False
        ' The handler detaches itself first, so the next selection change starts a new wait.
        RemoveHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState

        Try
            ' This reads the pickfirst selection as it stands once the editor is idle.
            Dim pPickFirstSelSet As Bricscad.EditorInput.PromptSelectionResult = pAcadDocED.SelectImplied
            If Not pPickFirstSelSet Is Nothing AndAlso pPickFirstSelSet.Status = Bricscad.EditorInput.PromptStatus.OK Then
                '--- Selektion liegt vor
                Dim pSelObjects As Bricscad.EditorInput.SelectionSet = pPickFirstSelSet.Value
                If Not pSelObjects Is Nothing Then
                    ' An OK result with no ids raises nothing.
                    If pSelObjects.GetObjectIds.Length > 0 Then
                        RaiseEvent SelectionChanged(pSelObjects.GetObjectIds)
                    End If
                End If
            Else
                ' Any status other than OK is reported as Nothing, meaning no selection.
                RaiseEvent SelectionChanged(Nothing)
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung von PickFirstSelSet", ex, CType(160, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End Try

    End Sub

End Class
