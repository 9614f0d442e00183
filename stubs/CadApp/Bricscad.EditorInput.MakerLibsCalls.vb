' Stand-in for the CAD host's prompts and selections that the stand-ins of the maker's libraries call
' (points, corners, angles, picked and nested entities, selections with filters), as the host's API
' names them. Their answers from typed input are the host's part and not written yet.
Namespace Bricscad.EditorInput

    Public Class PromptPointOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Teigha.Geometry.Point3d
    End Class

    Public Class PromptCornerOptions
        Inherits PromptOptions

        Public Sub New(message As String, basePoint As Teigha.Geometry.Point3d)
            MyBase.New(message)
            Me.BasePoint = basePoint
        End Sub

        Public Property BasePoint As Teigha.Geometry.Point3d
    End Class

    Public Class PromptAngleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Teigha.Geometry.Point3d
        Public Property DefaultValue As Double
        Public Property UseDefaultValue As Boolean
    End Class

    Public Class PromptPointResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, value As Teigha.Geometry.Point3d)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub

        ''' <summary>The point in the current UCS.</summary>
        Public ReadOnly Property Value As Teigha.Geometry.Point3d
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
    End Class

    Public Class PromptNestedEntityOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
    End Class

    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult

        Friend Sub New(status As PromptStatus, stringResult As String, objectId As Teigha.DatabaseServices.ObjectId)
            MyBase.New(status, stringResult, objectId)
        End Sub
    End Class

    Partial Public Class PromptEntityResult
        ''' <summary>The picked point in world coordinates.</summary>
        Public ReadOnly Property PickedPoint As Teigha.Geometry.Point3d
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>A filter of a selection: DXF group codes with the values the entities must have.</summary>
    Public Class SelectionFilter
        Public Sub New(value As Teigha.DatabaseServices.TypedValue())
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class SelectionSet
        Public Shared Function FromObjectIds(ids As Teigha.DatabaseServices.ObjectId()) As SelectionSet
            Return New SelectionSet(ids)
        End Function
    End Class

    Partial Public NotInheritable Class Editor
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Throw New NotImplementedException()
        End Function

        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Throw New NotImplementedException()
        End Function

        Public Function GetAngle(options As PromptAngleOptions) As PromptDoubleResult
            Throw New NotImplementedException()
        End Function

        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Throw New NotImplementedException()
        End Function

        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Throw New NotImplementedException()
        End Function

        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Throw New NotImplementedException()
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
