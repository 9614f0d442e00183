Namespace OOCKernel

    ''' <summary>
    ''' The kernel's general list (0-based): vertices, distances, IDs, geometry objects, themes,
    ''' nested lists. It is an ArrayList, so callers can cast it to one.
    ''' </summary>
    Public Class TORTERIOArray
        Inherits System.Collections.ArrayList

        ''' <summary>
        ''' A free text that travels with the list (for example the outline index of a segment, or
        ''' a ";"-separated list of external IDs on item 0 of a dissolved outline).
        ''' </summary>
        Public Property TempStr As String

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Appends a copy of the point, so that later changes of the caller's point do not reach
        ''' the list.
        ''' </summary>
        Public Function AddP(ByVal Point As OOCGeom.OOCGeomBaseXYZR) As Integer
            If Point Is Nothing Then Return MyBase.Add(Nothing)
            Return MyBase.Add(Point.Clone())
        End Function

        ''' <summary>
        ''' A new list with the same items; points (OOCGeomBaseXYZR) are copied, every other item
        ''' is taken over as it is. TempStr is taken over too.
        ''' </summary>
        Public Function ClonePAr() As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            RetArr.TempStr = Me.TempStr
            For Each Item As Object In Me
                If TypeOf Item Is OOCGeom.OOCGeomBaseXYZR Then
                    RetArr.AddP(CType(Item, OOCGeom.OOCGeomBaseXYZR))
                Else
                    RetArr.Add(Item)
                End If
            Next
            Return RetArr
        End Function

        ''' <summary>
        ''' The theme (cOOCTheme) of this list with the given ID, or Nothing.
        ''' </summary>
        Public Function Theme_GetByID(ByVal ID As Integer) As cOOCTheme
            For Each Item As Object In Me
                Dim Theme As cOOCTheme = TryCast(Item, cOOCTheme)
                If Theme IsNot Nothing AndAlso Theme.ID = ID Then Return Theme
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The theme (cOOCTheme) of the list Themes with the given ID, or Nothing (also when
        ''' Themes is Nothing).
        ''' </summary>
        Public Shared Function Theme_GetByID(ByVal Themes As TORTERIOArray, ByVal ID As Integer) As cOOCTheme
            If Themes Is Nothing Then Return Nothing
            Return Themes.Theme_GetByID(ID)
        End Function

        ''' <summary>
        ''' The theme (cOOCTheme) of this list with the given name (case-insensitive), or Nothing.
        ''' </summary>
        Public Function Theme_GetByName(ByVal Name As String) As cOOCTheme
            For Each Item As Object In Me
                Dim Theme As cOOCTheme = TryCast(Item, cOOCTheme)
                If Theme IsNot Nothing AndAlso String.Equals(Theme.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return Theme
            Next
            Return Nothing
        End Function

    End Class

End Namespace
