Namespace OOCKernel

    ''' <summary>
    ''' The GIS topology kernel of one drawing: it keeps the drawing's GIS objects (points, lines,
    ''' areas with attributes, annotations) per theme, keeps their topology, and tells the drawing
    ''' through the draw and delete callbacks what to draw or erase.
    ''' </summary>
    ''' <remarks>
    ''' Data model: one cOOCTheme per configured theme (Themes), holding its objects (GeomObjects:
    ''' OOCGeomNode, OOCGeomArc or OOCGeomPoly by the theme's Type) and its annotations
    ''' (AnnotationObjects). Every object is found by its ExternalID (the drawing handle; a
    ''' negative temporary ID while the drawing has no entity for it) through the kernel's indexes,
    ''' which ObjAdd/ObjRemove/ObjSetID keep. Islands: a polygon lying inside another polygon of
    ''' its theme has it as ParentObject and is in its ChildObjects; an annotation has the object
    ''' it labels as ParentObject and is in its LabelObjects. Both links are found from the
    ''' geometry while GeomAdd_CalcParentEnable is on, else they wait until it is switched on.
    ''' Every edit collects what it changed in an OOCKernelChanges and ends in RaiseChanges: the
    ''' delete callback for what was removed from the drawing's view, then the draw callback (while
    ''' GeomDrawEnable is on) for what must be drawn, with IsNew/IsChanged telling the drawing
    ''' whether to create or update the entity.
    ''' </remarks>
    Partial Public Class Application
        Implements IDisposable

#Region "Callbacks"

        ''' <summary>Draws (creates or updates) the given kernel objects in the drawing.</summary>
        Public Delegate Sub DelegateGeomDrawObjects(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal DrawDispRep As Integer)

        ''' <summary>Erases the drawing entities of the given kernel objects.</summary>
        Public Delegate Sub DelegateGeomDeleteObjects(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray)

        ''' <summary>Draws debug polylines (OOCGeomBase objects) in the given colour index.</summary>
        Public Delegate Sub DelegateDebugDrawPline(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal ColorInd As Short)

        ''' <summary>Draws debug points (OOCGeomBaseXYZR objects) in the given colour index.</summary>
        Public Delegate Sub DelegateDebugDrawPoints(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal ColorInd As Short)

        Public Property GeomDrawHandlerAdress As DelegateGeomDrawObjects

        Public Property GeomDeleteHandlerAdress As DelegateGeomDeleteObjects

        Public Property DebugDrawPlineHandlerAdress As DelegateDebugDrawPline

        Public Property DebugDrawPointsHandlerAdress As DelegateDebugDrawPoints

        ''' <summary>
        ''' What one kernel operation changed: the objects to draw (geometry objects; annotations
        ''' are drawn with the object they label) and the objects to erase from the drawing.
        ''' </summary>
        Friend Class OOCKernelChanges
            Friend ReadOnly Draw As New TORTERIOArray
            Friend ReadOnly Delete As New TORTERIOArray

            Friend Sub AddDraw(ByVal Obj As OOCGeom.OOCGeomBase)
                If Obj IsNot Nothing AndAlso Not TypeOf Obj Is OOCGeom.OOCGeomAnnotation AndAlso Not Draw.Contains(Obj) Then Draw.Add(Obj)
            End Sub

            Friend Sub AddDelete(ByVal Obj As OOCGeom.OOCGeomBase)
                If Obj IsNot Nothing AndAlso Not Delete.Contains(Obj) Then Delete.Add(Obj)
            End Sub
        End Class

        ''' <summary>
        ''' Hands what the operation changed to the drawing: first the delete callback with the
        ''' removed objects, then (while GeomDrawEnable is on) the draw callback with the objects
        ''' to draw that are still in the kernel. Each callback gets its own list.
        ''' </summary>
        Friend Sub RaiseChanges(ByVal MsgID As OOCKernelMessage, ByVal Changes As OOCKernelChanges)
            If Changes.Delete.Count > 0 AndAlso GeomDeleteHandlerAdress IsNot Nothing Then
                Dim DeleteArr As New TORTERIOArray
                DeleteArr.AddRange(Changes.Delete)
                GeomDeleteHandlerAdress.Invoke(MsgID, DeleteArr)
            End If
            Dim DrawArr As New TORTERIOArray
            For Each Obj As OOCGeom.OOCGeomBase In Changes.Draw
                If ObjContains(Obj) Then DrawArr.Add(Obj)
            Next
            If GeomDrawEnable AndAlso DrawArr.Count > 0 AndAlso GeomDrawHandlerAdress IsNot Nothing Then
                GeomDrawHandlerAdress.Invoke(MsgID, DrawArr, 1)
            End If
        End Sub

        ''' <summary>
        ''' While DebugDrawEnable is on, hands the objects whose geometry an edit changed (those to
        ''' draw with IsChanged) to the debug callbacks: as polylines (colour index 1) and their
        ''' vertices as points (colour index 3). Called before RaiseChanges, whose drawing resets IsChanged.
        ''' </summary>
        Private Sub RaiseDebugDraw(ByVal MsgID As OOCKernelMessage, ByVal Changes As OOCKernelChanges)
            If Not DebugDrawEnable Then Return
            Dim Plines As New TORTERIOArray, Points As New TORTERIOArray
            For Each Obj As OOCGeom.OOCGeomBase In Changes.Draw
                If Not Obj.IsChanged OrElse Not ObjContains(Obj) Then Continue For
                Plines.Add(Obj)
                Points.AddRange(Obj.Vertizes)
            Next
            If Plines.Count = 0 Then Return
            If DebugDrawPlineHandlerAdress IsNot Nothing Then DebugDrawPlineHandlerAdress.Invoke(MsgID, Plines, 1)
            If DebugDrawPointsHandlerAdress IsNot Nothing Then DebugDrawPointsHandlerAdress.Invoke(MsgID, Points, 3)
        End Sub

#End Region

#Region "Constructor / state"

        Private ReadOnly pConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData
        Private ReadOnly pExtents As Double()
        Private pThemes As TORTERIOArray
        ''' <summary>The geometry objects of all themes by ExternalID.</summary>
        Private ReadOnly pObjByID As New Dictionary(Of Long, OOCGeom.OOCGeomBase)
        ''' <summary>The annotations of all themes by ExternalID.</summary>
        Private ReadOnly pAnnoByID As New Dictionary(Of Long, OOCGeom.OOCGeomAnnotation)
        Private pLastTempID As Long = 0
        ''' <summary>Polygons and annotations whose parent was not looked for yet.</summary>
        Private ReadOnly pParentsPending As New List(Of OOCGeom.OOCGeomBase)
        ''' <summary>Attributes by ExternalID kept by Empty_All(doBackup) for GeomAdd(doRestoreAtts).</summary>
        Private pBackupAttributes As Dictionary(Of Long, Microsoft.VisualBasic.Collection)
        Private pGeomAdd_CalcParentEnable As Boolean = True
        Private pKernelForm As Form

        ''' <summary>
        ''' A kernel for the configuration ConfigData and the drawing extents Extents
        ''' ({minX, minY, maxX, maxY}): one theme for each theme of the configuration.
        ''' </summary>
        Public Sub New(ByVal ConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData, ByVal Extents As Double())
            pConfigData = ConfigData
            pExtents = Extents
            pThemes = New TORTERIOArray
            InitializeValues()
            If pConfigData IsNot Nothing Then
                For Each CfgTheme As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme In pConfigData.OOCThemeColl
                    Dim Theme As New cOOCTheme
                    Theme.ID = CfgTheme.ID
                    Theme.Name = CfgTheme.Name
                    Theme.Description = CfgTheme.Description
                    Select Case CfgTheme.DefThemeTypeVID
                        Case cOOCTheme.OOCThemeType.Node, cOOCTheme.OOCThemeType.Line, cOOCTheme.OOCThemeType.Polygon
                            Theme.Type = CfgTheme.DefThemeTypeVID
                        Case Else
                            Theme.Type = 0
                    End Select
                    Theme.IsGisControlled = True
                    pThemes.Add(Theme)
                Next
            End If
        End Sub

        ''' <summary>True when the kernel could be set up for the configuration and the extents.</summary>
        Public ReadOnly Property IsInitialized As Boolean
            Get
                Return pConfigData IsNot Nothing AndAlso pThemes IsNot Nothing AndAlso pExtents IsNot Nothing AndAlso pExtents.Length = 4
            End Get
        End Property

        ''' <summary>The kernel's themes (cOOCTheme).</summary>
        Public ReadOnly Property Themes As TORTERIOArray
            Get
                Return pThemes
            End Get
        End Property

        ''' <summary>Send changed objects to the draw callback.</summary>
        Public Property GeomDrawEnable As Boolean

        ''' <summary>Let edits change the kernel's objects and topology.</summary>
        Public Property GeomModifyEnable As Boolean

        ''' <summary>
        ''' Look up the parent objects (islands' enclosing polygons, annotations' objects) when
        ''' objects are added. Switching it on looks them up for what was added while it was off.
        ''' </summary>
        Public Property GeomAdd_CalcParentEnable As Boolean
            Get
                Return pGeomAdd_CalcParentEnable
            End Get
            Set(ByVal value As Boolean)
                pGeomAdd_CalcParentEnable = value
                If value AndAlso pParentsPending.Count > 0 Then
                    Dim Pending As New List(Of OOCGeom.OOCGeomBase)(pParentsPending)
                    pParentsPending.Clear()
                    CalcParents(Pending, New OOCKernelChanges)
                End If
            End Set
        End Property

        ''' <summary>Send debug output to the debug draw callbacks.</summary>
        Public Property DebugDrawEnable As Boolean

        ''' <summary>The geometric tolerance (drawing units).</summary>
        Public Property GeomTolerance As Double

        ''' <summary>The least number of segments of a full circle when arcs are segmented.</summary>
        Public Property MinCircleSegments As Integer

        ''' <summary>The largest distance between an arc and its segments.</summary>
        Public Property MaxBulgeDist As Double

        Public Property SegmentPolyAngleSpeed As Double

        ''' <summary>Resets the kernel's settings to their defaults.</summary>
        Public Sub InitializeValues()
            GeomDrawEnable = True
            GeomModifyEnable = True
            GeomAdd_CalcParentEnable = True
            DebugDrawEnable = False
            GeomTolerance = 0.001
            MinCircleSegments = OOCGeomCalc.DefaultMinCircleSegments
            MaxBulgeDist = OOCGeomCalc.DefaultMaxBulgeDist
            SegmentPolyAngleSpeed = 1.0
        End Sub

        ''' <summary>
        ''' Removes all objects and annotations of all themes. With doBackup the objects'
        ''' attributes are kept by ExternalID, for a later GeomAdd with doRestoreAtts.
        ''' </summary>
        Public Sub Empty_All(ByVal MsgID As OOCKernelMessage, ByVal doBackup As Boolean)
            If doBackup Then
                pBackupAttributes = New Dictionary(Of Long, Microsoft.VisualBasic.Collection)
                For Each Obj As OOCGeom.OOCGeomBase In pObjByID.Values
                    pBackupAttributes(Obj.ExternalID) = CopyAttributes(Obj.Attributes)
                Next
            End If
            For Each Theme As cOOCTheme In pThemes
                Theme.GeomObjects.Clear()
                Theme.AnnotationObjects.Clear()
            Next
            pObjByID.Clear()
            pAnnoByID.Clear()
            pParentsPending.Clear()
        End Sub

        ''' <summary>
        ''' Shows the kernel's window: its themes with their type and the number of objects and
        ''' annotations each holds.
        ''' </summary>
        Public Sub KernelFormShow()
            If pKernelForm Is Nothing OrElse pKernelForm.IsDisposed Then
                pKernelForm = New Form With {.Text = "OOC-Kernel", .Size = New Size(520, 300), .ShowInTaskbar = False}
                Dim List As New ListView With {.Name = "LST_Themes", .Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
                List.Columns.Add("ID", 50)
                List.Columns.Add("Thema", 200)
                List.Columns.Add("Typ", 60)
                List.Columns.Add("Objekte", 80)
                List.Columns.Add("Annotationen", 90)
                pKernelForm.Controls.Add(List)
            End If
            Dim Lst As ListView = CType(pKernelForm.Controls("LST_Themes"), ListView)
            Lst.Items.Clear()
            For Each Theme As cOOCTheme In pThemes
                Lst.Items.Add(New ListViewItem({Theme.ID.ToString, Theme.Name, Theme.Type.ToString, Theme.GeomObjects.Count.ToString, Theme.AnnotationObjects.Count.ToString}))
            Next
            pKernelForm.Show()
            pKernelForm.BringToFront()
        End Sub

        ''' <summary>Makes this kernel the current one (its drawing became the active document). Nothing in
        ''' the kernel depends on which kernel is current, so there is nothing to do.</summary>
        Public Sub Activate()
        End Sub

        ''' <summary>Releases the kernel's objects and callbacks.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If pThemes IsNot Nothing Then pThemes.Clear()
            pThemes = Nothing
            pObjByID.Clear()
            pAnnoByID.Clear()
            pParentsPending.Clear()
            If pKernelForm IsNot Nothing AndAlso Not pKernelForm.IsDisposed Then pKernelForm.Dispose()
            pKernelForm = Nothing
            GeomDrawHandlerAdress = Nothing
            GeomDeleteHandlerAdress = Nothing
            DebugDrawPlineHandlerAdress = Nothing
            DebugDrawPointsHandlerAdress = Nothing
        End Sub

#End Region

#Region "Objects (the data model's bookkeeping)"

        ''' <summary>The theme with the ID, or Nothing.</summary>
        Friend Function ThemeByID(ByVal ThemeID As Integer) As cOOCTheme
            Return TORTERIOArray.Theme_GetByID(pThemes, ThemeID)
        End Function

        ''' <summary>A new temporary (negative) ExternalID for an object the drawing has no entity for.</summary>
        Friend Function NewTempID() As Long
            Do
                pLastTempID -= 1
            Loop While pObjByID.ContainsKey(pLastTempID) OrElse pAnnoByID.ContainsKey(pLastTempID)
            Return pLastTempID
        End Function

        ''' <summary>A new, empty geometry object of the kind the theme holds (Nothing for a theme without geometry).</summary>
        Friend Function NewGeomObject(ByVal Theme As cOOCTheme) As OOCGeom.OOCGeomBase
            Dim Obj As OOCGeom.OOCGeomBase
            Select Case Theme.Type
                Case cOOCTheme.OOCThemeType.Node : Obj = New OOCGeom.OOCGeomNode
                Case cOOCTheme.OOCThemeType.Line : Obj = New OOCGeom.OOCGeomArc
                Case cOOCTheme.OOCThemeType.Polygon : Obj = New OOCGeom.OOCGeomPoly
                Case Else : Return Nothing
            End Select
            Obj.Theme = Theme
            Return Obj
        End Function

        ''' <summary>True when the object (geometry or annotation) is in the kernel.</summary>
        Friend Function ObjContains(ByVal Obj As OOCGeom.OOCGeomBase) As Boolean
            Dim Found As OOCGeom.OOCGeomBase = Nothing
            If TypeOf Obj Is OOCGeom.OOCGeomAnnotation Then
                Dim Anno As OOCGeom.OOCGeomAnnotation = Nothing
                Return pAnnoByID.TryGetValue(Obj.ExternalID, Anno) AndAlso Anno Is Obj
            End If
            Return pObjByID.TryGetValue(Obj.ExternalID, Found) AndAlso Found Is Obj
        End Function

        ''' <summary>
        ''' Puts the object (geometry or annotation, Theme set) into its theme and the index; a
        ''' negative ExternalID is replaced by a new temporary one. False when the ExternalID is
        ''' taken.
        ''' </summary>
        Friend Function ObjAdd(ByVal Obj As OOCGeom.OOCGeomBase) As Boolean
            If Obj.ExternalID < 0 Then Obj.ExternalID = NewTempID()
            If TypeOf Obj Is OOCGeom.OOCGeomAnnotation Then
                If pAnnoByID.ContainsKey(Obj.ExternalID) Then Return False
                pAnnoByID.Add(Obj.ExternalID, CType(Obj, OOCGeom.OOCGeomAnnotation))
                Obj.Theme.AnnotationObjects.Add(Obj)
            Else
                If pObjByID.ContainsKey(Obj.ExternalID) Then Return False
                pObjByID.Add(Obj.ExternalID, Obj)
                Obj.Theme.GeomObjects.Add(Obj)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Takes the object out of the kernel. An annotation leaves its object's labels (the
        ''' drawing erases its label with it; the object is not drawn again). A geometry object
        ''' leaves its parent's islands (the parent is marked to be drawn), its islands move to
        ''' that parent, and its annotations are removed too (RemoveAnnotations, marked to be
        ''' erased) or left without object.
        ''' </summary>
        Friend Sub ObjRemove(ByVal Obj As OOCGeom.OOCGeomBase, ByVal RemoveAnnotations As Boolean, ByVal Changes As OOCKernelChanges)
            If Not ObjContains(Obj) Then Return
            pParentsPending.Remove(Obj)
            If TypeOf Obj Is OOCGeom.OOCGeomAnnotation Then
                pAnnoByID.Remove(Obj.ExternalID)
                Obj.Theme.AnnotationObjects.Remove(Obj)
                If Obj.ParentObject IsNot Nothing Then Obj.ParentObject.LabelObjects.Remove(Obj)
                Obj.ParentObject = Nothing
                Return
            End If
            pObjByID.Remove(Obj.ExternalID)
            Obj.Theme.GeomObjects.Remove(Obj)
            Dim Parent As OOCGeom.OOCGeomBase = Obj.ParentObject
            SetParent(Obj, Nothing)
            If Parent IsNot Nothing Then Changes.AddDraw(Parent)
            For Each Child As OOCGeom.OOCGeomBase In Obj.ChildObjects.ToArray()
                SetParent(Child, Parent)
                Changes.AddDraw(Child)
            Next
            For Each Anno As OOCGeom.OOCGeomBase In Obj.LabelObjects.ToArray()
                Obj.LabelObjects.Remove(Anno)
                Anno.ParentObject = Nothing
                If RemoveAnnotations Then
                    ObjRemove(Anno, False, Changes)
                    Changes.AddDelete(Anno)
                Else
                    pParentsPending.Add(Anno)
                End If
            Next
        End Sub

        ''' <summary>Gives the object (geometry or annotation) a new ExternalID; False when it is taken.</summary>
        Friend Function ObjSetID(ByVal Obj As OOCGeom.OOCGeomBase, ByVal NewID As Long) As Boolean
            If Obj.ExternalID = NewID Then Return True
            If TypeOf Obj Is OOCGeom.OOCGeomAnnotation Then
                If pAnnoByID.ContainsKey(NewID) Then Return False
                pAnnoByID.Remove(Obj.ExternalID)
                pAnnoByID.Add(NewID, CType(Obj, OOCGeom.OOCGeomAnnotation))
            Else
                If pObjByID.ContainsKey(NewID) Then Return False
                pObjByID.Remove(Obj.ExternalID)
                pObjByID.Add(NewID, Obj)
            End If
            Obj.ExternalID = NewID
            Return True
        End Function

        ''' <summary>Links an island (or annotation) to its new parent polygon (or labelled object).</summary>
        Private Sub SetParent(ByVal Obj As OOCGeom.OOCGeomBase, ByVal Parent As OOCGeom.OOCGeomBase)
            Dim IsAnno As Boolean = TypeOf Obj Is OOCGeom.OOCGeomAnnotation
            If Obj.ParentObject IsNot Nothing Then
                If IsAnno Then Obj.ParentObject.LabelObjects.Remove(Obj) Else Obj.ParentObject.ChildObjects.Remove(Obj)
            End If
            Obj.ParentObject = Parent
            If Parent IsNot Nothing Then
                If IsAnno Then Parent.LabelObjects.Add(Obj) Else Parent.ChildObjects.Add(Obj)
            End If
        End Sub

        ''' <summary>
        ''' Looks up the parent of each object: the smallest polygon of its theme that holds a
        ''' polygon; the object of its theme at an annotation's point. A polygon's change can also
        ''' change the parents of the polygons inside its extents and of its islands, so they are
        ''' looked up too. Polygons whose islands change are marked to be drawn.
        ''' </summary>
        Friend Sub CalcParents(ByVal Objs As IEnumerable(Of OOCGeom.OOCGeomBase), ByVal Changes As OOCKernelChanges)
            pRingCache = New Dictionary(Of OOCGeom.OOCGeomBase, List(Of Double()))
            Try
                CalcParentsCached(Objs, Changes)
            Finally
                pRingCache = Nothing
            End Try
        End Sub

        Private Sub CalcParentsCached(ByVal Objs As IEnumerable(Of OOCGeom.OOCGeomBase), ByVal Changes As OOCKernelChanges)
            Dim Todo As New List(Of OOCGeom.OOCGeomBase)
            For Each Obj As OOCGeom.OOCGeomBase In Objs
                If Not ObjContains(Obj) OrElse Todo.Contains(Obj) Then Continue For
                Todo.Add(Obj)
                If TypeOf Obj Is OOCGeom.OOCGeomPoly Then
                    For Each Child As OOCGeom.OOCGeomBase In Obj.ChildObjects
                        If Not Todo.Contains(Child) Then Todo.Add(Child)
                    Next
                    Dim B As Double() = OOCGeomCalc.Bounds(Ring(Obj))
                    For Each Other As OOCGeom.OOCGeomBase In Obj.Theme.GeomObjects
                        If Other Is Obj OrElse Todo.Contains(Other) Then Continue For
                        Dim OB As Double() = OOCGeomCalc.Bounds(Ring(Other))
                        If OB(0) >= B(0) - GeomTolerance AndAlso OB(1) >= B(1) - GeomTolerance AndAlso OB(2) <= B(2) + GeomTolerance AndAlso OB(3) <= B(3) + GeomTolerance Then Todo.Add(Other)
                    Next
                End If
            Next
            For Each Obj As OOCGeom.OOCGeomBase In Todo
                Dim Parent As OOCGeom.OOCGeomBase
                If TypeOf Obj Is OOCGeom.OOCGeomAnnotation Then
                    Parent = AnnotationParent(CType(Obj, OOCGeom.OOCGeomAnnotation))
                ElseIf TypeOf Obj Is OOCGeom.OOCGeomPoly Then
                    Parent = EnclosingPolygon(CType(Obj, OOCGeom.OOCGeomPoly))
                Else
                    Continue For
                End If
                If Parent IsNot Obj.ParentObject Then
                    Changes.AddDraw(Obj.ParentObject)
                    Changes.AddDraw(Parent)
                    SetParent(Obj, Parent)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Looks up the parents of the objects and of those still waiting now, or keeps the objects
        ''' for when the parent look-up is switched on.
        ''' </summary>
        Private Sub CalcParentsOrKeep(ByVal Objs As IEnumerable(Of OOCGeom.OOCGeomBase), ByVal Changes As OOCKernelChanges)
            If pGeomAdd_CalcParentEnable Then
                Dim Todo As New List(Of OOCGeom.OOCGeomBase)(Objs)
                Todo.AddRange(pParentsPending)
                pParentsPending.Clear()
                CalcParents(Todo, Changes)
            Else
                For Each Obj As OOCGeom.OOCGeomBase In Objs
                    If Not pParentsPending.Contains(Obj) Then pParentsPending.Add(Obj)
                Next
            End If
        End Sub

        ''' <summary>The smallest polygon of the polygon's theme that holds it, or Nothing.</summary>
        Private Function EnclosingPolygon(ByVal Poly As OOCGeom.OOCGeomPoly) As OOCGeom.OOCGeomBase
            Dim PolyRing As List(Of Double()) = Ring(Poly)
            Dim Area As Double = Math.Abs(OOCGeomCalc.SignedArea(Poly.Vertizes))
            Dim Inner As Double() = OOCGeomCalc.InteriorPoint(PolyRing)
            If Inner Is Nothing Then Return Nothing
            Dim Best As OOCGeom.OOCGeomBase = Nothing
            Dim BestArea As Double = Double.MaxValue
            For Each Other As OOCGeom.OOCGeomBase In Poly.Theme.GeomObjects
                If Other Is Poly Then Continue For
                Dim OtherArea As Double = Math.Abs(OOCGeomCalc.SignedArea(Other.Vertizes))
                If OtherArea <= Area + GeomTolerance OrElse OtherArea >= BestArea Then Continue For
                Dim OtherRing As List(Of Double()) = Ring(Other)
                If Not OOCGeomCalc.PointInRing(Inner(0), Inner(1), OtherRing) Then Continue For
                Dim AllIn As Boolean = True
                For Each P As Double() In PolyRing
                    If Not OOCGeomCalc.PointInRing(P(0), P(1), OtherRing) AndAlso OOCGeomCalc.DistanceToPath(P(0), P(1), OtherRing, True) > GeomTolerance Then
                        AllIn = False
                        Exit For
                    End If
                Next
                If AllIn Then
                    Best = Other
                    BestArea = OtherArea
                End If
            Next
            Return Best
        End Function

        ''' <summary>The object of the annotation's theme at its point; for lines and points the nearest one.</summary>
        Private Function AnnotationParent(ByVal Anno As OOCGeom.OOCGeomAnnotation) As OOCGeom.OOCGeomBase
            If Anno.Vertizes.Count = 0 Then Return Nothing
            Dim P As OOCGeom.OOCGeomBaseXYZR = CType(Anno.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)
            Dim Hits As TORTERIOArray = ElementsAt(Anno.Theme, P.X, P.Y, False)
            If Hits.Count > 0 Then Return CType(Hits(0), OOCGeom.OOCGeomBase)
            If Anno.Theme.Type = cOOCTheme.OOCThemeType.Polygon Then Return Nothing
            Dim Best As OOCGeom.OOCGeomBase = Nothing
            Dim BestDist As Double = Double.MaxValue
            For Each Obj As OOCGeom.OOCGeomBase In Anno.Theme.GeomObjects
                Dim Dist As Double = OOCGeomCalc.DistanceToPath(P.X, P.Y, Ring(Obj), False)
                If Dist < BestDist Then
                    Best = Obj
                    BestDist = Dist
                End If
            Next
            Return Best
        End Function

        ''' <summary>The object's vertices with arcs segmented by the kernel's settings.</summary>
        Friend Function Ring(ByVal Obj As OOCGeom.OOCGeomBase) As List(Of Double())
            Dim Result As List(Of Double()) = Nothing
            If pRingCache IsNot Nothing AndAlso pRingCache.TryGetValue(Obj, Result) Then Return Result
            Result = OOCGeomCalc.Segmented(Obj.Vertizes, MaxBulgeDist, MinCircleSegments)
            If pRingCache IsNot Nothing Then pRingCache(Obj) = Result
            Return Result
        End Function

        ''' <summary>The segmented vertices by object while CalcParents runs (the objects do not change meanwhile).</summary>
        Private pRingCache As Dictionary(Of OOCGeom.OOCGeomBase, List(Of Double()))

        ''' <summary>
        ''' The objects of the theme at the point: points and lines within the tolerance; the
        ''' polygons holding the point (All: every one; else only the innermost, whose islands do
        ''' not hold it), smallest first.
        ''' </summary>
        Private Function ElementsAt(ByVal Theme As cOOCTheme, ByVal X As Double, ByVal Y As Double, ByVal All As Boolean) As TORTERIOArray
            Dim Hits As New TORTERIOArray
            Dim Tol As Double = Math.Max(GeomTolerance, 0.000001)
            Dim Polys As New List(Of KeyValuePair(Of Double, OOCGeom.OOCGeomBase))
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                Dim Path As List(Of Double()) = Ring(Obj)
                If Theme.Type = cOOCTheme.OOCThemeType.Polygon Then
                    If OOCGeomCalc.PointInRing(X, Y, Path) Then Polys.Add(New KeyValuePair(Of Double, OOCGeom.OOCGeomBase)(Math.Abs(OOCGeomCalc.SignedArea(Obj.Vertizes)), Obj))
                ElseIf OOCGeomCalc.DistanceToPath(X, Y, Path, False) <= Tol Then
                    Hits.Add(Obj)
                End If
            Next
            Polys.Sort(Function(A, B) A.Key.CompareTo(B.Key))
            For Each Entry As KeyValuePair(Of Double, OOCGeom.OOCGeomBase) In Polys
                Hits.Add(Entry.Value)
                If Not All Then Exit For
            Next
            Return Hits
        End Function

        ''' <summary>A copy of the attribute collection (new TORTERIOAttribute items, same keys).</summary>
        Friend Shared Function CopyAttributes(ByVal Attributes As Microsoft.VisualBasic.Collection) As Microsoft.VisualBasic.Collection
            Dim Copy As New Microsoft.VisualBasic.Collection
            If Attributes Is Nothing Then Return Copy
            For Each Item As Object In Attributes
                Dim Att As TORTERIOAttribute = TryCast(Item, TORTERIOAttribute)
                If Att Is Nothing Then Continue For
                Dim NewAtt As New TORTERIOAttribute(Att.Name, Att.Value)
                If Copy.Contains(NewAtt.Key) Then Copy.Add(NewAtt) Else Copy.Add(NewAtt, NewAtt.Key)
            Next
            Return Copy
        End Function

        ''' <summary>A copy of the vertex list (points copied).</summary>
        Private Shared Function CopyVertizes(ByVal Vertizes As TORTERIOArray) As TORTERIOArray
            If Vertizes Is Nothing Then Return New TORTERIOArray
            Return Vertizes.ClonePAr()
        End Function

        ''' <summary>True when every attribute of Filter has the same value (as text) in Attributes.</summary>
        Private Shared Function AttributesMatch(ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal Filter As Microsoft.VisualBasic.Collection) As Boolean
            If Filter Is Nothing Then Return True
            For Each FilterAtt As TORTERIOAttribute In Filter
                If Attributes Is Nothing OrElse Not Attributes.Contains(FilterAtt.Key) Then Return False
                If CStr(If(CType(Attributes(FilterAtt.Key), TORTERIOAttribute).Value, "")) <> CStr(If(FilterAtt.Value, "")) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The objects next to the object (same theme, extents touching), marked "isNeighbour",
        ''' so that display representations that depend on neighbours are drawn again.
        ''' </summary>
        Private Sub AddNeighbours(ByVal Obj As OOCGeom.OOCGeomBase, ByVal Changes As OOCKernelChanges)
            Dim B As Double() = OOCGeomCalc.Bounds(Ring(Obj))
            For Each Other As OOCGeom.OOCGeomBase In Obj.Theme.GeomObjects
                If Other Is Obj OrElse Changes.Draw.Contains(Other) Then Continue For
                Dim OB As Double() = OOCGeomCalc.Bounds(Ring(Other))
                If OB(0) <= B(2) + GeomTolerance AndAlso OB(2) >= B(0) - GeomTolerance AndAlso OB(1) <= B(3) + GeomTolerance AndAlso OB(3) >= B(1) - GeomTolerance Then
                    Other.TempStr = "isNeighbour"
                    Changes.AddDraw(Other)
                End If
            Next
        End Sub

        ''' <summary>The point where the object's label goes: a node's point, a line's middle, a polygon's inside.</summary>
        Friend Function LabelPoint(ByVal Obj As OOCGeom.OOCGeomBase) As OOCGeom.OOCGeomBaseXYZR
            If Obj.Vertizes.Count = 0 Then Return Nothing
            Select Case Obj.Theme.Type
                Case cOOCTheme.OOCThemeType.Node
                    Return CType(Obj.Vertizes(0), OOCGeom.OOCGeomBaseXYZR).Clone()
                Case cOOCTheme.OOCThemeType.Line
                    Dim M As Double() = OOCGeomCalc.MidPoint(Ring(Obj))
                    Return New OOCGeom.OOCGeomBaseXYZR(M(0), M(1), 0, M(2))
                Case Else
                    Dim I As Double() = OOCGeomCalc.InteriorPoint(Ring(Obj))
                    If I Is Nothing Then Return Nothing
                    Return New OOCGeom.OOCGeomBaseXYZR(I(0), I(1), 0)
            End Select
        End Function

#End Region

#Region "Drawing"

        ''' <summary>
        ''' Sends the listed objects (parallel theme IDs / external IDs) to the draw callback, with
        ''' IsChanged and IsNew set as given. Returns the number sent.
        ''' </summary>
        Public Function Draw_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray, ByVal IsChanged As Boolean, ByVal IsNew As Boolean) As Long
            Dim Changes As New OOCKernelChanges
            If ExternalIDs IsNot Nothing Then
                For i As Integer = 0 To ExternalIDs.Count - 1
                    Dim Obj As OOCGeom.OOCGeomBase = FindObject(If(ThemeIDs IsNot Nothing AndAlso i < ThemeIDs.Count, CInt(ThemeIDs(i)), -1), CLng(ExternalIDs(i)))
                    If Obj Is Nothing Then Continue For
                    Obj.IsChanged = IsChanged
                    Obj.IsNew = IsNew
                    Changes.AddDraw(Obj)
                Next
            End If
            RaiseChanges(MsgID, Changes)
            Return Changes.Draw.Count
        End Function

        ''' <summary>
        ''' Sends all objects (of ThemeID, -1 = all themes; whose attributes match those of
        ''' ObjArr, when given) to the draw callback, with IsChanged and IsNew set as given.
        ''' Returns the number sent.
        ''' </summary>
        Public Function Draw_All(ByVal MsgID As OOCKernelMessage, ByVal SetIsChanged As Boolean, ByVal SetIsNew As Boolean, ByVal ThemeID As Integer, ByVal ObjArr As Microsoft.VisualBasic.Collection) As Long
            Dim Changes As New OOCKernelChanges
            For Each Theme As cOOCTheme In pThemes
                If ThemeID <> -1 AndAlso Theme.ID <> ThemeID Then Continue For
                For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                    If Not AttributesMatch(Obj.Attributes, ObjArr) Then Continue For
                    Obj.IsChanged = SetIsChanged
                    Obj.IsNew = SetIsNew
                    Changes.AddDraw(Obj)
                Next
            Next
            RaiseChanges(MsgID, Changes)
            Return Changes.Draw.Count
        End Function

#End Region

#Region "Formula"

        ''' <summary>
        ''' Evaluates a label/filter formula against the attributes (TORTERIOAttribute), the point
        ''' and the display scale; Attributes and Pnt may be Nothing. A leading "=" is dropped. Each
        ''' &lt;&lt;NAME&gt;&gt; is replaced by the value of the attribute NAME (numbers with a decimal point),
        ''' and the result is evaluated as JavaScript in which the attributes, OOCDispRepScale and
        ''' OOCPntX/OOCPntY/OOCPntRot are variables. A formula that is no JavaScript (a plain text, a
        ''' layer or block name) gives its replaced text. Booleans give "True"/"False".
        ''' </summary>
        Public Function OOCFormulaEvalJS(ByVal Formula As String, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR, ByVal DispRepScale As Double) As String
            If Formula Is Nothing Then Return ""
            Dim Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If Attributes IsNot Nothing Then
                For Each Item As Object In Attributes
                    Dim Att As TORTERIOAttribute = TryCast(Item, TORTERIOAttribute)
                    If Att IsNot Nothing AndAlso Att.Name IsNot Nothing AndAlso Not Values.ContainsKey(Att.Name) Then Values(Att.Name) = Att.Value
                Next
            End If
            Values("OOCDispRepScale") = DispRepScale
            If Pnt IsNot Nothing Then
                Values("OOCPntX") = Pnt.X
                Values("OOCPntY") = Pnt.Y
                Values("OOCPntRot") = Pnt.Rotation
            End If
            Return OOCFormula.Evaluate(Formula, Values)
        End Function

#End Region

#Region "Edit"

        ''' <summary>The geometry object with the ExternalID (of the theme, when ThemeID is not -1), or Nothing.</summary>
        Private Function FindObject(ByVal ThemeID As Integer, ByVal ExternalID As Long) As OOCGeom.OOCGeomBase
            Dim Obj As OOCGeom.OOCGeomBase = Nothing
            If Not pObjByID.TryGetValue(ExternalID, Obj) Then Return Nothing
            If ThemeID <> -1 AndAlso Obj.Theme.ID <> ThemeID Then Return Nothing
            Return Obj
        End Function

        ''' <summary>The annotation with the ExternalID (of the theme, when ThemeID is not -1), or Nothing.</summary>
        Private Function FindAnnotation(ByVal ThemeID As Integer, ByVal ExternalID As Long) As OOCGeom.OOCGeomAnnotation
            Dim Anno As OOCGeom.OOCGeomAnnotation = Nothing
            If Not pAnnoByID.TryGetValue(ExternalID, Anno) Then Return Nothing
            If ThemeID <> -1 AndAlso Anno.Theme.ID <> ThemeID Then Return Nothing
            Return Anno
        End Function

        ''' <summary>
        ''' Adds one object to the kernel and collects what it changes. 0 = added, -1 = the
        ''' ExternalID is already there, 1 = no such theme or no points.
        ''' </summary>
        Private Function GeomAddOne(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal Offset As Object, ByVal UpdateComplexDispReps As Boolean, ByVal AutoSetAnno As Boolean, ByVal Added As List(Of OOCGeom.OOCGeomBase), ByVal Changes As OOCKernelChanges) As Integer
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing OrElse PointArr Is Nothing OrElse PointArr.Count = 0 Then Return 1
            If ExternalID >= 0 AndAlso pObjByID.ContainsKey(ExternalID) Then Return -1
            Dim Obj As OOCGeom.OOCGeomBase = NewGeomObject(Theme)
            If Obj Is Nothing Then Return 1
            Obj.ExternalID = ExternalID
            Obj.Vertizes = CopyVertizes(PointArr)
            Obj.Attributes = CopyAttributes(Attributes)
            Obj.IsNew = ExternalID < 0
            Obj.IsChanged = True
            Dim OffsetPnt As OOCGeom.OOCGeomBaseXYZR = TryCast(Offset, OOCGeom.OOCGeomBaseXYZR)
            If OffsetPnt IsNot Nothing AndAlso TypeOf Obj Is OOCGeom.OOCGeomNode Then
                CType(Obj, OOCGeom.OOCGeomNode).OffsetX = OffsetPnt.X
                CType(Obj, OOCGeom.OOCGeomNode).OffsetY = OffsetPnt.Y
            End If
            ObjAdd(Obj)
            Added.Add(Obj)
            Changes.AddDraw(Obj)
            If UpdateComplexDispReps Then AddNeighbours(Obj, Changes)
            If AutoSetAnno AndAlso Obj.IsNew Then
                Dim LabelPnt As OOCGeom.OOCGeomBaseXYZR = LabelPoint(Obj)
                If LabelPnt IsNot Nothing Then
                    Dim Anno As New OOCGeom.OOCGeomAnnotation With {.Theme = Theme, .ExternalID = -1, .IsNew = True, .IsChanged = True}
                    Anno.Vertizes.Add(LabelPnt)
                    ObjAdd(Anno)
                    SetParent(Anno, Obj)
                End If
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Adds one object (ExternalID below 0: an object the drawing has no entity for yet, drawn
        ''' as new); 0 = added, -1 = the object is already there, 1 = no such theme or no points.
        ''' With AutoSetAnno a new object gets an annotation at its label point.
        ''' </summary>
        Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal GeomArea As Double, ByVal UpdateComplexDispReps As Boolean, ByVal AutoSetAnno As Boolean) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Added As New List(Of OOCGeom.OOCGeomBase)
            Dim Ret As Integer = GeomAddOne(ThemeID, ExternalID, PointArr, Attributes, Nothing, UpdateComplexDispReps, AutoSetAnno, Added, Changes)
            CalcParentsOrKeep(Added, Changes)
            RaiseDebugDraw(MsgID, Changes)
            RaiseChanges(MsgID, Changes)
            Return Ret
        End Function

        ''' <summary>
        ''' Adds many objects given as parallel lists (GeomAreaArr and OffsetArr may be Nothing;
        ''' OffsetArr holds a point's symbol offset as OOCGeomBaseXYZR). With doRestoreAtts an
        ''' object kept by Empty_All(doBackup) gets its kept attributes back. Returns the number
        ''' added.
        ''' </summary>
        Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArrArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal GeomAreaArr As TORTERIOArray, ByVal UpdateComplexDispReps As Boolean, ByVal AutoSetAnno As Boolean, ByVal doRestoreAtts As Boolean, ByVal OffsetArr As TORTERIOArray) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Added As New List(Of OOCGeom.OOCGeomBase)
            Dim Count As Integer = 0
            If ThemeIDArr Is Nothing OrElse ExternalIDArr Is Nothing OrElse PointArrArr Is Nothing Then Return 0
            For i As Integer = 0 To Math.Min(ThemeIDArr.Count, Math.Min(ExternalIDArr.Count, PointArrArr.Count)) - 1
                Dim ExternalID As Long = CLng(ExternalIDArr(i))
                Dim Atts As Microsoft.VisualBasic.Collection = Nothing
                If AttributesArr IsNot Nothing AndAlso i < AttributesArr.Count Then Atts = TryCast(AttributesArr(i), Microsoft.VisualBasic.Collection)
                If doRestoreAtts AndAlso pBackupAttributes IsNot Nothing AndAlso pBackupAttributes.ContainsKey(ExternalID) Then Atts = pBackupAttributes(ExternalID)
                Dim Offset As Object = Nothing
                If OffsetArr IsNot Nothing AndAlso i < OffsetArr.Count Then Offset = OffsetArr(i)
                Dim Ret As Integer = GeomAddOne(CInt(ThemeIDArr(i)), ExternalID, TryCast(PointArrArr(i), TORTERIOArray), Atts, Offset, UpdateComplexDispReps, AutoSetAnno, Added, Changes)
                If Ret = 0 Then
                    Count += 1
                ElseIf Ret = -1 Then
                    Global.TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kernel: Objekt bereits vorhanden (Handle: '" & Hex(ExternalID) & "')", Nothing, Global.TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                End If
            Next
            CalcParentsOrKeep(Added, Changes)
            RaiseDebugDraw(MsgID, Changes)
            RaiseChanges(MsgID, Changes)
            Return Count
        End Function

        ''' <summary>
        ''' Removes the geometry object ExternalID; with RemoveDependants its annotations too,
        ''' which go to the delete callback. Returns the number of objects removed (0: none with
        ''' that ID).
        ''' </summary>
        Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, ByVal RemoveDependants As Boolean) As Integer
            Dim IDs As New TORTERIOArray
            IDs.Add(ExternalID)
            Return GeomRemoved(MsgID, IDs, RemoveDependants)
        End Function

        ''' <summary>Removes the objects ExternalIDs (and what depends on them); returns the number removed.</summary>
        Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalIDs As TORTERIOArray, ByVal RemoveDependants As Boolean) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Count As Integer = 0
            If ExternalIDs IsNot Nothing Then
                For Each ID As Object In ExternalIDs
                    Dim Obj As OOCGeom.OOCGeomBase = FindObject(-1, CLng(ID))
                    If Obj Is Nothing Then Continue For
                    ObjRemove(Obj, RemoveDependants, Changes)
                    Count += 1
                Next
            End If
            CalcParentsOrKeep(New OOCGeom.OOCGeomBase() {}, Changes)
            RaiseChanges(MsgID, Changes)
            Return Count
        End Function

        ''' <summary>
        ''' Replaces the geometry (PointArr Nothing: kept) and attributes (Nothing: kept) of one
        ''' object and has it drawn; its islands and parents follow. doCutting is for the topology
        ''' (cutting the neighbours); the object itself is taken as given. 0 = done, -1 = unknown.
        ''' </summary>
        Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal doCutting As Boolean) As Integer
            Dim ThemeIDs As New TORTERIOArray, IDs As New TORTERIOArray, Points As New TORTERIOArray, Atts As New TORTERIOArray
            ThemeIDs.Add(ThemeID) : IDs.Add(ExternalID) : Points.Add(PointArr) : Atts.Add(Attributes)
            Return If(GeomModified(MsgID, ThemeIDs, IDs, Points, Atts, doCutting) = 1, 0, -1)
        End Function

        ''' <summary>
        ''' Replaces the geometry (PointArrArr or an item Nothing: kept) and attributes (Nothing:
        ''' kept) of many objects; returns the number changed.
        ''' </summary>
        Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArrArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal doCutting As Boolean) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Moved As New List(Of OOCGeom.OOCGeomBase)
            Dim Count As Integer = 0
            If ExternalIDArr Is Nothing Then Return 0
            For i As Integer = 0 To ExternalIDArr.Count - 1
                Dim Obj As OOCGeom.OOCGeomBase = FindObject(If(ThemeIDArr IsNot Nothing AndAlso i < ThemeIDArr.Count, CInt(ThemeIDArr(i)), -1), CLng(ExternalIDArr(i)))
                If Obj Is Nothing Then Continue For
                Dim Points As TORTERIOArray = Nothing
                If PointArrArr IsNot Nothing AndAlso i < PointArrArr.Count Then Points = TryCast(PointArrArr(i), TORTERIOArray)
                If Points IsNot Nothing AndAlso Points.Count > 0 Then
                    Obj.Vertizes = CopyVertizes(Points)
                    Moved.Add(Obj)
                End If
                Dim Atts As Microsoft.VisualBasic.Collection = Nothing
                If AttributesArr IsNot Nothing AndAlso i < AttributesArr.Count Then Atts = TryCast(AttributesArr(i), Microsoft.VisualBasic.Collection)
                If Atts IsNot Nothing Then SetAttributes(Obj, Atts)
                Obj.IsChanged = True
                Changes.AddDraw(Obj)
                If Obj.ParentObject IsNot Nothing Then Changes.AddDraw(Obj.ParentObject)
                Count += 1
            Next
            CalcParentsOrKeep(Moved, Changes)
            RaiseDebugDraw(MsgID, Changes)
            RaiseChanges(MsgID, Changes)
            Return Count
        End Function

        ''' <summary>Sets a copy of the attributes on the object and marks its annotations changed.</summary>
        Private Sub SetAttributes(ByVal Obj As OOCGeom.OOCGeomBase, ByVal Attributes As Microsoft.VisualBasic.Collection)
            Obj.Attributes = CopyAttributes(Attributes)
            For Each Anno As OOCGeom.OOCGeomBase In Obj.LabelObjects
                Anno.IsChanged = True
            Next
        End Sub

        ''' <summary>The object ExternalID_OLD got the new drawing handle ExternalID_NEW (annotations too); 0 = done, -1 = unknown or taken.</summary>
        Public Function GeomModified_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID_NEW As Long, ByVal ExternalID_OLD As Long) As Integer
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID_OLD)
            If Obj Is Nothing Then Return -1
            Return If(ObjSetID(Obj, ExternalID_NEW), 0, -1)
        End Function

        Public Function AddVertexToPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal NewPoint As OOCGeom.OOCGeomBaseXYZR) As Integer
            Return TopoAddVertexToPoly(MsgID, ThemeID, ExternalID, NewPoint)
        End Function

        ''' <summary>Sets the attributes of one object and has it drawn; 0 = done, -1 = unknown.</summary>
        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal UpdateComplexDispReps As Boolean) As Integer
            Dim IDs As New TORTERIOArray
            IDs.Add(ExternalID)
            Return If(GeomModified_Attributes(MsgID, ThemeID, IDs, Attributes, UpdateComplexDispReps) = 1, 0, -1)
        End Function

        ''' <summary>Sets the same attributes on many objects; returns the number changed.</summary>
        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal UpdateComplexDispReps As Boolean) As Integer
            Dim AttArr As New TORTERIOArray
            If ExternalIDs IsNot Nothing Then
                For i As Integer = 1 To ExternalIDs.Count
                    AttArr.Add(Attributes)
                Next
            End If
            Return GeomModified_Attributes(MsgID, ThemeID, ExternalIDs, AttArr, UpdateComplexDispReps)
        End Function

        ''' <summary>Sets per-object attributes (AttributesArr parallel to ExternalIDs); returns the number changed.</summary>
        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal UpdateComplexDispReps As Boolean) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Count As Integer = 0
            If ExternalIDs Is Nothing OrElse AttributesArr Is Nothing Then Return 0
            For i As Integer = 0 To Math.Min(ExternalIDs.Count, AttributesArr.Count) - 1
                Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, CLng(ExternalIDs(i)))
                Dim Atts As Microsoft.VisualBasic.Collection = TryCast(AttributesArr(i), Microsoft.VisualBasic.Collection)
                If Obj Is Nothing OrElse Atts Is Nothing Then Continue For
                SetAttributes(Obj, Atts)
                Obj.IsChanged = True
                Changes.AddDraw(Obj)
                If UpdateComplexDispReps Then AddNeighbours(Obj, Changes)
                Count += 1
            Next
            RaiseChanges(MsgID, Changes)
            Return Count
        End Function

        ''' <summary>Merges neighbouring polygons whose attributes match.</summary>
        Public Sub DissolvePolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal MatchAttNames As String(), ByVal AllAttributes As Boolean, ByVal ExcludeObjectsArr As TORTERIOArray)
            TopoDissolvePolys(MsgID, ThemeID, MatchAttNames, AllAttributes, ExcludeObjectsArr)
        End Sub

        ''' <summary>Splits the objects of a temporary polygon theme into the target theme.</summary>
        Public Sub TmpThemeSplit(ByVal TempThemeID As Integer, ByVal AttributesArr As TORTERIOArray, ByVal TargetThemeID As Integer, ByVal Attributes As Microsoft.VisualBasic.Collection)
            TopoTmpThemeSplit(TempThemeID, AttributesArr, TargetThemeID, Attributes)
        End Sub

        ''' <summary>Clips all objects to the boundaries (lists of vertices).</summary>
        Public Sub ClipObjectsAll(ByVal ClipBoundaries As TORTERIOArray, ByVal KeepInside As Boolean, ByVal ClipPolys As Boolean, ByVal ClipArcs As Boolean, ByVal ClipPoints As Boolean)
            TopoClipObjectsAll(ClipBoundaries, KeepInside, ClipPolys, ClipArcs, ClipPoints)
        End Sub


#End Region

#Region "Annotations"

        ''' <summary>
        ''' Registers the label block ExternalID (already in the drawing) as an annotation of the
        ''' theme at the first vertex (point with rotation); its object is the theme's object at
        ''' that point, which is drawn again. Returns the number added (1, or 0).
        ''' </summary>
        Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Vertizes As TORTERIOArray) As Integer
            Dim ThemeIDs As New TORTERIOArray, IDs As New TORTERIOArray, VertArr As New TORTERIOArray
            ThemeIDs.Add(ThemeID) : IDs.Add(ExternalID) : VertArr.Add(Vertizes)
            Return GeomAnnotationAdd(MsgID, ThemeIDs, IDs, VertArr, True, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Registers many label blocks (already in the drawing) as annotations, given as parallel
        ''' lists (vertex lists with one point each); the objects they label are drawn again (loading
        ''' a drawing switches GeomDrawEnable off, so there they are only linked). IsNew marks them
        ''' changed. OffsetArr
        ''' (OOCGeomBaseXYZR), DisplayScaleFilterArr (String) and ScaleFactorArr (Double) may be
        ''' Nothing. Returns the number added.
        ''' </summary>
        Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal VertizesArr As TORTERIOArray, ByVal IsNew As Boolean, ByVal OffsetArr As TORTERIOArray, ByVal DisplayScaleFilterArr As TORTERIOArray, ByVal ScaleFactorArr As TORTERIOArray) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Added As New List(Of OOCGeom.OOCGeomBase)
            If ThemeIDArr Is Nothing OrElse ExternalIDArr Is Nothing OrElse VertizesArr Is Nothing Then Return 0
            For i As Integer = 0 To Math.Min(ThemeIDArr.Count, Math.Min(ExternalIDArr.Count, VertizesArr.Count)) - 1
                Dim Theme As cOOCTheme = ThemeByID(CInt(ThemeIDArr(i)))
                Dim Vertizes As TORTERIOArray = TryCast(VertizesArr(i), TORTERIOArray)
                If Theme Is Nothing OrElse Vertizes Is Nothing OrElse Vertizes.Count = 0 Then Continue For
                Dim Anno As New OOCGeom.OOCGeomAnnotation With {.Theme = Theme, .ExternalID = CLng(ExternalIDArr(i)), .IsChanged = IsNew}
                Anno.Vertizes = CopyVertizes(Vertizes)
                Dim Offset As OOCGeom.OOCGeomBaseXYZR = Nothing
                If OffsetArr IsNot Nothing AndAlso i < OffsetArr.Count Then Offset = TryCast(OffsetArr(i), OOCGeom.OOCGeomBaseXYZR)
                If Offset IsNot Nothing Then
                    Anno.OffsetX = Offset.X : Anno.OffsetY = Offset.Y : Anno.OffsetZ = Offset.Z
                End If
                If DisplayScaleFilterArr IsNot Nothing AndAlso i < DisplayScaleFilterArr.Count AndAlso DisplayScaleFilterArr(i) IsNot Nothing Then Anno.DisplayScaleFilter = CStr(DisplayScaleFilterArr(i))
                If ScaleFactorArr IsNot Nothing AndAlso i < ScaleFactorArr.Count AndAlso ScaleFactorArr(i) IsNot Nothing Then Anno.ScaleFactor = CDbl(ScaleFactorArr(i))
                If Not ObjAdd(Anno) Then
                    Global.TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kernel: Annotation bereits vorhanden (Handle: '" & Hex(Anno.ExternalID) & "')", Nothing, Global.TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                    Continue For
                End If
                Added.Add(Anno)
            Next
            CalcParentsOrKeep(Added, Changes)
            For Each Anno As OOCGeom.OOCGeomBase In Added
                Changes.AddDraw(Anno.ParentObject)
            Next
            RaiseChanges(MsgID, Changes)
            Return Added.Count
        End Function

        ''' <summary>
        ''' Moves annotations to new points (PointArr: OOCGeomBaseXYZR, or vertex lists); the
        ''' object each labels is looked up again and drawn. Returns the number moved.
        ''' </summary>
        Public Function GeomAnnotationModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArr As TORTERIOArray) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Moved As New List(Of OOCGeom.OOCGeomBase)
            If ExternalIDArr Is Nothing OrElse PointArr Is Nothing Then Return 0
            For i As Integer = 0 To Math.Min(ExternalIDArr.Count, PointArr.Count) - 1
                Dim Anno As OOCGeom.OOCGeomAnnotation = FindAnnotation(If(ThemeIDArr IsNot Nothing AndAlso i < ThemeIDArr.Count, CInt(ThemeIDArr(i)), -1), CLng(ExternalIDArr(i)))
                If Anno Is Nothing Then Continue For
                Dim Pnt As OOCGeom.OOCGeomBaseXYZR = TryCast(PointArr(i), OOCGeom.OOCGeomBaseXYZR)
                If Pnt Is Nothing AndAlso TypeOf PointArr(i) Is TORTERIOArray AndAlso CType(PointArr(i), TORTERIOArray).Count > 0 Then Pnt = TryCast(CType(PointArr(i), TORTERIOArray)(0), OOCGeom.OOCGeomBaseXYZR)
                If Pnt Is Nothing Then Continue For
                Anno.Vertizes = New TORTERIOArray
                Anno.Vertizes.AddP(Pnt)
                Anno.IsChanged = True
                Changes.AddDraw(Anno.ParentObject)
                Moved.Add(Anno)
            Next
            CalcParentsOrKeep(Moved, Changes)
            RaiseChanges(MsgID, Changes)
            Return Moved.Count
        End Function

        ''' <summary>The label block of annotation OldExternalID got the handle ExternalID; 0 = done, -1 = unknown or taken.</summary>
        Public Function GeomAnnotationModified_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal OldExternalID As Long) As Integer
            Dim Anno As OOCGeom.OOCGeomAnnotation = FindAnnotation(ThemeID, OldExternalID)
            If Anno Is Nothing Then Return -1
            Return If(ObjSetID(Anno, ExternalID), 0, -1)
        End Function

        ''' <summary>Removes the annotations of the theme at the point. Returns the number removed.</summary>
        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR) As Integer
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing OrElse Pnt Is Nothing Then Return 0
            Dim ThemeIDs As New TORTERIOArray, IDs As New TORTERIOArray
            For Each Anno As OOCGeom.OOCGeomBase In Theme.AnnotationObjects
                Dim P As OOCGeom.OOCGeomBaseXYZR = CType(Anno.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)
                If Math.Sqrt((P.X - Pnt.X) ^ 2 + (P.Y - Pnt.Y) ^ 2) <= Math.Max(GeomTolerance, 0.000001) Then
                    ThemeIDs.Add(ThemeID) : IDs.Add(Anno.ExternalID)
                End If
            Next
            Return GeomAnnotationRemoved(MsgID, ThemeIDs, IDs)
        End Function

        ''' <summary>Removes the annotation ExternalID. Returns the number removed.</summary>
        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As Integer
            Dim ThemeIDs As New TORTERIOArray, IDs As New TORTERIOArray
            ThemeIDs.Add(ThemeID) : IDs.Add(ExternalID)
            Return GeomAnnotationRemoved(MsgID, ThemeIDs, IDs)
        End Function

        ''' <summary>Removes the annotations (parallel lists). Returns the number removed.</summary>
        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray) As Integer
            Dim Changes As New OOCKernelChanges
            Dim Count As Integer = 0
            If ExternalIDArr Is Nothing Then Return 0
            For i As Integer = 0 To ExternalIDArr.Count - 1
                Dim Anno As OOCGeom.OOCGeomAnnotation = FindAnnotation(If(ThemeIDArr IsNot Nothing AndAlso i < ThemeIDArr.Count, CInt(ThemeIDArr(i)), -1), CLng(ExternalIDArr(i)))
                If Anno Is Nothing Then Continue For
                ObjRemove(Anno, False, Changes)
                Count += 1
            Next
            RaiseChanges(MsgID, Changes)
            Return Count
        End Function

        ''' <summary>The annotations (OOCGeom.OOCGeomAnnotation) linked to the object (empty when it has none).</summary>
        Public Function GetAnnotations(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID)
            Dim Result As New TORTERIOArray
            If Obj IsNot Nothing Then Result.AddRange(Obj.LabelObjects)
            Return Result
        End Function

        ''' <summary>The annotations (OOCGeom.OOCGeomAnnotation) of the theme lying inside the polygon's outline.</summary>
        Public Function GetAnnotationsInPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID)
            If Obj Is Nothing Then Return Result
            Dim Outline As List(Of Double()) = Ring(Obj)
            For Each Anno As OOCGeom.OOCGeomBase In Obj.Theme.AnnotationObjects
                Dim P As OOCGeom.OOCGeomBaseXYZR = CType(Anno.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)
                If OOCGeomCalc.PointInRing(P.X, P.Y, Outline) Then Result.Add(Anno)
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The label points (OOCGeomBaseXYZR, with the direction of a line as rotation) inside the
        ''' window of the theme's objects that have no shown annotation (TempStr "V", or not marked),
        ''' leaving out objects whose attributes match one of the collections in ExcludeObjectsArr.
        ''' </summary>
        Public Function getMissingAnnotationsCoords(ByVal ThemeID As Integer, ByVal LowerLeft As Double(), ByVal UpperRight As Double(), ByVal ExcludeObjectsArr As TORTERIOArray) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing Then Return Result
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                If Obj.LabelObjects.Cast(Of OOCGeom.OOCGeomBase).Any(Function(A) A.TempStr Is Nothing OrElse A.TempStr = "V") Then Continue For
                If ExcludeObjectsArr IsNot Nothing AndAlso ExcludeObjectsArr.Cast(Of Object).Any(Function(F) TypeOf F Is Microsoft.VisualBasic.Collection AndAlso AttributesMatch(Obj.Attributes, CType(F, Microsoft.VisualBasic.Collection))) Then Continue For
                Dim P As OOCGeom.OOCGeomBaseXYZR = LabelPoint(Obj)
                If P Is Nothing Then Continue For
                If P.X >= LowerLeft(0) AndAlso P.X <= UpperRight(0) AndAlso P.Y >= LowerLeft(1) AndAlso P.Y <= UpperRight(1) Then Result.Add(P)
            Next
            Return Result
        End Function

#End Region

#Region "Select"

        ''' <summary>
        ''' The objects (OOCGeomBase) of all themes at the point: points and lines within the
        ''' tolerance, the innermost polygon holding the point (All: every polygon holding it).
        ''' </summary>
        Public Function GetElementsByPoint(ByVal Pnt As OOCGeom.OOCGeomBaseXYZR, ByVal All As Boolean) As TORTERIOArray
            Dim Result As New TORTERIOArray
            If Pnt Is Nothing Then Return Result
            For Each Theme As cOOCTheme In pThemes
                Result.AddRange(ElementsAt(Theme, Pnt.X, Pnt.Y, All))
            Next
            Return Result
        End Function

        ''' <summary>The objects (OOCGeomBase) of the theme at the point (the innermost polygon).</summary>
        Public Function GetElementsByPoint(ByVal ThemeID As Integer, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing OrElse Pnt Is Nothing Then Return New TORTERIOArray
            Return ElementsAt(Theme, Pnt.X, Pnt.Y, False)
        End Function

        ''' <summary>The objects (OOCGeomBase) of all themes inside (Crossing: or crossing) the outline.</summary>
        Public Function GetElementsByPoly(ByVal Vertizes As TORTERIOArray, ByVal Crossing As Boolean) As TORTERIOArray
            Dim Result As New TORTERIOArray
            For Each Theme As cOOCTheme In pThemes
                Result.AddRange(GetElementsByPoly(Vertizes, Theme, Crossing))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The objects (OOCGeomBase) of the theme with every vertex inside the outline (Crossing:
        ''' with any vertex inside it, or crossing it).
        ''' </summary>
        Public Function GetElementsByPoly(ByVal Vertizes As TORTERIOArray, ByVal Theme As cOOCTheme, ByVal Crossing As Boolean) As TORTERIOArray
            Dim Result As New TORTERIOArray
            If Theme Is Nothing OrElse Vertizes Is Nothing OrElse Vertizes.Count < 3 Then Return Result
            Dim Outline As List(Of Double()) = OOCGeomCalc.Segmented(Vertizes, MaxBulgeDist, MinCircleSegments)
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                If PathInOutline(Ring(Obj), Outline, Crossing) Then Result.Add(Obj)
            Next
            Return Result
        End Function

        ''' <summary>
        ''' True when every point of the path lies inside (or on) the outline; with AnyPoint when
        ''' one does, or the path crosses the outline.
        ''' </summary>
        Private Function PathInOutline(ByVal Path As List(Of Double()), ByVal Outline As List(Of Double()), ByVal AnyPoint As Boolean) As Boolean
            Dim Tol As Double = Math.Max(GeomTolerance, 0.000001)
            Dim InCount As Integer = 0
            For Each P As Double() In Path
                If OOCGeomCalc.PointInRing(P(0), P(1), Outline) OrElse OOCGeomCalc.DistanceToPath(P(0), P(1), Outline, True) <= Tol Then InCount += 1
            Next
            If AnyPoint Then
                If InCount > 0 Then Return True
                For Each P As Double() In Outline
                    If OOCGeomCalc.DistanceToPath(P(0), P(1), Path, False) <= Tol OrElse (Path.Count > 2 AndAlso OOCGeomCalc.PointInRing(P(0), P(1), Path)) Then Return True
                Next
                Return False
            End If
            Return Path.Count > 0 AndAlso InCount = Path.Count
        End Function

        ''' <summary>
        ''' The line objects (OOCGeom.OOCGeomArc) of the theme inside the polygon's net area (not in
        ''' its islands): with CheckAllArcVertizes every vertex, else the line's middle point.
        ''' </summary>
        Public Function GetArcsInPolygon(ByVal Poly As OOCGeom.OOCGeomPoly, ByVal ArcThemeID As Integer, ByVal CheckAllArcVertizes As Boolean) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim Theme As cOOCTheme = ThemeByID(ArcThemeID)
            If Poly Is Nothing OrElse Theme Is Nothing Then Return Result
            Dim Outline As List(Of Double()) = Ring(Poly)
            Dim Islands As List(Of List(Of Double())) = Poly.ChildObjects.Cast(Of OOCGeom.OOCGeomBase).Select(Function(C) Ring(C)).ToList()
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                Dim Path As List(Of Double()) = Ring(Obj)
                Dim Pnts As List(Of Double())
                If CheckAllArcVertizes Then Pnts = Path Else Pnts = New List(Of Double()) From {OOCGeomCalc.MidPoint(Path)}
                If Pnts.Count > 0 AndAlso Pnts.All(Function(P) P IsNot Nothing AndAlso (OOCGeomCalc.PointInRing(P(0), P(1), Outline) OrElse OOCGeomCalc.DistanceToPath(P(0), P(1), Outline, True) <= Math.Max(GeomTolerance, 0.000001)) AndAlso Not Islands.Any(Function(I) OOCGeomCalc.PointInRing(P(0), P(1), I))) Then Result.Add(Obj)
            Next
            Return Result
        End Function

        ''' <summary>The object of the theme with the external ID, or Nothing.</summary>
        Public Function GetObjectByExternalID(ByVal Theme As cOOCTheme, ByVal ExternalID As Long) As Object
            If Theme Is Nothing Then Return GetObjectByExternalID(ExternalID)
            Return FindObject(Theme.ID, ExternalID)
        End Function

        ''' <summary>The object with the external ID, or Nothing.</summary>
        Public Function GetObjectByExternalID(ByVal ExternalID As Long) As Object
            Return FindObject(-1, ExternalID)
        End Function

        ''' <summary>A point that lies inside the polygon given by its vertices (Nothing for an outline without area).</summary>
        Public Function GetPointInPolygon(ByVal Vertizes As TORTERIOArray) As OOCGeom.OOCGeomBaseXYZR
            Dim P As Double() = OOCGeomCalc.InteriorPoint(OOCGeomCalc.Segmented(Vertizes, MaxBulgeDist, MinCircleSegments))
            If P Is Nothing Then Return Nothing
            Return New OOCGeom.OOCGeomBaseXYZR(P(0), P(1), 0)
        End Function

        ''' <summary>The area sum of the theme's objects of the object type that match the filter.</summary>
        Public Function GetAreaBalance(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal OOCObjectID As Integer, ByVal Filter As String) As Double
            Return TopoAreaBalance(ThemeID, OOCObjectID, Filter)
        End Function

        ''' <summary>Two lists of points (OOCGeomBaseXYZR): dangling ends and loop points of the themes.</summary>
        Public Function GetIslandPoints(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal WithoutOutlinePoints As Boolean) As TORTERIOArray
            Return TopoIslandPoints(ThemeIDs, WithoutOutlinePoints)
        End Function

        ''' <summary>Bundles (TORTERIOArray, item 0 an OOCGeomPoly) of polygons lying on each other.</summary>
        Public Function FindDoublePolys(ByVal ThemeID As Integer) As TORTERIOArray
            Return TopoDoublePolys(ThemeID)
        End Function


#End Region


#Region "Geometry functions"

        ''' <summary>Joins the polygons (external IDs) into one.</summary>
        Public Function GISPolyConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray) As Integer
            Return TopoPolyConnect(MsgID, ThemeID, ObjColl)
        End Function

        ''' <summary>Cuts the polygons (external IDs) along the cut line (vertices).</summary>
        Public Function GISPolyCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray, ByVal CutLine As TORTERIOArray, ByVal KeepCutLine As Boolean) As Integer
            ' The cut line is no object of the kernel; what becomes of it (KeepCutLine) is the drawing's part.
            Return TopoPolyCut(MsgID, ThemeID, ObjColl, CutLine)
        End Function

        ''' <summary>Splits the theme's polygons along the given outlines (lists of vertices).</summary>
        Public Sub SplitPolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal KeepSplitLines As Boolean)
            ' The split lines are no objects of the kernel; what becomes of them (KeepSplitLines) is the drawing's part.
            TopoSplitPolys(MsgID, ThemeID, PolyArr, AttributesArr)
        End Sub

        ''' <summary>Cuts the line object between the two points.</summary>
        Public Function GISArcCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Pnt1 As OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeom.OOCGeomBaseXYZR) As Integer
            Return TopoArcCut(MsgID, ThemeID, ExternalID, Pnt1, Pnt2)
        End Function

        ''' <summary>Splits the theme's line objects at the given lines (lists of vertices).</summary>
        Public Sub SplitArcs(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray)
            TopoSplitArcs(MsgID, ThemeID, PolyArr)
        End Sub

        ''' <summary>Joins the line objects (external IDs); a result below 0 means failure.</summary>
        Public Function GISArcConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal Tolerance As Double) As Integer
            Return TopoArcConnect(MsgID, ThemeID, ExternalIDs, Tolerance)
        End Function

        Public Function GeomReverseDirection(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long) As Integer
            Return TopoReverseDirection(MsgID, ExternalID)
        End Function

        ''' <summary>The points (OOCGeomBaseXYZR) at the distances along the line.</summary>
        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, ByVal Distances As TORTERIOArray, ByVal DivideType As Integer) As TORTERIOArray
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(-1, ExternalID)
            If Obj Is Nothing Then Return New TORTERIOArray
            Return TopoDividePositions(Obj.Vertizes, Distances, DivideType)
        End Function

        ''' <summary>The points (OOCGeomBaseXYZR) at the distances along the vertices.</summary>
        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByVal Vertizes As TORTERIOArray, ByVal Distances As TORTERIOArray, ByVal DivideType As Integer) As TORTERIOArray
            Return TopoDividePositions(Vertizes, Distances, DivideType)
        End Function

        ''' <summary>The outline(s) of the polygon dissolved with its neighbours of equal attributes.</summary>
        Public Function GetDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal IncludeIslands As Boolean, ByVal OnlyIslands As Boolean, ByVal ExactChildCheck As Boolean) As TORTERIOArray
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID)
            If Obj Is Nothing Then Return New TORTERIOArray
            Return TopoDissolvedOutline(Obj, Function(Other) AttributesMatch(Other.Attributes, Attributes), IncludeIslands, OnlyIslands, ExactChildCheck)
        End Function

        Public Function GetDisolvedOutlineAttributeAr(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal OOCObjIDArray As TORTERIOArray, ByVal WithoutIslandOutlines As Boolean, ByVal OnlyIslands As Boolean, ByVal ExactChildCheck As Boolean) As TORTERIOArray
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID)
            If Obj Is Nothing Then Return New TORTERIOArray
            ' An object of none of the types is dissolved with nothing.
            Dim Dissolves As Boolean = AttributesMatchAny(Obj.Attributes, OOCObjIDArray)
            Return TopoDissolvedOutline(Obj, Function(Other) Dissolves AndAlso AttributesMatchAny(Other.Attributes, OOCObjIDArray), Not WithoutIslandOutlines, OnlyIslands, ExactChildCheck)
        End Function

        ''' <summary>The dissolved outlines (lists of vertices) of the polygon's islands.</summary>
        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal AllChildsDissolved As Boolean) As TORTERIOArray
            Return TopoChildDissolvedOutline(FindObject(ThemeID, ExternalID), Attributes, AllChildsDissolved)
        End Function

        ''' <summary>The dissolved outlines (lists of vertices) of the polygon's islands.</summary>
        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal Poly As OOCGeom.OOCGeomPoly, Optional ByVal Attributes As Microsoft.VisualBasic.Collection = Nothing, Optional ByVal AllChildsDissolved As Boolean = False) As TORTERIOArray
            Return TopoChildDissolvedOutline(Poly, Attributes, AllChildsDissolved)
        End Function

        ''' <summary>The centre line (vertices) of the polygon from StartPnt to EndPnt.</summary>
        Public Function getCenterLine(ByVal MsgID As OOCKernelMessage, ByVal PolyVertizes As TORTERIOArray, ByVal StartPnt As OOCGeom.OOCGeomBaseXYZR, ByVal EndPnt As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            Return TopoCenterLine(PolyVertizes, StartPnt, EndPnt)
        End Function

        ''' <summary>The polygon cut into segments along its centre line (two segment distances).</summary>
        Public Function GetSegmentetPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID_CenterLine As Integer, ByVal ThemeID_Polygon As Integer, ByVal ExternalID As Long, ByVal Dists As TORTERIOArray) As TORTERIOArray
            Return TopoSegmentedPoly(ThemeID_CenterLine, ThemeID_Polygon, ExternalID, Dists)
        End Function

        ''' <summary>The polygon cut into segments at the distances under the angle.</summary>
        Public Function GetAngleSegmentedPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Dists As TORTERIOArray, ByVal Angle As Double) As TORTERIOArray
            Return TopoAngleSegmentedPoly(ThemeID, ExternalID, Dists, Angle)
        End Function

        ''' <summary>The vertices along the outline, marked with the neighbours of the theme.</summary>
        Public Function getNeighboursIs2Poly(ByVal Theme As cOOCTheme, ByVal Vertizes As TORTERIOArray, ByVal InSideExternalIDs As String) As TORTERIOArray
            Return TopoNeighboursAlong(Theme, Vertizes, InSideExternalIDs)
        End Function

        ''' <summary>The outline split into polygons (lists of vertices) at its neighbours.</summary>
        Public Function SplitPolyByNeighbourV02(ByVal Vertizes As TORTERIOArray, ByVal IntArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal ExternalID_StrList As String) As TORTERIOArray
            Return TopoSplitPolyByNeighbour(Vertizes, IntArr, AttributesArr, ExternalID_StrList)
        End Function

#End Region

    End Class

End Namespace
