' Stand-in for the CAD host's Bricscad.ApplicationServices namespace: the application (documents,
' system variables, main window, modal dialogs, the Idle event), the document collection with its
' events, and the documents with their editor, lock and command events. The host program's core
' (namespace CadHost) creates the documents and runs the commands.
Namespace Bricscad.ApplicationServices

    ''' <summary>The host application: one per process, all members Shared.</summary>
    Public NotInheritable Class Application

        Private Sub New()
        End Sub

        Private Shared s_documentManager As New DocumentCollection()
        Private Shared s_acadApplication As BricscadApp.AcadApplication
        Private Shared s_mainWindow As Bricscad.Windows.Window
        Private Shared s_systemVariables As Dictionary(Of String, Object) = CadHost.HostInfo.ApplicationVariables()

        ''' <summary>Raised by the host whenever it has no more queued work and waits for input.</summary>
        Public Shared Event Idle As EventHandler

        ''' <summary>The open documents.</summary>
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return s_documentManager
            End Get
        End Property

        ''' <summary>The version of the host program.</summary>
        Public Shared ReadOnly Property Version As System.Version
            Get
                Return CadHost.HostInfo.Version
            End Get
        End Property

        ''' <summary>The host's COM application object (a BricscadApp.AcadApplication).</summary>
        Public Shared ReadOnly Property AcadApplication As Object
            Get
                If s_acadApplication Is Nothing Then s_acadApplication = New BricscadApp.AcadApplication()
                Return s_acadApplication
            End Get
        End Property

        ''' <summary>The host's main window; its form is created on first use.</summary>
        Public Shared ReadOnly Property MainWindow As Bricscad.Windows.Window
            Get
                If s_mainWindow Is Nothing Then
                    s_mainWindow = New Bricscad.Windows.Window(New System.Windows.Forms.Form() With {.Text = CadHost.HostInfo.ProductName})
                End If
                Return s_mainWindow
            End Get
        End Property

        ''' <summary>Shows the form modally in front of the main window and answers its result.</summary>
        Public Shared Function ShowModalDialog(formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            If formToShow Is Nothing Then Throw New ArgumentNullException(NameOf(formToShow))
            Return formToShow.ShowDialog()
        End Function

        ''' <summary>
        ''' Drags data onto the drawing: the host asks for the drop position as a point typed in drawing
        ''' coordinates ("Drop point: "; ESC cancels the drop), pans the view to it when it lies outside,
        ''' and calls the target's OnDrop with the data and the screen coordinates of that point
        ''' (Editor.PointToScreen; Editor.PointToWorld turns them back). Answers the effect of the drop
        ''' (None when cancelled).
        ''' </summary>
        Public Shared Function DoDragDrop(dragSource As Object, data As Object, allowedEffects As System.Windows.Forms.DragDropEffects,
                                          target As Bricscad.Windows.DropTarget) As System.Windows.Forms.DragDropEffects
            Dim doc = s_documentManager.MdiActiveDocument
            If doc Is Nothing OrElse target Is Nothing OrElse data Is Nothing Then Return System.Windows.Forms.DragDropEffects.None
            Dim ed = doc.Editor
            Dim r = ed.GetPoint(New Bricscad.EditorInput.PromptPointOptions("Drop point: "))
            If r.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return System.Windows.Forms.DragDropEffects.None
            Dim world = r.Value.TransformBy(ed.CurrentUserCoordinateSystem)
            ed.ShowPoint(world)
            Dim screen = ed.PointToScreen(world, 0)
            Dim dataObject = TryCast(data, System.Windows.Forms.IDataObject)
            If dataObject Is Nothing Then dataObject = New System.Windows.Forms.DataObject(data)
            Dim effect = If((allowedEffects And System.Windows.Forms.DragDropEffects.Copy) <> 0, System.Windows.Forms.DragDropEffects.Copy, allowedEffects)
            Dim e As New System.Windows.Forms.DragEventArgs(dataObject, 0, screen.X, screen.Y, allowedEffects, effect)
            target.OnDrop(e)
            Return e.Effect
        End Function

        ''' <summary>The value of a system variable; the active document's variables first.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Dim doc = s_documentManager.MdiActiveDocument
            If doc IsNot Nothing Then Return doc.GetVariable(name)
            Return GetApplicationVariable(name)
        End Function

        ''' <summary>Sets a system variable; the value is converted to the variable's type.</summary>
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            Dim doc = s_documentManager.MdiActiveDocument
            If doc IsNot Nothing Then
                doc.SetVariable(name, value)
            Else
                SetApplicationVariable(name, value)
            End If
        End Sub

        ' ---------------- host side ----------------

        Friend Shared Function GetApplicationVariable(name As String) As Object
            Dim value As Object = Nothing
            If name Is Nothing OrElse Not s_systemVariables.TryGetValue(name, value) Then
                Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
            End If
            Return value
        End Function

        Friend Shared Sub SetApplicationVariable(name As String, value As Object)
            Dim old = GetApplicationVariable(name)
            s_systemVariables(name) = ConvertVariable(old, value)
        End Sub

        ''' <summary>Converts a new value to the type of the variable's current value, as the host does.</summary>
        Friend Shared Function ConvertVariable(old As Object, value As Object) As Object
            If old Is Nothing OrElse value Is Nothing Then Return value
            Try
                Return Convert.ChangeType(value, old.GetType(), System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As System.Exception
                Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
            End Try
        End Function

        ''' <summary>Sets the application back to its start: no documents, the default system
        ''' variables, no Idle handlers, no main window.</summary>
        Friend Shared Sub Reset()
            IdleEvent = Nothing
            If s_mainWindow IsNot Nothing AndAlso Not s_mainWindow.Form.IsDisposed Then s_mainWindow.Form.Dispose()
            s_mainWindow = Nothing
            s_acadApplication = Nothing
            s_documentManager = New DocumentCollection()
            s_systemVariables = CadHost.HostInfo.ApplicationVariables()
            Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = Nothing
        End Sub

        Friend Shared Sub RaiseIdle()
            RaiseEvent Idle(Nothing, EventArgs.Empty)
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs

        Friend Sub New(document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Document
    End Class

    ''' <summary>The documents open in the host, and the active one.</summary>
    Public NotInheritable Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly _documents As New List(Of Document)
        Private _active As Document
        Private _untitledCount As Integer

        Public Event DocumentCreated As EventHandler(Of DocumentCollectionEventArgs)
        Public Event DocumentToBeDestroyed As EventHandler(Of DocumentCollectionEventArgs)
        Public Event DocumentBecameCurrent As EventHandler(Of DocumentCollectionEventArgs)
        Public Event DocumentActivated As EventHandler(Of DocumentCollectionEventArgs)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _documents.Count
            End Get
        End Property

        ''' <summary>The active document (Nothing while no document is open).</summary>
        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return _active
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _documents.ToArray().GetEnumerator()
        End Function

        ' ---------------- host side ----------------

        ''' <summary>Creates a new, untitled drawing and makes it the active document.</summary>
        Friend Function AddNew() As Document
            _untitledCount += 1
            Dim db As New Teigha.DatabaseServices.Database(True, False)
            Return AddDocument(New Document(db, "Drawing" & _untitledCount & ".dwg"))
        End Function

        ''' <summary>Opens the drawing file as a new document and makes it the active document.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            If String.IsNullOrEmpty(fileName) Then Throw New ArgumentNullException(NameOf(fileName))
            Dim fullName = IO.Path.GetFullPath(fileName)
            If Not IO.File.Exists(fullName) Then Throw New IO.FileNotFoundException("Drawing file not found", fullName)
            Dim db As New Teigha.DatabaseServices.Database(False, False)
            db.ReadDwgFile(fullName, If(forReadOnly, IO.FileShare.ReadWrite, IO.FileShare.Read), True, Nothing)
            If db.SkippedOnRead.Length > 0 Then CadHost.Host.CommandLine.Write("Not read from " & IO.Path.GetFileName(fullName) & ": " & db.SkippedOnRead & vbLf)
            Return AddDocument(New Document(db, fullName))
        End Function

        ''' <summary>DocumentCreated, the activation's events, then Idle: the host has shown the new
        ''' document's window and is idle in it before the call that opened it returns.</summary>
        Private Function AddDocument(doc As Document) As Document
            _documents.Add(doc)
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(doc))
            Activate(doc)
            Application.RaiseIdle()
            Return doc
        End Function

        ''' <summary>Makes doc the active document and raises DocumentBecameCurrent and DocumentActivated.</summary>
        Friend Sub Activate(doc As Document)
            If doc Is Nothing OrElse Not _documents.Contains(doc) Then Throw New ArgumentException("The document is not open.", NameOf(doc))
            If doc Is _active Then Return
            _active = doc
            Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = doc.Database
            RaiseEvent DocumentBecameCurrent(Me, New DocumentCollectionEventArgs(doc))
            RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(doc))
        End Sub

        ''' <summary>Closes doc (DocumentToBeDestroyed first); the last opened other document becomes active.</summary>
        Friend Sub CloseDocument(doc As Document)
            If doc Is Nothing OrElse Not _documents.Contains(doc) Then Return
            RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(doc))
            _documents.Remove(doc)
            doc.Closed()
            If doc Is _active Then
                _active = Nothing
                Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = Nothing
                If _documents.Count > 0 Then Activate(_documents(_documents.Count - 1))
            End If
        End Sub
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs

        Friend Sub New(globalCommandName As String)
            Me.GlobalCommandName = globalCommandName
        End Sub

        ''' <summary>The global (upper-case) name of the command.</summary>
        Public ReadOnly Property GlobalCommandName As String
    End Class

    ''' <summary>A lock on a document; Dispose releases it. The host stand-in runs one command at a
    ''' time and nothing waits for a lock, so a lock holds no state.</summary>
    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>An open drawing: its database, editor, lock and command events.</summary>
    Public NotInheritable Class Document
        Implements IDisposable

        Private ReadOnly _database As Teigha.DatabaseServices.Database
        Private _name As String
        Private _editor As Bricscad.EditorInput.Editor
        Private _acadDocument As Object
        Private _window As Bricscad.Windows.Window
        Private _isDisposed As Boolean
        Private ReadOnly _variables As Dictionary(Of String, Object) = CadHost.HostInfo.DocumentVariables()

        ''' <summary>Raised when the pick-first selection changes.</summary>
        Public Event ImpliedSelectionChanged As EventHandler

        Public Event CommandWillStart As EventHandler(Of CommandEventArgs)
        Public Event CommandEnded As EventHandler(Of CommandEventArgs)
        Public Event CommandCancelled As EventHandler(Of CommandEventArgs)
        Public Event CommandFailed As EventHandler(Of CommandEventArgs)

        Friend Sub New(database As Teigha.DatabaseServices.Database, name As String)
            _database = database
            _name = name
        End Sub

        Public ReadOnly Property Database As Teigha.DatabaseServices.Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor
            Get
                If _editor Is Nothing Then _editor = New Bricscad.EditorInput.Editor(Me)
                Return _editor
            End Get
        End Property

        ''' <summary>The drawing's file name with its path; "DrawingN.dwg" for a new drawing.</summary>
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>True when this is the active document.</summary>
        Public ReadOnly Property IsActive As Boolean
            Get
                Return Application.DocumentManager.MdiActiveDocument Is Me
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _isDisposed
            End Get
        End Property

        ''' <summary>The global names of the running commands, separated by spaces ("" when none runs).</summary>
        Public ReadOnly Property CommandInProgress As String
            Get
                Return String.Join(" ", RunningCommands)
            End Get
        End Property

        ''' <summary>The document's window: a form of the host, created on first use and shown only
        ''' when someone shows it.</summary>
        Public ReadOnly Property Window As Bricscad.Windows.Window
            Get
                If _window Is Nothing Then
                    _window = New Bricscad.Windows.Window(New System.Windows.Forms.Form() With {.Text = IO.Path.GetFileName(_name), .ShowInTaskbar = False})
                End If
                Return _window
            End Get
        End Property

        ''' <summary>The document's COM object (a BricscadApp.AcadDocument), the same on every read.</summary>
        Public ReadOnly Property AcadDocument As Object
            Get
                If _acadDocument Is Nothing Then
                    _acadDocument = New BricscadApp.AcadDocument(CType(Application.AcadApplication, BricscadApp.AcadApplication), _database,
                                                                 AddressOf GetVariable, AddressOf SetVariable)
                End If
                Return _acadDocument
            End Get
        End Property

        Public ReadOnly Property TransactionManager As Teigha.DatabaseServices.TransactionManager
            Get
                Return _database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function

        ''' <summary>Queues the text as typed input; the host runs it once the running command has
        ''' ended (at once when none runs).</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            CadHost.Host.Current.Queue(Me, command, activate, echoCommand)
        End Sub

        ''' <summary>Closes the document without saving; the last opened other document becomes active.</summary>
        Public Sub CloseAndDiscard()
            Application.DocumentManager.CloseDocument(Me)
        End Sub

        ''' <summary>Saves the drawing to the file, then closes the document.</summary>
        Public Sub CloseAndSave(fileName As String)
            _database.SaveAs(fileName, Teigha.DatabaseServices.DwgVersion.AC1032)
            Application.DocumentManager.CloseDocument(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _isDisposed = True
        End Sub

        ' ---------------- host side ----------------

        ''' <summary>The names of the running commands, the outermost first.</summary>
        Friend ReadOnly RunningCommands As New List(Of String)

        ''' <summary>The instances of the command classes with instance command methods, one per class.</summary>
        Friend ReadOnly CommandClassInstances As New Dictionary(Of Type, Object)

        ''' <summary>The drawing is now the file (after SAVEAS).</summary>
        Friend Sub Rename(fileName As String)
            _name = fileName
            If _window IsNot Nothing AndAlso Not _window.Form.IsDisposed Then _window.Form.Text = IO.Path.GetFileName(fileName)
        End Sub

        Friend Sub Closed()
            _isDisposed = True
            If _window IsNot Nothing AndAlso Not _window.Form.IsDisposed Then _window.Form.Dispose()
        End Sub

        Friend Sub OnImpliedSelectionChanged()
            RaiseEvent ImpliedSelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Sets the current view: its centre and height in drawing units (VIEWCTR, VIEWSIZE).</summary>
        Friend Sub SetViewInternal(center As Teigha.Geometry.Point3d, height As Double)
            _variables("VIEWCTR") = center
            _variables("VIEWSIZE") = height
        End Sub

        Friend Sub OnCommandWillStart(globalName As String)
            RaiseEvent CommandWillStart(Me, New CommandEventArgs(globalName))
        End Sub

        Friend Sub OnCommandEnded(globalName As String)
            RaiseEvent CommandEnded(Me, New CommandEventArgs(globalName))
        End Sub

        Friend Sub OnCommandCancelled(globalName As String)
            RaiseEvent CommandCancelled(Me, New CommandEventArgs(globalName))
        End Sub

        Friend Sub OnCommandFailed(globalName As String)
            RaiseEvent CommandFailed(Me, New CommandEventArgs(globalName))
        End Sub

        ''' <summary>A system variable as this document sees it: the drawing's own ones (CLAYER, ...)
        ''' first, then the application's.</summary>
        Friend Function GetVariable(name As String) As Object
            If name IsNot Nothing Then
                If String.Equals(name, "CLAYER", StringComparison.OrdinalIgnoreCase) Then Return CurrentLayerName()
                Dim value As Object = Nothing
                If _variables.TryGetValue(name, value) Then Return value
            End If
            Return Application.GetApplicationVariable(name)
        End Function

        Friend Sub SetVariable(name As String, value As Object)
            If name IsNot Nothing Then
                If String.Equals(name, "CLAYER", StringComparison.OrdinalIgnoreCase) Then
                    SetCurrentLayer(CStr(value))
                    Return
                End If
                Dim old As Object = Nothing
                If _variables.TryGetValue(name, old) Then
                    _variables(name) = Application.ConvertVariable(old, value)
                    Return
                End If
            End If
            Application.SetApplicationVariable(name, value)
        End Sub

        Private Function CurrentLayerName() As String
            Using tr = _database.TransactionManager.StartTransaction()
                Dim layer = CType(tr.GetObject(_database.Clayer, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTableRecord)
                Return layer.Name
            End Using
        End Function

        Private Sub SetCurrentLayer(layerName As String)
            Using tr = _database.TransactionManager.StartTransaction()
                Dim table = CType(tr.GetObject(_database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTable)
                If layerName Is Nothing OrElse Not table.Has(layerName) Then
                    Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.InvalidInput)
                End If
                _database.Clayer = table(layerName)
                tr.Commit()
            End Using
        End Sub
    End Class

End Namespace
