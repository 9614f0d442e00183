' Forwards geometry edits, selections, annotation changes and geometry queries from the CAD
' document to the kernel object pKernel, and turns kernel draw and delete events back into drawing
' changes. Most wrappers create a fresh OOCKernelMessage for each call. The wrappers in the
' Modified, Select and Functions regions run only when Kernel_BeforeStartFunction returns True,
' while the later wrappers call pKernel directly. EventHandler_GeomDraw and
' EventHandler_GeomDelete each work inside one document transaction with AcadEventsActive switched
' off and then restored. GeomDraw subscribes EventHandler_CommandEnded once per command, and that
' handler resets pOOCEntRegenCounter and the subscription flag.
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface
Imports Bricscad.ApplicationServices
Imports Bricscad.DatabaseServices
Imports Bricscad.EditorInput
Imports Bricscad.Runtime
Imports Bricscad.GraphicsInterface
Imports Bricscad.Windows
Imports Kernel = TORTERIO.OOC.OOCKernel
Imports Config = TORTERIO.OOC.OOCConfig
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Namespace OOCAcad
    Partial Public Class OOCKernelConnDoc

#Region "Kernel - Geom Modified"

        ''' <summary>
        ''' Keeps the dissolved-outline cache in step with an ID change before the kernel is told.
        ''' Every cached collection that holds the old ID's key drops it and gains the new one, and
        ''' the key string is also stored as the item. Keys are "TORTERIOKey_" plus the ID in hex,
        ''' so ID 255 gives "TORTERIOKey_FF". Collection.Add raises an error if the new key is
        ''' already in the same collection.
        ''' </summary>
        Private Function Kernel_GeomModified_ID(ByVal KernelMsgID As Kernel.OOCKernelMessage,
                                                ByVal ThemeID As Integer,
                                                ByVal ExternalID_NEW As Long,
                                                ByVal ExternalID_OLD As Long) As Integer

            ' When the gate returns False the function ends without a Return, so it yields 0 and
            ' neither the cache nor the kernel is touched.
            If Kernel_BeforeStartFunction() = True Then

                ' The cache is rewritten only when outline calculation is on, the drawing setting
                ' converts to True and a cache exists; otherwise the kernel still receives the ID
                ' change below.
                If pCalcDissolvedOutline = True AndAlso CBool(pDrawingInfo("OOCUpdateComlexDispReps")) _
                    AndAlso pCalcedDissolvedBaseHandles IsNot Nothing Then
                    Dim tOOCGeomCollofCollArr As Microsoft.VisualBasic.Collection
                    ' Each element of pCalcedDissolvedBaseHandles is handled as a Collection, and
                    ' every one holding the old key is updated, not just the first.
                    For Each tOOCGeomCollofCollArr In pCalcedDissolvedBaseHandles
                        If tOOCGeomCollofCollArr.Contains("TORTERIOKey_" & Hex(ExternalID_OLD)) Then

                            ' Removing before adding lets the Add succeed even when the old and
                            ' new IDs are equal. For example, with OLD = NEW = 255 the key
                            ' "TORTERIOKey_FF" is freed and then added again. In the opposite
                            ' order Add would raise on the duplicate key.
                            tOOCGeomCollofCollArr.Remove("TORTERIOKey_" & Hex(ExternalID_OLD))
                            tOOCGeomCollofCollArr.Add("TORTERIOKey_" & Hex(ExternalID_NEW), "TORTERIOKey_" & Hex(ExternalID_NEW))
                        End If
                    Next
                End If
                ' The caller's message object is passed through here, whereas the other wrappers
                ' in this file build a new one.
                Return pKernel.GeomModified_ID(KernelMsgID, ThemeID, ExternalID_NEW, ExternalID_OLD)
            End If
        End Function

        ''' <summary>
        ''' Returns the kernel's result, or 0 when the gate refuses, because an Integer function
        ''' that ends without Return yields 0.
        ''' </summary>
        Public Function Kernel_GeomModified_AddVertexToPoly(ByVal ThemeID As Integer,
                                                       ByVal ExternalID As Long,
                                                       ByVal tNewPoint As Kernel.OOCGeom.OOCGeomBaseXYZR) As Integer

            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.AddVertexToPoly(New Kernel.OOCKernelMessage, ThemeID, ExternalID, tNewPoint)
            End If
        End Function

        ''' <summary>
        ''' Single-ID overload. The drawing setting is passed as stored, while the Friend overloads
        ''' convert it with CBool first.
        ''' </summary>
        Private Function Kernel_GeomModified_Attributes(ByVal ThemeID As Integer,
                                                       ByVal ExternalID As Long,
                                                       ByVal Attributes As Collection) As Integer

            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.GeomModified_Attributes(New Kernel.OOCKernelMessage, ThemeID, ExternalID, Attributes, pDrawingInfo("OOCUpdateComlexDispReps"))
            End If
        End Function

        ''' <summary>
        ''' Several IDs in one TORTERIOArray share a single attribute Collection.
        ''' </summary>
        Private Function Kernel_GeomModified_Attributes(ByVal ThemeID As Integer,
                                                       ByVal ExternalIDs As Kernel.TORTERIOArray,
                                                       ByVal Attributes As Collection) As Integer

            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.GeomModified_Attributes(New Kernel.OOCKernelMessage, ThemeID, ExternalIDs, Attributes, pDrawingInfo("OOCUpdateComlexDispReps"))
            End If
        End Function

        ''' <summary>
        ''' Theme, ID and attributes all come from GeomInfo. AndAlso short-circuits, so a Nothing
        ''' GeomInfo or Nothing OOCAttributes returns 0 before any member is read.
        ''' </summary>
        Friend Function Kernel_GeomModified_Attributes(ByVal GeomInfo As OOCGeomInfo) As Integer

            If Kernel_BeforeStartFunction() = True AndAlso GeomInfo IsNot Nothing AndAlso GeomInfo.OOCAttributes IsNot Nothing Then
                Return pKernel.GeomModified_Attributes(New Kernel.OOCKernelMessage, GeomInfo.OOCThemeID, GeomInfo.ExternalID, GeomInfo.OOCAttributes, CBool(pDrawingInfo("OOCUpdateComlexDispReps")))
            End If
        End Function

        ''' <summary>
        ''' Attributes arrive as a TORTERIOArray rather than a Collection. Both arrays must be
        ''' non-Nothing or the result is 0 without a kernel call.
        ''' </summary>
        Friend Function Kernel_GeomModified_Attributes(ByVal ThemeID As Integer,
                                                       ByVal ExternalIDs As Kernel.TORTERIOArray,
                                                       ByVal Attributes As Kernel.TORTERIOArray) As Integer

            If Kernel_BeforeStartFunction() = True AndAlso ExternalIDs IsNot Nothing AndAlso Attributes IsNot Nothing Then
                Return pKernel.GeomModified_Attributes(New Kernel.OOCKernelMessage, ThemeID, ExternalIDs, Attributes, CBool(pDrawingInfo("OOCUpdateComlexDispReps")))
            End If
        End Function

        ''' <summary>
        ''' Theme IDs of zero or below skip the kernel entirely. An exclusion array with Count 0 is
        ''' sent as Nothing, so the kernel sees a single form for "nothing excluded".
        ''' </summary>
        Private Sub Kernel_DissolvePolys(ByRef OOCThemeID As Integer, ByRef MatchAttNames() As String, ByRef AllAttributes As Boolean, ByRef ExcludeObjectsArr As Kernel.TORTERIOArray)

            If Kernel_BeforeStartFunction() = True Then
                If OOCThemeID > 0 Then
                    If ExcludeObjectsArr IsNot Nothing AndAlso ExcludeObjectsArr.Count > 0 Then
                        pKernel.DissolvePolys(New Kernel.OOCKernelMessage, OOCThemeID, MatchAttNames, AllAttributes, ExcludeObjectsArr)
                    Else
                        pKernel.DissolvePolys(New Kernel.OOCKernelMessage, OOCThemeID, MatchAttNames, AllAttributes, Nothing)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The single vertex is wrapped in a new one-element TORTERIOArray, because the kernel
        ''' overload used here takes an array of vertices.
        ''' </summary>
        Private Function Kernel_GeomAnnotationAdd(ByVal ThemeID As Integer,
                                                  ByVal ExternalID As Long,
                                                  ByVal Vertex As Kernel.OOCGeom.OOCGeomBaseXYZR) As Integer

            If Kernel_BeforeStartFunction() = True Then

                Dim tTORTERIOArr As New Kernel.TORTERIOArray
                tTORTERIOArr.Add(Vertex)

                Return pKernel.GeomAnnotationAdd(New Kernel.OOCKernelMessage, ThemeID, ExternalID, tTORTERIOArr)
            End If
        End Function

        ''' <summary>
        ''' Public batch form. All arrays, including optional ones left as Nothing, are forwarded
        ''' unchanged together with IsNew.
        ''' </summary>
        Public Function Kernel_GeomAnnotationAdd(ByVal ThemeIDArr As Kernel.TORTERIOArray,
                                                  ByVal ExternalIDArr As Kernel.TORTERIOArray,
                                                  ByVal VertizesArr As Kernel.TORTERIOArray,
                                                  ByVal IsNew As Boolean,
                                                  Optional ByVal OffsetArr As Kernel.TORTERIOArray = Nothing,
                                                  Optional ByVal DisplayScaleFilterArr As Kernel.TORTERIOArray = Nothing,
                                                  Optional ByVal ScaleFactorArr As Kernel.TORTERIOArray = Nothing) As Integer

            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.GeomAnnotationAdd(New Kernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr, VertizesArr, IsNew, OffsetArr, DisplayScaleFilterArr, ScaleFactorArr)
            End If
        End Function

        ''' <summary>
        ''' Batch move of annotations: theme IDs, external IDs and points are forwarded as given.
        ''' </summary>
        Private Function Kernel_GeomAnnotationModified(ByVal ThemeIDArr As Kernel.TORTERIOArray,
                                                           ByVal ExternalIDArr As Kernel.TORTERIOArray,
                                                           ByVal PointArr As Kernel.TORTERIOArray) As Integer

            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.GeomAnnotationModified(New Kernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr, PointArr)
            End If
        End Function

        ''' <summary>
        ''' Re-keys an annotation from OldExternelID to ExternalID in the kernel. Unlike
        ''' Kernel_GeomModified_ID, this touches no local cache.
        ''' </summary>
        Private Function Kernel_GeomAnnotationModifiedID(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal OldExternelID As Long) As Integer

            If Kernel_BeforeStartFunction() = True Then
                Return pKernel.GeomAnnotationModified_ID(New Kernel.OOCKernelMessage, ThemeID, ExternalID, OldExternelID)
            End If
        End Function

        ''' <summary>
        ''' These three overloads set the result to 0 first, so a refused gate returns 0 explicitly.
        ''' This overload identifies the annotation by a point.
        ''' </summary>
        Private Function Kernel_GeomAnnotationRemoved(ByVal ThemeID As Integer, ByVal Pnt As Kernel.OOCGeom.OOCGeomBaseXYZR) As Integer
            Kernel_GeomAnnotationRemoved = 0
            If Kernel_BeforeStartFunction() = True Then Kernel_GeomAnnotationRemoved = pKernel.GeomAnnotationRemoved(New Kernel.OOCKernelMessage, ThemeID, Pnt)
        End Function

        ''' <summary>
        ''' Removal by theme and a single external ID.
        ''' </summary>
        Private Function Kernel_GeomAnnotationRemoved(ByVal ThemeID As Integer, ByVal ExternalID As Long) As Integer
            Kernel_GeomAnnotationRemoved = 0
            If Kernel_BeforeStartFunction() = True Then Kernel_GeomAnnotationRemoved = pKernel.GeomAnnotationRemoved(New Kernel.OOCKernelMessage, ThemeID, ExternalID)
        End Function

        ''' <summary>
        ''' Batch removal: theme and external ID arrays are forwarded as given.
        ''' </summary>
        Private Function Kernel_GeomAnnotationRemoved(ByVal ThemeIDArr As Kernel.TORTERIOArray, ByVal ExternalIDArr As Kernel.TORTERIOArray) As Integer
            Kernel_GeomAnnotationRemoved = 0
            If Kernel_BeforeStartFunction() = True Then Kernel_GeomAnnotationRemoved = pKernel.GeomAnnotationRemoved(New Kernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr)
        End Function

#End Region

#Region "Kernel - Geom Select"

        ''' <summary>
        ''' Passes False as the kernel's second argument, while the ALL variant passes True. Both
        ''' return Nothing when the gate refuses.
        ''' </summary>
        Friend Function Kernel_GetElementsByPoint(ByVal Point As Kernel.OOCGeom.OOCGeomBaseXYZR) As Kernel.TORTERIOArray

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GetElementsByPoint(Point, False)
        End Function

        Friend Function Kernel_GetElementsByPointALL(ByVal Point As Kernel.OOCGeom.OOCGeomBaseXYZR) As Kernel.TORTERIOArray

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GetElementsByPoint(Point, True)
        End Function

        ''' <summary>
        ''' Theme-restricted overload, which passes no flag.
        ''' </summary>
        Friend Function Kernel_GetElementsByPoint(ByVal ThemeID As Integer, ByVal Point As Kernel.OOCGeom.OOCGeomBaseXYZR) As Kernel.TORTERIOArray

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GetElementsByPoint(ThemeID, Point)
        End Function
        ''' <summary>
        ''' Returns the kernel's result for arcs of ArcThemeID tested against Poly, or Nothing when
        ''' the gate refuses.
        ''' </summary>
        Friend Function Kernel_GetArcsInPolygon(ByRef Poly As Kernel.OOCGeom.OOCGeomPoly, ByVal ArcThemeID As Integer, ByVal CheckAllArcVertizes As Boolean) As Kernel.TORTERIOArray
            If Kernel_BeforeStartFunction() = True Then Return pKernel.GetArcsInPolygon(Poly, ArcThemeID, CheckAllArcVertizes)

        End Function


        ''' <summary>
        ''' Resolves PointObjectID through the configuration, finds that object's theme by name,
        ''' asks the kernel for elements of that theme inside the polygon's vertices, and keeps only
        ''' hits whose object-ID attribute matches. For example, PointObjectID 12 is looked up as
        ''' key "12", and a hit is kept only if its attribute value's ToString is "12".
        ''' </summary>
        Public Function Kernel_GetPointsInPolygon(ByRef Poly As Kernel.OOCGeom.OOCGeomPoly, ByRef PointObjectID As Integer) As Kernel.TORTERIOArray
            ' The result starts as Nothing and is created on the first match, so callers get
            ' Nothing rather than an empty array when nothing matches or the gate refuses.
            Dim tTORTERIOArr As Kernel.TORTERIOArray = Nothing
            If Kernel_BeforeStartFunction() = True Then
                ' Checking Contains first avoids the error Collection raises when indexed by a
                ' missing key. An unknown object ID simply yields Nothing.
                If pOOCConfigData.OOCObjectColl.Contains(PointObjectID.ToString) = True Then
                    Dim tOOCObject As Config.OOCConfigData.OOCObject = pOOCConfigData.OOCObjectColl(PointObjectID.ToString)
                    Dim tOOCTheme As Kernel.cOOCTheme = pKernel.Themes.Theme_GetByName(tOOCObject.OOCTheme.Name)
                    Dim tTORTERIOArrOrg As Kernel.TORTERIOArray = pKernel.GetElementsByPoly(Poly.Vertizes, tOOCTheme, False)
                    If tTORTERIOArrOrg IsNot Nothing AndAlso tTORTERIOArrOrg.Count > 0 Then
                        Dim tGeomBase As Kernel.OOCGeom.OOCGeomBase
                        For Each tGeomBase In tTORTERIOArrOrg
                            ' Each hit must carry the "TORTERIOKey_OOCObjectID" attribute, because
                            ' Collection.Item raises an error for a missing key.
                            If CType(tGeomBase.Attributes.Item("TORTERIOKey_OOCObjectID"), Kernel.TORTERIOAttribute).Value.ToString = PointObjectID.ToString Then
                                If tTORTERIOArr Is Nothing Then tTORTERIOArr = New Kernel.TORTERIOArray
                                tTORTERIOArr.Add(tGeomBase)
                            End If
                        Next
                    End If
                End If
            End If
            Return tTORTERIOArr
        End Function

        ''' <summary>
        ''' Lookup limited to one theme. Returns Nothing when the gate refuses.
        ''' </summary>
        Friend Function Kernel_GetObjectByExternalID(ByRef Theme As Kernel.cOOCTheme, ByVal ExternalID As Long) As Object

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GetObjectByExternalID(Theme, ExternalID)
        End Function

        ''' <summary>
        ''' Lookup across all themes by external ID alone.
        ''' </summary>
        Private Function Kernel_GetObjectByExternalID(ByVal ExternalID As Long) As Object

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GetObjectByExternalID(ExternalID)
        End Function

