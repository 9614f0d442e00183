Namespace OOCAcad

''' <summary>
''' The options of the shapefile exchange (export to, and import from, SHP files): the folders, the
''' SHP files used, the display representation, the dissolve options and the scale filter.
''' </summary>
Public Class F_Exchange_ShapeTORTERIO

    ''' <summary>The folder of the (template) SHP files.</summary>
    Public ReadOnly Property SourceDir As String
        Get
            Return Me.TXT_SourceDir.Text.Trim
        End Get
    End Property

    ''' <summary>The folder the exported SHP files are written to.</summary>
    Public ReadOnly Property DestDir As String
        Get
            Return Me.TXT_DestDir.Text.Trim
        End Get
    End Property

    ''' <summary>Whether existing files in the destination folder are overwritten.</summary>
    Public ReadOnly Property OverwriteExistingFiles As Boolean
        Get
            Return Me.CHK_OverwriteExistingFiles.Checked
        End Get
    End Property

    ''' <summary>The names (without ".SHP") of the SHP files checked in the list.</summary>
    Public ReadOnly Property ShpNames As List(Of String)
        Get
            Dim Names As New List(Of String)
            For Each Item As Object In Me.LST_ShpNames.CheckedItems
                Names.Add(Item.ToString)
            Next
            Return Names
        End Get
    End Property

    ''' <summary>Whether neighbouring areas are dissolved before the export.</summary>
    Public ReadOnly Property DissolveBeforeExport As Boolean
        Get
            Return Me.CHK_DissolveBeforeExport.Checked
        End Get
    End Property

    ''' <summary>Whether islands are dissolved before the export.</summary>
    Public ReadOnly Property DissolveIslandsBeforeExport As Boolean
        Get
            Return Me.CHK_DissolveIslandsBeforeExport.Checked
        End Get
    End Property

    ''' <summary>The name of the display representation chosen.</summary>
    Public ReadOnly Property DispRepName As String
        Get
            Return Me.CBO_DispRep.Text
        End Get
    End Property

    ''' <summary>The display scale points are filtered by (0: no filter).</summary>
    Public ReadOnly Property ExportScaleFilter As Integer
        Get
            Return CInt(Me.NUM_ExportScaleFilter.Value)
        End Get
    End Property

    ''' <summary>Sets the dialog up for reading SHP files (import) instead of writing them.</summary>
    Public Sub setToOpenDialog()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Offers the display representations of the configuration (OOCDispRep items).</summary>
    Public Sub setOOCConfig(ByVal DispRepColl As Microsoft.VisualBasic.Collection)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>True when the entries are complete and the folders exist; ShowMsg reports what is missing.</summary>
    Public Function checkSettings(ByVal ShowMsg As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

End Class

End Namespace
