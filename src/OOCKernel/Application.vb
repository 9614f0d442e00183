Namespace OOCKernel

    ''' <summary>
    ''' The GIS topology kernel of one drawing: it keeps the drawing's GIS objects (points, lines,
    ''' areas with attributes, annotations) per theme, keeps their topology, and tells the drawing
    ''' through the draw and delete callbacks what to draw or erase.
    ''' </summary>
    Public Class Application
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

#End Region

#Region "Constructor / state"

        Private ReadOnly pConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData
        Private ReadOnly pExtents As Double()
        Private pThemes As TORTERIOArray

        ''' <summary>
        ''' A kernel for the configuration ConfigData and the drawing extents Extents
        ''' ({minX, minY, maxX, maxY}).
        ''' </summary>
        Public Sub New(ByVal ConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData, ByVal Extents As Double())
            pConfigData = ConfigData
            pExtents = Extents
            pThemes = New TORTERIOArray
        End Sub

        ''' <summary>True when the kernel could be set up for the configuration and the extents.</summary>
        Public ReadOnly Property IsInitialized As Boolean
            Get
                Throw New NotImplementedException()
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

        ''' <summary>Look up the parent objects (e.g. of annotations) when objects are added.</summary>
        Public Property GeomAdd_CalcParentEnable As Boolean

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
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Removes all objects of all themes (optionally keeping a backup).</summary>
        Public Sub Empty_All(ByVal MsgID As OOCKernelMessage, ByVal doBackup As Boolean)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Shows the kernel's diagnostic window.</summary>
        Public Sub KernelFormShow()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Makes this kernel the current one (its drawing became the active document).</summary>
        Public Sub Activate()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Releases the kernel's objects and callbacks.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If pThemes IsNot Nothing Then pThemes.Clear()
            pThemes = Nothing
            GeomDrawHandlerAdress = Nothing
            GeomDeleteHandlerAdress = Nothing
            DebugDrawPlineHandlerAdress = Nothing
            DebugDrawPointsHandlerAdress = Nothing
        End Sub

#End Region

#Region "Drawing"

        ''' <summary>Sends the listed objects (parallel theme IDs / external IDs) to the draw callback.</summary>
        Public Function Draw_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray, ByVal IsChanged As Boolean, ByVal IsNew As Boolean) As Long
            Throw New NotImplementedException()
        End Function

        ''' <summary>Sends all objects (of ThemeID, -1 = all themes; or of ObjArr) to the draw callback.</summary>
        Public Function Draw_All(ByVal MsgID As OOCKernelMessage, ByVal SetIsChanged As Boolean, ByVal SetIsNew As Boolean, ByVal ThemeID As Integer, ByVal ObjArr As Microsoft.VisualBasic.Collection) As Long
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Formula"

        ''' <summary>
        ''' Evaluates a label/filter formula (JavaScript with &lt;&lt;ATT&gt;&gt; placeholders) against the
        ''' attributes (TORTERIOAttribute), the point and the display scale. Attributes and Pnt may
        ''' be Nothing.
        ''' </summary>
        Public Function OOCFormulaEvalJS(ByVal Formula As String, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR, ByVal DispRepScale As Double) As String
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Edit"

        ''' <summary>Adds one object; 0 = added, -1 = the object is already there.</summary>
        Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal GeomArea As Double, ByVal UpdateComplexDispReps As Boolean, ByVal AutoSetAnno As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Adds many objects given as parallel lists.</summary>
        Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArrArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal GeomAreaArr As TORTERIOArray, ByVal UpdateComplexDispReps As Boolean, ByVal AutoSetAnno As Boolean, ByVal doRestoreAtts As Boolean, ByVal OffsetArr As TORTERIOArray) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Removes the object ExternalID (and what depends on it).</summary>
        Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, ByVal RemoveDependants As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Removes the objects ExternalIDs (and what depends on them).</summary>
        Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalIDs As TORTERIOArray, ByVal RemoveDependants As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Replaces the geometry and attributes of one object.</summary>
        Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal doCutting As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Replaces the geometry (PointArrArr may be Nothing) and attributes of many objects.</summary>
        Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArrArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal doCutting As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>The object ExternalID_OLD got the new drawing handle ExternalID_NEW.</summary>
        Public Function GeomModified_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID_NEW As Long, ByVal ExternalID_OLD As Long) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function AddVertexToPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal NewPoint As OOCGeom.OOCGeomBaseXYZR) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal UpdateComplexDispReps As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Sets the same attributes on many objects.</summary>
        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal UpdateComplexDispReps As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Sets per-object attributes (AttributesArr parallel to ExternalIDs).</summary>
        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal UpdateComplexDispReps As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Merges neighbouring polygons whose attributes match.</summary>
        Public Sub DissolvePolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal MatchAttNames As String(), ByVal AllAttributes As Boolean, ByVal ExcludeObjectsArr As TORTERIOArray)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Splits the objects of a temporary polygon theme into the target theme.</summary>
        Public Sub TmpThemeSplit(ByVal TempThemeID As Integer, ByVal AttributesArr As TORTERIOArray, ByVal TargetThemeID As Integer, ByVal Attributes As Microsoft.VisualBasic.Collection)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Clips all objects to the boundaries (lists of vertices).</summary>
        Public Sub ClipObjectsAll(ByVal ClipBoundaries As TORTERIOArray, ByVal KeepInside As Boolean, ByVal ClipPolys As Boolean, ByVal ClipArcs As Boolean, ByVal ClipPoints As Boolean)
            Throw New NotImplementedException()
        End Sub

#End Region

#Region "Annotations"

        Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Vertizes As TORTERIOArray) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal VertizesArr As TORTERIOArray, ByVal IsNew As Boolean, ByVal OffsetArr As TORTERIOArray, ByVal DisplayScaleFilterArr As TORTERIOArray, ByVal ScaleFactorArr As TORTERIOArray) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomAnnotationModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArr As TORTERIOArray) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomAnnotationModified_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal OldExternalID As Long) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>The annotations (OOCGeom.OOCGeomAnnotation) linked to the object.</summary>
        Public Function GetAnnotations(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The annotations (OOCGeom.OOCGeomAnnotation) lying inside the polygon.</summary>
        Public Function GetAnnotationsInPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>Points (OOCGeomBaseXYZR) inside the window where objects of the theme lack an annotation.</summary>
        Public Function getMissingAnnotationsCoords(ByVal ThemeID As Integer, ByVal LowerLeft As Double(), ByVal UpperRight As Double(), ByVal ExcludeObjectsArr As TORTERIOArray) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Select"

        ''' <summary>The objects (OOCGeomBase) at the point (All: of all themes).</summary>
        Public Function GetElementsByPoint(ByVal Pnt As OOCGeom.OOCGeomBaseXYZR, ByVal All As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The objects (OOCGeomBase) of the theme at the point.</summary>
        Public Function GetElementsByPoint(ByVal ThemeID As Integer, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The objects (OOCGeomBase) inside or crossing the outline.</summary>
        Public Function GetElementsByPoly(ByVal Vertizes As TORTERIOArray, ByVal Crossing As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The objects (OOCGeomBase) of the theme inside or crossing the outline.</summary>
        Public Function GetElementsByPoly(ByVal Vertizes As TORTERIOArray, ByVal Theme As cOOCTheme, ByVal Crossing As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The line objects (OOCGeom.OOCGeomArc) of the theme inside the polygon.</summary>
        Public Function GetArcsInPolygon(ByVal Poly As OOCGeom.OOCGeomPoly, ByVal ArcThemeID As Integer, ByVal CheckAllArcVertizes As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The object of the theme with the external ID, or Nothing.</summary>
        Public Function GetObjectByExternalID(ByVal Theme As cOOCTheme, ByVal ExternalID As Long) As Object
            Throw New NotImplementedException()
        End Function

        ''' <summary>The object with the external ID, or Nothing.</summary>
        Public Function GetObjectByExternalID(ByVal ExternalID As Long) As Object
            Throw New NotImplementedException()
        End Function

        ''' <summary>A point that lies inside the polygon given by its vertices.</summary>
        Public Function GetPointInPolygon(ByVal Vertizes As TORTERIOArray) As OOCGeom.OOCGeomBaseXYZR
            Throw New NotImplementedException()
        End Function

        ''' <summary>The area sum of the theme's objects of the object type that match the filter.</summary>
        Public Function GetAreaBalance(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal OOCObjectID As Integer, ByVal Filter As String) As Double
            Throw New NotImplementedException()
        End Function

        ''' <summary>Two lists of points (OOCGeomBaseXYZR): dangling ends and loop points of the themes.</summary>
        Public Function GetIslandPoints(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal WithoutOutlinePoints As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>Bundles (TORTERIOArray, item 0 an OOCGeomPoly) of polygons lying on each other.</summary>
        Public Function FindDoublePolys(ByVal ThemeID As Integer) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Geometry functions"

        ''' <summary>Joins the polygons (external IDs) into one.</summary>
        Public Function GISPolyConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Cuts the polygons (external IDs) along the cut line (vertices).</summary>
        Public Function GISPolyCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray, ByVal CutLine As TORTERIOArray, ByVal KeepCutLine As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Splits the theme's polygons along the given outlines (lists of vertices).</summary>
        Public Sub SplitPolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal KeepSplitLines As Boolean)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Cuts the line object between the two points.</summary>
        Public Function GISArcCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Pnt1 As OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeom.OOCGeomBaseXYZR) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>Splits the theme's line objects at the given lines (lists of vertices).</summary>
        Public Sub SplitArcs(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Joins the line objects (external IDs); a result below 0 means failure.</summary>
        Public Function GISArcConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal Tolerance As Double) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GeomReverseDirection(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>The points (OOCGeomBaseXYZR) at the distances along the line.</summary>
        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, ByVal Distances As TORTERIOArray, ByVal DivideType As Integer) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The points (OOCGeomBaseXYZR) at the distances along the vertices.</summary>
        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByVal Vertizes As TORTERIOArray, ByVal Distances As TORTERIOArray, ByVal DivideType As Integer) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The outline(s) of the polygon dissolved with its neighbours of equal attributes.</summary>
        Public Function GetDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal IncludeIslands As Boolean, ByVal OnlyIslands As Boolean, ByVal ExactChildCheck As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        Public Function GetDisolvedOutlineAttributeAr(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal OOCObjIDArray As TORTERIOArray, ByVal WithoutIslandOutlines As Boolean, ByVal OnlyIslands As Boolean, ByVal ExactChildCheck As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The dissolved outlines (lists of vertices) of the polygon's islands.</summary>
        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal AllChildsDissolved As Boolean) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The dissolved outlines (lists of vertices) of the polygon's islands.</summary>
        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal Poly As OOCGeom.OOCGeomPoly, Optional ByVal Attributes As Microsoft.VisualBasic.Collection = Nothing, Optional ByVal AllChildsDissolved As Boolean = False) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The centre line (vertices) of the polygon from StartPnt to EndPnt.</summary>
        Public Function getCenterLine(ByVal MsgID As OOCKernelMessage, ByVal PolyVertizes As TORTERIOArray, ByVal StartPnt As OOCGeom.OOCGeomBaseXYZR, ByVal EndPnt As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The polygon cut into segments along its centre line (two segment distances).</summary>
        Public Function GetSegmentetPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID_CenterLine As Integer, ByVal ThemeID_Polygon As Integer, ByVal ExternalID As Long, ByVal Dists As TORTERIOArray) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The polygon cut into segments at the distances under the angle.</summary>
        Public Function GetAngleSegmentedPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Dists As TORTERIOArray, ByVal Angle As Double) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The vertices along the outline, marked with the neighbours of the theme.</summary>
        Public Function getNeighboursIs2Poly(ByVal Theme As cOOCTheme, ByVal Vertizes As TORTERIOArray, ByVal InSideExternalIDs As String) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

        ''' <summary>The outline split into polygons (lists of vertices) at its neighbours.</summary>
        Public Function SplitPolyByNeighbourV02(ByVal Vertizes As TORTERIOArray, ByVal IntArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal ExternalID_StrList As String) As TORTERIOArray
            Throw New NotImplementedException()
        End Function

#End Region

    End Class

End Namespace