#End Region

#Region "Kernel - Geom Functions"

        ''' <summary>
        ''' ObjColl is passed ByRef into the kernel call.
        ''' </summary>
        Private Function Kernel_GISPolyConnect(ByVal ThemeID As Integer, ByRef ObjColl As Kernel.TORTERIOArray) As Integer

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GISPolyConnect(New Kernel.OOCKernelMessage, ThemeID, ObjColl)
        End Function

        ''' <summary>
        ''' Point-based cut. The fixed False is the kernel's final argument.
        ''' </summary>
        Private Function Kernel_GISPolyCut(ByVal ThemeID As Integer, ByVal ObjColl As Kernel.TORTERIOArray, ByVal PointArr As Kernel.TORTERIOArray) As Integer

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GISPolyCut(New Kernel.OOCKernelMessage, ThemeID, ObjColl, PointArr, False)
        End Function

        ''' <summary>
        ''' Returns True only when the gate passes and SplitPolys raises no exception. Any exception
        ''' is caught and becomes False, and the kernel's own return value is not used.
        ''' </summary>
        Private Function Kernel_GISPolyCut(ByVal ThemeID As Integer, ByVal PolyArr As Kernel.TORTERIOArray) As Boolean
            Kernel_GISPolyCut = True
            If Kernel_BeforeStartFunction() = True Then
                Try
                    pKernel.SplitPolys(New Kernel.OOCKernelMessage, ThemeID, PolyArr, Nothing, False)
                Catch ex As Exception
                    Kernel_GISPolyCut = False
                End Try
            Else
                Kernel_GISPolyCut = False
            End If
        End Function

        ''' <summary>
        ''' Cuts one arc, identified by its external ID, using two points.
        ''' </summary>
        Private Function Kernel_GISArcCut(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Pnt1 As Kernel.OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As Kernel.OOCGeom.OOCGeomBaseXYZR) As Integer

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GISArcCut(New Kernel.OOCKernelMessage, ThemeID, ExternalID, Pnt1, Pnt2)
        End Function

        ''' <summary>
        ''' Same pattern as the Boolean polygon cut, applied to SplitArcs: False on a refused gate
        ''' or on any exception.
        ''' </summary>
        Private Function Kernel_GISArcCut(ByVal ThemeID As Integer, ByVal PolyArr As Kernel.TORTERIOArray) As Boolean
            Kernel_GISArcCut = True
            If Kernel_BeforeStartFunction() = True Then
                Try
                    pKernel.SplitArcs(New Kernel.OOCKernelMessage, ThemeID, PolyArr)
                Catch ex As Exception
                    Kernel_GISArcCut = False
                End Try
            Else
                Kernel_GISArcCut = False
            End If
        End Function

        ''' <summary>
        ''' Passes this class's Tolerance to the kernel along with the IDs.
        ''' </summary>
        Private Function Kernel_GISArcConnect(ByVal ThemeID As Integer, ByVal ExternalIDs As Kernel.TORTERIOArray) As Integer

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GISArcConnect(New Kernel.OOCKernelMessage, ThemeID, ExternalIDs, Tolerance)
        End Function

        ''' <summary>
        ''' Reverses direction by external ID alone, with no theme argument.
        ''' </summary>
        Public Function Kernel_GISPolyReverse(ByVal ExternalID As Long) As Integer

            If Kernel_BeforeStartFunction() = True Then Return pKernel.GeomReverseDirection(New Kernel.OOCKernelMessage, ExternalID)
        End Function

#End Region

        ''' <summary>
        ''' From here on the wrappers call pKernel without Kernel_BeforeStartFunction. They run
        ''' regardless of that gate, and raise a NullReferenceException if pKernel is Nothing.
        ''' </summary>
        Friend Function Kernel_GetAnnotations(ByVal ThemeID As Integer, ByVal ExternalID As Long) As Kernel.TORTERIOArray

            Return pKernel.GetAnnotations(New Kernel.OOCKernelMessage, ThemeID, ExternalID)
        End Function

        ''' <summary>
        ''' Unlike most calls here, this one passes no message object.
        ''' </summary>
        Friend Function Kernel_GetAnnotationsInPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long) As Kernel.TORTERIOArray

            Return pKernel.GetAnnotationsInPoly(ThemeID, ExternalID)
        End Function

        ''' <summary>
        ''' The defaults ThemeID -1 and ObjArr Nothing are forwarded as they are. The kernel's Long
        ''' result is returned directly.
        ''' </summary>
        Public Function Kernel_DrawAll(ByVal SetIsChanged As Boolean, ByVal SetIsNew As Boolean, Optional ByVal ThemeID As Integer = -1, Optional ByVal ObjArr As Microsoft.VisualBasic.Collection = Nothing) As Long

            Return pKernel.Draw_All(New Kernel.OOCKernelMessage, SetIsChanged, SetIsNew, ThemeID, ObjArr)
        End Function

        ''' <summary>
        ''' Arc given by external ID. Distances is passed ByRef.
        ''' </summary>
        Friend Function Kernel_GetArcDividePositions(ByVal ExternalID As Long,
                                                       ByRef Distances As Kernel.TORTERIOArray,
                                                       ByVal DivideType As Integer) As Kernel.TORTERIOArray

            Return pKernel.GetArcDividePositions(New Kernel.OOCKernelMessage, ExternalID, Distances, DivideType)
        End Function

        ''' <summary>
        ''' Same query, but for an explicit vertex array instead of a stored arc.
        ''' </summary>
        Friend Function Kernel_GetArcDividePositions(ByRef Vertizes As Kernel.TORTERIOArray,
                                                       ByRef Distances As Kernel.TORTERIOArray,
                                                       ByVal DivideType As Integer) As Kernel.TORTERIOArray

            Return pKernel.GetArcDividePositions(New Kernel.OOCKernelMessage, Vertizes, Distances, DivideType)
        End Function

        ''' <summary>
        ''' The sixth kernel argument is fixed to False. Attributes is passed ByRef.
        ''' </summary>
        Friend Function Kernel_GetDissolvedOutline(ByVal ThemeID As Integer,
                                                     ByVal ExternalID As Long,
                                                     ByRef Attributes As Microsoft.VisualBasic.Collection,
                                                     ByVal IncludeIslands As Boolean,
                                                     ByVal ExactChildCheck As Boolean) As Kernel.TORTERIOArray

            Return pKernel.GetDisolvedOutline(New Kernel.OOCKernelMessage, ThemeID, ExternalID, Attributes, IncludeIslands, False, ExactChildCheck)
        End Function

        ''' <summary>
        ''' Uses the child-outline kernel call with AllChildsDissolved fixed to False.
        ''' </summary>
        Private Function Kernel_GetDissolvedOutlineIslands(ByVal ThemeID As Integer,
                                                             ByVal ExternalID As Long,
                                                             ByRef Attributes As Microsoft.VisualBasic.Collection) As Kernel.TORTERIOArray

            Return pKernel.GetChildDisolvedOutline(New Kernel.OOCKernelMessage, ThemeID, ExternalID, Attributes, False)
        End Function

        Public Function Kernel_GetCenterLine(ByRef PolyVertizes As Kernel.TORTERIOArray, ByRef StartPnt As Kernel.OOCGeom.OOCGeomBaseXYZR, ByRef EndPnt As Kernel.OOCGeom.OOCGeomBaseXYZR) As Kernel.TORTERIOArray

            Return pKernel.getCenterLine(New Kernel.OOCKernelMessage, PolyVertizes, StartPnt, EndPnt)
        End Function

        ''' <summary>
        ''' Always sends a two-element distance array. SegDist2 replaces the second entry only when
        ''' it is above 0. For example, SegDist 5 with the default -1 gives {5, 5}, and SegDist2 3
        ''' gives {5, 3}. The kernel receives the centre-line theme before the polygon theme, the
        ''' reverse of this method's parameter order.
        ''' </summary>
        Friend Function Kernel_GetSegmentetPoly(ByRef ThemeID_Polygon As Integer, ByRef ThemeID_CenterLine As Integer, ByVal ExternalID As Long, ByVal SegDist As Double, Optional ByVal SegDist2 As Double = -1) As Kernel.TORTERIOArray
            Dim tTORTERIOArr As New Kernel.TORTERIOArray
            tTORTERIOArr.Add(SegDist)
            If SegDist2 > 0 Then tTORTERIOArr.Add(SegDist2) Else tTORTERIOArr.Add(SegDist)
            Return pKernel.GetSegmentetPoly(New Kernel.OOCKernelMessage, ThemeID_CenterLine, ThemeID_Polygon, ExternalID, tTORTERIOArr)
        End Function

        Friend Function Kernel_GetAngleSegmentedPoly(ByRef OOCThemeID As Integer, ByRef ExternalID As Long, ByRef Dists As Kernel.TORTERIOArray, ByRef Angle As Double) As Kernel.TORTERIOArray
            Return pKernel.GetAngleSegmentedPoly(New Kernel.OOCKernelMessage, OOCThemeID, ExternalID, Dists, Angle)
        End Function

        ''' <summary>
        ''' Passes no message object. InSideExternalIDs is a string, forwarded as is.
        ''' </summary>
        Friend Function Kernel_GetNeighboursAlongPoly(ByRef Theme As Kernel.cOOCTheme, ByRef Vertizes As Kernel.TORTERIOArray, ByRef InSideExternalIDs As String) As Kernel.TORTERIOArray
            Return pKernel.getNeighboursIs2Poly(Theme, Vertizes, InSideExternalIDs)
        End Function

        ''' <summary>
        ''' Returns the curve alone when the draw function has no neighbour entries. Otherwise it
        ''' extracts the curve's points, builds attribute and integer lists from the entries, and
        ''' returns one new polyline per polygon the kernel hands back. It returns an empty
        ''' collection if point extraction yields nothing.
        ''' </summary>
        Friend Function Kernel_SplitPolybyNeighbour(ByRef Curve As Curve, ByRef DrawFunc As Config.OOCConfigData.OOCObjectDrawFunc, ByVal ExternalID_StrList As String) As DBObjectCollection
            Kernel_SplitPolybyNeighbour = New DBObjectCollection
            If DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2 IsNot Nothing AndAlso DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2.Count > 0 Then
                Dim tIntArr As New Kernel.TORTERIOArray
                Dim tAttArr As New Kernel.TORTERIOArray
                Dim tTORTERIOArr As Kernel.TORTERIOArray = OOCDrawFunc.getPointsFromEntity(CType(Curve, Entity), pKernel.GeomTolerance)
                If tTORTERIOArr IsNot Nothing AndAlso tTORTERIOArr.Count > 0 Then
                    Dim tKeyValPair As DictionaryEntry
                    Dim tVals() As String
                    For Each tKeyValPair In DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2
                        ' Each entry value is split at '@'. The first part becomes an OOCObjectID
                        ' attribute and the second is parsed with CInt. For example, "17@4" gives
                        ' attribute value "17" and integer 4. A value without '@' fails on
                        ' tVals(1), and a non-numeric second part fails in CInt.
                        tVals = tKeyValPair.Value.ToString.Split({"@"c})
                        Dim tAttColl As New Microsoft.VisualBasic.Collection
                        tAttColl.Add(New Kernel.TORTERIOAttribute("OOCObjectID", tVals(0)))
                        If tAttArr.Contains(tAttColl) = False Then tAttArr.Add(tAttColl)
                        ' Integers are de-duplicated, so entries "17@4" and "18@4" add 4 only
                        ' once.
                        If tIntArr.Contains(CInt(tVals(1))) = False Then tIntArr.Add(CInt(tVals(1)))
                    Next
                    Dim tPolygonArr As Kernel.TORTERIOArray = pKernel.SplitPolyByNeighbourV02(tTORTERIOArr, tIntArr, tAttArr, ExternalID_StrList)
                    If tPolygonArr IsNot Nothing AndAlso tPolygonArr.Count > 0 Then
                        Dim tTORTERIOSubArr As Kernel.TORTERIOArray
                        For Each tTORTERIOSubArr In tPolygonArr
                            ' Each returned vertex array becomes a polyline built with this
                            ' class's Tolerance. The original curve is not added on this branch.
                            Kernel_SplitPolybyNeighbour.Add(OOCDrawFunc.createPLineFromVertArr(tTORTERIOSubArr, Tolerance))
                        Next
                    End If
                End If
            Else
                Kernel_SplitPolybyNeighbour.Add(Curve)
            End If
        End Function

        ''' <summary>
        ''' All parameters are ByRef. The sixth kernel argument is fixed to False.
        ''' </summary>
        Friend Function Kernel_GetDisolvedOutlineAttributeAr(ByRef OOCThemeID As Integer, ByRef ExternalID As Long, ByRef OOCObjIDArray As Kernel.TORTERIOArray, ByRef WithoutIslandOutlines As Boolean, ByRef ExactChildCheck As Boolean) As Kernel.TORTERIOArray
            Return pKernel.GetDisolvedOutlineAttributeAr(New Kernel.OOCKernelMessage, OOCThemeID, ExternalID, OOCObjIDArray, WithoutIslandOutlines, False, ExactChildCheck)

        End Function

        ''' <summary>
        ''' Takes the polygon object itself rather than a theme and ID.
        ''' </summary>
        Friend Function Kernel_GetChildDissolvedOutline(ByVal GeomPoly As Kernel.OOCGeom.OOCGeomPoly, ByVal Attributes As Collection, ByVal AllChildsDissolved As Boolean) As Kernel.TORTERIOArray

            Return pKernel.GetChildDisolvedOutline(New Kernel.OOCKernelMessage, GeomPoly, Attributes, AllChildsDissolved)
        End Function

        Private Function Kernel_GetIslandPoints(ByRef ThemeIDs As Kernel.TORTERIOArray, ByRef WithOutOutlinePoints As Boolean) As Kernel.TORTERIOArray

            ' ThemeIDs and the outline-point flag are forwarded as given.
            Return pKernel.GetIslandPoints(New Kernel.OOCKernelMessage, ThemeIDs, WithOutOutlinePoints)
        End Function

        Private Function Kernel_GetDoublePolys(ByRef ThemeID As Integer) As Kernel.TORTERIOArray

            ' Passes no message object, only the theme ID.
            Return pKernel.FindDoublePolys(ThemeID)
        End Function

        ''' <summary>
        ''' Sorts the two corners so the first array holds the smaller X and Y. For example,
        ''' LowerLeft (10, 50) and UpperRight (0, 20) become (0, 20) and (10, 50). Z is left as
        ''' given.
        ''' </summary>
        Public Function Kernel_GetMissingAnnotationsCoords(ByVal ThemeID As Integer, ByVal LowerLeft As Point3d, ByVal UpperRight As Point3d, ByRef ExcludeObjectsArr As Kernel.TORTERIOArray) As Kernel.TORTERIOArray
            Dim dblArr1() As Double = LowerLeft.ToArray
            Dim dblArr2() As Double = UpperRight.ToArray
            If dblArr1(0) > dblArr2(0) Then
                Dim dlbTmp As Double = dblArr1(0)
                dblArr1(0) = dblArr2(0)
                dblArr2(0) = dlbTmp
            End If
            If dblArr1(1) > dblArr2(1) Then
                Dim dlbTmp As Double = dblArr1(1)
                dblArr1(1) = dblArr2(1)
                dblArr2(1) = dlbTmp
            End If

            Return pKernel.getMissingAnnotationsCoords(ThemeID, dblArr1, dblArr2, ExcludeObjectsArr)
        End Function


