' Stand-in for the maker's IFC export library (TORTERIO.IFCExport.IFCExport_OOC): writes the entities it is
' handed to an IFC file (IFC2X3, a STEP physical file in plain text) beside the drawing, each entity as a
' building-element proxy with its attributes as a property set and its faces as a surface model.
Namespace TORTERIO.IFCExport

    Public NotInheritable Class IFCExport_OOC

        Private Sub New()
        End Sub

        ''' <summary>The name of the property set that holds an entity's attributes.</summary>
        Private Const PropertySetName As String = "OOC_Attribute"

        ''' <summary>The characters of an IFC GlobalId, 6 bits each.</summary>
        Private Const GuidChars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$"

        ''' <summary>The class names of the entities the export takes faces from: polyface meshes, and
        ''' block references with the meshes of their blocks.</summary>
        Public Shared ReadOnly Property DXFNamesToUse As List(Of String)
            Get
                Return New List(Of String) From {"AcDbPolyFaceMesh", "AcDbBlockReference"}
            End Get
        End Property

        ''' <summary>
        ''' Writes the objects with their property sets (per object: name → value) to the IFC file
        ''' beside the drawing (its name with ".ifc"), and names the file on the command line. An
        ''' object becomes a proxy named after its handle; its faces (of a polyface mesh, or of the
        ''' meshes in a block reference's block) become its geometry. The meaning of the flag and the
        ''' number is not known; they have no effect here.
        ''' </summary>
        Public Shared Sub IfcExport(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, Ids As Teigha.DatabaseServices.ObjectIdCollection, Attributes As Dictionary(Of Teigha.DatabaseServices.ObjectId, Dictionary(Of String, Object)), Optional b5 As Boolean = False, Optional n6 As Integer = 150)
            Dim fileName As String = AcadDoc.Database.Filename
            If String.IsNullOrEmpty(fileName) Then fileName = AcadDoc.Name
            fileName = IO.Path.ChangeExtension(fileName, ".ifc")

            Dim data As New List(Of String)
            Dim add = Function(text As String) As String
                          data.Add(text)
                          Return "#" & data.Count.ToString()
                      End Function
            Dim person = add("IFCPERSON($,$,'',$,$,$,$,$)")
            Dim organization = add("IFCORGANIZATION($,'TORTERIO',$,$,$)")
            Dim user = add("IFCPERSONANDORGANIZATION(" & person & "," & organization & ",$)")
            Dim application = add("IFCAPPLICATION(" & organization & ",'1.0','OOC IFC-Export','OOC')")
            Dim history = add("IFCOWNERHISTORY(" & user & "," & application & ",$,.ADDED.,$,$,$," & CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds).ToString() & ")")
            Dim unit = add("IFCSIUNIT(*,.LENGTHUNIT.,$,.METRE.)")
            Dim units = add("IFCUNITASSIGNMENT((" & unit & "))")
            Dim origin = add("IFCCARTESIANPOINT((0.0,0.0,0.0))")
            Dim axes = add("IFCAXIS2PLACEMENT3D(" & origin & ",$,$)")
            Dim context = add("IFCGEOMETRICREPRESENTATIONCONTEXT($,'Model',3,1.0E-05," & axes & ",$)")
            Dim project = add("IFCPROJECT('" & NewGlobalId() & "'," & history & "," & StepString(IO.Path.GetFileNameWithoutExtension(fileName)) & ",$,$,$,$,(" & context & ")," & units & ")")
            Dim placement = add("IFCLOCALPLACEMENT($," & axes & ")")
            Dim site = add("IFCSITE('" & NewGlobalId() & "'," & history & ",'Site',$,$," & placement & ",$,$,.ELEMENT.,$,$,$,$,$)")
            add("IFCRELAGGREGATES('" & NewGlobalId() & "'," & history & ",$,$," & project & ",(" & site & "))")

            Dim proxies As New List(Of String)
            For Each id As Teigha.DatabaseServices.ObjectId In Ids
                Dim ent As Teigha.DatabaseServices.Entity = TryCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                If ent Is Nothing Then Continue For
                Dim atts As Dictionary(Of String, Object) = Nothing
                If Attributes IsNot Nothing Then Attributes.TryGetValue(id, atts)

                Dim faces As New List(Of Teigha.Geometry.Point3d())
                CollectFaces(TrAct, ent, Function(p) p, faces)
                Dim shape As String = "$"
                If faces.Count > 0 Then
                    Dim faceRefs As New List(Of String)
                    For Each face As Teigha.Geometry.Point3d() In faces
                        Dim loopRefs = face.Select(Function(p) add("IFCCARTESIANPOINT((" & StepReal(p.X) & "," & StepReal(p.Y) & "," & StepReal(p.Z) & "))")).ToList()
                        Dim polyLoop = add("IFCPOLYLOOP((" & String.Join(",", loopRefs) & "))")
                        Dim bound = add("IFCFACEOUTERBOUND(" & polyLoop & ",.T.)")
                        faceRefs.Add(add("IFCFACE((" & bound & "))"))
                    Next
                    Dim shell = add("IFCOPENSHELL((" & String.Join(",", faceRefs) & "))")
                    Dim model = add("IFCSHELLBASEDSURFACEMODEL((" & shell & "))")
                    Dim representation = add("IFCSHAPEREPRESENTATION(" & context & ",'Body','SurfaceModel',(" & model & "))")
                    shape = add("IFCPRODUCTDEFINITIONSHAPE($,$,(" & representation & "))")
                End If

                Dim handle As String = ent.Handle.ToString()
                Dim objectType As String = id.ObjectClass.Name
                If atts IsNot Nothing AndAlso atts.ContainsKey("OOCIFCObjType") AndAlso atts("OOCIFCObjType") IsNot Nothing Then objectType = atts("OOCIFCObjType").ToString()
                Dim proxy = add("IFCBUILDINGELEMENTPROXY('" & NewGlobalId() & "'," & history & "," & StepString(handle) & ",$," & StepString(objectType) & "," & placement & "," & shape & "," & StepString(handle) & ",$)")
                proxies.Add(proxy)

                If atts IsNot Nothing AndAlso atts.Count > 0 Then
                    Dim props = atts.Select(Function(kv) add("IFCPROPERTYSINGLEVALUE(" & StepString(kv.Key) & ",$," & StepValue(kv.Value) & ",$)")).ToList()
                    Dim pset = add("IFCPROPERTYSET('" & NewGlobalId() & "'," & history & "," & StepString(PropertySetName) & ",$,(" & String.Join(",", props) & "))")
                    add("IFCRELDEFINESBYPROPERTIES('" & NewGlobalId() & "'," & history & ",$,$,(" & proxy & ")," & pset & ")")
                End If
            Next
            If proxies.Count > 0 Then
                add("IFCRELCONTAINEDINSPATIALSTRUCTURE('" & NewGlobalId() & "'," & history & ",$,$,(" & String.Join(",", proxies) & ")," & site & ")")
            End If

            Using w As New IO.StreamWriter(fileName, False, New Text.UTF8Encoding(False))
                w.WriteLine("ISO-10303-21;")
                w.WriteLine("HEADER;")
                w.WriteLine("FILE_DESCRIPTION(('ViewDefinition [CoordinationView]'),'2;1');")
                w.WriteLine("FILE_NAME(" & StepString(IO.Path.GetFileName(fileName)) & ",'" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "',(''),(''),'TORTERIO.IFCExport','OOC','');")
                w.WriteLine("FILE_SCHEMA(('IFC2X3'));")
                w.WriteLine("ENDSEC;")
                w.WriteLine("DATA;")
                For i As Integer = 0 To data.Count - 1
                    w.WriteLine("#" & (i + 1).ToString() & "=" & data(i) & ";")
                Next
                w.WriteLine("ENDSEC;")
                w.WriteLine("END-ISO-10303-21;")
            End Using
            AcadDoc.Editor.WriteMessage(vbLf & "IFC-Datei geschrieben: " & fileName & " (" & proxies.Count.ToString() & " Objekte)" & vbLf)
        End Sub

        ''' <summary>Adds the faces (3 or 4 corner points, taken to the world by ToWorld) of a polyface
        ''' mesh, or of the meshes in a block reference's block, to Faces.</summary>
        Private Shared Sub CollectFaces(TrAct As Teigha.DatabaseServices.Transaction, Ent As Teigha.DatabaseServices.Entity, ToWorld As Func(Of Teigha.Geometry.Point3d, Teigha.Geometry.Point3d), Faces As List(Of Teigha.Geometry.Point3d()))
            If TypeOf Ent Is Teigha.DatabaseServices.PolyFaceMesh Then
                Dim vertices As New List(Of Teigha.Geometry.Point3d)
                For Each subId As Teigha.DatabaseServices.ObjectId In CType(Ent, Teigha.DatabaseServices.PolyFaceMesh)
                    Dim subEnt As Teigha.DatabaseServices.DBObject = TrAct.GetObject(subId, Teigha.DatabaseServices.OpenMode.ForRead)
                    If TypeOf subEnt Is Teigha.DatabaseServices.PolyFaceMeshVertex Then
                        vertices.Add(CType(subEnt, Teigha.DatabaseServices.PolyFaceMeshVertex).Position)
                    ElseIf TypeOf subEnt Is Teigha.DatabaseServices.FaceRecord Then
                        Dim rec As Teigha.DatabaseServices.FaceRecord = CType(subEnt, Teigha.DatabaseServices.FaceRecord)
                        ' vertex numbers are 1-based, negative for an invisible edge, 0 when unused
                        Dim corners = Enumerable.Range(0, 4).Select(Function(i) Math.Abs(CInt(rec.GetVertexAt(i)))).Where(Function(n) n > 0).Select(Function(n) ToWorld(vertices(n - 1))).ToList()
                        If corners.Count >= 3 Then Faces.Add(corners.ToArray())
                    End If
                Next
            ElseIf TypeOf Ent Is Teigha.DatabaseServices.BlockReference Then
                Dim br As Teigha.DatabaseServices.BlockReference = CType(Ent, Teigha.DatabaseServices.BlockReference)
                Dim btr As Teigha.DatabaseServices.BlockTableRecord = CType(TrAct.GetObject(br.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                For Each subId As Teigha.DatabaseServices.ObjectId In btr
                    Dim subEnt As Teigha.DatabaseServices.Entity = TryCast(TrAct.GetObject(subId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                        If subEnt IsNot Nothing Then CollectFaces(TrAct, subEnt, Function(p) ToWorld(p.TransformBy(br.BlockTransform)), Faces)
                Next
            End If
        End Sub

        ''' <summary>A new IFC GlobalId: a GUID's 128 bits written as 22 characters of 6 bits.</summary>
        Private Shared Function NewGlobalId() As String
            Dim bits As New Text.StringBuilder("0000")
            For Each b As Byte In Guid.NewGuid().ToByteArray()
                bits.Append(Convert.ToString(b, 2).PadLeft(8, "0"c))
            Next
            Dim id As New Text.StringBuilder
            For i As Integer = 0 To 21
                id.Append(GuidChars(Convert.ToInt32(bits.ToString(i * 6, 6), 2)))
            Next
            Return id.ToString()
        End Function

        ''' <summary>A STEP string: quotes and backslashes doubled, other than ASCII characters as \X2\…\X0\.</summary>
        Private Shared Function StepString(Text As String) As String
            Dim sb As New Text.StringBuilder("'")
            For Each c As Char In If(Text, "")
                If c = "'"c Then
                    sb.Append("''")
                ElseIf c = "\"c Then
                    sb.Append("\\")
                ElseIf AscW(c) < 32 OrElse AscW(c) > 126 Then
                    sb.Append("\X2\" & AscW(c).ToString("X4") & "\X0\")
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.Append("'").ToString()
        End Function

        Private Shared Function StepReal(Value As Double) As String
            Return Value.ToString("0.0###########", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>An attribute value as an IFC value: whole numbers, decimal numbers, yes/no, else text.</summary>
        Private Shared Function StepValue(Value As Object) As String
            Select Case Type.GetTypeCode(If(Value Is Nothing, GetType(String), Value.GetType()))
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32
                    Return "IFCINTEGER(" & Convert.ToInt64(Value).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return "IFCREAL(" & StepReal(Convert.ToDouble(Value)) & ")"
                Case TypeCode.Boolean
                    Return "IFCBOOLEAN(" & If(CBool(Value), ".T.", ".F.") & ")"
            End Select
            Return "IFCLABEL(" & StepString(If(Value Is Nothing, "", Value.ToString())) & ")"
        End Function

    End Class

End Namespace
