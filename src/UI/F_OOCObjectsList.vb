''' <summary>
''' Lists OOC objects (one row each, e.g. with their handle in the column "OOCHandle"); a row can
''' select its entity in the drawing.
''' </summary>
Public Class F_OOCObjectsList

    ''' <summary>Whether rows of the list can select their entities in the drawing.</summary>
    Public Property withSelectionOptions As Boolean = False

    ''' <summary>Whether only a whole row (not a single cell) selects.</summary>
    Public Property selectionByRowOnly As Boolean = False

    ''' <summary>The table the list shows.</summary>
    Public Property DataSource As System.Data.DataTable
        Get
            Return CType(Me.DGV_Objects.DataSource, System.Data.DataTable)
        End Get
        Set(ByVal value As System.Data.DataTable)
            Me.DGV_Objects.DataSource = value
        End Set
    End Property

End Class
