Namespace OOCExChange

    ''' <summary>
    ''' The exchange of GIS data with shapefiles and FDO data sources, and the formula evaluation
    ''' of the exchange functions. The module makes ExChangeMain reachable both as
    ''' OOCExChange.ExChangeMain and as OOCExChange.WinExChange.ExChangeMain.
    ''' </summary>
    Public Module WinExChange

        Public Class ExChangeMain

            ''' <summary>
            ''' Name of the import configuration of the current shape or FDO import.
            ''' </summary>
            Public Shared ImportConfigName As String = ""

            ''' <summary>
            ''' Appended to an entity's layer name to give the layer for entities whose import failed.
            ''' </summary>
            Public Const LayerNameSuffix_Err As String = "_ERR"

            ''' <summary>
            ''' Put in front of a dataset's name to give the layer of the entities imported from it.
            ''' </summary>
            Public Const LayerNamePrefix_ShpImport As String = "SHPIn_"

            ''' <summary>
            ''' Shuts the formula evaluation engine down.
            ''' </summary>
            Public Shared Sub FormulaEvalFinalize()
                If pFormulaEngine IsNot Nothing Then pFormulaEngine.Dispose()
                pFormulaEngine = Nothing
            End Sub

            ''' <summary>The JavaScript engine of FormulaEval, made on first use.</summary>
            Private Shared pFormulaEngine As Jint.Engine

            ''' <summary>
            ''' Evaluates an expression with the evaluator that EvalMode selects; JavaScript (the
            ''' kernel's formula engine) is the one evaluator there is, whatever the mode. The result
            ''' is a Boolean, a Double or a String. On failure the result text contains
            ''' "SYNTAXERROR" (the expression can't be read) or "EXCEPTION" (it failed when run).
            ''' </summary>
            Public Shared Function FormulaEval(ByVal Expr As String, ByVal EvalMode As Integer) As Object
                If pFormulaEngine Is Nothing Then pFormulaEngine = OOCKernel.OOCFormula.NewEngine(Nothing)
                Try
                    Return OOCKernel.OOCFormula.ToValue(pFormulaEngine.Evaluate(If(Expr, "")))
                Catch ex As Jint.Runtime.JavaScriptException When ex.Error IsNot Nothing AndAlso ex.Error.ToString().StartsWith("SyntaxError")
                    Return "SYNTAXERROR: " & ex.Message
                Catch ex As Exception
                    Return "EXCEPTION: " & ex.Message
                End Try
            End Function

            ''' <summary>
            ''' Replaces the field placeholders of a formula, &lt;&lt;COLUMN&gt;&gt;, with the values of the
            ''' record's columns (numbers with a decimal point, DBNull as ""); a placeholder that
            ''' names no column stays.
            ''' </summary>
            Public Shared Function FormulaReplaceVariables(ByVal Row As System.Data.DataRow, ByVal Formula As String) As String
                If Formula Is Nothing OrElse Row Is Nothing Then Return Formula
                Return OOCKernel.OOCFormula.ReplacePlaceholders(Formula, Function(Name) Row(Name), Function(Name) Row.Table.Columns.Contains(Name))
            End Function

            ''' <summary>
            ''' Replaces every occurrence of Placeholder in Formula with Value, written with a
            ''' decimal point whatever the culture.
            ''' </summary>
            Public Shared Function FormulaReplace_Double(ByVal Formula As String, ByVal Placeholder As String, ByVal Value As Double) As String
                Return Formula.Replace(Placeholder, Value.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End Function

            ''' <summary>
            ''' Puts an imported entity on the import layer of its dataset.
            ''' </summary>
            Public Shared Sub setEntToShpImportLayer(ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal Ent As Teigha.DatabaseServices.Entity, ByVal DatasetName As String)
                setEntLayer(TrAct, Doc, Ent, LayerNamePrefix_ShpImport & DatasetName)
            End Sub

            ''' <summary>
            ''' Puts an entity on the error layer: its layer name followed by Suffix. TrAct may be
            ''' Nothing.
            ''' </summary>
            Public Shared Sub setEntToErrLayer(ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal Ent As Teigha.DatabaseServices.Entity, ByVal Suffix As String)
                setEntLayer(TrAct, Doc, Ent, Ent.Layer & Suffix)
            End Sub

            ''' <summary>
            ''' Puts the entity on the layer (created when missing), in TrAct or, when it is Nothing,
            ''' in a transaction of its own.
            ''' </summary>
            Private Shared Sub setEntLayer(ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal Ent As Teigha.DatabaseServices.Entity, ByVal LayerName As String)
                Dim ownTrans As Teigha.DatabaseServices.Transaction = Nothing
                Try
                    If TrAct Is Nothing Then
                        ownTrans = Doc.TransactionManager.StartTransaction()
                        TrAct = ownTrans
                        Ent = CType(TrAct.GetObject(Ent.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Entity)
                    ElseIf Not Ent.IsWriteEnabled Then
                        Ent.UpgradeOpen()
                    End If
                    Ent.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, Doc.Database, LayerName)
                    If ownTrans IsNot Nothing Then ownTrans.Commit()
                Finally
                    If ownTrans IsNot Nothing Then ownTrans.Dispose()
                End Try
            End Sub

            ''' <summary>
            ''' Imports the shape or FDO data of the display representations that have import
            ''' functions. Returns the ids of the drawn entities, or none with GDBTransTable filled.
            ''' </summary>
            Public Shared Function ShpImport(ByVal Doc As Bricscad.ApplicationServices.Document, ByVal DispRepColl As Microsoft.VisualBasic.Collection, ByRef GDBTransTable As System.Data.DataSet) As Teigha.DatabaseServices.ObjectId()
                ' The data come through the FDO link: without it nothing is imported.
                GDBTransTable = Nothing
                Dim fdoSel As Object = OOCFdoLink_internal.getFdoObjects(Doc, "FDO-Objekte für den Import wählen: ", False)
                If fdoSel Is Nothing Then Return Nothing

                ' The import configuration is the first display representation with import functions.
                ImportConfigName = ""
                For Each dispRep As OOCConfig.OOCConfigData.OOCDispRep In DispRepColl
                    For Each obj As OOCConfig.OOCConfigData.OOCObject In OOCAcad.OOC_UiMain.OOCConfigData.OOCObjectColl
                        For Each df As OOCConfig.OOCConfigData.OOCObjectDrawFunc In obj.OOCDrawFuncColl(False)
                            If df.OOCDispRep.ID = dispRep.ID AndAlso df.OOCDrawFuncPropsA.ShpIn_ObjectIdEval.Length > 0 Then ImportConfigName = dispRep.Name
                        Next
                    Next
                    If ImportConfigName.Length > 0 Then Exit For
                Next

                Dim ids As New List(Of Teigha.DatabaseServices.ObjectId)
                Using tr As Teigha.DatabaseServices.Transaction = Doc.TransactionManager.StartTransaction()
                    Dim ms As Teigha.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                    For geomType As Integer = 1 To 3
                        Dim ents As Teigha.DatabaseServices.DBObjectCollection = OOCFdoLink_internal.convertFdoGeomToAcadGeom(fdoSel, geomType, OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared.Tolerance)
                        If ents Is Nothing Then Continue For
                        For Each ent As Teigha.DatabaseServices.Entity In ents
                            ids.Add(ms.AppendEntity(ent))
                            tr.AddNewlyCreatedDBObject(ent, True)
                        Next
                    Next
                    tr.Commit()
                End Using
                Return ids.ToArray()
            End Function

            ''' <summary>
            ''' Assigns each imported entity its OOCObjectID and OOCDrawFuncID; returns the tables
            ''' that transferEntsToKernel reads.
            ''' </summary>
            Public Shared Function evalGeomToOOCObject(ByVal Kernel As OOCKernel.Application, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal Ids As Teigha.DatabaseServices.ObjectId(), ByVal ConfigData As OOCConfig.OOCConfigData, ByVal ImportConfigName As String, ByVal ErrLayerSuffix As String, ByVal EvalMode As Integer) As System.Data.DataSet
                ' One table per layer (the data source's class): the entity, its length, no island.
                Dim ds As New System.Data.DataSet
                Using tr As Teigha.DatabaseServices.Transaction = Doc.TransactionManager.StartTransaction()
                    For Each id As Teigha.DatabaseServices.ObjectId In Ids
                        Dim ent As Teigha.DatabaseServices.Entity = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                        If Not ds.Tables.Contains(ent.Layer) Then
                            Dim t As System.Data.DataTable = ds.Tables.Add(ent.Layer)
                            t.Columns.Add("EntHandle", GetType(String))
                            t.Columns.Add("EntLen", GetType(Double))
                            t.Columns.Add("EntIsIsland", GetType(Boolean))
                        End If
                        Dim len As Double = 0
                        If TypeOf ent Is Teigha.DatabaseServices.Curve Then
                            Dim c As Teigha.DatabaseServices.Curve = CType(ent, Teigha.DatabaseServices.Curve)
                            len = c.GetDistanceAtParameter(c.EndParam)
                        End If
                        ds.Tables(ent.Layer).Rows.Add(ent.Handle.ToString(), len, False)
                    Next
                End Using
                evalGeomToOOCObject(Kernel, Doc, ds, ConfigData, ImportConfigName, ErrLayerSuffix, EvalMode)
                Return ds
            End Function

            ''' <summary>
            ''' Assigns each record of DS its OOCObjectID and OOCDrawFuncID, in place.
            ''' </summary>
            Public Shared Function evalGeomToOOCObject(ByVal Kernel As OOCKernel.Application, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal DS As System.Data.DataSet, ByVal ConfigData As OOCConfig.OOCConfigData, ByVal ImportConfigName As String, ByVal ErrLayerSuffix As String, ByVal EvalMode As Integer) As Boolean
                ' A record takes the first draw function of the import configuration whose shape name
                ' fits its table and whose ShpIn_ObjectIdEval is True; a record without one keeps -1
                ' and its entity goes to the error layer.
                Dim kernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
                For Each t As System.Data.DataTable In DS.Tables
                    If Not t.Columns.Contains("OOCObjectID") Then t.Columns.Add("OOCObjectID", GetType(Integer))
                    If Not t.Columns.Contains("OOCDrawFuncID") Then t.Columns.Add("OOCDrawFuncID", GetType(Integer))
                    For Each row As System.Data.DataRow In t.Rows
                        Dim df As OOCConfig.OOCConfigData.OOCObjectDrawFunc = OOCDocCommands.getImportDrawFunc(row, t.TableName, ImportConfigName, kernelConnDoc, EvalMode)
                        row("OOCObjectID") = If(df Is Nothing, -1, df.OOCObject.ID)
                        row("OOCDrawFuncID") = If(df Is Nothing, -1, df.ID)
                        If df Is Nothing AndAlso t.Columns.Contains("EntHandle") Then
                            Dim id As Teigha.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(Doc.Database, row("EntHandle").ToString())
                            If id.IsValid AndAlso Not id.IsErased Then
                                Using tr As Teigha.DatabaseServices.Transaction = Doc.TransactionManager.StartTransaction()
                                    setEntToErrLayer(tr, Doc, CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Entity), ErrLayerSuffix)
                                    tr.Commit()
                                End Using
                            End If
                        End If
                    Next
                Next
                Return True
            End Function

            ''' <summary>
            ''' False on error. True with Defs Nothing: no attribute of the display representation is
            ''' tagged for manual input; True with Defs set: the inputs to ask for.
            ''' </summary>
            Public Shared Function getManualInputAttributDefinitions(ByVal ObjectColl As Microsoft.VisualBasic.Collection, ByVal DispRep As OOCConfig.OOCConfigData.OOCDispRep, ByRef Defs As TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) As Boolean
                ' An export rule "COLNAME[,...]:expression" with <<OOCManualInput>> asks for a value,
                ' kept under the rule's text before its first comma, as the export reads it.
                Defs = Nothing
                Try
                    For Each obj As OOCConfig.OOCConfigData.OOCObject In ObjectColl
                        For Each df As OOCConfig.OOCConfigData.OOCObjectDrawFunc In obj.OOCDrawFuncColl(False)
                            If df.OOCDispRep Is Nothing OrElse df.OOCDispRep.ID <> DispRep.ID OrElse String.IsNullOrEmpty(df.OOCDrawFuncPropsA.ShpOut_AttributesEval) Then Continue For
                            For Each rule As String In Split(df.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")
                                If Not rule.Contains("<<OOCManualInput") Then Continue For
                                If Defs Is Nothing Then Defs = New TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc
                                Dim key As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(rule, 0, ",")
                                If Defs.Item(key) Is Nothing Then Defs.Item(key) = ""
                            Next
                        Next
                    Next
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Ermitteln der manuellen Attributseingaben", ex)
                    Return False
                End Try
                Return True
            End Function

            ''' <summary>
            ''' Shows the shape export options and returns the choices; ExportObjects lists the
            ''' shapes marked for export.
            ''' </summary>
            Public Shared Function ShpExportgetOptions(ByVal Doc As Bricscad.ApplicationServices.Document, ByVal DispRepColl As Microsoft.VisualBasic.Collection, ByVal Flag As Boolean, ByRef DispRep As OOCConfig.OOCConfigData.OOCDispRep, ByRef FileName As String, ByRef UseDefaultName As Boolean, ByRef ExportAllToOneGroup As Boolean, ByRef ExportAlsoSingleObjects As Boolean, ByRef DefaultDecimalPrecision As Integer, ByRef ExportObjects As Microsoft.VisualBasic.Collection) As Boolean
                ' The shape exchange dialog gives the display representation, the destination and the
                ' shapes; the group options and the precision keep the values handed in.
                Using dlg As New OOCAcad.F_Exchange_ShapeTORTERIO
                    dlg.setOOCConfig(DispRepColl)
                    If Bricscad.ApplicationServices.Application.ShowModalDialog(dlg) <> System.Windows.Forms.DialogResult.OK OrElse Not dlg.checkSettings(True) Then Return False
                    DispRep = Nothing
                    For Each d As OOCConfig.OOCConfigData.OOCDispRep In DispRepColl
                        If d.Name.ToUpper = dlg.DispRepName.ToUpper Then DispRep = d : Exit For
                    Next
                    FileName = dlg.DestDir
                    UseDefaultName = FileName.Length = 0
                    ExportObjects = New Microsoft.VisualBasic.Collection
                    For Each shpName As String In dlg.ShpNames
                        ExportObjects.Add(shpName)
                    Next
                End Using
                Return DispRep IsNot Nothing
            End Function

        End Class

    End Module

End Namespace
