' Imports selected shapefiles into the active drawing and hands the features to the OOC kernel. A
' dialog supplies the source folder, the shapefile names and a display representation. Each
' non-empty file is loaded as a dataset, and every feature row is paired with an import draw
' function in one three-column table, which is also written out as a tab-separated log. Inside one
' transaction, a first pass draws unassigned features on error layers and turns polygon islands
' into polylines. A second pass evaluates the attribute, rotation and offset formulas and creates
' the entities. Both passes fill parallel arrays, which are sent to Kernel_GeomAdd and
' Kernel_GeomAnnotationAdd after the commit. The drawn CAD entities can then be erased.
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOGisGeom
Imports TORTERIO.TORTERIOGisDisplay
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCExChange.ExChangeMain

Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Runs as a chain of stages. Each stage runs only while _bOK is still True, so the first
    ''' failure, cancel or empty result skips every later stage. The failure is reported through
    ''' MessageAdd2 and does not throw.
    ''' </summary>
    Public Shared Sub OOCExchange_ShapeImportFromISHSHP()
        Dim _bOK As Boolean = True
        Dim _Doc As Bricscad.ApplicationServices.Document = AcadDoc
        Dim _DocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim _Trans As Teigha.DatabaseServices.Transaction = Nothing
        Dim _KernelConnDoc As OOCKernelConnDoc = Nothing
        Dim _KernelEventsActive As Boolean = True
        ' Read once from the settings and passed to getImportDrawFunc and to every FormulaEval
        ' call, so one import run uses a single evaluation mode throughout.
        Dim _EvalOption As Integer = My.Settings.OOCExchange_SHPImportEvalMode

        If _bOK Then
            ' Replaces the AcadDoc value given at declaration with the current document. A missing
            ' document ends the command before the dialog opens.
            _Doc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            _bOK = _Doc IsNot Nothing
            If Not _bOK Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein aktives Dokument (keine aktive Zeichnung)")
            End If
        End If
        If _bOK Then
            ' The kernel connection of the active document receives all geometry at the end.
            ' Without it nothing can be imported, so the command stops here.
            _KernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            _bOK = _KernelConnDoc IsNot Nothing
            If Not _bOK Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein aktiver OOC-Kern (AutoCAD neu starten)")
            End If
        End If

        Dim _fSourceDir As String = ""
        Dim _fOverwriteExistingFiles As Boolean = False
        Dim _fLayerNames As List(Of String) = Nothing
        Dim _fDissolveBeforeExport As Boolean = False
        Dim _fDissolveIslandsBeforeExport As Boolean = True
        Dim _fDispRepName As String = ""

        If _bOK Then
            Dim _dlg As New F_Exchange_ShapeTORTERIO
            _dlg.setToOpenDialog()
            _dlg.setOOCConfig(OOC_UiMain.OOCConfigData.OOCDispRepColl)
            ' Values are taken from the dialog only when it returns OK and checkSettings(True)
            ' accepts them. Cancel or failed validation sets _bOK to False.
            If Bricscad.ApplicationServices.Application.ShowModalDialog(_dlg) = DialogResult.OK Then
                If _dlg.checkSettings(True) Then
                    _fSourceDir = _dlg.SourceDir
                    _fOverwriteExistingFiles = _dlg.OverwriteExistingFiles
                    _fLayerNames = _dlg.ShpNames
                    _fDissolveBeforeExport = _dlg.DissolveBeforeExport
                    _fDissolveIslandsBeforeExport = _dlg.DissolveIslandsBeforeExport
                    _fDispRepName = _dlg.DispRepName
                Else
                    _bOK = False
                End If
            Else
                _bOK = False
            End If
            ' Disposed on every path through this block, whether the dialog was accepted or not.
            _dlg.Dispose()
        End If

        ' =========================================================
        ' Einlesen der SHP-Datei
        Dim _Dic_ShpDS As New Dictionary(Of String, TORTERIOGisDataset)
        If _bOK Then
            TORTERIOAcConn.AcSendMessage("SHP-Daten Struktur einlesen", True, False, True)
            Try
                ' Each selected name is turned into "<SourceDir>\<name>.SHP". A file that yields
                ' Nothing or zero rows is skipped silently. Dictionary.Add throws on a duplicate
                ' key, so two names differing only in case raise an exception here. The Catch
                ' below then aborts the whole import.
                For Each _f As String In _fLayerNames
                    Dim _fSHPAbs As String = My.Computer.FileSystem.CombinePath(_fSourceDir, _f & ".SHP")
                    Dim _shpDS As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(_fSHPAbs, False)
                    If _shpDS IsNot Nothing AndAlso _shpDS.Count > 0 Then
                        _Dic_ShpDS.Add(_f.ToUpper, _shpDS)
                    End If
                Next
                ' Reached only when every selected file was missing or empty.
                If _Dic_ShpDS.Count = 0 Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine SHP-Dateien oder nur leere SHP-Dateien vorhanden.")
                    _bOK = False
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Öffnen von SHP.", ex)
                _bOK = False
            End Try
        End If
        ' =========================================================
        ' Alle Daten aus allen shp-Dateien in ein Datatable übernehmen
        ' und Ausgabekomponente zuweisen.
        Dim _GeomExportDT As DataTable = Nothing
        If _bOK Then
            TORTERIOAcConn.AcSendMessage("SHP-Daten einlesen", True, False, True)

            _GeomExportDT = New DataTable()
            ' One row per feature: the source feature row, its draw function and the owning
            ' dataset. The dataset is kept so getGeom and the dataset name remain reachable in
            ' later passes.
            _GeomExportDT.Columns.Add("GeomDataRow", GetType(DataRow))
            _GeomExportDT.Columns.Add("DrawFunc", GetType(OOCConfigData.OOCObjectDrawFunc))
            _GeomExportDT.Columns.Add("GisDS", GetType(TORTERIOGisDataset))

            For Each _TORTERIOGisDS As TORTERIOGisDataset In _Dic_ShpDS.Values
                TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten einlesen" &
                                        " - Importfunktion zuweisen: " & _TORTERIOGisDS.Name, True, False, True)
                For Each _GeomRow As DataRow In _TORTERIOGisDS.Rows
                    ' _GeomRow.Table ist eine Tabellestruktur, aber kein Datatable
                    Dim _DrawFunc As OOCConfigData.OOCObjectDrawFunc
                    ' When getImportDrawFunc returns Nothing, adding that value to the typed
                    ' DrawFunc column stores DBNull. Both later passes rely on IsDBNull to tell
                    ' unassigned features apart.
                    _DrawFunc = getImportDrawFunc(_GeomRow, _TORTERIOGisDS.Name, _fDispRepName,
                                                  _KernelConnDoc, _EvalOption)
                    _GeomExportDT.Rows.Add(_GeomRow, _DrawFunc, _TORTERIOGisDS)

                    ' Progress is printed every 50 rows, counted over all datasets together. For
                    ' example, rows 50, 100 and 150 each print a count.
                    If _GeomExportDT.Rows.Count Mod 50 = 0 Then
                        TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten einlesen" &
                                        " - Importfunktion zuweisen," &
                                        " Count: " & _GeomExportDT.Rows.Count.ToString, False, True, True)
                    End If
                Next
            Next


            ' Always True, so the assignment log is built on every run that reaches this point.
            ' Any error while writing it is caught and ignored, so the import continues without a
            ' log.
            Dim _outputXMLTables As Boolean = True
            If _outputXMLTables Then
                Try
                    ' ===========================================================================
                    Dim _table As New Data.DataTable("OOCImportTB")

                    ' First pass over the rows builds a union schema. Different shapefiles carry
                    ' different attribute columns, so each source column is added once with a
                    ' "SUB_" prefix. "DrawFunc_GridTxt" and "ShpName" are added only if some row
                    ' holds a draw function or dataset.
                    For Each _row As DataRow In _GeomExportDT.Rows
                        For Each _col As DataColumn In _row.Table.Columns
                            ' Dispatch goes by the runtime type of the cell value. A DBNull cell,
                            ' for example an unassigned draw function, contributes no column.
                            If _row(_col).GetType().Equals(GetType(DataRow)) Then
                                For Each _sub As DataColumn In CType(_row(_col), DataRow).Table.Columns
                                    If Not _table.Columns.Contains("SUB_" & _sub.ColumnName) Then
                                        _table.Columns.Add("SUB_" & _sub.ColumnName)
                                    End If
                                Next
                            ElseIf _row(_col).GetType().Equals(GetType(OOCConfigData.OOCObjectDrawFunc)) Then
                                If Not _table.Columns.Contains("DrawFunc_GridTxt") Then
                                    _table.Columns.Add("DrawFunc_GridTxt")
                                End If
                            ElseIf _row(_col).GetType().Equals(GetType(TORTERIOGisDataset)) Then
                                If Not _table.Columns.Contains("ShpName") Then
                                    _table.Columns.Add("ShpName")
                                End If
                            ElseIf IsDBNull(_row(_col)) Then
                                Continue For
                            End If
                        Next
                    Next
                    ' Second pass fills the union table. Columns a row's dataset lacks stay DBNull
                    ' and are written as empty text.
                    For Each _row As DataRow In _GeomExportDT.Rows
                        Dim _newrow As DataRow = _table.NewRow()
                        For Each _col As DataColumn In _row.Table.Columns
                            If _row(_col).GetType().Equals(GetType(DataRow)) Then
                                For Each _sub As DataColumn In CType(_row(_col), DataRow).Table.Columns
                                    _newrow("SUB_" & _sub.ColumnName) = CType(_row(_col), DataRow)(_sub.ColumnName)
                                Next
                            ElseIf _row(_col).GetType().Equals(GetType(OOCConfigData.OOCObjectDrawFunc)) Then
                                _newrow("DrawFunc_GridTxt") = CType(_row(_col), OOCConfigData.OOCObjectDrawFunc).GridTxt
                            ElseIf _row(_col).GetType().Equals(GetType(TORTERIOGisDataset)) Then
                                _newrow("ShpName") = CType(_row(_col), TORTERIOGisDataset).Name
                            ElseIf IsDBNull(_row(_col)) Then
                                Continue For
                            End If
                        Next
                        _table.Rows.Add(_newrow)
                    Next

                    ' Uses a fixed file name in the user's temp folder. The previous log is
                    ' deleted first, so only the latest import is kept.
                    Dim _tempCSVAbs As String = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, "OOCImportTB.csv")
                    If FileIO.FileSystem.FileExists(_tempCSVAbs) Then
                        My.Computer.FileSystem.DeleteFile(_tempCSVAbs)
                    End If
                    Dim _csvtext As String = ""

                    ' The header line lists the union columns in table order, each followed by a
                    ' tab. Every line therefore ends with a trailing tab.
                    For Each _col As DataColumn In _table.Columns
                        _csvtext &= _col.ColumnName & vbTab
                    Next
                    _csvtext &= vbCrLf

                    For Each _row As DataRow In _table.Rows
                        Dim _rowstring As String = ""
                        For Each _col As DataColumn In _table.Columns
                            Try
                                ' Line feeds become spaces and carriage returns are dropped so
                                ' each feature stays on one log line. Double spaces are reduced
                                ' once and the value is trimmed. A failing cell is skipped without
                                ' a tab, which shifts the later columns of that line.
                                _rowstring &= _row(_col.ColumnName).ToString.Replace(vbLf, " ").Replace(vbCr, "").Replace("  ", " ").Trim & vbTab
                            Catch ex As Exception
                            End Try
                        Next
                        _csvtext &= _rowstring & vbCrLf
                    Next

                    My.Computer.FileSystem.WriteAllText(_tempCSVAbs, _csvtext, False)
                    TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten einlesen" &
                                            " - Zuweisungsliste als CSV-Protoll erstellt: '" & _tempCSVAbs & "'", True, True, True)
                Catch ex As Exception
                End Try
            End If

            ' Empty only if the datasets contributed no rows, although each dataset was non-empty
            ' when loaded.
            If _GeomExportDT.Rows.Count <= 0 Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Objekte aus SHP-Dateien zum Import vorhanden.")
                _bOK = False
            End If
        End If

        ' =========================================================
        ' Übernahme der Geometrien in den Kern
        If _bOK Then
            Try
                ' The kernel's current event flag is saved before being switched off. The outer
                ' Finally restores exactly this saved value, even when the import fails part way.
                _KernelEventsActive = _KernelConnDoc.AcadEventsActive
                _KernelConnDoc.AcadEventsActive = False

                ' These five arrays are filled in lockstep, one entry per geometry entity in both
                ' passes. Entry i of each array belongs to the same entity when they reach
                ' Kernel_GeomAdd.
                Dim _ID_New As TORTERIOArray
                Dim _Handle_New As TORTERIOArray
                Dim _PointsXYZ_New As TORTERIOArray
                Dim _Attributes_New As TORTERIOArray
                Dim _PointsXYZ_BaseRot_New As TORTERIOArray

                _ID_New = New TORTERIOArray
                _Handle_New = New TORTERIOArray
                _PointsXYZ_New = New TORTERIOArray
                _Attributes_New = New TORTERIOArray
                _PointsXYZ_BaseRot_New = New TORTERIOArray

                ' Annotation arrays are likewise filled in lockstep, one entry each per annotation
                ' point. Their order must match for Kernel_GeomAnnotationAdd.
                Dim _ID_A_New As New TORTERIOArray
                Dim _Handle_Mtxt_New As New TORTERIOArray
                Dim _PointsXYZ_Mtxt_New As New TORTERIOArray
                Dim _Attributes_A_New As New TORTERIOArray
                Dim _AnnoDispRep_A_New As New TORTERIOArray
                Dim _AnnoScale_A_New As New TORTERIOArray

                ' _ObjIdColl_ToCopy holds the entities whose geometry was handed to the kernel.
                ' _ObjIdColl_To_Del holds the helper points created only to obtain a handle for
                ' annotations. Both are erased later only when CadGeom_Delete is set.
                Dim _ObjIdColl_ToCopy As New ObjectIdCollection
                Dim _ObjIdColl_To_Del As New ObjectIdCollection

                ' Com-Transaktion starten
                _DocLock = _Doc.LockDocument()
                _Trans = _Doc.Database.TransactionManager.StartTransaction

                Dim _ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(_Trans, _Doc.Database, OpenMode.ForWrite)


                TORTERIOAcConn.AcSendMessage(vbCrLf & "SHP-Daten analysieren (1)", True, False, True)
                Dim _baseGeom As OOCGeomBaseXYZR
                ' Zero base with no rotation, shared by every island polyline added in the first
                ' pass.
                _baseGeom = New OOCGeomBaseXYZR(0, 0, 0)

                For Each _dr As DataRow In _GeomExportDT.Rows
                    ' Rows without a draw function are still drawn, using generic display
                    ' properties. They go to a layer named "SHPInErr_" plus the feature table's
                    ' name, with hatch fill and points enabled. They are not added to any kernel
                    ' array, so they exist only as CAD entities.
                    If IsDBNull(_dr("DrawFunc")) Then
                        Dim _geomDS As TORTERIOGisDataset = CType(_dr("GisDS"), TORTERIOGisDataset)
                        Dim _geomDR As DataRow = CType(_dr("GeomDataRow"), DataRow)
                        Dim _geom As GisGeomBase = _geomDS.getGeom(_geomDR)
                        Dim _layerName As String = "SHPInErr_" & CType(_dr("GeomDataRow"), DataRow).Table.TableName.ToString
                        Dim _dispProps As GisDisplayProperties = TORTERIOGisConn.getGenericDispProps()
                        If Not String.IsNullOrEmpty(_layerName) Then
                            _dispProps.DisplayPropertyItems(0).LayerName = _layerName
                        End If
                        If Not String.IsNullOrEmpty(_layerName) Then
                            _dispProps.DisplayPropertyItems(0).FillLayerName = _layerName
                        End If
                        _dispProps.DisplayPropertyItems(0).FillHatchUse = True
                        _dispProps.DisplayPropertyItems(0).FillMPolygonUse = False
                        _dispProps.DisplayPropertyItems(0).FillOutlineUse = False
                        _dispProps.DisplayPropertyItems(0).FillIslandlineUse = False
                        _dispProps.DisplayPropertyItems(0).PointUse = True
                        If _geom IsNot Nothing Then
                            _geom.drawGeom(_Trans, _ms, _dispProps, _geomDR, False)
                        End If
                    Else
                        Dim _geomDS As TORTERIOGisDataset = CType(_dr("GisDS"), TORTERIOGisDataset)
                        Dim _geomDR As DataRow = CType(_dr("GeomDataRow"), DataRow)
                        Dim _geom As GisGeomBase = _geomDS.getGeom(_geomDR)
                        Dim _drawfunc As OOCConfigData.OOCObjectDrawFunc = CType(_dr("DrawFunc"), OOCConfigData.OOCObjectDrawFunc)
                        ' Only polygon islands are handled in this pass. The first outline of the
                        ' same polygon is created later in pass two.
                        If _geom IsNot Nothing AndAlso TypeOf _geom Is GisPolygon Then
                            Dim _gp As GisPolygon = CType(_geom, GisPolygon)
                            If _gp.PolygonIslands IsNot Nothing AndAlso _gp.PolygonIslands.Count > 0 Then
                                For Each _ip As GisPolylineItem In _gp.PolygonIslands
                                    ' analog torteRioGisPolygon.drawgeom
                                    Dim _entPl As Polyline = _ip.getAsPolyline2D(_Trans, _ms)
                                    ' An island is handed to the kernel only when its draw
                                    ' function's theme has a default object. That object supplies
                                    ' the attribute set. Otherwise the polyline is moved to the
                                    ' error layer and not registered.
                                    If _drawfunc IsNot Nothing AndAlso _drawfunc.OOCObject.OOCTheme.DefaultObject IsNot Nothing Then
                                        setEntToShpImportLayer(_Trans, AcadDoc, CType(_entPl, Entity), _geomDS.Name)
                                        _ID_New.Add(CType(_drawfunc.OOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)
                                        Dim oocgi As New OOCGeomInfo(_KernelConnDoc) With {
                                            .OOCObject = _drawfunc.OOCObject.OOCTheme.DefaultObject
                                        }
                                        _Handle_New.Add(_entPl.Handle.Value)
                                        ' Points are read from the created polyline with the
                                        ' kernel tolerance and rotation 0.0. One entry is added to
                                        ' each of the five parallel arrays.
                                        _PointsXYZ_New.Add(getPointsFromEntity(CType(_entPl, Entity), _KernelConnDoc.Tolerance, 0.0))
                                        _Attributes_New.Add(oocgi.OOCAttributes)
                                        _ObjIdColl_ToCopy.Add(_entPl.ObjectId)
                                        _PointsXYZ_BaseRot_New.AddP(_baseGeom)
                                    Else
                                        setEntToErrLayer(_Trans, AcadDoc, CType(_entPl, Entity), LayerNameSuffix_Err)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next

                TORTERIOAcConn.AcSendMessage(vbCrLf & "SHP-Daten analysieren (2)", True, False, True)
                ' Counts only entities created for the import-geometry subtype. Annotations and
                ' unassigned rows do not advance it.
                Dim _Cnt As Integer = 0
                For Each _dr As DataRow In _GeomExportDT.Rows
                    If Not IsDBNull(_dr("DrawFunc")) Then
                        Dim _geomDS As TORTERIOGisDataset = CType(_dr("GisDS"), TORTERIOGisDataset)
                        Dim _geomDR As DataRow = CType(_dr("GeomDataRow"), DataRow)
                        Dim _geom As GisGeomBase = _geomDS.getGeom(_geomDR)
                        Dim _drawfunc As OOCConfigData.OOCObjectDrawFunc = CType(_dr("DrawFunc"), OOCConfigData.OOCObjectDrawFunc)
                        ' The draw function's property set supplies every formula used below:
                        ' attributes, rotation, X/Y offsets, annotation filter and annotation
                        ' scale.
                        Dim _dfprops As OOCConfigData.OOCObjectDrawFuncPropA = _drawfunc.OOCDrawFuncPropsA
                        Dim _ooc As OOCConfigData.OOCObject = _drawfunc.OOCObject
                        Dim _oocgi As New OOCGeomInfo(_KernelConnDoc) With {
                            .OOCObject = _ooc
                        }

                        ' ShpIn_AttributesEval holds entries separated by "|||", each of the form
                        ' name:value. Field variables of the feature row are substituted first,
                        ' then each entry is evaluated on its own.
                        If _dfprops.ShpIn_AttributesEval IsNot Nothing AndAlso _dfprops.ShpIn_AttributesEval.Length > 0 Then
                            Dim _AttribString As String = FormulaReplaceVariables(_geomDR, _dfprops.ShpIn_AttributesEval)
                            Dim _AttribValues() As String
                            _AttribValues = Split(_AttribString, "|||")
                            _AttribString = ""
                            For _aVal As Integer = 0 To _AttribValues.GetUpperBound(0)
                                Dim _keyName As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(_AttribValues(_aVal), 0, ":")
                                ' Mid is 1-based, so starting at the name length + 2 skips the
                                ' name and one delimiter character. For "NAME:='Bach'" with key
                                ' name "NAME", Mid(...,6) yields "='Bach'". The leading "=" is
                                ' then dropped, leaving "'Bach'".
                                Dim _keyVal As String = Mid(_AttribValues(_aVal), _keyName.Length + 2)
                                If _keyVal.StartsWith("=") Then _keyVal = Mid(_keyVal, 2)
                                Dim _evaled As String = FormulaEval(_keyVal, _EvalOption).ToString
                                ' The evaluated result replaces the raw value only when it
                                ' contains neither SYNTAXERROR nor EXCEPTION. Otherwise the
                                ' unevaluated text is kept as the value.
                                If Not _evaled.ToUpper Like "*SYNTAXERROR*" AndAlso
                                        Not _evaled.ToUpper Like "*EXCEPTION*" Then
                                    _keyVal = _evaled
                                End If
                                If _keyVal.Length > 0 Then
                                    ' One pair of matching outer quotes is removed. For example,
                                    ' "'Bach'" (length 6) becomes Mid(...,2,4) = "Bach". Single
                                    ' quotes are checked before double quotes.
                                    If _keyVal.StartsWith("'") AndAlso _keyVal.EndsWith("'") Then _keyVal = Mid(_keyVal, 2, _keyVal.Length - 2)
                                    If _keyVal.StartsWith("""") AndAlso _keyVal.EndsWith("""") Then _keyVal = Mid(_keyVal, 2, _keyVal.Length - 2)
                                    Try
                                        ' Keys are looked up with the "TORTERIOKey_" prefix.
                                        ' Names the object does not define are reported, not
                                        ' added.
                                        If _oocgi.OOCAttributes.Contains("TORTERIOKey_" & _keyName) Then
                                            ' The attribute key gets the "TORTERIOKey_" prefix
                                            ' before lookup. For example, entry name "TYP" sets
                                            ' attribute "TORTERIOKey_TYP".
                                            CType(_oocgi.OOCAttributes("TORTERIOKey_" & _keyName), TORTERIOAttribute).Value = _keyVal
                                        Else
                                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Übernahme von Attribut '" & _keyName & "', Attributswert '" & _keyVal & "' (" & _ooc.Description & ")",
                                                                             "TORTERIO.OOC.OOCDocCommands.transferEntsToKernel")
                                        End If
                                    Catch ex As Exception
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Übernahme von Attribut '" & _keyName & "', Attributswert '" & _keyVal & "'",
                                                   "TORTERIO.OOC.OOCDocCommands.transferEntsToKernel", ex)
                                    End Try
                                ElseIf _evaled.ToUpper Like "*SYNTAXERROR*" OrElse
                                        _evaled.ToUpper Like "*EXCEPTION*" Then
                                    ' An empty value that came from a failed evaluation is
                                    ' reported. An empty value from a successful evaluation is
                                    ' skipped without a message.
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Formel " & _keyVal & vbCrLf & "retournierte: " & _evaled,
                                       "TORTERIO.OOC.OOCDocCommands.transferEntsToKernel")
                                End If
                            Next
                        End If

                        ' Zero in X or Y means no offset. Code below changes a coordinate only
                        ' when it is non-zero, so an offset that evaluates to exactly 0 counts as
                        ' none.
                        Dim _geomAbs As New OOCGeomBaseXYZR(0, 0, 0)
                        Dim _geomAnnoPointBase As OOCGeomBaseXYZR = Nothing

                        ' Base point, rotation and offsets are computed only for point geometries.
                        ' For polygons and polylines, _geomAnnoPointBase stays Nothing and
                        ' _geomAbs stays zero.
                        If _geom IsNot Nothing AndAlso _geom.GetType.Equals(GetType(GisPoint)) Then
                            Select Case _dfprops.OOCObjectDrawFunc.OOCDrawFuncPropsSubType.ToString
                                Case GetType(OOCObjectExchangeFunc_ImportGeom).ToString
                                    Dim _gp As GisPoint = CType(_geom, GisPoint)
                                    _geomAnnoPointBase = New OOCGeomBaseXYZR(_gp.X, _gp.Y, _gp.Z)
                                Case GetType(OOCObjectExchangeFunc_ImportAnnotation).ToString
                                    Dim _gp As GisPoint = CType(_geom, GisPoint)
                                    _geomAnnoPointBase = New OOCGeomBaseXYZR(_gp.X, _gp.Y, _gp.Z)
                            End Select
                            ' Base Konzeption ist in Display so vollzogen.
                            ' Auch wenn doppelt gemoppelt

                            If _dfprops.ShpIn_RotationEval IsNot Nothing AndAlso _dfprops.ShpIn_RotationEval.Length > 0 Then
                                Dim _rotString As String = FormulaReplaceVariables(_geomDR, _dfprops.ShpIn_RotationEval)
                                ' The substituted formula is wrapped in parentheses before
                                ' evaluation. A result containing SYNTAXERROR leaves the rotation
                                ' unchanged.
                                Dim _rotfield = FormulaEval("(" & _rotString & ")", _EvalOption)
                                If _rotfield IsNot Nothing AndAlso _rotfield.ToString.Length > 0 AndAlso Not _rotfield.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                    ' Val accepts only "." as the decimal separator, so commas are
                                    ' replaced first. For example, "12,5" gives 12.5, whereas
                                    ' Val("12,5") alone would give 12.
                                    _geomAnnoPointBase.Rotation = Val(_rotfield.ToString.Replace(",", "."))
                                End If
                            End If

                            If _dfprops.ShpIn_DispAbsXEval IsNot Nothing AndAlso _dfprops.ShpIn_DispAbsXEval.Length > 0 Then
                                Dim _absxstring As String = FormulaReplaceVariables(_geomDR, _dfprops.ShpIn_DispAbsXEval)
                                ' The placeholder <<OOCENTPNTX>> is filled with the point's X
                                ' before evaluation, so an offset formula can refer to the feature
                                ' position.
                                _absxstring = FormulaReplace_Double(_absxstring, "<<OOCENTPNTX>>", _geomAnnoPointBase.X)
                                Dim _absxfield = FormulaEval("(" & _absxstring & ")", _EvalOption)
                                If _absxfield IsNot Nothing AndAlso _absxfield.ToString.Length > 0 AndAlso Not _absxfield.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                    _geomAbs.X = Val(_absxfield.ToString.Replace(",", "."))
                                End If
                            End If
                            If _dfprops.ShpIn_DispAbsYEval IsNot Nothing AndAlso _dfprops.ShpIn_DispAbsYEval.Length > 0 Then
                                Dim _absystring As String = FormulaReplaceVariables(_geomDR, _dfprops.ShpIn_DispAbsYEval)
                                _absystring = FormulaReplace_Double(_absystring, "<<OOCENTPNTY>>", _geomAnnoPointBase.Y)
                                Dim _absyfield = FormulaEval("(" & _absystring & ")", _EvalOption)
                                If _absyfield IsNot Nothing AndAlso _absyfield.ToString.Length > 0 AndAlso Not _absyfield.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                    _geomAbs.Y = Val(_absyfield.ToString.Replace(",", "."))
                                End If
                            End If
                        End If

                        If _geom IsNot Nothing Then
                            Select Case _dfprops.OOCObjectDrawFunc.OOCDrawFuncPropsSubType.ToString
                                Case GetType(OOCObjectExchangeFunc_ImportGeom).ToString
                                    Dim _ent As Entity = Nothing
                                    _Cnt += 1
                                    ' Choice goes by geometry type name. A polygon uses only its
                                    ' first outline, since islands were created in pass one. A
                                    ' polyline uses its first item, and a point becomes a DBPoint.
                                    Select Case _geom.GetType.Name
                                        Case GetType(GisPolygon).Name
                                            Dim _ip As GisPolygon = CType(_geom, GisPolygon)
                                            Dim _ol As List(Of GisPolylineItem) = _ip.PolygonOutLines
                                            If _ol IsNot Nothing AndAlso _ol.Count > 0 Then
                                                _ent = _ol(0).getAsPolyline2D(_Trans, _ms)
                                            End If
                                        Case GetType(GisPolyline).Name
                                            Dim _pl As GisPolyline = CType(_geom, GisPolyline)
                                            Dim _pll As List(Of GisPolylineItem) = _pl.PolylineItems
                                            _ent = _pll(0).getAsPolyline2D(_Trans, _ms)
                                        Case GetType(GisPoint).Name
                                            Dim _gp As GisPoint = CType(_geom, GisPoint)
                                            _ent = _gp.getAsDBPoint(_Trans, _ms)
                                            ' analog GisImportGeomPoint
                                            If _geomAbs.X <> 0 Then _geomAbs.X -= _geomAnnoPointBase.X
                                            If _geomAbs.Y <> 0 Then _geomAbs.Y -= _geomAnnoPointBase.Y
                                    End Select
                                    ' One entry goes to each of the five parallel arrays, matching
                                    ' pass one. The evaluated rotation is used for points when a
                                    ' base point exists, otherwise 0.0.
                                    If _ent IsNot Nothing Then
                                        _PointsXYZ_BaseRot_New.AddP(_geomAbs)
                                        setEntToShpImportLayer(_Trans, AcadDoc, _ent, _geomDS.Name)
                                        _ID_New.Add(CType(_drawfunc.OOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)
                                        _Handle_New.Add(_ent.Handle.Value)
                                        If _geomAnnoPointBase IsNot Nothing Then
                                            _PointsXYZ_New.Add(getPointsFromEntity(_ent, _KernelConnDoc.Tolerance, _geomAnnoPointBase.Rotation))
                                        Else
                                            _PointsXYZ_New.Add(getPointsFromEntity(_ent, _KernelConnDoc.Tolerance, 0.0))
                                        End If
                                        _Attributes_New.Add(_oocgi.OOCAttributes)
                                        _ObjIdColl_ToCopy.Add(_ent.ObjectId)
                                    End If

                                ' Annotations are accepted only for point geometry. The DBPoint
                                ' exists only to provide a handle and is queued for deletion.
                                Case GetType(OOCObjectExchangeFunc_ImportAnnotation).ToString
                                    If _geom.GetType.Name = GetType(GisPoint).Name Then
                                        Dim _gp As GisPoint = CType(_geom, GisPoint)
                                        Dim _ent As Entity = _gp.getAsDBPoint(_Trans, _ms)
                                        _ID_A_New.Add(CType(_ooc.OOCTheme, OOCConfigData.OOCBaseClass).ID)
                                        _Handle_Mtxt_New.Add(_ent.Handle.Value)

                                        ' With ShpIn_DispAbs_AsAnnoPosition, an evaluated absolute
                                        ' coordinate becomes the annotation position and its
                                        ' offset is reset to 0. For example, base X=1000 and
                                        ' offset 1005 give position 1005 and offset 0. Otherwise
                                        ' the offset is made relative, as for geometry points.
                                        If _dfprops.ShpIn_DispAbs_AsAnnoPosition Then
                                            If _geomAbs.X <> 0 Then
                                                _geomAnnoPointBase.X = _geomAbs.X
                                                _geomAbs.X = 0
                                            End If
                                            If _geomAbs.Y <> 0 Then
                                                _geomAnnoPointBase.Y = _geomAbs.Y
                                                _geomAbs.Y = 0
                                            End If
                                        Else
                                            If _geomAbs.X <> 0 Then _geomAbs.X -= _geomAnnoPointBase.X
                                            If _geomAbs.Y <> 0 Then _geomAbs.Y -= _geomAnnoPointBase.Y
                                        End If

                                        ' An empty display filter string is added when evaluation
                                        ' fails, and a scale of 1 is used. Each annotation
                                        ' therefore still gets one entry in both arrays, keeping
                                        ' them aligned.
                                        Dim _annodispLayerString As String = FormulaReplaceVariables(_geomDR, _dfprops.ShpIn_AnnoDisplayScaleFilter)
                                        Dim _annodispLayerField = FormulaEval("(" & _annodispLayerString & ")", _EvalOption)
                                        If _annodispLayerField IsNot Nothing AndAlso _annodispLayerField.ToString.Length > 0 AndAlso Not _annodispLayerField.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                            _AnnoDispRep_A_New.Add(_annodispLayerField)
                                        Else
                                            _AnnoDispRep_A_New.Add("")
                                        End If
                                        Dim _annoscaleString As String = FormulaReplaceVariables(_geomDR, _dfprops.ShpIn_AnnoScale)
                                        Dim _annoscaleField = FormulaEval("(" & _annoscaleString & ")", _EvalOption)
                                        If _annoscaleField IsNot Nothing AndAlso _annoscaleField.ToString.Length > 0 AndAlso
                                                Not _annoscaleField.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                            _AnnoScale_A_New.Add(Val(_annoscaleField.ToString.Replace(",", ".")))
                                        Else
                                            _AnnoScale_A_New.Add(1)
                                        End If

                                        Dim _pointsXYZ As New TORTERIOArray
                                        _pointsXYZ.AddP(_geomAnnoPointBase)
                                        _PointsXYZ_Mtxt_New.Add(_pointsXYZ)
                                        ' The annotation's offset vector is passed in the
                                        ' attribute slot for Kernel_GeomAnnotationAdd.
                                        _Attributes_A_New.Add(_geomAbs)
                                        _ObjIdColl_To_Del.Add(_ent.ObjectId)
                                    End If

                            End Select


                        End If
                    End If
                    ' Progress depends on _Cnt only. While _Cnt stays at a multiple of 50,
                    ' including 0, the message repeats for each processed row.
                    If _Cnt Mod 50 = 0 Then
                        TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten analysieren (2) Count: " & _Cnt.ToString, False, True, True)
                    End If
                Next

                ' Com-Transaktion beenden
                _Trans.Commit() : _Trans.Dispose() : _Trans = Nothing
                _DocLock.Dispose() : _DocLock = Nothing


                ' Übernahme
                TORTERIOAcConn.AcSendMessage(vbCrLf & "SHP-Daten Übergabe an OoC Kern", True, False, True)
                ' Passes the five parallel arrays of geometry entities collected in both passes.
                _KernelConnDoc.Kernel_GeomAdd(_ID_New, _Handle_New,
                                            _PointsXYZ_New, _Attributes_New, Nothing, _PointsXYZ_BaseRot_New,
                                            False)

                _KernelConnDoc.Kernel_GeomAnnotationAdd(_ID_A_New, _Handle_Mtxt_New, _PointsXYZ_Mtxt_New, True, _Attributes_A_New,
                                                        _AnnoDispRep_A_New, _AnnoScale_A_New)

                ' Erases both collected sets in a separate transaction. Ids already erased or
                ' invalid are skipped. Errors here are swallowed so the import itself still counts
                ' as done.
                If My.Settings.CadGeom_Delete Then
                    ' ObjectIdCollection und loeschen
                    Try
                        ' Com-Transaktion starten
                        _DocLock = AcadDoc.LockDocument()
                        _Trans = AcadDoc.TransactionManager.StartTransaction


                        For Each _oID In _ObjIdColl_ToCopy
                            Dim _entID As ObjectId = CType(_oID, ObjectId)
                            If _entID.IsValid AndAlso Not _entID.IsErased Then
                                _Trans.GetObject(_entID, Teigha.DatabaseServices.OpenMode.ForWrite).Erase()
                            End If
                        Next
                        For Each _oID In _ObjIdColl_To_Del
                            Dim _entID As ObjectId = CType(_oID, ObjectId)
                            If _entID.IsValid AndAlso Not _entID.IsErased Then
                                _Trans.GetObject(_entID, Teigha.DatabaseServices.OpenMode.ForWrite).Erase()
                            End If
                        Next

                        ' Com-Transaktion beenden
                        _Trans.Commit() : _Trans.Dispose() : _Trans = Nothing
                        ' If anything in this block throws before this point, the lock stays in
                        ' _DocLock. The outer Finally then disposes it.
                        _DocLock.Dispose() : _DocLock = Nothing
                    Catch ex As Exception

                    Finally
                        If _Trans IsNot Nothing Then
                            _Trans.Dispose() : _Trans = Nothing
                        End If
                    End Try
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei SHP-Import", ex)
                _bOK = False
            Finally
                If _Trans IsNot Nothing Then
                    _Trans.Dispose() : _Trans = Nothing
                End If
                If _DocLock IsNot Nothing Then
                    _DocLock.Dispose() : _DocLock = Nothing
                End If
                ' Zooms to extents and restores the saved kernel event flag on every path,
                ' including failures inside the transaction.
                TORTERIOAcConn.AcadAppCOM.ZoomExtents()
                _KernelConnDoc.AcadEventsActive = _KernelEventsActive
            End Try
        End If

    End Sub
End Class
