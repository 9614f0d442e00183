' Stand-in for the CAD host's COM interface of the drawing database (type library BricscadDb): the
' enumerations, layers, viewports, plot configurations and layouts. There is no COM here: these are
' plain in-memory objects.
Namespace BricscadDb

    Public Enum AcRegenType
        acActiveViewport = 0
        acAllViewports = 1
    End Enum

    Public Enum AcPlotType
        acWindow = 4
    End Enum

    Public Enum AcPlotRotation
        ac0degrees = 0
    End Enum

    Public Enum AcPlotScale
        acScaleToFit = 0
    End Enum

    ''' <summary>A layer of the drawing, named.</summary>
    Public Class AcadLayer
        Private ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
    End Class

    ''' <summary>A viewport of the document's view; Target is the point the view looks at (x, y, z).</summary>
    Public Class AcadViewport
        Private _target As Double() = New Double() {0, 0, 0}

        Public Property Target As Object
            Get
                Return _target.Clone()
            End Get
            Set(value As Object)
                Dim t = CType(value, Double())
                If t Is Nothing OrElse t.Length <> 3 Then Throw New ArgumentException("Das Ziel braucht drei Koordinaten.", NameOf(value))
                _target = CType(t.Clone(), Double())
            End Set
        End Property
    End Class

    ''' <summary>A named set of plot settings.</summary>
    Public Class AcadPlotConfiguration
        Private _windowLowerLeft As Double()
        Private _windowUpperRight As Double()

        Friend Sub New()
        End Sub

        ''' <summary>The plotter configuration (file name).</summary>
        Public Property ConfigName As String = ""
        Public Property CanonicalMediaName As String = ""
        Public Property StyleSheet As String = ""
        Public Property PlotHidden As Boolean
        Public Property PlotType As AcPlotType
        Public Property PlotRotation As AcPlotRotation
        Public Property StandardScale As AcPlotScale

        ''' <summary>The window to plot, by its lower left and upper right corners (x, y).</summary>
        Public Sub SetWindowToPlot(lowerLeft As Object, upperRight As Object)
            Dim ll = CType(lowerLeft, Double()), ur = CType(upperRight, Double())
            If ll Is Nothing OrElse ur Is Nothing OrElse ll.Length <> 2 OrElse ur.Length <> 2 Then
                Throw New ArgumentException("Die Fensterecken brauchen je zwei Koordinaten.")
            End If
            _windowLowerLeft = CType(ll.Clone(), Double())
            _windowUpperRight = CType(ur.Clone(), Double())
        End Sub

        Public Function GetCanonicalMediaNames() As Object
            Throw New NotImplementedException()
        End Function

        Public Function GetLocaleMediaName(name As String) As String
            Throw New NotImplementedException()
        End Function

        Public Sub RefreshPlotDeviceInfo()
            Throw New NotImplementedException()
        End Sub

        Public Sub GetPaperSize(ByRef width As Double, ByRef height As Double)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Takes over the plot settings of another configuration.</summary>
        Public Sub CopyFrom(source As AcadPlotConfiguration)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            ConfigName = source.ConfigName
            CanonicalMediaName = source.CanonicalMediaName
            StyleSheet = source.StyleSheet
            PlotHidden = source.PlotHidden
            PlotType = source.PlotType
            PlotRotation = source.PlotRotation
            StandardScale = source.StandardScale
            _windowLowerLeft = source._windowLowerLeft
            _windowUpperRight = source._windowUpperRight
        End Sub
    End Class

    ''' <summary>The named plot configurations of a document.</summary>
    Public Class AcadPlotConfigurations
        Private ReadOnly _items As New Dictionary(Of String, AcadPlotConfiguration)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The configuration of that name; a missing name is an error.</summary>
        Public Function Item(name As String) As AcadPlotConfiguration
            Dim c As AcadPlotConfiguration = Nothing
            If name Is Nothing OrElse Not _items.TryGetValue(name, c) Then
                Throw New ArgumentException("Die Plotkonfiguration '" & name & "' gibt es nicht.", NameOf(name))
            End If
            Return c
        End Function

        ''' <summary>Adds a configuration (modelType True: for model space); an existing name is an error.</summary>
        Public Function Add(name As String, modelType As Boolean) As AcadPlotConfiguration
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("Die Plotkonfiguration braucht einen Namen.", NameOf(name))
            If _items.ContainsKey(name) Then Throw New ArgumentException("Die Plotkonfiguration '" & name & "' gibt es schon.", NameOf(name))
            Dim c As New AcadPlotConfiguration()
            _items.Add(name, c)
            Return c
        End Function
    End Class

    ''' <summary>A layout: its own plot settings.</summary>
    Public Class AcadLayout
        Inherits AcadPlotConfiguration

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>The model space block of a document; Layout is the model layout.</summary>
    Public Class AcadModelSpace
        Private ReadOnly _layout As New AcadLayout()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Layout As AcadLayout
            Get
                Return _layout
            End Get
        End Property
    End Class

End Namespace
