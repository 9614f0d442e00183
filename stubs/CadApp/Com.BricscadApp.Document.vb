' Stand-in for the CAD host's COM interface of a document (type library BricscadApp): system variables,
' the current layer, the view, the plot configurations and the plot. A plain in-memory object that the
' host stand-in makes for each document; the host passes in how the document's system variables are read
' and written.
Namespace BricscadApp

    Public Interface IAcadDocument
        ReadOnly Property Application As AcadApplication
        Function GetVariable(name As String) As Object
        Sub SetVariable(name As String, value As Object)
        Sub Regen(whichViewports As BricscadDb.AcRegenType)
        ReadOnly Property Plot As AcadPlot
        Property ActiveLayer As BricscadDb.AcadLayer
        ReadOnly Property Layers As BricscadDb.AcadLayers
        Property ActiveViewport As BricscadDb.AcadViewport
        ReadOnly Property PlotConfigurations As BricscadDb.AcadPlotConfigurations
        ReadOnly Property ModelSpace As BricscadDb.AcadModelSpace
    End Interface

    Public Class AcadDocument
        Implements IAcadDocument

        Private ReadOnly _application As AcadApplication
        Private ReadOnly _getVariable As Func(Of String, Object)
        Private ReadOnly _setVariable As Action(Of String, Object)
        Private ReadOnly _layers As BricscadDb.AcadLayers
        Private ReadOnly _plot As AcadPlot
        Private ReadOnly _database As Teigha.DatabaseServices.Database
        Private ReadOnly _plotConfigurations As New BricscadDb.AcadPlotConfigurations()
        Private ReadOnly _modelSpace As New BricscadDb.AcadModelSpace()
        Private _activeViewport As New BricscadDb.AcadViewport()

        ''' <summary>
        ''' The COM document of a drawing. getVariable and setVariable read and write the document's system
        ''' variables; database is the drawing's database (its layer table backs Layers).
        ''' </summary>
        Public Sub New(application As AcadApplication, database As Teigha.DatabaseServices.Database,
                       getVariable As Func(Of String, Object), setVariable As Action(Of String, Object))
            If application Is Nothing Then Throw New ArgumentNullException(NameOf(application))
            If database Is Nothing Then Throw New ArgumentNullException(NameOf(database))
            If getVariable Is Nothing Then Throw New ArgumentNullException(NameOf(getVariable))
            If setVariable Is Nothing Then Throw New ArgumentNullException(NameOf(setVariable))
            _application = application
            _getVariable = getVariable
            _setVariable = setVariable
            _layers = New BricscadDb.AcadLayers(database)
            _database = database
            _plot = New AcadPlot(Me)
        End Sub

        Friend ReadOnly Property Database As Teigha.DatabaseServices.Database
            Get
                Return _database
            End Get
        End Property

        ''' <summary>The plot device (PC3 name) of the layout of that name.</summary>
        Friend Function LayoutPlotConfigurationName(layoutName As String) As String
            Dim layouts = DirectCast(_database.LayoutDictionaryId.Target, Teigha.DatabaseServices.DBDictionary)
            If Not layouts.Contains(layoutName) Then Throw New ArgumentException("Das Layout '" & layoutName & "' gibt es nicht.", NameOf(layoutName))
            Return DirectCast(layouts.GetAt(layoutName).Target, Teigha.DatabaseServices.Layout).PlotConfigurationName
        End Function

        ''' <summary>The viewports of the layout of that name, in the order of its block (its paper viewport first).</summary>
        Friend Function LayoutViewports(layoutName As String) As List(Of Teigha.DatabaseServices.Viewport)
            Dim layouts = DirectCast(_database.LayoutDictionaryId.Target, Teigha.DatabaseServices.DBDictionary)
            Dim space = DirectCast(DirectCast(layouts.GetAt(layoutName).Target, Teigha.DatabaseServices.Layout).BlockTableRecordId.Target, Teigha.DatabaseServices.BlockTableRecord)
            Return space.Cast(Of Teigha.DatabaseServices.ObjectId)().Where(Function(id) Not id.IsErased).Select(Function(id) id.Target).OfType(Of Teigha.DatabaseServices.Viewport)().ToList()
        End Function

        Public ReadOnly Property Application As AcadApplication Implements IAcadDocument.Application
            Get
                Return _application
            End Get
        End Property

        Public Function GetVariable(name As String) As Object Implements IAcadDocument.GetVariable
            Return _getVariable(name)
        End Function

        Public Sub SetVariable(name As String, value As Object) Implements IAcadDocument.SetVariable
            _setVariable(name, value)
        End Sub

        ''' <summary>Regenerates the drawing's display. The stand-in keeps no display, so there is nothing to redo.</summary>
        Public Sub Regen(whichViewports As BricscadDb.AcRegenType) Implements IAcadDocument.Regen
        End Sub

        Public ReadOnly Property Plot As AcadPlot Implements IAcadDocument.Plot
            Get
                Return _plot
            End Get
        End Property

        ''' <summary>The current layer (system variable CLAYER).</summary>
        Public Property ActiveLayer As BricscadDb.AcadLayer Implements IAcadDocument.ActiveLayer
            Get
                Return _layers.Item(CStr(_getVariable("CLAYER")))
            End Get
            Set(value As BricscadDb.AcadLayer)
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                _setVariable("CLAYER", value.Name)
            End Set
        End Property

        Public ReadOnly Property Layers As BricscadDb.AcadLayers Implements IAcadDocument.Layers
            Get
                Return _layers
            End Get
        End Property

        Public Property ActiveViewport As BricscadDb.AcadViewport Implements IAcadDocument.ActiveViewport
            Get
                Return _activeViewport
            End Get
            Set(value As BricscadDb.AcadViewport)
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                _activeViewport = value
            End Set
        End Property

        Public ReadOnly Property PlotConfigurations As BricscadDb.AcadPlotConfigurations Implements IAcadDocument.PlotConfigurations
            Get
                Return _plotConfigurations
            End Get
        End Property

        Public ReadOnly Property ModelSpace As BricscadDb.AcadModelSpace Implements IAcadDocument.ModelSpace
            Get
                Return _modelSpace
            End Get
        End Property
    End Class

End Namespace
