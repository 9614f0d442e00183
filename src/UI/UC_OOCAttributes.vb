Namespace OOCAcad

''' <summary>
''' Shows and edits the attributes of OOC objects in a property grid: of the objects selected in the
''' drawing (on the main menu tab) and of an object about to be assigned (in F_OOCAttributes).
''' </summary>
Public Class UC_OOCAttributes

    ''' <summary>
    ''' True when the attributes shown may not be edited (e.g. when display components were picked).
    ''' </summary>
    Public Property ShowReadOnly As Boolean

    ''' <summary>
    ''' The infos of the selected GIS objects whose attributes are shown (an empty array shows none).
    ''' </summary>
    Public WriteOnly Property OOCGeomInfoColl As OOCGeomInfo()
        Set(ByVal value As OOCGeomInfo())
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Sets the column widths of the property grid to the share stored in the settings.
    ''' </summary>
    Public Sub restorePropGridColWidthPercent()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Stores the share of the property grid's name column in the settings.
    ''' </summary>
    Public Sub savePropGidColWidthPercent()
        Throw New NotImplementedException()
    End Sub

End Class

End Namespace