#Region "Event-Handler"

        ''' <summary>
        ''' Unsubscribes itself, so it fires once per subscription. Clearing the flag makes the next
        ''' GeomDraw subscribe again, and the counter restarts at 0 for the next command.
        ''' </summary>
        Public Sub EventHandler_CommandEnded(ByVal sender As Object, ByVal e As Bricscad.ApplicationServices.CommandEventArgs)
            RemoveHandler AcadDoc.CommandEnded, AddressOf EventHandler_CommandEnded
            pOOCEntRegenCounter = 0
            pEventHandlerSet_CommandEnded = False
        End Sub

        ''' <summary>
        ''' Draws kernel geometry into the drawing in one transaction. It runs one drawing pass for
        ''' mode 0 or 1, and two passes for mode 2.
        ''' </summary>
        Public Sub EventHandler_GeomDraw(ByVal MsgID As Kernel.OOCKernelMessage,
                                         ByVal GeomObjects As Kernel.TORTERIOArray,
                                         ByVal DrawDispRep As Integer)

            ' With Resume Next, a failing statement is skipped and execution continues. A drawing
            ' error therefore still reaches the transaction stop and the restore of
            ' AcadEventsActive.
            On Error Resume Next
            ' DrawDispRep  0 --> False
            '              1 --> True
            '              2 --> True + False
            If GeomObjects IsNot Nothing AndAlso GeomObjects.Count > 0 AndAlso GeomObjects.Item(0) IsNot Nothing Then

                ' The flag keeps CommandEnded subscribed only once, however many draw events
                ' arrive during one command.
                If pEventHandlerSet_CommandEnded = False Then
                    AddHandler AcadDoc.CommandEnded, AddressOf EventHandler_CommandEnded
                    pEventHandlerSet_CommandEnded = True
                End If

                Dim tID As Long
                If Kernel_BeforeStartFunction() = True Then
                    ' The last message ID is recorded before drawing, so the check after drawing
                    ' sees only errors logged by this draw.
                    tID = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                    Dim tTrans As Transaction
                    Dim tOOCRefsColl As Microsoft.VisualBasic.Collection
                    Dim tAcadEventsActive As Boolean = AcadEventsActive
                    ' Document events are switched off while drawing. The previous value is
                    ' restored after the transaction ends.
                    AcadEventsActive = False
                    Dim tTimeStart2 As Date = Now
                    tTrans = AcadDocDB_TransActionAdd(True)
                    If tTrans IsNot Nothing Then
                        ' Mode 2 first draws with pDispRepDraw False and then again with True.
                        ' Mode 0 draws once with False, and mode 1 once with True.
                        If DrawDispRep = 0 OrElse DrawDispRep = 2 Then
                            pDispRepDraw = False
                        Else
                            pDispRepDraw = True
                        End If
                        tTimeStart2 = Now

                        ' The running counter goes in and is then raised by the number of returned
                        ' references. For example, a first pass returning 3 and a second returning
                        ' 5 add 8 in mode 2.
                        tOOCRefsColl = OOCDrawObjects(tTrans, MsgID, GeomObjects, pOOCEntRegenCounter)
                        If tOOCRefsColl IsNot Nothing Then pOOCEntRegenCounter += tOOCRefsColl.Count

                        ' Only the first pass is added to pTimeDraw. pDispRepDraw is left True
                        ' afterwards whatever the mode.
                        pTimeDraw += (Now - tTimeStart2).TotalSeconds
                        pDispRepDraw = True
                        If DrawDispRep = 2 Then
                            tOOCRefsColl = OOCDrawObjects(tTrans, MsgID, GeomObjects, pOOCEntRegenCounter)
                            If tOOCRefsColl IsNot Nothing Then pOOCEntRegenCounter += tOOCRefsColl.Count
                        End If
                    End If
                    tTimeStart2 = Now
                    ' The stop call sits outside the transaction check, so it runs after either
                    ' outcome. Its duration goes into pTimeTransAction.
                    AcadDocDB_TransActionStop(tTrans, True, False)
                    pTimeTransAction += (Now - tTimeStart2).TotalSeconds

                    TORTERIOAcTools.DrawOrder_DoNow(Nothing, Nothing)
                    ' Clear empties the caller's array because it is the same object. Setting the
                    ' parameter to Nothing affects only this local reference.
                    GeomObjects.Clear()
                    GeomObjects = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    ' Restores the event state saved before drawing.
                    AcadEventsActive = tAcadEventsActive

                    ' If any message logged since tID is an error, a notice pointing to the error
                    ' log is sent, and tID is moved past those messages.
                    If TORTERIOMessaging.MessagesErrOccured(tID) = True Then
                        TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler in 'GeomDraw' aufgetreten, siehe FehlerLog", True, False, True)
                        tID = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                    End If
                End If
            End If
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Removes the drawing objects for each kernel geometry in one transaction, with document
        ''' events off. Resume Next lets the remaining removals and the restore still run if one
        ''' fails.
        ''' </summary>
        Public Sub EventHandler_GeomDelete(ByVal MsgID As Kernel.OOCKernelMessage,
                                           ByVal GeomObjects As Kernel.TORTERIOArray)

            On Error Resume Next

            If Kernel_BeforeStartFunction() = True Then

                Dim tAcadEventsActive As Boolean = AcadEventsActive
                AcadEventsActive = False
                If GeomObjects IsNot Nothing AndAlso GeomObjects.Count > 0 Then
                    Dim tTrans As Transaction = AcadDocDB_TransActionAdd(True)
                    If tTrans IsNot Nothing Then

                        Dim tDispRepIDColl As ObjectIdCollection
                        Dim tOOCGeomBase As Kernel.OOCGeom.OOCGeomBase

                        ' The IDs of objects carrying this EED application name are gathered once,
                        ' before the loop, and reused for every removal.
                        tDispRepIDColl = TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep")

                        For Each tOOCGeomBase In GeomObjects
                            '# Objekt löschen
                            OOCModify_Remove(tTrans, tOOCGeomBase.ExternalID, tDispRepIDColl, MsgID)
                        Next

                        AcadDocDB_TransActionStop(tTrans, True, False)
                    End If
                End If
                ' Restored whether or not anything was removed, because this line is outside the
                ' array check.
                AcadEventsActive = tAcadEventsActive
            End If
            On Error GoTo 0
        End Sub

#End Region

    End Class
End Namespace
