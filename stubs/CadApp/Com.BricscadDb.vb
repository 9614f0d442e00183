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

        ''' <summary>The window set by SetWindowToPlot as {x0, y0, x1, y1}; Nothing while none is set.</summary>
        Friend ReadOnly Property Window As Double()
            Get
                If _windowLowerLeft Is Nothing Then Return Nothing
                Return {_windowLowerLeft(0), _windowLowerLeft(1), _windowUpperRight(0), _windowUpperRight(1)}
            End Get
        End Property

        ''' <summary>The paper sizes of the stand-in's plot device: ISO A0 .. A4, upright and across
        ''' (canonical name, local name, width and height in millimetres).</summary>
        Private Shared ReadOnly s_papers As Tuple(Of String, String, Double, Double)() = MakePapers()

        Private Shared Function MakePapers() As Tuple(Of String, String, Double, Double)()
            Dim sizes = {Tuple.Create("A0", 841.0, 1189.0), Tuple.Create("A1", 594.0, 841.0), Tuple.Create("A2", 420.0, 594.0),
                         Tuple.Create("A3", 297.0, 420.0), Tuple.Create("A4", 210.0, 297.0)}
            Dim r As New List(Of Tuple(Of String, String, Double, Double))
            Dim inv = Globalization.CultureInfo.InvariantCulture
            For Each sz In sizes
                For Each wh In {Tuple.Create(sz.Item2, sz.Item3), Tuple.Create(sz.Item3, sz.Item2)}
                    Dim dims = wh.Item1.ToString("0.00", inv) & "_x_" & wh.Item2.ToString("0.00", inv)
                    r.Add(Tuple.Create("ISO_" & sz.Item1 & "_(" & dims & "_MM)", "ISO " & sz.Item1 & " (" & dims.Replace("_", " ") & " MM)", wh.Item1, wh.Item2))
                Next
            Next
            Return r.ToArray()
        End Function

        ''' <summary>The canonical names of the paper sizes the plot device offers (a String array).</summary>
        Public Function GetCanonicalMediaNames() As Object
            Return s_papers.Select(Function(p) p.Item1).ToArray()
        End Function

        ''' <summary>The local name of a paper size given by its canonical name.</summary>
        Public Function GetLocaleMediaName(name As String) As String
            Dim p = s_papers.FirstOrDefault(Function(x) x.Item1 = name)
            If p Is Nothing Then Throw New ArgumentException("Das Papierformat '" & name & "' gibt es nicht.", NameOf(name))
            Return p.Item2
        End Function

        ''' <summary>Reads the plot device's description again. The stand-in's device description is fixed,
        ''' so there is nothing new to read.</summary>
        Public Sub RefreshPlotDeviceInfo()
        End Sub

        ''' <summary>The width and height (mm) of the paper set in CanonicalMediaName.</summary>
        Public Sub GetPaperSize(ByRef width As Double, ByRef height As Double)
            Dim p = s_papers.FirstOrDefault(Function(x) x.Item1 = CanonicalMediaName)
            If p Is Nothing Then Throw New InvalidOperationException("Kein Papierformat eingestellt ('" & CanonicalMediaName & "').")
            width = p.Item3
            height = p.Item4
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
