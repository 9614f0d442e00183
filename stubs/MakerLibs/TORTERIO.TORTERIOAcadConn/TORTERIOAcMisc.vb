' Stand-in for smaller parts of the maker's host libraries in TORTERIO.TORTERIOAcadConn: raster images,
' editor hooks, the drawing query dialog, layouts, jigs, materials, block previews, LISP evaluation,
' line following and vertex editing.
Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcImage

        Private Sub New()
        End Sub

        ''' <summary>Inserts the image file at InsPnt with the width on the layer; the new image entity (appended, open).</summary>
        Public Shared Function insertRasterImageRef(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, LayerId As Teigha.DatabaseServices.ObjectId, FilePath As String, InsPnt As Teigha.Geometry.Point3d, Width As Double, d7 As Double) As Teigha.DatabaseServices.RasterImage
            Throw New NotImplementedException()
        End Function

    End Class

    Public Class TORTERIOAcDocED

        ''' <summary>Releases the editor hooks shared by all documents.</summary>
        Public Shared Sub SharedExit()
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>The query dialog that loads objects of other drawings into the active one.</summary>
    Public Class TORTERIODwgQuery

        Public Sub New()
        End Sub

        ''' <summary>Shows the query dialog for the document; the number of objects queried.</summary>
        Public Function showDialog(AcadDoc As Bricscad.ApplicationServices.Document, s2 As String, s3 As String, b4 As Boolean, b5 As Boolean, b6 As Boolean, b7 As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Releases the dialog's resources.</summary>
        Public Sub myFinalize()
            Throw New NotImplementedException()
        End Sub

    End Class

    Public NotInheritable Class TORTERIOAcLayout

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Copies the layout TemplateLayoutName of the template drawing (or of the drawing itself with
        ''' UseLocalLayout) as NewLayoutName; True on success.
        ''' </summary>
        Public Shared Function createLayoutFromTemplate(AcadDoc As Bricscad.ApplicationServices.Document, TemplateDwg As String, TemplateLayoutName As String, NewLayoutName As String, Overwrite As Boolean, UseLocalLayout As Boolean, ByRef RegenWillBeRequired As Boolean, b8 As Boolean, b9 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>Opens the layout of that name; Nothing when the drawing has none.</summary>
        Public Shared Function getLayout(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, LayoutName As String, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.Layout
            Dim dict As Teigha.DatabaseServices.DBDictionary = DirectCast(TrAct.GetObject(Db.LayoutDictionaryId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)
            If String.IsNullOrEmpty(LayoutName) OrElse Not dict.Contains(LayoutName) Then Return Nothing
            Return DirectCast(TrAct.GetObject(dict.GetAt(LayoutName), Mode), Teigha.DatabaseServices.Layout)
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcJig

        Private Sub New()
        End Sub

        ''' <summary>Drags the entity from BasePnt until the user gives the new point; True when it was moved.</summary>
        Public Shared Function moveEnt(TrAct As Teigha.DatabaseServices.Transaction, Ed As Bricscad.EditorInput.Editor, Ent As Teigha.DatabaseServices.Entity, Prompt As String, BasePnt As Teigha.Geometry.Point3d, ByRef NewPnt As Teigha.Geometry.Point3d) As Boolean
            Throw New NotImplementedException()
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcMaterial

        Private Sub New()
        End Sub

        ''' <summary>The id of the material Name; it is created with the colour and the value when missing.</summary>
        Public Shared Function createMaterial(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, Name As String, MatColor As System.Drawing.Color, Value As Double) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>Gives the entity the material; True on success.</summary>
        Public Shared Function setMaterial(Ent As Teigha.DatabaseServices.Entity, MaterialId As Teigha.DatabaseServices.ObjectId) As Boolean
            Throw New NotImplementedException()
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcBlockPreview

        Private Sub New()
        End Sub

        ''' <summary>A picture of the window ExtMin-ExtMax of the space in the size.</summary>
        Public Shared Function getImage(AcadDoc As Bricscad.ApplicationServices.Document, SpaceId As Teigha.DatabaseServices.ObjectId, ExtMin As Teigha.Geometry.Point3d, ExtMax As Teigha.Geometry.Point3d, ImgSize As System.Drawing.Size, b6 As Boolean, LayerIds As Teigha.DatabaseServices.ObjectIdCollection, LineWeightScale As Double) As System.Drawing.Image
            Throw New NotImplementedException()
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcadLisp

        Private Sub New()
        End Sub

        ''' <summary>Evaluates the LISP expression in the host.</summary>
        Public Shared Sub LispEval(AcadApp As BricscadApp.AcadApplication, LispExpression As String)
            Throw New NotImplementedException()
        End Sub

    End Class

    Public NotInheritable Class TORTERIOAcadFollowLine

        Private Sub New()
        End Sub

        ''' <summary>Lets the user trace a polyline along existing lines; the new object.</summary>
        Public Shared Function FollowLine(AcadDoc As Bricscad.ApplicationServices.Document, b2 As Boolean, Tolerance As Double) As Teigha.DatabaseServices.DBObject
            Throw New NotImplementedException()
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcadPedit

        Private Sub New()
        End Sub

        ''' <summary>Lets the user add a vertex to the curve; NewPoly gets a working copy with it. True on success.</summary>
        Public Shared Function VertexAdd(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, C As Teigha.DatabaseServices.Curve, ByRef NewPoly As Teigha.DatabaseServices.Polyline, ByRef InsPnt As Teigha.Geometry.Point3d, ByRef Pnt2 As Teigha.Geometry.Point3d) As Boolean
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
