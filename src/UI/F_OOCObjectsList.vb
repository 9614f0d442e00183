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

    Private Sub F_OOCObjectsList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If selectionByRowOnly Then
            Me.DGV_Objects.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Else
            Me.DGV_Objects.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        End If
    End Sub

    ''' <summary>
    ''' With selection options, a double-click on a row selects the entity of its handle (column
    ''' "OOCHandle") in the drawing.
    ''' </summary>
    Private Sub DGV_Objects_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_Objects.CellDoubleClick
        If withSelectionOptions AndAlso e.RowIndex >= 0 AndAlso Me.DataSource IsNot Nothing AndAlso Me.DataSource.Columns.Contains("OOCHandle") Then
            Dim tHandle As String = CStr(CType(Me.DGV_Objects.Rows(e.RowIndex).DataBoundItem, System.Data.DataRowView)("OOCHandle"))
            OOCDocCommands.selEntityByHandle(tHandle)
        End If
    End Sub

End Class
