' Stand-in for the maker's host-version adapter (TORTERIO.TORTERIOAcadConn.AcadVersionSpecific): the
' calls whose form differs between versions of the CAD host.
Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class AcadVersionSpecific

        Private Sub New()
        End Sub

        ''' <summary>The COM document of a managed document. The flag's meaning is not known; it has no effect here.</summary>
        Public Shared Function getAcadDocCOM(AcadDoc As Bricscad.ApplicationServices.Document, Optional b2 As Boolean = False) As BricscadApp.AcadDocument
            Return DirectCast(AcadDoc.AcadDocument, BricscadApp.AcadDocument)
        End Function

        ''' <summary>Opens the drawing file as a document, which becomes the active one.</summary>
        Public Shared Function openAcadDocument(DocColl As Bricscad.ApplicationServices.DocumentCollection, FileName As String, [ReadOnly] As Boolean) As Bricscad.ApplicationServices.Document
            Return DocColl.Open(FileName, [ReadOnly])
        End Function

        ''' <summary>
        ''' Closes the document: with Discard its changes are dropped, otherwise it is saved under its name
        ''' first. The last flag's meaning is not known; it has no effect here.
        ''' </summary>
        Public Shared Sub closeAcadDocument(DocColl As Bricscad.ApplicationServices.DocumentCollection, AcadDoc As Bricscad.ApplicationServices.Document, Discard As Boolean, Optional b4 As Boolean = False)
            If Discard Then
                AcadDoc.CloseAndDiscard()
            Else
                AcadDoc.CloseAndSave(AcadDoc.Name)
            End If
        End Sub

        ''' <summary>Sets the entity's transparency (in percent: 0 opaque, 100 invisible; the host keeps it as an alpha value).</summary>
        Public Shared Sub setEntTransparency(Ent As Teigha.DatabaseServices.Entity, TransparencyPercent As Short)
            Dim pct As Integer = Math.Max(0, Math.Min(100, CInt(TransparencyPercent)))
            Ent.Transparency = New Teigha.Colors.Transparency(CByte(Math.Round(255.0 * (100 - pct) / 100.0)))
        End Sub

    End Class

End Namespace
