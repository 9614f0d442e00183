' Exports the objects of the active drawing's kernel themes into shapefiles that are created from
' template files. The command checks for an active document and kernel document, then asks in a
' dialog for source and destination folders, shapefile names, dissolve options, a display
' representation and a scale filter, and optionally asks for manual attribute values.
' prepareFilesISHSHP copies the template SHP/SHX/DBF sets into the destination and loads each set
' as a dataset keyed by its upper-case name. exportToISHSHP fills those datasets from the themes
' whose draw functions belong to the chosen representation. The command then saves every dataset
' and finally copies the .PRJ files again; a single Boolean flag carries success from step to
' step, so any failure skips all later steps.
#If TRUE Then

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices

Imports System.Collections.ObjectModel

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOGisGeom
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools

Imports System.IO

Imports TORTERIO.OOC.OOCAcad


Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Runs the export command from start to end. Each stage runs only while pr is still True. Most
    ''' failing stages post a message, but cancelling a dialog or failing the representation lookup
    ''' ends the command silently.
    ''' </summary>
    Public Shared Sub OOCExchange_ShapeExportToISHSHP()

        Dim pr As Boolean = True
        Dim AcadDoc As Bricscad.ApplicationServices.Document = Nothing
        Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = Nothing
        If pr Then
            ' Without an open drawing there is no database to read handles from, so the command
            ' stops here.
            AcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            pr = Not AcadDoc Is Nothing
            If Not pr Then MessageAdd2("Kein aktives Dokument (keine aktive Zeichnung)", Nothing, MsgTypes.All, False, Nothing)
        End If

        If pr Then
            ' The kernel document supplies the themes, the configuration and the formula
            ' evaluation used later, so it must exist before the dialog is shown.
            KernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            pr = Not KernelConnDoc Is Nothing
            If Not pr Then MessageAdd2("Kein aktiver OOC-Kern (AutoCAD neu starten)", Nothing, MsgTypes.All, False, Nothing)
        End If

        ' These defaults are always replaced by the dialog values, because every later stage needs
        ' pr to be True, and pr stays True only when the dialog returned OK and checkSettings
        ' passed.
        Dim SourceFolder As String = ""
        Dim DestFolder As String = ""
        Dim OverWrite As Boolean = False
        Dim ShpNames As List(Of String) = Nothing
        Dim DissolveBeforeExport As Boolean = False
        Dim DissolveIslandsBeforeExport As Boolean = True
        Dim DispRepName As String = ""
        Dim ExportScaleFilter As Integer = 0

        If pr Then
            Dim F_ExchangeShapeTORTERIO As New F_Exchange_ShapeTORTERIO
            ' The dialog gets the representation collection from the UI configuration. The lookup
            ' further down searches the kernel document's configuration by name instead.
            F_ExchangeShapeTORTERIO.setOOCConfig(OOCAcad.OOC_UiMain.OOCConfigData.OOCDispRepColl)
            If Bricscad.ApplicationServices.Application.ShowModalDialog(F_ExchangeShapeTORTERIO) = System.Windows.Forms.DialogResult.OK Then
                ' checkSettings(True) validates the entered values. If it returns False, pr
                ' becomes False and no message is posted here.
                If F_ExchangeShapeTORTERIO.checkSettings(True) Then
                    SourceFolder = F_ExchangeShapeTORTERIO.SourceDir
                    DestFolder = F_ExchangeShapeTORTERIO.DestDir
                    OverWrite = F_ExchangeShapeTORTERIO.OverwriteExistingFiles
                    ShpNames = F_ExchangeShapeTORTERIO.ShpNames
                    DissolveBeforeExport = F_ExchangeShapeTORTERIO.DissolveBeforeExport
                    DissolveIslandsBeforeExport = F_ExchangeShapeTORTERIO.DissolveIslandsBeforeExport
                    DispRepName = F_ExchangeShapeTORTERIO.DispRepName
                    ExportScaleFilter = F_ExchangeShapeTORTERIO.ExportScaleFilter
                Else
                    pr = False
                End If
            Else
                pr = False
            End If
            ' The form is disposed on both the OK path and the cancel path, after all of its
            ' values have been copied into locals.
            F_ExchangeShapeTORTERIO.Dispose()
        End If

        Dim OOCExportDispRep As OOCConfig.OOCConfigData.OOCDispRep = Nothing


        If pr Then
            ' The match is by name and ignores case, and the first match wins; for example, 'plan'
            ' selects a representation named 'PLAN'. If nothing matches, pr becomes False without
            ' a message.
            For Each dispRep As OOCConfig.OOCConfigData.OOCDispRep In KernelConnDoc.pOOCConfigData.OOCDispRepColl
                If dispRep.Name.ToUpper = DispRepName.ToUpper Then
                    OOCExportDispRep = dispRep
                    Exit For
                End If
            Next
            pr = Not OOCExportDispRep Is Nothing
        End If

        Dim ManualAttributeDef As TORTERIOTypeDesc = Nothing
        ' A False result stops the command. A True result that leaves ManualAttributeDef as
        ' Nothing means there are no manual inputs, so the attribute dialog is skipped.
        If pr Then pr = ExChangeMain.getManualInputAttributDefinitions(KernelConnDoc.pOOCConfigData.OOCObjectColl, OOCExportDispRep, ManualAttributeDef)

        If pr AndAlso Not ManualAttributeDef Is Nothing Then

            ' The edited definitions are read back even after a cancel, but in that case pr is
            ' False, so they are never used.
            Dim F_Attrib As New F_OOCAttributes
            F_Attrib.setLocation(Bricscad.ApplicationServices.Application.MainWindow)
            F_Attrib.ManualAttributes = ManualAttributeDef
            F_Attrib.ShowAsFilter = False
            F_Attrib.ShowDialog()
            ManualAttributeDef = F_Attrib.ManualAttributes
            pr = F_Attrib.ButtonPressed_OK
            F_Attrib.Dispose()
            If Not pr Then
            End If
        End If

        Dim ShpGisDsList As Dictionary(Of String, TORTERIO.TORTERIOGisDataset) = Nothing
        If pr Then
            ' The call returns an empty dictionary when validation fails, so the Count check
            ' covers that case as well as the case where no template set loaded.
            ShpGisDsList = prepareFilesISHSHP(SourceFolder, DestFolder, ShpNames, OverWrite)
            If Not ShpGisDsList Is Nothing AndAlso ShpGisDsList.Count > 0 Then
            Else
                pr = False
                MessageAdd2("Fehler bei Erstellen der Ziel-SHP's aus den Vorlagen.", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If

        ' ####################################################
        If pr Then
            ' The datasets filled here are only held in memory; nothing reaches disk until the
            ' save loop below.
            If exportToISHSHP(AcadDoc, KernelConnDoc, OOCExportDispRep, ShpGisDsList, DissolveBeforeExport, DissolveIslandsBeforeExport, ExportScaleFilter, ManualAttributeDef) Then
            Else
                pr = False
                MessageAdd2("Fehler bei Exportieren der Daten in SHP's.", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If

        If pr Then
            ' A failed save sets pr to False but does not stop the loop, so the remaining datasets
            ' are still saved. Any single failure does skip the final .PRJ copy.
            For Each gisDs As TORTERIOGisDataset In ShpGisDsList.Values
                ' The file name comes from the dataset's own Name, not from the dictionary key,
                ' plus ".SHP".
                Dim ShpFile As String = My.Computer.FileSystem.CombinePath(DestFolder, gisDs.Name & ".SHP")

                If Not gisDs.saveDatasetToSHP(ShpFile,
                          True, False, False, True, "") Then
                    pr = False
                    MessageAdd2("Fehler bei Speichern von '" & ShpFile & "'", Nothing, MsgTypes.All, False, Nothing)
                End If

            Next
        End If

        ' The second pass with PRJonly copies only the .PRJ template files over the destination,
        ' and it does so whatever the overwrite setting is. Its returned dictionary is discarded.
        If pr Then prepareFilesISHSHP(SourceFolder, DestFolder, ShpNames, OverWrite, True)

    End Sub

    ''' <summary>
    ''' Validates the folders, copies each named template set into the destination and loads the
    ''' copied .SHP as a dataset. The result is keyed by the upper-case shape name. When any folder
    ''' check fails, the result is an empty dictionary, never Nothing. Names that are skipped or
    ''' that fail are simply left out, so the result can be partial.
    ''' </summary>
    Private Shared Function prepareFilesISHSHP(ByVal SourceFolder As String, ByVal DestFolder As String, ByRef ShpNames As List(Of String), ByVal OverWrite As Boolean, Optional ByVal PRJonly As Boolean = False) As Dictionary(Of String, TORTERIO.TORTERIOGisDataset)

        Dim ret As New Dictionary(Of String, TORTERIO.TORTERIOGisDataset)
        Dim pr As Boolean = True
        'import files from source to destination
        If pr Then
            ' An empty or blank source path, or a folder that does not exist, is reported with the
            ' same message.
            If String.IsNullOrEmpty(SourceFolder.Trim) OrElse Not My.Computer.FileSystem.DirectoryExists(SourceFolder) Then
                MessageAdd2("Kein Quellverzeichnis angegeben", Nothing, MsgTypes.All, False, Nothing)
                pr = False
            End If
        End If

        Dim shpFiles As ReadOnlyCollection(Of String) = Nothing
        If pr Then
            ' This check only needs at least one .SHP file at the top level of the source folder;
            ' the named sets are checked one by one below.
            shpFiles = My.Computer.FileSystem.GetFiles(SourceFolder.Trim, FileIO.SearchOption.SearchTopLevelOnly, "*.SHP")
            If shpFiles Is Nothing OrElse shpFiles.Count <= 0 Then
                MessageAdd2("Kein SHP-Dateien in Quellverzeichnis vorhanden", Nothing, MsgTypes.All, False, Nothing)
                pr = False
            End If
        End If

        If pr Then
            ' Unlike the source folder, the destination is not trimmed, so only an empty string is
            ' rejected here.
            If String.IsNullOrEmpty(DestFolder) Then
                MessageAdd2("Kein Zielverzeichnis angegeben", Nothing, MsgTypes.All, False, Nothing)
                pr = False
            End If
        End If

        If pr Then
            ' The second DirectoryExists check reports the case where CreateDirectory returned
            ' without an exception but the folder is still missing.
            If Not My.Computer.FileSystem.DirectoryExists(DestFolder) Then
                Try
                    My.Computer.FileSystem.CreateDirectory(DestFolder)
                Catch ex As Exception
                    MessageAdd2("Fehler bein Anlegen des Zielverzeichnisses (1).", ex, MsgTypes.All, False, Nothing)
                    pr = False
                End Try
            End If
            If pr Then
                If Not My.Computer.FileSystem.DirectoryExists(DestFolder) Then
                    MessageAdd2("Fehler bein Anlegen des Zielverzeichnisses (2).", Nothing, MsgTypes.All, False, Nothing)
                    pr = False
                End If
            End If

        End If

        If pr Then

            ' pr is set again for each name that has enough files, so a failure for one name only
            ' affects that name's dataset.
            For Each Shape As String In ShpNames
                ' The pattern matches the shape name plus any three-character extension. For
                ' 'ROADS' it matches ROADS.SHP, ROADS.SHX, ROADS.DBF and ROADS.PRJ. The test only
                ' counts at least three files and does not check which extensions they have.
                Dim sourceFiles As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(SourceFolder, FileIO.SearchOption.SearchTopLevelOnly, Shape & ".???")
                If Not sourceFiles Is Nothing AndAlso sourceFiles.Count >= 3 Then
                    Dim canCopy As Boolean = True
                    ' Without overwrite, the set is skipped when any of its SHP, SHX or DBF files
                    ' already exists in the destination. A skipped name gets no dataset and no
                    ' message.
                    If Not OverWrite Then
                        Dim TestDest As String = My.Computer.FileSystem.CombinePath(DestFolder, Shape)
                        If canCopy Then canCopy = Not FileIO.FileSystem.FileExists(TestDest & ".SHP")
                        If canCopy Then canCopy = Not FileIO.FileSystem.FileExists(TestDest & ".SHX")
                        If canCopy Then canCopy = Not FileIO.FileSystem.FileExists(TestDest & ".DBF")
                    End If
                    ' In PRJonly mode the existing-file check is ignored, because that pass is
                    ' meant to replace the .PRJ files.
                    If canCopy OrElse PRJonly Then
                        pr = True
                        For Each sourceFile As String In sourceFiles
                            Dim sourceShp As String = sourceFile
                            ' Each destination file keeps the source file name, extension
                            ' included.
                            Dim destShp As String = My.Computer.FileSystem.CombinePath(DestFolder, New FileInfo(sourceFile).Name)
                            Try
                                ' A normal pass copies every matched file and overwrites existing
                                ' ones. A PRJonly pass copies only files that end in .PRJ, in any
                                ' letter case.
                                If Not PRJonly Then
                                    My.Computer.FileSystem.CopyFile(sourceShp, destShp, True)
                                ElseIf PRJonly AndAlso sourceShp.ToUpper.EndsWith(".PRJ") Then
                                    My.Computer.FileSystem.CopyFile(sourceShp, destShp, True)
                                End If
                            Catch ex As Exception
                                MessageAdd2("Fehler bein Kopieren von '" & Shape & "'.", Nothing, MsgTypes.All, False, Nothing)
                                pr = False
                            End Try
                            ' The first copy that fails stops copying the rest of the set and also
                            ' skips loading its dataset.
                            If Not pr Then Exit For
                        Next

                        If pr Then
                        ' The dataset is loaded from the copied .SHP in the destination, not from
                        ' the template. It is keyed in upper case so that it matches the names
                        ' normalized in exportToISHSHP.
                        Dim newDs As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(My.Computer.FileSystem.CombinePath(DestFolder, Shape & ".SHP"), False)
                        ret.Add(Shape.ToUpper, newDs)
                        End If

                    Else
                        'existing and NOT overwrite
                    End If
                Else
                    ' Fewer than three matching files counts as a missing template.
                    MessageAdd2("Fehler mein Import der Quell-/Vorlage-SHP's, zu selektiertem Namen '" & Shape & "' gibt es keine SHP/SHX/DBF.", Nothing, MsgTypes.All, False, Nothing)
                    pr = False
                End If
            Next

        End If


        Return ret
    End Function

    ''' <summary>
    ''' Walks every geometry of every theme. For each geometry it finds the draw functions of the
    ''' configured object that belong to the export representation and maps each one to a dataset
    ''' through its shapefile name. It then applies the draw filter, converts the geometry into GIS
    ''' points, polylines or polygons, and appends one record per item together with its attributes.
    ''' Datasets are only filled in memory here.
    ''' </summary>
    Private Shared Function exportToISHSHP(ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                           ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                           ByRef OOCExportDispRep As OOCConfig.OOCConfigData.OOCDispRep,
                                           ByRef ShpGisDsList As Dictionary(Of String, TORTERIOGisDataset),
                                           ByVal DissolveBeforeExport As Boolean,
                                           ByVal DissolveIslandsBeforeExport As Boolean,
                                           ByVal ExportScaleFilter As Integer,
                                           ByRef ManualInputs As TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) As Boolean
        ' result becomes True only once some draw function reaches the record-writing stage with a
        ' non-null list. If no geometry matches at all, the function returns False and the caller
        ' reports an export error.
        Dim result As Boolean = False
        ' One variable holds each short-lived transaction in turn. Every transaction is disposed
        ' and cleared in its own Finally, and the outer Finally covers an exception thrown while
        ' one is still open.
        Dim t As Teigha.DatabaseServices.Transaction = Nothing
        Try
            ' This needs at least one theme and a resolved representation; otherwise only a
            ' message is posted and the function returns False.
            If Not AcadDoc Is Nothing AndAlso Not KernelConnDoc Is Nothing AndAlso
                Not KernelConnDoc.OOCKernel Is Nothing AndAlso Not KernelConnDoc.OOCKernel.Themes Is Nothing AndAlso
                KernelConnDoc.OOCKernel.Themes.Count > 0 AndAlso
                Not OOCExportDispRep Is Nothing Then

                ' Each export starts with a fresh, empty collection on the kernel document.
                KernelConnDoc.pCalcedDissolvedBaseHandles = New Collection
                Dim OOCKernelApp As OOCKernel.Application = KernelConnDoc.OOCKernel
                Dim OOCObjectColl As Collection = KernelConnDoc.pOOCConfigData.OOCObjectColl

                For Each OOC_Thema As OOCKernel.cOOCTheme In OOCKernelApp.Themes
                    If Not OOC_Thema.GeomObjects Is Nothing AndAlso OOC_Thema.GeomObjects.Count > 0 Then

                        'Thema durchlaufen ohne selektieren von Geometrie aufbereiten für DissolveOperation
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Geometrieaufbereitung Thema '" & OOC_Thema.Name & "'", True, True, True)

                        For Each OOC_Geom As OOCKernel.OOCGeom.OOCGeomBase In OOC_Thema.GeomObjects
                            ' The attribute's value is converted to an integer and then to a
                            ' string, because the object collection is keyed by that string.
                            Dim OOCObjectID As Integer = CInt(CType(OOC_Geom.Attributes.Item("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value)
                            Dim OOCObject As OOCConfig.OOCConfigData.OOCObject = OOCObjectColl.Item(OOCObjectID.ToString)
                            For Each drawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                                ' Draw functions are matched to the export by representation ID,
                                ' not by name.
                                If drawFunc.OOCDispRep.ID = OOCExportDispRep.ID Then
                                    Dim gisDs As TORTERIOGisDataset = Nothing

                                    Dim ShapeFileName As String = ""

                                    ' The name is normalized to upper case without the extension,
                                    ' so 'roads.shp' becomes 'ROADS' and matches the key built in
                                    ' prepareFilesISHSHP. A name with no loaded dataset is skipped
                                    ' silently.
                                    ShapeFileName = drawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName.ToUpper
                                    If ShapeFileName.EndsWith(".SHP") Then ShapeFileName = Left(ShapeFileName, ShapeFileName.Length - 4)
                                    If ShpGisDsList.ContainsKey(ShapeFileName) Then gisDs = ShpGisDsList(ShapeFileName)

                                    If Not gisDs Is Nothing Then
                                        ' The filter formula is evaluated against the geometry's
                                        ' attributes. A result that starts with ERROR posts a
                                        ' message but still exports the geometry. A result that
                                        ' starts with TRUE keeps it, and any other result, such as
                                        ' 'FALSE', drops it for this draw function.
                                        If Not drawFunc.OOCDrawFuncPropsA.DrawFilterEval Is Nothing AndAlso drawFunc.OOCDrawFuncPropsA.DrawFilterEval.Length > 0 Then
                                            Dim pFilterEvalStr As String = KernelConnDoc.Kernel_FormulaEval(drawFunc.OOCDrawFuncPropsA.DrawFilterEval, OOC_Geom.Attributes, Nothing, 0, Nothing)
                                            If pFilterEvalStr.ToUpper.StartsWith("ERROR") Then
                                                MessageAdd2("Fehler bei Formelauswertung des Filters '" & drawFunc.OOCDrawFuncPropsA.DrawFilterEval & "'" & Chr(13) & Chr(10) & pFilterEvalStr, Nothing, MsgTypes.All, False, Nothing)
                                            ElseIf pFilterEvalStr.ToUpper.StartsWith("TRUE") Then
                                            Else
                                                gisDs = Nothing
                                            End If
                                        End If
                                    End If


                                    If Not gisDs Is Nothing Then

                                        Dim polys As New List(Of TORTERIOGisGeom.GisGeomBase)
                                        Dim annoPoints As New List(Of TORTERIOGisGeom.GisPoint)

                                        ' For an annotation draw function, the points of the
                                        ' geometry's annotations are collected instead of the
                                        ' geometry itself.
                                        If drawFunc.OOCDrawFuncPropsSubType.GetType.Equals(GetType(OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportAnnotation)) Then
                                            Dim ooc_Annos As OOCKernel.TORTERIOArray
                                            ooc_Annos = KernelConnDoc.Kernel_GetAnnotations(OOC_Thema.ID, OOC_Geom.ExternalID)

                                            If Not ooc_Annos Is Nothing AndAlso ooc_Annos.Count > 0 Then

                                                Try
                                                    ' A single transaction serves all annotations of
                                                    ' this geometry. An exception abandons the remaining
                                                    ' annotations of this geometry only.
                                                    t = AcadDoc.TransactionManager.StartTransaction
                                                    For Each geomAnno As OOCKernel.OOCGeom.OOCGeomAnnotation In ooc_Annos
                                                        Dim annoScaleFilterPr As Boolean = True
                                                        ' ExternalID holds the drawing handle, so its hex
                                                        ' form is resolved back to an ObjectId.
                                                        Dim idAnno As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(
                                                                                              AcadDoc.Database, Hex(geomAnno.ExternalID))
                                                        Dim databaseAnno As Teigha.DatabaseServices.DBObject = t.GetObject(idAnno, OpenMode.ForRead)

                                                        Dim dbAnnoScaleInfo As OOCAcad.OOCGeomInfo =
                                                        OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, databaseAnno.ObjectId, t)
                                                        ' Scale filtering applies only when the object lists
                                                        ' scales to show and ExportScaleFilter is positive.
                                                        ' With a filter of 0, every annotation is kept.
                                                        If dbAnnoScaleInfo.ScalesToShow.Trim.Length > 0 AndAlso ExportScaleFilter > 0 Then
                                                            annoScaleFilterPr = dbAnnoScaleInfo.getShowByScale(ExportScaleFilter)
                                                        End If

                                                        If annoScaleFilterPr Then
                                                            ' Only the first vertex of an annotation gives its
                                                            ' position.
                                                            Dim oocAnnoVert As OOCKernel.OOCGeom.OOCGeomBaseXYZR = geomAnno.Vertizes.Item(0)
                                                            annoPoints.Add(New GisPoint(oocAnnoVert.X, oocAnnoVert.Y, oocAnnoVert.Z))
                                                        End If

                                                    Next
                                                Catch ex As Exception
                                                    MessageAdd2("Fehler bei Lesen der Beschriftungen (AcadHandle: &h" & Hex(OOC_Geom.ExternalID) & ")", ex, MsgTypes.All, False, Nothing)
                                                Finally
                                                    If Not t Is Nothing Then
                                                        t.Dispose()
                                                        t = Nothing
                                                    End If
                                                End Try
                                            End If
                                        Else

                                            Try
                                                ' Only node, line and polygon themes produce
                                                ' geometry; for any other theme type, polys stays
                                                ' empty.
                                                Select Case OOC_Thema.Type
                                                    Case OOCKernel.cOOCTheme.OOCThemeType.Node 'Points
                                                        Try
                                                            t = AcadDoc.TransactionManager.StartTransaction
                                                            Dim dbPointScaleFilterPr As Boolean = True
                                                            Dim idPoint As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(
                                                                                                  AcadDoc.Database, Hex(OOC_Geom.ExternalID))
                                                            Dim databasePoint As Teigha.DatabaseServices.DBObject = t.GetObject(idPoint, OpenMode.ForRead)

                                                            Dim dbPointScaleInfo As OOCAcad.OOCGeomInfo =
                                                            OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, databasePoint.ObjectId, t)
                                                            ' The same scale rule as for annotations applies: an
                                                            ' empty ScalesToShow list, or a filter of 0, keeps
                                                            ' the point.
                                                            If dbPointScaleInfo.ScalesToShow.Trim.Length > 0 AndAlso ExportScaleFilter > 0 Then
                                                                dbPointScaleFilterPr = dbPointScaleInfo.getShowByScale(ExportScaleFilter)
                                                            End If

                                                            If dbPointScaleFilterPr Then
                                                                Dim oocPointVert As OOCKernel.OOCGeom.OOCGeomBaseXYZR = OOC_Geom.Vertizes.Item(0)
                                                                Dim centerPoint As New Point3d(oocPointVert.X, oocPointVert.Y, oocPointVert.Z)

                                                                ' The point keeps the first vertex's rotation and
                                                                ' the annotation offset from the geometry info, so
                                                                ' both can be written with the record.
                                                                Dim dbPointAnnoMoveVector() As Double = {dbPointScaleInfo.AnnoMoveX, dbPointScaleInfo.AnnoMoveY}
                                                                Dim dbPointrotationRad As Double = oocPointVert.Rotation
                                                                polys.Add(New GisPoint(centerPoint, dbPointrotationRad, dbPointAnnoMoveVector))

                                                            End If

                                                        Catch ex As Exception
                                                            MessageAdd2("Fehler bei Lesen des Punktes (AcadHandle: &h" & Hex(OOC_Geom.ExternalID) & ")", ex, MsgTypes.All, False, Nothing)
                                                        Finally
                                                            If Not t Is Nothing Then
                                                                t.Dispose()
                                                                t = Nothing
                                                            End If
                                                        End Try

                                                    Case OOCKernel.cOOCTheme.OOCThemeType.Line 'Curves
                                                        ' A closed polyline is opened, and its first vertex
                                                        ' is added again at the end with zero bulge and
                                                        ' width. For example, a closed ring of 4 vertices
                                                        ' becomes an open line of 5 vertices whose last
                                                        ' point equals its first.
                                                        Dim polyClosed As Teigha.DatabaseServices.Polyline = OOCDrawFunc.createPLineFromVertArr(OOC_Geom.Vertizes, KernelConnDoc.Tolerance)
                                                        If polyClosed.Closed Then
                                                            polyClosed.Closed = False
                                                            polyClosed.AddVertexAt(polyClosed.NumberOfVertices, polyClosed.GetPoint2dAt(0), 0, 0, 0)
                                                        End If
                                                        polys.Add(New GisPolyline(CType(polyClosed, Teigha.DatabaseServices.Curve)))

                                                    Case OOCKernel.cOOCTheme.OOCThemeType.Polygon 'Surfaces
                                                        Dim polyClosed As Teigha.DatabaseServices.Polyline = Nothing
                                                        Dim surfaceColl As New Teigha.DatabaseServices.DBObjectCollection
                                                        Dim Holes As New Teigha.DatabaseServices.DBObjectCollection
                                                        Dim acadObjListNoGeom As Boolean = False
                                                        ' With dissolve, the boundary is built through
                                                        ' prepareBasePolyDissolved; otherwise it comes from
                                                        ' prepareBasePoly. In both cases surfaceColl(0) is
                                                        ' taken as the outer boundary and Holes receives the
                                                        ' inner rings.
                                                        If DissolveBeforeExport Then
                                                            Dim BaseHandleIndexColl As Collection = Nothing
                                                            Dim SurfaceRecHandles As String = ""
                                                            If OOCDrawFunc.prepareBasePolyDissolved(KernelConnDoc, OOC_Geom, drawFunc,
                                                                                                    BaseHandleIndexColl, surfaceColl, Holes,
                                                                                                    SurfaceRecHandles, True, 0, False, True, True) Then
                                                                polyClosed = surfaceColl(0)
                                                            Else
                                                                ' When the dissolve gives no boundary, the
                                                                ' geometry's handle key is looked up in
                                                                ' BaseHandleIndexColl. If the key is found, the
                                                                ' missing geometry is not reported as an error
                                                                ' below.
                                                                acadObjListNoGeom = BaseHandleIndexColl.Contains("TORTERIOKey_" & Hex(OOC_Geom.ExternalID))
                                                            End If
                                                        Else
                                                            If OOCDrawFunc.prepareBasePoly(KernelConnDoc, OOC_Geom, drawFunc, surfaceColl, Holes, True, 0, False) Then
                                                                polyClosed = surfaceColl(0)
                                                            End If
                                                        End If

                                                        If Not polyClosed Is Nothing Then
                                                            Dim subItems As List(Of GisPolylineItem) = Nothing
                                                            ' Each hole becomes a sub-item of the polygon; with
                                                            ' no holes, Nothing is passed.
                                                            If Not Holes Is Nothing AndAlso Holes.Count > 0 Then
                                                                subItems = New List(Of GisPolylineItem)
                                                                For Each objHole As Teigha.DatabaseServices.Curve In Holes
                                                                    subItems.Add(New GisPolylineItem(objHole))
                                                                Next
                                                            End If
                                                            polys.Add(New GisPolygon(New GisPolylineItem(CType(polyClosed, Teigha.DatabaseServices.Curve)), subItems))
                                                        Else
                                                            If Not acadObjListNoGeom Then
                                                                MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(OOC_Geom.ExternalID) & ")", Nothing, MsgTypes.All, False, Nothing)
                                                            End If
                                                        End If

                                                End Select
                                            Catch ex As Exception
                                                ' An exception throws away both lists, so this draw
                                                ' function writes no record and does not set result.
                                                MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(OOC_Geom.ExternalID) & ")", ex, MsgTypes.All, False, Nothing)
                                                polys = Nothing
                                                annoPoints = Nothing
                                            End Try
                                        End If

                                        ' result is set even when polys is empty, for example when
                                        ' the scale filter hid the point.
                                        If Not polys Is Nothing Then
                                            result = True

                                            For Each gisGeom As TORTERIOGisGeom.GisGeomBase In polys
                                                Dim newRec As DataRow = gisDs.addRecord(gisGeom)
                                                ' Each field is added the first time a dataset
                                                ' receives a record, so a template does not need
                                                ' these columns.
                                                If Not gisDs.containsField("OOCExternalID") Then
                                                    gisDs.addField("OOCExternalID", GetType(ULong), 20, -1, Nothing, True)
                                                End If
                                                gisDs.setFieldVal(newRec, "OOCExternalID", OOC_Geom.ExternalID, True)

                                                ' Only items whose type is exactly GisPoint get the
                                                ' rotation column; polylines and polygons do not.
                                                If gisGeom.GetType.Equals(GetType(TORTERIOGisGeom.GisPoint)) Then
                                                    If Not gisDs.containsField("AnnoRotRad") Then
                                                        gisDs.addField("AnnoRotRad", GetType(Double), 20, -1, Nothing, True)
                                                    End If
                                                    gisDs.setFieldVal(newRec, "AnnoRotRad", DirectCast(gisGeom, TORTERIOGisGeom.GisPoint).RotRad, True)
                                                End If

                                                ' t is Nothing at this point, because every
                                                ' transaction above has been disposed and cleared in
                                                ' its Finally. A failure to write attributes posts a
                                                ' message but keeps the record.
                                                If Not newRec Is Nothing Then
                                                    ' Attributes anhängen
                                                    If Not exportToISHSHP_Attributes(KernelConnDoc, OOC_Geom, False, t, newRec, OOCObject, drawFunc, ManualInputs) Then
                                                        MessageAdd2("Fehler bei Schreiben der Attributswerte (AcadHandle: &h" & Hex(OOC_Geom.ExternalID) & ").", Nothing, MsgTypes.All, False, Nothing)
                                                    End If
                                                Else
                                                    MessageAdd2("Fehler bei Speichern der Geometrie (AcadHandle: &h" & Hex(OOC_Geom.ExternalID) & ").", Nothing, MsgTypes.All, False, Nothing)
                                                End If
                                            Next

                                            For Each gisGeomAnno As GisPoint In annoPoints

                                            Next

                                        Else

                                        End If


                                    End If

                                End If
                            Next
                        Next

                    End If
                Next
            Else
                ' Missing inputs post a message, and the function returns False.
                MessageAdd2("Unzureichende Übergabeparameter bei Funktionsaufruf", Nothing, MsgTypes.All, False, Nothing)
            End If
        Catch ex As Exception
            ' Any exception not caught further in ends the whole export with False, and the
            ' exception object is not passed to the message.
            MessageAdd2("Unbekannter Fehler", Nothing, MsgTypes.All, False, Nothing)
            result = False
        Finally
            ' This releases a transaction that was still open when an exception left one of the
            ' blocks above.
            If Not t Is Nothing Then
                t.Dispose()
                t = Nothing
            End If
        End Try


        Return result
    End Function


End Class

#End If
