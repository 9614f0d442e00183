Namespace OOCAcad

''' <summary>
''' The options of the shapefile exchange (export to, and import from, SHP files): the folders, the
''' SHP files used, the display representation, the dissolve options and the scale filter.
''' </summary>
Public Class F_Exchange_ShapeTORTERIO

    ''' <summary>The display representations offered (OOCDispRep).</summary>
    Private pDispRepColl As Microsoft.VisualBasic.Collection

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
        Me.Text = "OOC-Import SHP"
        For Each exportOnly As Control In New Control() {Me.LBL_DestDir, Me.TXT_DestDir, Me.CHK_OverwriteExistingFiles, Me.CHK_DissolveBeforeExport,
                                                         Me.CHK_DissolveIslandsBeforeExport, Me.LBL_ExportScaleFilter, Me.NUM_ExportScaleFilter}
            exportOnly.Visible = False
        Next
    End Sub

    ''' <summary>Offers the display representations of the configuration (OOCDispRep items).</summary>
    Public Sub setOOCConfig(ByVal DispRepColl As Microsoft.VisualBasic.Collection)
        pDispRepColl = DispRepColl
        Me.CBO_DispRep.Items.Clear()
        For Each dispRep As OOCConfig.OOCConfigData.OOCDispRep In DispRepColl
            Me.CBO_DispRep.Items.Add(dispRep.Name)
        Next
    End Sub

    ''' <summary>
    ''' Lists the SHP names of the chosen display representation's draw functions, all checked; a
    ''' name with wildcards lists the SHP files of the source folder that fit it.
    ''' </summary>
    Private Sub fillShpNames() Handles CBO_DispRep.SelectedIndexChanged, TXT_SourceDir.TextChanged
        Me.LST_ShpNames.Items.Clear()
        If pDispRepColl Is Nothing OrElse Me.CBO_DispRep.SelectedIndex < 0 Then Return
        Dim shpFiles As String() = {}
        If IO.Directory.Exists(Me.SourceDir) Then
            shpFiles = IO.Directory.GetFiles(Me.SourceDir).Where(Function(f) f.ToUpper.EndsWith(".SHP")).Select(Function(f) IO.Path.GetFileNameWithoutExtension(f)).ToArray()
        End If
        For Each obj As OOCConfig.OOCConfigData.OOCObject In OOC_UiMain.OOCConfigData.OOCObjectColl
            For Each df As OOCConfig.OOCConfigData.OOCObjectDrawFunc In obj.OOCDrawFuncColl(False)
                If df.OOCDispRep Is Nothing OrElse df.OOCDispRep.Name <> Me.CBO_DispRep.Text Then Continue For
                Dim shpName As String = df.OOCDrawFuncPropsA.ShpExchange_ShapeFileName
                If String.IsNullOrEmpty(shpName) Then Continue For
                If shpName.ToUpper.EndsWith(".SHP") Then shpName = Microsoft.VisualBasic.Left(shpName, shpName.Length - 4)
                Dim names As IEnumerable(Of String) = {shpName}
                If shpName.IndexOfAny(New Char() {"?"c, "*"c}) >= 0 Then names = shpFiles.Where(Function(f) f.ToUpper Like shpName.ToUpper)
                For Each name As String In names
                    If Not Me.LST_ShpNames.Items.Cast(Of String).Any(Function(n) n.ToUpper = name.ToUpper) Then Me.LST_ShpNames.Items.Add(name, True)
                Next
            Next
        Next
    End Sub

    ''' <summary>True when the entries are complete (folders, display representation, at least one SHP
    ''' name); ShowMsg reports what is missing. Whether the folders hold the files is left to the
    ''' exchange itself.</summary>
    Public Function checkSettings(ByVal ShowMsg As Boolean) As Boolean
        Dim missing As String = ""
        If Me.SourceDir.Length = 0 Then
            missing = "Kein Quellverzeichnis angegeben."
        ElseIf Me.TXT_DestDir.Visible AndAlso Me.DestDir.Length = 0 Then
            missing = "Kein Zielverzeichnis angegeben."
        ElseIf Me.CBO_DispRep.SelectedIndex < 0 Then
            missing = "Keine Darstellung gewählt."
        ElseIf Me.ShpNames.Count = 0 Then
            missing = "Keine SHP-Datei gewählt."
        End If
        If missing.Length > 0 AndAlso ShowMsg Then MsgBox(missing, MsgBoxStyle.Exclamation, Me.Text)
        Return missing.Length = 0
    End Function

End Class

End Namespace
