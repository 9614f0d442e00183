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

        ''' <summary>Zooms the active view to the drawing's extents. The stand-in keeps no display, so there is nothing to zoom.</summary>
        Public Sub ZoomExtents()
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

    ''' <summary>The host's search paths: a list separated by ";" (SupportPath) and the folder of the plotter configurations.</summary>
    Public Class AcadPreferencesFiles
        Public Property SupportPath As String = ""
        Public Property PrinterConfigPath As String = ""
    End Class

    ''' <summary>The plot engine of a document.</summary>
    Public Class AcadPlot
        ''' <summary>True: plot errors are not shown in message boxes.</summary>
        Public Property QuietErrorMode As Boolean

        Public Function PlotToFile(plotFile As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>A selection set of the COM interface.</summary>
    Public Class AcadSelectionSet
    End Class

End Namespace
