' Converts drawing entities into kernel vertex arrays and holds small helper types for the drawing
' code: annotation placement data, flagged points, line segments compared by direction, and a band
' object that builds offset curves around a base curve and sorts them into outlines and islands. A
' BandPolyObject is filled through Offset, which adds to whatever collection the caller passes as
' DestColl. getOutlinesAndIslands then reads fPolyOffsetsA and fPolyOffsetsB, and myDispose erases
' and releases everything, base curve included. The public members of the FDO link class only post
' a not-activated message and return Nothing or True.
Imports System.Runtime.InteropServices.Marshal

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TD_Mgd = Teigha.DatabaseServices
Imports TG = Teigha.Geometry

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Partial Public Class OOCDrawFunc

	''' <summary>
	''' Builds one vertex per defining point, choosing the source by entity type; the fourth
	''' constructor argument gets the rotation (block, text) and the fifth the bulge.
	''' </summary>
	Friend Shared Function getPointsFromEntity(ByRef Ent As Entity, ByVal Tolerance As Double) As OOCKernel.TORTERIOArray
		' Any failing call is skipped and the array built so far is returned, so a partly read
		' entity yields a partial array rather than an exception.
		On Error Resume Next
		Dim Pnts As New OOCKernel.TORTERIOArray
		Dim Pnt As Point3d
		If Ent IsNot Nothing Then
			If TypeOf Ent Is Polyline Then
				Dim Poly As Polyline = CType(Ent, Polyline)
				Dim NormalSign As Double = 1
				' A polyline whose normal points down has its arcs mirrored when seen from +Z, so
				' each bulge is negated to keep the arc direction in world view.
				If Poly.Normal.Z < 0 Then NormalSign = -1
				For i As Integer = 0 To Poly.NumberOfVertices - 1
					Pnt = Poly.GetPoint3dAt(i)
					Pnts.Add(New OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, 0, NormalSign * Poly.GetBulgeAt(i)))
					Pnt = Nothing
				Next
				' A closed polyline whose last vertex does not already lie on the first within
				' Tolerance gets the first vertex repeated, so consumers see an explicit closing
				' point; that point carries no bulge.
				If Poly.Closed AndAlso Poly.GetPoint3dAt(Poly.NumberOfVertices - 1).DistanceTo(Poly.GetPoint3dAt(0)) > Tolerance Then
					Pnt = Poly.GetPoint3dAt(0)
					Pnts.Add(New OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, 0))
				End If
			ElseIf TypeOf Ent Is Polyline2d Then
				' Old-style 2D polylines are read through their COM object, whose Coordinates is a
				' flat array of x,y,z triples.
				Dim AcPoly As BricscadDb.IAcadPolyline = CType(Ent.AcadObject, BricscadDb.IAcadPolyline)
				Dim Coords() As Double = CType(AcPoly.Coordinates, Double())
				Dim FirstPnt As New Point3d(Coords(0), Coords(1), Coords(2))
				Dim LastPnt As New Point3d(Coords(Coords.GetUpperBound(0) - 2), Coords(Coords.GetUpperBound(0) - 1), Coords(Coords.GetUpperBound(0) - 0))
				' Stepping by 3 maps each triple to its vertex index k/3, e.g. 9 values (upper
				' bound 8) give k = 0, 3, 6 and vertices 0, 1, 2.
				For k As Integer = 0 To Coords.GetUpperBound(0) Step 3
					' Clears the error state left by a previous iteration before asking for this
					' vertex's bulge.
					Err.Clear()
					Dim Bulge As Double = AcPoly.GetBulge(CInt(Int(k / 3)))
					Pnts.Add(New OOCGeomBaseXYZR(Coords(k), Coords(k + 1), Coords(k + 2), 0, Bulge))
				Next
				If AcPoly.Closed AndAlso FirstPnt.DistanceTo(LastPnt) > Tolerance Then
					Pnts.Add(New OOCGeomBaseXYZR(FirstPnt.X, FirstPnt.Y, FirstPnt.Z, 0))
				End If
			ElseIf TypeOf Ent Is Circle Then
				Dim Crv As Curve = CType(Ent, Curve)
				Dim AcCircle As BricscadDb.AcadCircle = CType(Ent.AcadObject, BricscadDb.AcadCircle)
				' A circle becomes start point, opposite point at half the end parameter, and
				' start point again, each with bulge 1, i.e. two half-circle arcs.
				Pnts.Add(New OOCGeomBaseXYZR(Crv.StartPoint.X, Crv.StartPoint.Y, Crv.StartPoint.Z, 0, 1))
				Pnts.Add(New OOCGeomBaseXYZR(Crv.GetPointAtParameter(Crv.EndParam * 0.5).X, Crv.GetPointAtParameter(Crv.EndParam * 0.5).Y, Crv.GetPointAtParameter(Crv.EndParam * 0.5).Z, 0, 1))
				Pnts.Add(New OOCGeomBaseXYZR(Crv.StartPoint.X, Crv.StartPoint.Y, Crv.StartPoint.Z, 0, 1))
			ElseIf TypeOf Ent Is BlockReference Then
				Dim InsPnt As Point3d = CType(Ent, BlockReference).Position
				Pnts.Add(New OOCGeomBaseXYZR(InsPnt.X, InsPnt.Y, InsPnt.Z, CType(Ent, BlockReference).Rotation))
			ElseIf TypeOf Ent Is DBText Then
				Dim Txt As DBText = CType(Ent, DBText)
				Dim TxtPnt As Point3d
				' Left, aligned and fitted text on the baseline is anchored at Position; every
				' other justification is anchored at AlignmentPoint.
				If Txt.VerticalMode = TextVerticalMode.TextBase AndAlso (Txt.HorizontalMode = TextHorizontalMode.TextLeft Or Txt.HorizontalMode = TextHorizontalMode.TextAlign Or Txt.HorizontalMode = TextHorizontalMode.TextFit) Then
					TxtPnt = Txt.Position
				Else
					TxtPnt = Txt.AlignmentPoint
				End If
				Pnts.Add(New OOCGeomBaseXYZR(TxtPnt.X, TxtPnt.Y, TxtPnt.Z, Txt.Rotation))
			Else
				' Any other entity falls back to its stretch points, and a closed curve gets its
				' first stretch point appended again to close the outline.
				Dim StretchPnts As New Point3dCollection
				Ent.GetStretchPoints(StretchPnts)
				If StretchPnts IsNot Nothing AndAlso StretchPnts.Count > 0 Then
					For Each Pnt In StretchPnts
						Pnts.Add(New OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, 0))
					Next
					If TypeOf Ent Is Curve AndAlso CType(Ent, Curve).Closed Then
						Pnt = StretchPnts(0)
						Pnts.Add(New OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, 0))
					End If
				End If
			End If
		End If
		getPointsFromEntity = Pnts
		On Error GoTo 0
	End Function


	''' <summary>
	''' Carries the context for placing one annotation: the kernel object, the annotation, its first
	''' vertex, the geometry info with its move offsets, the rotation and the position.
	''' </summary>
	Private Class AnnoBase
		Friend pKernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase
		Friend pAnnotation As OOCKernel.OOCGeom.OOCGeomAnnotation
		Friend pVert As OOCKernel.OOCGeom.OOCGeomBaseXYZR
		Friend pGeomInfo As OOCAcad.OOCGeomInfo
		Friend pMoveX As Double = 0
		Friend pMoveY As Double
		Friend pAnnoRot As Double
		Friend pAnnoPosGIS As Point3d
		Friend Sub New(KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, Anno As OOCKernel.OOCGeom.OOCGeomAnnotation, GeomInfo As OOCAcad.OOCGeomInfo, AnnoRot As Double, AnnoPosGIS As Point3d)
			pKernelGeomObj = KernelGeomObj
			pAnnotation = Anno
			' Takes the first entry of the annotation's vertex list, so an annotation without
			' vertices makes the constructor throw.
			pVert = CType(CType(pAnnotation.Vertizes, ArrayList)(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
			pGeomInfo = GeomInfo
			' The move offsets always come from GeomInfo, overriding the field initializer.
			pMoveX = GeomInfo.AnnoMoveX
			pMoveY = GeomInfo.AnnoMoveY
			pAnnoRot = AnnoRot
			pAnnoPosGIS = AnnoPosGIS
		End Sub
	End Class


	' Hilfsklasse mit öffentlichen Elementen, die bei Invalidierung des Points auch invalidiert werden
	Private Class PntVisibleStart
		Public Pnt As TG.Point3d
		Public VisibleStart As Boolean = False
		Public PolyStartIndex As Integer ' Koordinaten-Index in den Polylines im BAND, wo dieser Punkt liegt. Wird für tesselierte Kreise benutzt, die für Unterflur einen Start- und Endpunkt brauchen, aber nur zum Index 0.0
		Public PolyEndIndex As Integer ' wegen der Vertizes des Polylines
		''' <summary>
		''' PolyStartIndex and PolyEndIndex are not set here and stay 0 until a caller assigns them.
		''' </summary>
		Public Sub New(ByRef NewPnt As TG.Point3d, ByRef VisibleStartNow As Boolean)
			Pnt = NewPnt
			VisibleStart = VisibleStartNow
		End Sub
	End Class

	''' <summary>
	''' A straight segment between two points, used to compare directions of consecutive segments.
	''' </summary>
	Private Class LineSeg
		Private pPnt0 As Point3d
		Private pPnt1 As Point3d
		Friend Sub New(ByRef Pnt0 As Point3d, ByRef Pnt1 As Point3d)
			pPnt0 = Pnt0
			pPnt1 = Pnt1
		End Sub
		Friend Function Length() As Double
			Length = pPnt0.DistanceTo(pPnt1)
		End Function
		Friend Function Angle() As Double
			Angle = TORTERIOAcadConn.TORTERIOAcTools.getAngle(pPnt0, pPnt1)
		End Function
		''' <summary>
		''' Returns this angle minus Seg's angle plus pi, wrapped into 0 to 2pi, so two segments
		''' with the same direction give pi.
		''' </summary>
		Friend Function AngleDiff(Seg As LineSeg) As Double
			Dim sAngle As Double
			sAngle = Me.Angle - Seg.Angle + Math.PI
			Do While sAngle > (2 * Math.PI)
				sAngle = sAngle - (2 * Math.PI)
			Loop
			Do While sAngle < 0
				sAngle = sAngle + (2 * Math.PI)
			Loop
			AngleDiff = sAngle
		End Function
		''' <summary>
		''' Folds AngleDiff into 0 to pi and measures its distance from pi, giving the unsigned
		''' angle between directions: 0 and pi/2 give pi/2, while 0 and pi (reversed) give pi.
		''' </summary>
		Friend Function AngleDiff2(Seg As LineSeg) As Double
			Dim sAngle As Double
			sAngle = AngleDiff(Seg)
			If sAngle > Math.PI Then sAngle = 2 * Math.PI - sAngle

			AngleDiff2 = Math.Abs(Math.PI - sAngle)
		End Function

	End Class

	''' <summary>
	''' Beinhaltet eine Polylinie mit ihren Offsets. Zwei Polylinien werden z.B. verglichen in dem Vergleichsbänder aufgebaut werden.
	''' </summary>
	''' <remarks>
	''' Offsets können Multilinien sein (mit Inseln z.B. REAL_FLOORING). (die Offsets werden mit Offset/NumPolys argumentiert, also immer nur dann xxxx.Count = 1 wenn es nur EIN CLOSED Polyline gibt)
	''' Falls als Basis (fBasePoly) ein geschlossenes Polyline vorliegt, hat das Offset immer mindestens EINES
	''' Falls als Basis (fBasePoly) ein offenes Polyline vorliegt, so hat fPolyOffsetsA offsets ODER fPolyOffsetsB offsets.
	''' </remarks>
	Friend Class BandPolyObject
		Friend fOffsetsOK As Boolean = True
		Friend fBasePoly As Curve
		Friend fPolyOffsetsA As New DBObjectCollection 'Bei AXIS_MIDDLE enthält das Offset entweder die Oberseite des Bandes oder die Unterseite BEI keinem Bandtypen
		Friend fPolyOffsetsB As New DBObjectCollection 'Bei AXIS_MIDDLE enthält das Offset entweder die Unterseite des Bandes oder die Oberseite  BEI keinem Bandtypen
		Friend fPolyOffsetsSpecial As New DBObjectCollection 'Polylines die als Offset REIN NICHT passen (z.B. Betonsockel und der Thermoträger beim BauGB-Typ Unterflur (FLOORING_FLOOR))
		''' <summary>
		''' Both values are recorded by Offset for later reference, even when the offset fails.
		''' </summary>
		Friend pOffsetDist As Double = 0
		Friend pOffsetToOuterSign As Double = 1

		Friend Sub New(ByRef BasePoly As Curve)
			fBasePoly = BasePoly
		End Sub

		''' <summary>
		''' Erases every offset not yet disposed, ignoring Erase failures, then disposes it, the
		''' three collections and the base curve; fBasePoly must be set, and the object is unusable
		''' afterwards.
		''' </summary>
		Friend Sub myDispose()
			For Each tmpAcComp As DBObject In fPolyOffsetsA
				If Not tmpAcComp.IsDisposed Then
					Try
						tmpAcComp.Erase()
					Catch ex As System.Exception
					End Try
				End If
				tmpAcComp.Dispose()
			Next
			For Each tmpAcComp As DBObject In fPolyOffsetsB
				If Not tmpAcComp.IsDisposed Then
					Try
						tmpAcComp.Erase()
					Catch ex As System.Exception
					End Try
				End If
				tmpAcComp.Dispose()
			Next
			For Each tmpAcComp As DBObject In fPolyOffsetsSpecial
				If Not tmpAcComp.IsDisposed Then
					Try
						tmpAcComp.Erase()
					Catch ex As System.Exception
					End Try
				End If
				tmpAcComp.Dispose()
			Next
			fPolyOffsetsA.Dispose()
			fPolyOffsetsB.Dispose()
			fPolyOffsetsSpecial.Dispose()
			fBasePoly.Dispose()
			fBasePoly = Nothing
		End Sub

		''' <summary>
		''' Returns False when there is no base curve, offsetCurve returns Nothing or an exception
		''' occurs (then an error message is posted); a zero distance adds a clone of the base
		''' instead.
		''' </summary>
		Friend Function Offset(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal OffsetDist As Double, ByVal OffsetToOuterSign As Double, ByRef DestColl As DBObjectCollection) As Boolean
			Dim Offsets As DBObjectCollection

			Offset = True
			pOffsetDist = OffsetDist
			pOffsetToOuterSign = OffsetToOuterSign
			Try
				If Not fBasePoly Is Nothing Then
					If Math.Abs(OffsetDist) > 0 Then
						' OffsetToOuterSign flips the side, so the same positive distance can go
						' outward or inward.
						Offsets = TORTERIOAcadConn.TORTERIOAcPLine.offsetCurve(AcadDoc, fBasePoly, OffsetDist * OffsetToOuterSign)
						If Not Offsets Is Nothing Then
							' Several results can mean the offset split the curve at a gap: for a
							' closed base any open piece signals it, and for an open base more
							' than one piece always does.
							If Offsets.Count > 1 Then
								Dim fAcadDoc As BricscadApp.AcadDocument = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc)
								Dim OffsetsHasChanged As Boolean = False
								If fBasePoly.Closed Then
									For Each PolyOffset As Polyline In Offsets
										If Not (PolyOffset.Closed) Then
											OffsetsHasChanged = True
											Exit For
										End If
									Next
								Else
									OffsetsHasChanged = True
								End If
								If OffsetsHasChanged = True Then 'es ist ein offenes Polyline über; d.h. es wurde bei Verschneidung eine
									' Polyline LÜCKE gemacht. Abhilfe: OFFSETGAPTYPE auf XXX ändern und nochmal offset durchführen
									Dim OFFSETGAPTYPEvar As Integer = CInt(fAcadDoc.GetVariable("OFFSETGAPTYPE"))
									If OFFSETGAPTYPEvar = 0 Then
										fAcadDoc.SetVariable("OFFSETGAPTYPE", 1)
										Dim Offsets2 As DBObjectCollection = TORTERIOAcadConn.TORTERIOAcPLine.offsetCurve(AcadDoc, fBasePoly, OffsetDist * OffsetToOuterSign)
										If Not Offsets2 Is Nothing Then
											If Offsets2.Count < Offsets.Count Then
												For Each PolyOffset As DBObject In Offsets
													PolyOffset.Dispose()
												Next
												Offsets = Offsets2
											Else
												For Each PolyOffset As DBObject In Offsets2
													PolyOffset.Dispose()
												Next
											End If
										End If
										fAcadDoc.SetVariable("OFFSETGAPTYPE", 0)
									End If
								End If
							End If

							' DestColl is created here when the caller passed none.
							If DestColl Is Nothing Then DestColl = New DBObjectCollection
							' For an open base, closed pieces do not fit the band and go to
							' fPolyOffsetsSpecial; everything else goes to DestColl.
							For Each Poly As DBObject In Offsets
								If Not fBasePoly.Closed AndAlso CType(Poly, Curve).Closed = True Then
									fPolyOffsetsSpecial.Add(Poly)
								Else
									DestColl.Add(Poly)
								End If
							Next
						Else
							Offset = False
						End If
					Else
						If DestColl Is Nothing Then DestColl = New DBObjectCollection
						DestColl.Add(CType(fBasePoly.Clone, DBObject))
					End If
				Else
					Offset = False
				End If
			Catch ex As System.Exception
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Offset", CObj(ex), TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False)
				Offset = False
			End Try
		End Function

		''' <summary>
		''' Liefert die OutLines bzw. IsLands passend zum Band. Erfordert bereits vorhanden offsets
		''' </summary>
		''' <param name="OutLines">Hier gelangen die OutLines rein</param>
		''' <param name="IsLands">Hier gelangen die IsLands rein</param>
		''' <returns>True, wenn min. ein OutLine exitiert. False, wenn es kein OutLine hat (das bedeutet fOffsets.Count = 0 über)</returns>
		Friend Function getOutlinesAndIslands(ByRef OutLines As DBObjectCollection, ByRef IsLands As DBObjectCollection) As Boolean
			' OutLines and IsLands receive the instance's own collections, not copies, so
			' myDispose also releases what the caller got.
			Try
				If fBasePoly.Closed Then
					' For a closed base, the collection holding the single largest area is the
					' outline, e.g. max areas 50 in A and 20 in B make A the outline; on a tie B
					' wins.
					If getMaxArea(fPolyOffsetsA) > getMaxArea(fPolyOffsetsB) Then
						OutLines = fPolyOffsetsA
						IsLands = fPolyOffsetsB
					Else
						OutLines = fPolyOffsetsB
						IsLands = fPolyOffsetsA
					End If
				Else
					OutLines = fPolyOffsetsA
					IsLands = fPolyOffsetsB
				End If
				getOutlinesAndIslands = OutLines IsNot Nothing AndAlso OutLines.Count > 0
			Catch ex As System.Exception
				getOutlinesAndIslands = False
			End Try
		End Function

		''' <summary>
		''' Returns 0 for a Nothing or empty collection; each member must be a Curve.
		''' </summary>
		Private Function getMaxArea(Coll As DBObjectCollection) As Double
			getMaxArea = 0
			If Coll IsNot Nothing AndAlso Coll.Count > 0 Then
				For Each tmpPoly As Curve In Coll
					If tmpPoly.Area > getMaxArea Then getMaxArea = tmpPoly.Area
				Next
			End If
		End Function

	End Class

End Class
''' <summary>
''' Funktionen zum Feature Data Objects (IFDO)
''' </summary>
Public Class OOCFdoLink_internal
	Private Const FillTransparency As Integer = &HFF000000

	Public Shared Sub OOCFdoColorize()
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in OoC basierend auf BricsCAD (noch) nicht aktiviert")
	End Sub
	Public Shared Sub OOCFdoCompare()
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in basierend auf BricsCAD (noch) nicht aktiviert")
	End Sub
	Public Shared Sub OOCFdoGeomImport()
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in basierend auf BricsCAD (noch) nicht aktiviert")
	End Sub
	''' <summary>
	''' Upper-cases both names, drops a trailing .SHP and, when a backslash occurs, reduces the name
	''' with TORTERIO_StringPart at index -1 before comparing, so "roads.shp" and "ROADS" both
	''' become "ROADS" and match.
	''' </summary>
	Private Shared Function compareShapeFileName(FDOShapeName As String, OOCConfigShapeName As String) As Boolean
		Dim sFile1 As String
		sFile1 = FDOShapeName.ToUpper
		If sFile1.EndsWith(".SHP") Then sFile1 = Left(sFile1, sFile1.Length - 4)
		If sFile1.IndexOf("\") >= 0 Then sFile1 = TORTERIOString.TORTERIO_StringPart(sFile1, -1, "\")
		Dim sFile2 As String
		sFile2 = OOCConfigShapeName.ToUpper
		If sFile2.EndsWith(".SHP") Then sFile2 = Left(sFile2, sFile2.Length - 4)
		If sFile2.IndexOf("\") >= 0 Then sFile2 = TORTERIOString.TORTERIO_StringPart(sFile2, -1, "\")
		compareShapeFileName = sFile1 = sFile2
	End Function

	''' <summary>
	''' Only posts the not-activated message and returns Nothing.
	''' </summary>
	Public Shared Function getFdoObjects(ByRef AcadDoc As Bricscad.ApplicationServices.Document, MsgStr As String, SingleEntOnly As Boolean) As Object
		getFdoObjects = Nothing
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in basierend auf BricsCAD (noch) nicht aktiviert")
		Return getFdoObjects
	End Function

	''' <summary>
	''' Wandelt FdoGeometrien in Acad-Geometrien um
	''' </summary>
	Public Shared Function convertFdoGeomToAcadGeom(ByRef TORTERIOFdoSelSet As Object, ByVal GeomType As Integer, ByVal Tolerance As Double) As DBObjectCollection
		convertFdoGeomToAcadGeom = Nothing
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in basierend auf BricsCAD (noch) nicht aktiviert")
		Return convertFdoGeomToAcadGeom
	End Function

	''' <summary>
	''' Posts the not-activated message and returns Nothing.
	''' </summary>
	Public Shared Function convertFdoPolygonToAcadPolylines(ByRef TORTERIOFdoSelSet As Object, ByVal Tolerance As Double) As Collection
		convertFdoPolygonToAcadPolylines = Nothing
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in basierend auf BricsCAD (noch) nicht aktiviert")
		convertFdoPolygonToAcadPolylines = Nothing
	End Function


	''' <summary>
	''' liest die FDO-Objekte als Struktur in ein Dataset.
	''' </summary>
	Public Shared Function getFdoStructure_as_Dataset(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal AddOOCFields As Boolean, ByRef ShpsSelected As Collection) As Data.DataSet
		getFdoStructure_as_Dataset = Nothing
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in basierend auf BricsCAD (noch) nicht aktiviert")
		Return getFdoStructure_as_Dataset
	End Function

	''' <summary>
	''' Posts the not-activated message yet returns True, so callers checking the result see
	''' success.
	''' </summary>
	Public Shared Function writeEntsToFDO(ByRef Table As Data.DataTable) As Boolean
		writeEntsToFDO = True
		TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in basierend auf BricsCAD (noch) nicht aktiviert")
		Return writeEntsToFDO
	End Function

End Class
