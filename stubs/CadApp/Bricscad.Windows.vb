' Stand-in for the CAD host's Bricscad.Windows namespace: the host's windows (the main window and the
' palette sets, each a real WinForms window), the drop target of a drag and drop onto the drawing and the
' host's file dialog.
Namespace Bricscad.Windows

    Public Enum DockSides
        None = 0
    End Enum

    ''' <summary>A window of the host, backed by a WinForms form.</summary>
    Public Class Window
        Private ReadOnly _form As System.Windows.Forms.Form

        ''' <summary>Wraps a form of the host (the host's main window, or the form of a palette set).</summary>
        Public Sub New(form As System.Windows.Forms.Form)
            If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
            _form = form
        End Sub

        ''' <summary>The form behind this window.</summary>
        Protected Friend ReadOnly Property Form As System.Windows.Forms.Form
            Get
                Return _form
            End Get
        End Property

        Public Property Location As System.Drawing.Point
            Get
                Return _form.Location
            End Get
            Set(value As System.Drawing.Point)
                _form.StartPosition = System.Windows.Forms.FormStartPosition.Manual
                _form.Location = value
            End Set
        End Property

        Public ReadOnly Property Size As System.Drawing.Size
            Get
                Return _form.Size
            End Get
        End Property

        ''' <summary>Gives the window the input focus; True if it took it.</summary>
        Public Function Focus() As Boolean
            Return _form.Focus()
        End Function

        Public Property Visible As Boolean
            Get
                Return Not _form.IsDisposed AndAlso _form.Visible
            End Get
            Set(value As Boolean)
                If value Then
                    _form.Show()
                Else
                    _form.Hide()
                End If
            End Set
        End Property
    End Class

    ''' <summary>A floating tool window that holds one tab per added control.</summary>
    Public Class PaletteSet
        Inherits Window
        Implements IDisposable

        Private ReadOnly _name As String
        Private ReadOnly _id As Guid
        Private ReadOnly _tabs As System.Windows.Forms.TabControl
        Private _dockEnabled As DockSides = DockSides.None
        Private _dock As DockSides = DockSides.None
        Private _disposed As Boolean

        Public Sub New(name As String, id As Guid)
            MyBase.New(CreateForm(name))
            _name = name
            _id = id
            _tabs = New System.Windows.Forms.TabControl With {.Dock = System.Windows.Forms.DockStyle.Fill}
            Form.Controls.Add(_tabs)
        End Sub

        Private Shared Function CreateForm(name As String) As System.Windows.Forms.Form
            Return New System.Windows.Forms.Form With {
                .Text = name,
                .FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow,
                .ShowInTaskbar = False,
                .StartPosition = System.Windows.Forms.FormStartPosition.Manual}
        End Function

        Public Property MinimumSize As System.Drawing.Size
            Get
                Return Form.MinimumSize
            End Get
            Set(value As System.Drawing.Size)
                Form.MinimumSize = value
            End Set
        End Property

        ''' <summary>The sides the palette set may dock to.</summary>
        Public Property DockEnabled As DockSides
            Get
                Return _dockEnabled
            End Get
            Set(value As DockSides)
                _dockEnabled = value
            End Set
        End Property

        ''' <summary>The side the palette set is docked to; None while it floats.</summary>
        Public Property Dock As DockSides
            Get
                Return _dock
            End Get
            Set(value As DockSides)
                _dock = value
            End Set
        End Property

        ''' <summary>Adds a tab named name that shows control.</summary>
        Public Sub Add(name As String, control As System.Windows.Forms.Control)
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            Dim page As New System.Windows.Forms.TabPage(name)
            control.Dock = System.Windows.Forms.DockStyle.Fill
            page.Controls.Add(control)
            _tabs.TabPages.Add(page)
        End Sub

        ''' <summary>Makes the tab at index the shown one.</summary>
        Public Sub Activate(index As Integer)
            If index < 0 OrElse index >= _tabs.TabPages.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            _tabs.SelectedIndex = index
        End Sub

        ''' <summary>Removes the tab at index; its control is taken off the tab but stays alive.</summary>
        Public Sub Remove(index As Integer)
            If index < 0 OrElse index >= _tabs.TabPages.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Dim page = _tabs.TabPages(index)
            _tabs.TabPages.RemoveAt(index)
            page.Controls.Clear()
            page.Dispose()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _tabs.TabPages.Count
            End Get
        End Property

        ''' <summary>Hides the palette set; it can be shown again.</summary>
        Public Sub Close()
            If Not Form.IsDisposed Then Form.Hide()
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Form.Dispose()
        End Sub
    End Class

    ''' <summary>The target of a drag and drop onto the drawing. The host calls OnDrop when the data is dropped.</summary>
    Public MustInherit Class DropTarget

        ''' <summary>Called by the host with the dropped data; the base does nothing.</summary>
        Public Overridable Sub OnDrop(e As System.Windows.Forms.DragEventArgs)
        End Sub
    End Class

    ''' <summary>The host's file dialog for opening a file.</summary>
    Public Class OpenFileDialog

        <Flags>
        Public Enum OpenFileDialogFlags
            AllowAnyExtension = 4
        End Enum

        Private ReadOnly _title As String
        Private ReadOnly _defaultName As String
        Private ReadOnly _extension As String
        Private ReadOnly _dialogName As String
        Private ReadOnly _flags As OpenFileDialogFlags
        Private _filename As String = ""

        Public Sub New(title As String, defaultName As String, extension As String, dialogName As String, flags As OpenFileDialogFlags)
            _title = title
            _defaultName = defaultName
            _extension = extension
            _dialogName = dialogName
            _flags = flags
        End Sub

        ''' <summary>The chosen file after ShowDialog answered OK.</summary>
        Public ReadOnly Property Filename As String
            Get
                Return _filename
            End Get
        End Property

        ''' <summary>
        ''' Asks for the file on the command line of the active document, as the host does with FILEDIA=0:
        ''' Enter takes the default name, a name without extension gets the dialog's extension unless any
        ''' extension is allowed, and a file that does not exist is asked for again. Cancel (or no answer)
        ''' gives DialogResult.Cancel.
        ''' </summary>
        Public Function ShowDialog() As System.Windows.Forms.DialogResult
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Throw New InvalidOperationException("Kein aktives Dokument für den Dateidialog.")
            Dim ed = doc.Editor
            Do
                Dim options As New Bricscad.EditorInput.PromptStringOptions(vbLf & _title & ": ") With {.AllowSpaces = True}
                If Not String.IsNullOrEmpty(_defaultName) Then
                    options.DefaultValue = _defaultName
                    options.UseDefaultValue = True
                End If
                Dim result = ed.GetString(options)
                If result.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return System.Windows.Forms.DialogResult.Cancel
                Dim name = result.StringResult.Trim().Trim(""""c)
                If name.Length = 0 Then Return System.Windows.Forms.DialogResult.Cancel
                If (_flags And OpenFileDialogFlags.AllowAnyExtension) = 0 AndAlso Not String.IsNullOrEmpty(_extension) AndAlso
                   IO.Path.GetExtension(name).Length = 0 Then
                    name &= "." & _extension
                End If
                If IO.File.Exists(name) Then
                    _filename = name
                    Return System.Windows.Forms.DialogResult.OK
                End If
                ed.WriteMessage(vbLf & "Datei nicht gefunden: " & name)
            Loop
        End Function
    End Class

End Namespace
