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
                Throw New NotImplementedException()
            End Sub

            ''' <summary>
            ''' Puts an entity on the error layer: its layer name followed by Suffix. TrAct may be
            ''' Nothing.
            ''' </summary>
            Public Shared Sub setEntToErrLayer(ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal Ent As Teigha.DatabaseServices.Entity, ByVal Suffix As String)
                Throw New NotImplementedException()
            End Sub

            ''' <summary>
            ''' Imports the shape or FDO data of the display representations that have import
            ''' functions. Returns the ids of the drawn entities, or none with GDBTransTable filled.
            ''' </summary>
            Public Shared Function ShpImport(ByVal Doc As Bricscad.ApplicationServices.Document, ByVal DispRepColl As Microsoft.VisualBasic.Collection, ByRef GDBTransTable As System.Data.DataSet) As Teigha.DatabaseServices.ObjectId()
                Throw New NotImplementedException()
            End Function

            ''' <summary>
            ''' Assigns each imported entity its OOCObjectID and OOCDrawFuncID; returns the tables
            ''' that transferEntsToKernel reads.
            ''' </summary>
            Public Shared Function evalGeomToOOCObject(ByVal Kernel As OOCKernel.Application, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal Ids As Teigha.DatabaseServices.ObjectId(), ByVal ConfigData As OOCConfig.OOCConfigData, ByVal ImportConfigName As String, ByVal ErrLayerSuffix As String, ByVal EvalMode As Integer) As System.Data.DataSet
                Throw New NotImplementedException()
            End Function

            ''' <summary>
            ''' Assigns each record of DS its OOCObjectID and OOCDrawFuncID, in place.
            ''' </summary>
            Public Shared Function evalGeomToOOCObject(ByVal Kernel As OOCKernel.Application, ByVal Doc As Bricscad.ApplicationServices.Document, ByVal DS As System.Data.DataSet, ByVal ConfigData As OOCConfig.OOCConfigData, ByVal ImportConfigName As String, ByVal ErrLayerSuffix As String, ByVal EvalMode As Integer) As Boolean
                Throw New NotImplementedException()
            End Function

            ''' <summary>
            ''' False on error. True with Defs Nothing: no attribute of the display representation is
            ''' tagged for manual input; True with Defs set: the inputs to ask for.
            ''' </summary>
            Public Shared Function getManualInputAttributDefinitions(ByVal ObjectColl As Microsoft.VisualBasic.Collection, ByVal DispRep As OOCConfig.OOCConfigData.OOCDispRep, ByRef Defs As TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) As Boolean
                Throw New NotImplementedException()
            End Function

            ''' <summary>
            ''' Shows the shape export options and returns the choices; ExportObjects lists the
            ''' shapes marked for export.
            ''' </summary>
            Public Shared Function ShpExportgetOptions(ByVal Doc As Bricscad.ApplicationServices.Document, ByVal DispRepColl As Microsoft.VisualBasic.Collection, ByVal Flag As Boolean, ByRef DispRep As OOCConfig.OOCConfigData.OOCDispRep, ByRef FileName As String, ByRef UseDefaultName As Boolean, ByRef ExportAllToOneGroup As Boolean, ByRef ExportAlsoSingleObjects As Boolean, ByRef DefaultDecimalPrecision As Integer, ByRef ExportObjects As Microsoft.VisualBasic.Collection) As Boolean
                Throw New NotImplementedException()
            End Function

        End Class

    End Module

End Namespace
