' Imports shape and FDO geometry into the active drawing and passes the evaluated objects on to
' the kernel, and also turns drawing entities into point arrays. OOCExchange_ShapeImportFromFDO
' locks the document and switches off the kernel's drawing events. It runs the exchange import and
' evaluates either the returned entity ids or, if there are none, the returned transfer dataset.
' It then hands the result to transferEntsToKernel, and restores the event flag and releases the
' lock at the end. getImportDrawFunc picks a draw function for one data row by display
' representation, shape file name and a formula result; isShapeFileNameOK does the name test.
' Shape export only prints a message.
Option Explicit On
Option Strict On

Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows

Imports OOCAcad = TORTERIO.OOC.OOCAcad
Imports OOCKernelNS = TORTERIO.OOC.OOCKernel
Imports OOCConfig = TORTERIO.OOC.OOCConfig
Imports OOCExChange = TORTERIO.OOC.OOCExChange.WinExChange
Imports MyAcad = _TORTERIOAcadFollowLine10


Partial Public Class OOCDocCommands

#Region "Shape Import"

  ''' <summary>
  ''' Returns the first draw function found, scanning objects in collection order and their draw
  ''' functions in order. It returns Nothing when nothing matches or when every candidate fails.
  ''' GeomDataRow is only read here, to fill the formula variables.
  ''' </summary>
  Friend Shared Function getImportDrawFunc(ByRef GeomDataRow As System.Data.DataRow, ByVal ShpName As String, ByVal ImportDispRepName As String, ByVal KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByVal ShpImportEvalMode As Integer) As OOCConfig.OOCConfigData.OOCObjectDrawFunc
    ' liefert die Import DrawFunc Beschreibung aufgrund der EntityVom Type 'shp_<DispRepName>'

    Dim FoundDrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc = Nothing

    ' The configuration comes from the kernel document passed in. The import sub itself uses the
    ' global OOC_UiMain configuration.
    Dim OOCConfigData As OOCConfig.OOCConfigData = KernelConnDoc.pOOCConfigData
    For Each tOOCObj As OOCConfig.OOCConfigData.OOCObject In OOCConfigData.OOCObjectColl
      If tOOCObj.OOCDrawFuncColl(False) IsNot Nothing AndAlso tOOCObj.OOCDrawFuncColl(False).Count > 0 Then
        ' Das Objekt kann über die Variable 'shp_DispRepName' vom Importierenden Polylayer zugeordnet werden.
        For Each tDrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc In tOOCObj.OOCDrawFuncColl(False)
          ' Under the default binary compare this is an exact, case-sensitive name match, so
          ' "Import" and "IMPORT" are different representations.
          If tDrawFunc.OOCDispRep.Name = ImportDispRepName Then
            ' Der DispRep muß zum aktuellen Import gehören!
            Try
              With tDrawFunc.OOCDrawFuncPropsA
                ' A draw function with an empty or missing object-id formula can never be chosen,
                ' even if its representation and file name match.
                If .ShpIn_ObjectIdEval IsNot Nothing AndAlso .ShpIn_ObjectIdEval.Length > 0 Then
                  ' Sollte eine Zuweisung sein, welche die Eindeutigkeit für die Shp-Entity Zuordnung prüft.

                  If isShapeFileNameOK(ShpName, .ShpExchange_ShapeFileName) Then
                    ' Der Eval hat eine Bedingung, in der Regel wird hier auf Shape-Type, -Label, -Layer geprüft!
                    Dim EvalStr = OOCExChange.ExChangeMain.FormulaReplaceVariables(GeomDataRow, .ShpIn_ObjectIdEval)
                    ' The row's values are put into the formula first; the evaluation mode comes
                    ' from the caller, which reads it from user settings.
                    Dim EvalRes = OOCExChange.ExChangeMain.FormulaEval(EvalStr, ShpImportEvalMode)
                    Dim EvalBooleanRes = False
                    If EvalRes IsNot Nothing Then
                      ' An error is found by looking for the text "SYNTAXERROR" anywhere in the
                      ' result, in any letter case.
                      If EvalRes.ToString().ToUpper().Contains("SYNTAXERROR") Then
                        ' bei dieser Auswertung ist ein Fehler unterlaufen
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der DispRep für Shp-Import. Fehler: " & EvalRes.ToString(), Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Default, False, Nothing)
                        ' Clearing the result here does not end the search; the loop goes on to
                        ' the next draw function.
                        FoundDrawFunc = Nothing
                      Else
                        ' TryParse accepts only "True" or "False", in any case, and leaves False
                        ' on anything else. A formula result of "1" or "yes" therefore does not
                        ' select the draw function.
                        Boolean.TryParse(EvalRes.ToString(), EvalBooleanRes)
                        ' Exit For leaves only the inner loop over draw functions; the check below
                        ' then also ends the outer loop over objects.
                        If EvalBooleanRes Then
                          ' den gefunden Df übernehmen
                          FoundDrawFunc = tDrawFunc : Exit For
                        End If
                      End If
                    Else
                      ' bei dieser Auswertung ist ein Fehler unterlaufen
                      TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der DispRep für Shp-Import. Fehler: " & Convert.ToString(EvalRes), Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Default, False, Nothing)
                      FoundDrawFunc = Nothing
                    End If
                  End If
                End If
              End With

            Catch ex As Exception
              ' An exception for one draw function is logged and the search goes on with the next
              ' one.
              TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der DispRep für Shp-Import.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Default, False, Nothing)
              FoundDrawFunc = Nothing
            End Try
          End If
        Next
      End If

      If FoundDrawFunc IsNot Nothing Then
        Exit For
      End If
    Next
    Return FoundDrawFunc

  End Function

  ''' <summary>
  ''' Returns False for an empty entity name. With an empty config name, any non-empty entity name
  ''' matches. Both names are upper-cased and given ".SHP" if it is missing, so "roads" matches
  ''' "Roads.shp".
  ''' </summary>
  Private Shared Function isShapeFileNameOK(ByVal EntShapeName As String, ByVal ConfigShapeName As String) As Boolean
    Dim res = False

    If EntShapeName IsNot Nothing AndAlso EntShapeName.Length > 0 Then
      Dim realShpName As String = EntShapeName.ToUpper()
      If Not realShpName.EndsWith(".SHP") Then
        realShpName &= ".SHP"
      End If

      If ConfigShapeName Is Nothing OrElse ConfigShapeName.Length = 0 Then
        res = True
      Else
        Dim cfgShpName As String = ConfigShapeName.ToUpper()
        If Not cfgShpName.EndsWith(".SHP") Then
          cfgShpName &= ".SHP"
        End If
        ' With a "?" or "*", the config name becomes a Like pattern. For example, "str*" becomes
        ' "STR*.SHP" and matches "STRASSE.SHP"; without wildcards, only the exact upper-cased name
        ' matches.
        If cfgShpName.IndexOfAny(New Char() {"?"c, "*"c}) >= 0 Then
          res = realShpName Like cfgShpName
        Else
          res = realShpName = cfgShpName
        End If
      End If
    End If

    Return res

  End Function


  Public Shared Sub OOCExchange_ShapeImportFromFDO()
    ' importiert FDO Inhalte von allen PolyLayern, die eine entsprechende ShpImportFunc in den Zeichnungs Blöcken definiert haben

    Dim acDoc As Bricscad.ApplicationServices.Document = AcadDoc
    ' The document lock is held for the whole import and released only in the Finally block.
    Dim acDocLck As Bricscad.ApplicationServices.DocumentLock = Nothing
    Dim KernelDoc As OOCAcad.OOCKernelConnDoc = Nothing
    ' Holds the kernel's earlier event setting so that it can be put back after the import.
    Dim AcadEventsDoc As Boolean = True

    ' One evaluation mode from the user settings is used for both evaluation paths below.
    Dim EvalMode = My.Settings.OOCExchange_SHPImportEvalMode

    Try
      KernelDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
      acDocLck = acDoc.LockDocument() ' ab hier wird das Dokument gesperrt!

      AcadEventsDoc = KernelDoc.AcadEventsActive
      ' Kernel event handling stays off while the import changes the drawing; the Finally block
      ' turns it back on.
      KernelDoc.AcadEventsActive = False

      Dim GDBTransTable As System.Data.DataSet = Nothing
      ' The dataset variable is handed to the import so it can be filled. It is read only when no
      ' entity ids come back.
      Dim ids() As Teigha.DatabaseServices.ObjectId = OOCExChange.ExChangeMain.ShpImport(acDoc, OOCAcad.OOC_UiMain.OOCConfigData.OOCDispRepColl, GDBTransTable)

      ' GetUpperBound(0) >= 0 means the array has at least one entity id.
      If ids IsNot Nothing AndAlso ids.GetUpperBound(0) >= 0 Then

        ' die Geometrien aus der Zeichnung mit evaluierten FDO-Daten kombinieren.
        Dim RsltDataSet As System.Data.DataSet = OOCExChange.ExChangeMain.evalGeomToOOCObject(KernelDoc.OOCKernel,
                                                                                              acDoc,
                                                                                              ids,
                                                                                              OOCAcad.OOC_UiMain.OOCConfigData,
                                                                                              OOCExChange.ExChangeMain.ImportConfigName,
                                                                                              OOCExChange.ExChangeMain.LayerNameSuffix_Err, EvalMode)
        ' Only a result dataset with at least one table is passed on to the kernel.
        If RsltDataSet IsNot Nothing AndAlso RsltDataSet.Tables IsNot Nothing AndAlso RsltDataSet.Tables.Count > 0 Then

          ' The Boolean result of the transfer leads to no further step here.
          If transferEntsToKernel(acDoc, KernelDoc, OOCAcad.OOC_UiMain.OOCConfigData, RsltDataSet, EvalMode) Then
          End If

        End If

      ElseIf GDBTransTable IsNot Nothing AndAlso GDBTransTable.Tables IsNot Nothing AndAlso GDBTransTable.Tables.Count > 0 Then

        ' This overload evaluates the transfer dataset itself and reports success, and the
        ' transfer runs only when it returns True. If there are neither ids nor dataset tables,
        ' the import does nothing.
        If OOCExChange.ExChangeMain.evalGeomToOOCObject(KernelDoc.OOCKernel,
                                                        acDoc,
                                                        GDBTransTable,
                                                        OOCAcad.OOC_UiMain.OOCConfigData,
                                                        OOCExChange.ExChangeMain.ImportConfigName,
                                                        OOCExChange.ExChangeMain.LayerNameSuffix_Err, EvalMode) Then

          If transferEntsToKernel(acDoc, KernelDoc, OOCAcad.OOC_UiMain.OOCConfigData, GDBTransTable, EvalMode) Then
          End If

        End If

      End If

    Catch ex As System.Exception
      ' Errors are logged and not rethrown, so the command always ends normally.
      TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Shp-Import.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Default, False, Nothing)

    Finally
      ' Runs on success and on failure, so the kernel's event setting is put back in both cases.
      KernelDoc.AcadEventsActive = AcadEventsDoc

      If acDocLck IsNot Nothing Then
        ' Disposing the DocumentLock releases the lock taken above.
        acDocLck.Dispose()
        acDocLck = Nothing
      End If

    End Try

  End Sub


  ''' <summary>
  ''' Under On Error Resume Next a failing statement is skipped, so the result can be partial. A
  ''' Nothing entity gives an empty array. Each point carries X, Y, Z and a rotation, and polyline
  ''' and circle points also carry a bulge.
  ''' </summary>
  Private Shared Function getPointsFromEntity(ByRef Ent As Teigha.DatabaseServices.Entity, ByVal Tolerance As Double, Optional PointRot As Double = 0.0) As OOCKernelNS.TORTERIOArray
    ' bereitet die Entity als PointArray auf
    On Error Resume Next

    Dim res As New OOCKernelNS.TORTERIOArray

    Dim PLine As Teigha.DatabaseServices.Polyline
    Dim pnt0 As Teigha.Geometry.Point3d
    Dim PointCreate As Boolean

    If Ent IsNot Nothing Then
      If TypeOf Ent Is Teigha.DatabaseServices.Polyline Then
        ' -------------------------------------------
        ' Polyline (existiert seid ARX R13 (z.B.:LT2000))
        PLine = CType(Ent, Teigha.DatabaseServices.Polyline)
        Dim bulgeSign = 1.0
        ' When the polyline's normal points down, the bulge sign is flipped so that arc direction
        ' is stated as seen from positive Z.
        If (PLine.Normal.Z < 0.0) Then bulgeSign = -1
        For i As Integer = 0 To PLine.NumberOfVertices - 1
          pnt0 = PLine.GetPoint3dAt(i)
          res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(pnt0.X, pnt0.Y, pnt0.Z, 0, bulgeSign * PLine.GetBulgeAt(i)))
          pnt0 = Nothing
        Next
        ' A closed polyline gets its start point added again only if the last vertex is more than
        ' Tolerance away from it. For example, with Tolerance 0.001 and a gap of 0.5, a point is
        ' added. The added closing point carries no bulge.
        PointCreate = If(PLine.Closed, PLine.GetPoint3dAt(PLine.NumberOfVertices - 1).DistanceTo(PLine.GetPoint3dAt(0)) > Tolerance, False)
        If PointCreate Then
          pnt0 = PLine.GetPoint3dAt(0)
          res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(pnt0.X, pnt0.Y, pnt0.Z, 0))
        End If

      ElseIf TypeOf Ent Is Teigha.DatabaseServices.Polyline2d Then
        ' -------------------------------------------
        ' Polyline Typ 2d und 3d (3d almost work!)

        Dim PL = CType(CType(Ent, Teigha.DatabaseServices.DBObject).AcadObject, BricscadDb.IAcadPolyline)
        ' Coordinates is a flat list of X, Y, Z triples, so the end point is made from the last
        ' three values.
        Dim pnts = CType(PL.Coordinates, Double())
        Dim start_pnt As New Teigha.Geometry.Point3d(pnts(0), pnts(1), pnts(2))
        Dim end_pnt As New Teigha.Geometry.Point3d(pnts(pnts.GetUpperBound(0) - 2), pnts(pnts.GetUpperBound(0) - 1), pnts(pnts.GetUpperBound(0) - 0))

        For i = 0 To pnts.GetUpperBound(0) Step 3
          Dim bulgeCor As Double

          Err.Clear()     ' Objekt 'Line' besitzt kein Bulge => Fehler Reset!
          ' The vertex index is the coordinate index divided by three: i = 6 gives vertex 2.
          bulgeCor = PL.GetBulge(CType(Int(i / 3), Integer))
          res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(pnts(i), pnts(i + 1), pnts(i + 2), 0, bulgeCor))
        Next
        PointCreate = If(PL.Closed, start_pnt.DistanceTo(end_pnt) > Tolerance, False)
        If PointCreate Then
          res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(start_pnt.X, start_pnt.Y, start_pnt.Z, 0))
        End If

      ElseIf TypeOf Ent Is Teigha.DatabaseServices.Circle Then
        ' -------------------------------------------
        ' Es ist ein Kreis

        'http://forum.bricsys.com/discussion/comment/13611
        'User Response for: How could I get points from a circle?

        'Look at IBRXIntegrationImpl.cs file in samples\integration\automation\managed\ and
        'GetGeometryInfo( ) function.

        Dim circ = CType(Ent, Teigha.DatabaseServices.Curve)
        Dim acCirc = CType(CType(Ent, Teigha.DatabaseServices.DBObject).AcadObject, BricscadDb.AcadCircle)

        ' The circle becomes start point, opposite point and start point again, each with bulge
        ' 1.0. Since a bulge of 1 describes a half circle, the two segments together form the full
        ' circle.
        res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(circ.StartPoint.X, circ.StartPoint.Y, circ.StartPoint.Z, 0, 1.0))
        res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(circ.GetPointAtParameter(circ.EndParam * 0.5).X, circ.GetPointAtParameter(circ.EndParam * 0.5).Y, circ.GetPointAtParameter(circ.EndParam * 0.5).Z, 0, 1.0))
        res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(circ.StartPoint.X, circ.StartPoint.Y, circ.StartPoint.Z, 0, 1.0))

      ElseIf TypeOf Ent Is Teigha.DatabaseServices.BlockReference Then
        ' -------------------------------------------
        ' Es ist ein Block

        ' der Punkt des Block-Anker liefern
        With CType(Ent, Teigha.DatabaseServices.BlockReference)
          Dim BlkPos = .Position
          ' A block gives a single point at its insertion position, with the block rotation as the
          ' point's rotation.
          res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(BlkPos.X, BlkPos.Y, BlkPos.Z, CType(Ent, Teigha.DatabaseServices.BlockReference).Rotation))
        End With

      ElseIf TypeOf Ent Is Teigha.DatabaseServices.DBText Then
        ' -------------------------------------------
        ' DBText

        ' ein Symbol wurde als DBText abgelegt!
        With CType(Ent, Teigha.DatabaseServices.DBText)
          Dim TxtInstPoint As Teigha.Geometry.Point3d
          ' Text on the baseline with left, aligned or fit justification is placed at Position.
          ' All other justifications are placed at AlignmentPoint.
          If (.VerticalMode = Teigha.DatabaseServices.TextVerticalMode.TextBase) AndAlso ((.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextLeft) Or (.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextAlign) Or (.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextFit)) Then
            TxtInstPoint = .Position
          Else
            TxtInstPoint = .AlignmentPoint
          End If
          res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(TxtInstPoint.X, TxtInstPoint.Y, TxtInstPoint.Z, .Rotation))
        End With

      Else
        ' -------------------------------------------
        ' Über GetStretchPoints werden die Veränderungspunkte ausgelesen!
        Dim pntCol As New Teigha.Geometry.Point3dCollection
        ' For other entity types the stretch points are used, and each point gets the PointRot
        ' passed in.
        Ent.GetStretchPoints(pntCol)

        If pntCol IsNot Nothing AndAlso pntCol.Count > 0 Then
          For Each pnt0 In pntCol
            res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(pnt0.X, pnt0.Y, pnt0.Z, PointRot))
          Next

          If TypeOf Ent Is Teigha.DatabaseServices.Curve Then
            With CType(Ent, Teigha.DatabaseServices.Curve)
              ' bei geschlossenen Entitäten wird der Anfangspunkt wieder angefügt
              If .Closed Then
                ' Closed curves get their first stretch point added again. Unlike the polyline
                ' branches, there is no tolerance check here.
                res.Add(New OOCKernelNS.OOCGeom.OOCGeomBaseXYZR(pntCol(0).X, pntCol(0).Y, pntCol(0).Z, 0))
              End If
            End With
          End If

        End If
      End If

    End If

    ' Assigning to the function name sets the return value, and error trapping is switched off
    ' again afterwards.
    getPointsFromEntity = res
    On Error GoTo 0

  End Function


#End Region


#Region "Shape Export (entfällt vorerst)"

  ''' <summary>
  ''' Export only sends a not-implemented message to the command line and writes no data.
  ''' </summary>
  Public Shared Sub OOCExchange_ShapeExport()
    ' exportiert Daten in ein Shape, sofern der Polylayer eine entsprechende ShpExportFunc definiert

    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Function in OoC basierend auf BricsCAD (noch) nicht implementiert.", True, False, True)

  End Sub

#End Region


End Class
