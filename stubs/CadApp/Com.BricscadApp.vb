' Stand-in for the CAD host's COM interface of the application (type library BricscadApp): the
' application with its preferences, the document with its system variables, layers, viewport, plot
' configurations and plot. There is no COM here: these are plain in-memory objects that the host
' stand-in hands out (Application.AcadApplication, Document.AcadDocument).
Namespace BricscadApp

    Public Class AcadApplication
        Private ReadOnly _preferences As New AcadPreferences()

        Public ReadOnly Property Preferences As AcadPreferences
            Get
                Return _preferences
            End Get
        End Property

        ''' <summary>Sets the active document's view to the extents of its model space (nothing when it is empty).</summary>
        Public Sub ZoomExtents()
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return
            Dim db = doc.Database
            Dim bt = DirectCast(db.BlockTableId.Target, Teigha.DatabaseServices.BlockTable)
            Dim ms = DirectCast(bt(Teigha.DatabaseServices.BlockTableRecord.ModelSpace).Target, Teigha.DatabaseServices.BlockTableRecord)
            Dim boxes As New List(Of Teigha.DatabaseServices.Extents3d)
            For Each id As Teigha.DatabaseServices.ObjectId In ms
                Try
                    boxes.Add(DirectCast(id.Target, Teigha.DatabaseServices.Entity).GeometricExtents)
                Catch ex As Teigha.Runtime.Exception
                End Try
            Next
            If boxes.Count = 0 Then Return
            Dim minX = boxes.Min(Function(b) b.MinPoint.X), maxX = boxes.Max(Function(b) b.MaxPoint.X)
            Dim minY = boxes.Min(Function(b) b.MinPoint.Y), maxY = boxes.Max(Function(b) b.MaxPoint.Y)
            Dim screen = DirectCast(Bricscad.ApplicationServices.Application.GetApplicationVariable("SCREENSIZE"), Teigha.Geometry.Point2d)
            Dim height = Math.Max(maxY - minY, (maxX - minX) * screen.Y / screen.X)
            If height <= 0 Then height = CDbl(doc.GetVariable("VIEWSIZE"))
            doc.SetViewInternal(New Teigha.Geometry.Point3d((minX + maxX) / 2, (minY + maxY) / 2, 0), height)
        End Sub
    End Class

    Public Class AcadPreferences
        Private ReadOnly _files As New AcadPreferencesFiles()

        Public ReadOnly Property Files As AcadPreferencesFiles
            Get
                Return _files
            End Get
        End Property
    End Class

    ''' <summary>The host's search paths: a list separated by ";" (SupportPath) and the folder of the plotter
    ''' configurations (the host's own folder among the user's application data, made when missing).</summary>
    Public Class AcadPreferencesFiles
        Public Property SupportPath As String = ""
        Public Property PrinterConfigPath As String = IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CadHost", "PlotConfig")).FullName
    End Class

    ''' <summary>The plot engine of a document. No plot device is rebuilt: a plot writes, at the file
    ''' name asked for, a plain text that records what was asked (layout, device, paper, window, scale,
    ''' style; of a paper space layout its viewports and their views).</summary>
    Public Class AcadPlot
        Private ReadOnly _document As AcadDocument

        Friend Sub New(document As AcadDocument)
            _document = document
        End Sub

        ''' <summary>True: plot errors are not shown in message boxes.</summary>
        Public Property QuietErrorMode As Boolean

        ''' <summary>Plots the current layout (CTAB) with its plot settings to the file; True when written.</summary>
        Public Function PlotToFile(plotFile As String) As Boolean
            If String.IsNullOrEmpty(plotFile) Then Throw New ArgumentException("Der Dateiname fehlt.", NameOf(plotFile))
            Dim tab = CStr(_document.GetVariable("CTAB"))
            Dim text As New System.Text.StringBuilder()
            Dim inv = Globalization.CultureInfo.InvariantCulture
            text.AppendLine("Plot")
            text.AppendLine("Drawing: " & _document.Database.Filename)
            text.AppendLine("Layout: " & tab)
            If String.Equals(tab, "Model", StringComparison.OrdinalIgnoreCase) Then
                Dim c = _document.ModelSpace.Layout
                text.AppendLine("Device: " & c.ConfigName)
                text.AppendLine("Paper: " & c.CanonicalMediaName)
                text.AppendLine("PlotType: " & c.PlotType.ToString())
                Dim w = c.Window
                If w IsNot Nothing Then text.AppendLine(String.Format(inv, "Window: {0},{1} - {2},{3}", w(0), w(1), w(2), w(3)))
                text.AppendLine("Rotation: " & c.PlotRotation.ToString())
                text.AppendLine("Scale: " & c.StandardScale.ToString())
                text.AppendLine("StyleSheet: " & c.StyleSheet)
                text.AppendLine("PlotHidden: " & c.PlotHidden.ToString())
            Else
                text.AppendLine("Device: " & _document.LayoutPlotConfigurationName(tab))
                For Each v In _document.LayoutViewports(tab)
                    text.AppendLine(String.Format(inv, "Viewport: {0},{1} {2} x {3}, View: {4},{5} height {6}", v.CenterPoint.X, v.CenterPoint.Y, v.Width, v.Height, v.ViewCenter.X, v.ViewCenter.Y, v.ViewHeight))
                Next
            End If
            IO.File.WriteAllText(plotFile, text.ToString())
            Return True
        End Function
    End Class

    ''' <summary>A selection set of the COM interface.</summary>
    Public Class AcadSelectionSet
    End Class

End Namespace
