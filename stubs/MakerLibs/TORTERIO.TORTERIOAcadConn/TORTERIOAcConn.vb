' Stand-in for the maker's host-connection library (TORTERIO.TORTERIOAcadConn.TORTERIOAcConn): the
' connection to the running CAD host, its active document and its command line. A Module: the plug-in
' calls its members unqualified through the imported namespace.
Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcConn

        ''' <summary>Connects to the host. True if the host answered with its COM application object.</summary>
        Public Function AcConnect() As Boolean
            Return AcadAppCOM IsNot Nothing
        End Function

        ''' <summary>Releases the connection made by AcConnect. The host's objects are read anew on each
        ''' use and none is held, so there is nothing to release.</summary>
        Public Sub AcDisConnect()
        End Sub

        ''' <summary>The name of the host's current profile (system variable CPROFILE).</summary>
        Public ReadOnly Property AcadProfileName As String
            Get
                Return CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("CPROFILE"))
            End Get
        End Property

        ''' <summary>The host's main version number as text ("22").</summary>
        Public ReadOnly Property ACADApp_VersionMain As String
            Get
                Return Bricscad.ApplicationServices.Application.Version.Major.ToString()
            End Get
        End Property

        ''' <summary>True when the process runs with 32 bits.</summary>
        Public Function running32BIT(ShowMessage As Boolean) As Boolean
            Return Not Environment.Is64BitProcess
        End Function

        ''' <summary>The host's COM application object.</summary>
        Public ReadOnly Property AcadAppCOM As BricscadApp.AcadApplication
            Get
                Return TryCast(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.AcadApplication)
            End Get
        End Property

        ''' <summary>The open documents of the host.</summary>
        Public ReadOnly Property AcadDocCOLL As Bricscad.ApplicationServices.DocumentCollection
            Get
                Return Bricscad.ApplicationServices.Application.DocumentManager
            End Get
        End Property

        ''' <summary>The active document (Nothing when no drawing is open).</summary>
        Public ReadOnly Property AcadDocument_Current As Bricscad.ApplicationServices.Document
            Get
                Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        ''' <summary>The database of the active document (Nothing when no drawing is open).</summary>
        Public ReadOnly Property AcadDocDatabase_Current As Teigha.DatabaseServices.Database
            Get
                Dim doc As Bricscad.ApplicationServices.Document = AcadDocument_Current
                If doc Is Nothing Then Return Nothing
                Return doc.Database
            End Get
        End Property

        ''' <summary>The COM document of the active drawing.</summary>
        Public ReadOnly Property AcadDocCOM As BricscadApp.AcadDocument
            Get
                Dim doc As Bricscad.ApplicationServices.Document = AcadDocument_Current
                If doc Is Nothing Then Return Nothing
                Return AcadVersionSpecific.getAcadDocCOM(doc)
            End Get
        End Property

        ''' <summary>
        ''' Writes Text to the host's command line (through the editor of the active document; without an
        ''' open document to standard output). With NewLine (the default) the text starts on a line of its
        ''' own; without it the text continues the current line (progress texts end in vbCr).
        ''' The meaning of the last two flags is not known; they have no effect here.
        ''' </summary>
        Public Sub AcSendMessage(Text As String, Optional NewLine As Boolean = True, Optional b2 As Boolean = False, Optional b3 As Boolean = False)
            Dim s As String = If(Text, "")
            If NewLine Then s = vbLf & s
            Dim doc As Bricscad.ApplicationServices.Document = AcadDocument_Current
            If doc IsNot Nothing Then
                doc.Editor.WriteMessage("{0}", s)
            Else
                Console.Out.Write(s)
                Console.Out.Flush()
            End If
        End Sub

        ''' <summary>Sends a command string (ending in vbCr) to the active document; the host runs it once the running command has ended.</summary>
        Public Sub AcSendCommand(Cmd As String)
            Dim doc As Bricscad.ApplicationServices.Document = AcadDocument_Current
            If doc Is Nothing Then Throw New InvalidOperationException("Keine aktive Zeichnung")
            doc.SendStringToExecute(Cmd, True, False, False)
        End Sub

        ''' <summary>Shows the host's command prompt again.</summary>
        Public Sub AcSendCommandPrompt()
            Dim doc As Bricscad.ApplicationServices.Document = AcadDocument_Current
            If doc Is Nothing Then Return
            doc.Editor.PostCommandPrompt()
        End Sub

        ''' <summary>Gives the focus back to the drawing window.</summary>
        Public Sub AcSetFocus()
            Dim doc As Bricscad.ApplicationServices.Document = AcadDocument_Current
            If doc Is Nothing Then Return
            doc.Window.Focus()
        End Sub

        ''' <summary>Undocks the palette set (it floats as its own window).</summary>
        Public Sub PaletteSetUnDock(ps As Bricscad.Windows.PaletteSet)
            ps.Dock = Bricscad.Windows.DockSides.None
        End Sub

        ''' <summary>The world point under the screen position (x, y) of the active drawing window.</summary>
        Public Function getWorldCoordsFromScreenCoords(x As Integer, y As Integer) As Teigha.Geometry.Point3d
            Dim doc As Bricscad.ApplicationServices.Document = AcadDocument_Current
            If doc Is Nothing Then Return Teigha.Geometry.Point3d.Origin
            Return doc.Editor.PointToWorld(New System.Drawing.Point(x, y))
        End Function

    End Module

End Namespace
