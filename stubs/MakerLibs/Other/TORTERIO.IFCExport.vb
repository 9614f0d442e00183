' Stand-in for the maker's IFC export library (TORTERIO.IFCExport.IFCExport_OOC).
Namespace TORTERIO.IFCExport

    Public NotInheritable Class IFCExport_OOC

        Private Sub New()
        End Sub

        ''' <summary>The class names of the entities the export takes ("AcDbPolyline", ...).</summary>
        Public Shared ReadOnly Property DXFNamesToUse As List(Of String)
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>Writes the objects with their property sets (per object: name → value) to an IFC file.</summary>
        Public Shared Sub IfcExport(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, Ids As Teigha.DatabaseServices.ObjectIdCollection, Attributes As Dictionary(Of Teigha.DatabaseServices.ObjectId, Dictionary(Of String, Object)), Optional b5 As Boolean = False, Optional n6 As Integer = 150)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
