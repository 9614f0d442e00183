' Fills the columns of an export data row from placeholder assignments configured on a draw
' function, and runs the command that exports marked drawing objects into an FDO structure. The
' attribute routine splits the configured text into entries and substitutes placeholders for area,
' length, rotation, manual inputs, sub-object info and annotation position. It then evaluates the
' remaining value as a formula against the object's attributes and converts the result to the
' target column's type. The command is a chain of steps, each run only if the previous ones
' succeeded: document and kernel lookup, export options, an optional manual-input dialog, the
' structure dataset, preparation under a document lock, and writing. The lock is released at the
' end whatever the outcome.
Imports System.Data
Imports Bricscad.ApplicationServices
Imports Bricscad.Windows
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.OOC.OOCAcad.OOC_UiMain
Imports TORTERIO.OOC.OOCAcad.OOC_Tools
Imports TORTERIO.OOC.OOCAcad.OOC_SHPImportExport
Imports TORTERIO.OOC.OOCAcad.OOC_Annotation
Imports TORTERIO.OOC.OOCAcad.OOCPathDefinition_Tools
Imports TORTERIO.OOC.OOCAcad.OOCGeomInfo_CoordTrans
Imports TORTERIO.OOC.OOCAcad.OOCGeomInfo_Tools
Imports TORTERIO.OOC.OOCAcad.OOCViewSettings
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.Utils
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel.My.Resources
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeProps
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes
Imports TORTERIO.OOC.OOCExchange.SHPProps
Imports TORTERIO.OOC.OOCExchange.SHPGroupFilterExpressions

Partial Public Class OOCDocCommands
    ''' <summary>
    ''' Führt die Export-Info's (Attributzuweisungen) eines Objektes aus (IsWriteStep = True), oder liefert
    ''' nur Infos (IsWriteStep = False) über diese Infos. Details siehe unten.
    ''' </summary>
    ''' <param name="KernelConnDoc">Kernverbindung zur aktiven Zeichnung, Bezugssystem.</param>
    ''' <param name="Geom">Das OOC-Objekt (Geometrie).</param>
    ''' <param name="TrAct">Aktive Transaktion (in welcher der Bezugspunkt der OOC-Geometrie liegt).</param>
    ''' <param name="DestRow">Die WriteBack-Zielzeile (diese wird verändert).</param>
    ''' <param name="oocObject">Das Didp-Objekt (Layername/Flächenbezeichnung des Shape-Objekte).</param>
    ''' <param name="DrawFunc">Die Definition der Zeichenvorschrift.</param>
    ''' <remarks>
    ''' Nachfolgend ein Beispiel wie solche Anweisungen aussehen sollten. Solche Anweisungen werden als
    ''' 'Shape-Details' eingegeben (Anpassen Export).
    ''' HYPOTHEK:VSTAT,1
    ''' HYPOTHEK:VO_IGF,0
    ''' </remarks>
    Private Shared Function exportToISHSHP_Attributes(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                      ByRef Geom As OOCGeomBase, _
                                                      ByVal GeomIsAnnotation As Boolean, _
                                                      ByRef TrAct As Transaction, _
                                                      ByRef DestRow As DataRow, _
                                                      ByRef OOCObject As OOCObject, _
                                                      ByRef DrawFunc As OOCObjectDrawFunc, _
                                                      ByRef ManualInputs As TORTERIOTypeDesc) As Boolean
        ' The result stays True unless the outer handler catches an exception. Errors inside a
        ' single entry are logged and the loop moves on to the next entry.
        exportToISHSHP_Attributes = True

        ' Any exception not caught inside the loop ends the whole routine with False, so entries
        ' after the failing one are not processed.
        Try

            'Achtung: Analog zu Functionen: function replaceAnnotationTextByOOCRefs, "".kernel_expandEvalText, function getAreaSupText!

            Dim k As OOCKernel.Application = KernelConnDoc.OOCKernel

            'Ausführen der Shape-Exportdefinitionen für das Eigenschaftenblatt:
            If Not DrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval Is Nothing AndAlso DrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval.Length > 0 Then

                ' Entries are separated by the three-character sequence "|||". Each entry has the
                ' form column, then separator, then value expression, as in the remarks example.
                Dim allShpInfos() As String = Split(DrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")
                ' Split never returns Nothing, and for a non-empty input it returns at least one
                ' element, so this guard always passes once the outer check has passed.
                If Not allShpInfos Is Nothing AndAlso allShpInfos.GetUpperBound(0) >= 0 Then

                    For Each shpInfoAct In allShpInfos

                        ' The working copy is rewritten by each placeholder step below, and every
                        ' step sees the result of the steps before it. The order of the blocks
                        ' therefore decides which substitutions can feed later ones.
                        Dim ShpInfoAct1 As String = shpInfoAct

                        '<<OOCManualInput>>,4476f3a3-af57-4395-a63b-d447769ea949
                        If ShpInfoAct1.Contains("<<OOCManualInput") Then
                            ' An entry whose key has no manual input replaces the placeholder with
                            ' an empty string, not with a missing value.
                            Dim manualInput As String = ""
                            ' The lookup key is taken from the entry text up to the first comma,
                            ' which is the tag part shown in the sample comment above.
                            If Not ManualInputs.Item(TORTERIO_StringPart(ShpInfoAct1, 0, ",")) Is Nothing Then
                                manualInput = ManualInputs.Item(TORTERIO_StringPart(ShpInfoAct1, 0, ",")).ToString
                            End If
                            ' Only the bare "<<OOCManualInput>>" token is replaced. Any text after
                            ' the comma, such as the key, stays in the entry.
                            ShpInfoAct1 = TORTERIO_StringReplace(ShpInfoAct1, "<<OOCManualInput>>", manualInput)
                        End If

                        'Bei Shape-Poly die Fläche als Eval-Ausdruck (Formel) eruieren und einsetzen:
                        If ShpInfoAct1.Contains("<<OOCEntArea") AndAlso TypeOf (Geom) Is OOCGeomPoly Then

                            ' Area placeholders are resolved only for polygon geometry. For other
                            ' geometry the token stays in the text and reaches the formula
                            ' evaluator unchanged.
                            Dim area As Double = 0
                            area = CType(Geom, OOCGeomPoly).AreaNetto

                            If ShpInfoAct1.Contains("<<OOCEntArea>>") Then
                                ' ToString uses the current culture. Replacing "," with "." makes
                                ' a value such as "12,5" become "12.5", so the formula evaluator
                                ' always receives a dot as the decimal separator.
                                ShpInfoAct1 = ShpInfoAct1.Replace("<<OOCEntArea>>", area.ToString.Replace(",", "."))
                            ElseIf ShpInfoAct1.Contains("<<OOCEntArea;") Then
                                ' The text between "<<OOCEntArea;" and ">>" is used as a VB format
                                ' string. For example "<<OOCEntArea;0.00>>" with area 12.345
                                ' becomes "12.35" (or "12,35", which is then turned into "12.35").
                                Dim formatStr As String = TORTERIO_StringPart2(ShpInfoAct1, 0, "<<OOCEntArea;", ">>", False)

                                Try
                                    Dim areaStr As String = Microsoft.VisualBasic.Strings.Format(area, formatStr)
                                    ' The full token is rebuilt from the extracted format string,
                                    ' so only that exact placeholder is replaced.
                                    ShpInfoAct1 = ShpInfoAct1.Replace("<<OOCEntArea;" & formatStr & ">>", areaStr.Replace(",", "."))
                                Catch ex As Exception
                                    ' On a bad format string the placeholder stays in the entry.
                                    ' Processing continues with the unresolved token.
                                    MessageAdd2("Error within <<EntArea>> formula: " & ShpInfoAct1, ex) 'display message
                                End Try
                            End If

                        End If

                        'Bei Shape-Line die Länge als Eval-Ausdruck (Formel) eruieren und einsetzen:
                        If ShpInfoAct1.Contains("<<OOCEntLength>>") AndAlso TypeOf (Geom) Is OOCGeomArc Then

                            ' Only the parameterless "<<OOCEntLength>>" form is recognised, and
                            ' only for arc geometry. The 2D length is inserted with a dot as
                            ' decimal separator.
                            Dim length As Double = 0

                            length = CType(Geom, OOCGeomArc).Length2D
                            ShpInfoAct1 = ShpInfoAct1.Replace("<<OOCEntLength>>", length.ToString.Replace(",", "."))

                        End If

                        ' Rotation is taken from the first source that applies. For a node or an
                        ' annotation, the row's AnnoRotRad column wins when it is not DBNull. For
                        ' a polygon, the first label object is used. Everything else gives 0.
                        Dim rotation As Double
                        If ShpInfoAct1.Contains("<<OOCEntRot>>") Then
                            rotation = 0
                            If TypeOf (Geom) Is OOCGeomNode Then
                                'Annotation liegt schon als eigene Zeile mit Roationswert vor:
                                If Not IsDBNull(DestRow("AnnoRotRad")) Then
                                    ' AnnoRotRad is read from the destination row, so the row must
                                    ' already contain that column for node geometry, or the access
                                    ' throws and the outer handler ends the routine.
                                    rotation = DestRow("AnnoRotRad")
                                Else
                                    'Z-Ordinate enthält Rotation:
                                    rotation = (CType(Geom.Vertizes(0), OOCGeomBaseXYZR).Rotation)
                                End If
                            ElseIf GeomIsAnnotation Then
                                'Annotation liegt schon als eigene Zeile mit Roationswert vor:
                                If Not IsDBNull(DestRow("AnnoRotRad")) Then
                                    rotation = DestRow("AnnoRotRad")
                                Else
                                    ' An annotation without a stored row rotation falls back to 0,
                                    ' not to its vertex rotation.
                                    rotation = 0
                                End If
                            ElseIf TypeOf (Geom) Is OOCGeomPoly Then
                                'Im Polygon befindet sich ein 'SubLabel' (Beschriftung als eigenes Punktobjekt im 'LabelObjects'):
                                Dim geomPoly As OOCGeomPoly = CType(Geom, OOCGeomPoly)
                                If Not geomPoly.LabelObjects Is Nothing AndAlso geomPoly.LabelObjects.Count > 0 Then
                                    ' Only the first label object is used, and it is cast directly
                                    ' to an annotation type.
                                    Dim geomAnnotation As OOCGeomAnnotation = CType(geomPoly.LabelObjects(0), OOCGeomAnnotation)
                                    rotation = (CType(geomAnnotation.Vertizes(0), OOCGeomBaseXYZR).Rotation)
                                Else
                                    rotation = 0
                                End If
                            End If
                            ' Rotation is inserted as the raw double in the geometry's own units,
                            ' with "," turned into "." for the evaluator.
                            ShpInfoAct1 = ShpInfoAct1.Replace("<<OOCEntRot>>", rotation.ToString.Replace(",", "."))

                        ElseIf ShpInfoAct1.Contains("<<OOCEntRot") AndAlso TypeOf (Geom) Is OOCGeomPoly Then
                            ' This parameterised form "<<OOCEntRot;n>>" applies only to polygons.
                            ' It takes the rotation of the first point object returned for index
                            ' n.
                            rotation = 0
                            Dim parameterStr As String = TORTERIO_StringPart2(ShpInfoAct1, 0, "<<OOCEntRot;", ">>", False)
                            ' Val reads the leading number of the parameter, so "2" gives 2 and
                            ' text without a leading number gives 0. A value of 0 or less skips
                            ' the lookup and leaves rotation at 0.
                            Dim pIdx As Integer = CInt(Val(parameterStr))
                            If pIdx > 0 Then
                                Dim pts As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetPointsInPolygon(CType(Geom, OOCGeomPoly), pIdx)
                                If Not pts Is Nothing AndAlso pts.Count > 0 Then
                                    ' Only the first returned point is examined, and only a node
                                    ' contributes a rotation. Any other type keeps 0.
                                    Dim pt As OOCGeomBase = pts(0)
                                    If TypeOf (pt) Is OOCGeomNode Then
                                        rotation = CType(pt.Vertizes(0), OOCGeomBaseXYZR).Rotation
                                    End If
                                End If
                            End If
                            ' The token is rebuilt from the parsed parameter text so that exactly
                            ' that placeholder is replaced.
                            ShpInfoAct1 = ShpInfoAct1.Replace("<<OOCEntRot;" & parameterStr & ">>", rotation.ToString.Replace(",", "."))
                        End If

                        '<<SubObjectAnnotations; BorderPntFlagsEval; RotationEval>>
                        '<<SubObjectAnnotations; BorderPntFlagsEval; RotationEval'>>
                        If ShpInfoAct1.Contains("<<SubObjectAnnotations") Then
                            ' At least two semicolons are needed so that params(1) and params(2)
                            ' exist. Fewer produce the syntax message below and leave the entry
                            ' unchanged.
                            If TORTERIO_CharCount(ShpInfoAct1, ";") >= 2 Then
                                '0: "<<SubObjectAnnotations" oder '0: "'<<SubObjectAnnotations"
                                '1: "BorderPntFlagsEval"
                                '2: "RotationEval>>" oder "RotationEval'>>"
                                Dim params() As String = Split(ShpInfoAct1, ";")
                                ' params(2) contains everything between the second and third
                                ' semicolon. If the entry has further text after ">>" without
                                ' another semicolon, that text stays part of rotEval.
                                Dim rotEval As String = params(2)
                                Dim annoRefsOnly As Boolean = False
                                ' A trailing apostrophe switches to references-only mode and is
                                ' removed before the ">>" check.
                                If rotEval.EndsWith("'") Then
                                    rotEval = Left(rotEval, rotEval.Length - 1)
                                    annoRefsOnly = True
                                End If 'if
                                ' Only a trailing ">>" is stripped, so rotEval is the bare
                                ' evaluation text handed to getSubObjectsInfo.
                                If rotEval.EndsWith(">>") Then rotEval = Left(rotEval, rotEval.Length - 2)
                                'NOTE: es wird nur der 1. Eval-Wert einer ".., "-Liste gelesen:
                                If rotEval.Contains(",") Then rotEval = Split(rotEval, ",")(0)

                                'Infos lesen:
                                Dim info As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo( _
                                                                KernelConnDoc, _
                                                                getObjectIDByHandle(AcadDoc.Database, Hex(DestRow("OOCExternalID"))), _
                                                                TrAct)
                                ' The entity is looked up by converting the row's OOCExternalID to
                                ' a hexadecimal handle string. The info object and the two
                                ' evaluation strings then drive the sub-object lookup.
                                Dim shpInfo As String = getSubObjectsInfo( _
                                                            KernelConnDoc, _
                                                            KernelConnDoc.pOOCConfigData.OOCObjectColl, _
                                                            DrawFunc.OOCDispRep, _
                                                            info, _
                                                            params(1), rotEval, 0)

                                'Ersatzen:
                                If Not shpInfo Is Nothing AndAlso shpInfo.Length > 0 Then
                                    'Neu immer nur bei '<<SubObjectAnnotations'
                                    params(0) = "<<SubObjectAnnotations"
                                    ' params(0) first held everything before the first semicolon,
                                    ' including the column part such as "NAME:". Resetting it to
                                    ' the bare placeholder, plus an apostrophe in references-only
                                    ' mode, lets the joined text match only the placeholder, so
                                    ' the column part in front survives the replacement.
                                    If annoRefsOnly Then params(0) = "'" & params(0)

                                    ' Rejoining with ";" recreates the original placeholder text.
                                    ' For example "<<SubObjectAnnotations;A;B>>" is replaced as a
                                    ' whole by shpInfo.
                                    Dim oldExp As String = Join(params, ";")
                                    ShpInfoAct1 = ShpInfoAct1.Replace(oldExp, shpInfo)
                                End If
                            Else
                                ' With too few parameters the entry keeps its placeholder and
                                ' still reaches the assignment step below.
                                MessageAdd2("Fehler in Syntax von 'SubObjectAnnotations' ('" & ShpInfoAct1 & "')")
                            End If
                        End If

                        'Format: <<SubObjectInfoEval; expression; formatString>>
                        If ShpInfoAct1.Contains("<<SubObjectInfoEval;") Then
                            ' The same two-semicolon minimum applies. params(2) has its ">>"
                            ' removed before it is used as the format string.
                            If TORTERIO_CharCount(ShpInfoAct1, ";") >= 2 Then
                                '0: "<<SubObjectInfoEval"
                                '1: "expression"
                                '2: "formatString"
                                Dim params() As String = Split(ShpInfoAct1, ";")

                                'Info lesen:
                                Dim info As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo( _
                                                                KernelConnDoc, _
                                                                getObjectIDByHandle(AcadDoc.Database, Hex(DestRow("OOCExternalID"))), _
                                                                TrAct)
                                'Formatierte Info auflösen:
                                Dim info2 As String = getSubObjectExportEvalStr(KernelConnDoc, OOCObject, info, DrawFunc.OOCDispRep.ID, params(1), params(2).Replace(">>", ""))

                                'Ersatzen:
                                params(0) = "<<SubObjectInfoEval"
                                ' params(0) is reset for the same reason as above: the column
                                ' prefix before the placeholder must stay while only the
                                ' placeholder text is replaced. Unlike the annotations case, the
                                ' replacement also happens when info2 is empty.
                                Dim oldExp As String = Join(params, ";")
                                ShpInfoAct1 = ShpInfoAct1.Replace(oldExp, info2)
                            Else
                                MessageAdd2("Fehler in Syntax von 'SubObjectInfoEval' ('" & ShpInfoAct1 & "')")
                            End If
                        End If

                        ' The absolute position comes from the row's AnnoPosX column, not from the
                        ' geometry. CDbl throws on DBNull, and the outer handler then ends the
                        ' routine.
                        If ShpInfoAct1.Contains("<<OOCPntAbsX>>") Then
                            ShpInfoAct1 = ShpInfoAct1.Replace("<<OOCPntAbsX>>", CDbl(DestRow("AnnoPosX")).ToString.Replace(",", "."))
                        End If
                        If ShpInfoAct1.Contains("<<OOCPntAbsY>>") Then
                            ShpInfoAct1 = ShpInfoAct1.Replace("<<OOCPntAbsY>>", CDbl(DestRow("AnnoPosY")).ToString.Replace(",", "."))
                        End If

                        ' The column part is the text before the first ":". Within it, the text
                        ' before the first "," is the column name, upper-cased for the lookup.
                        Dim expression As String = TORTERIO_StringPart(ShpInfoAct1, 0, ":")
                        Dim assignName As String = TORTERIO_StringPart(expression, 0, ",").ToUpper
                        ' Entries naming a column that the destination table lacks are silently
                        ' ignored.
                        If (DestRow.Table.Columns.Contains(assignName)) Then

                            ' Mid is 1-based, so starting at expression.Length + 2 skips the
                            ' column part and the following ":". For "VSTAT:1+2" the expression is
                            ' "VSTAT" (5 characters) and the value starts at character 7, giving
                            ' "1+2".
                            Dim assignValue As String = Mid(ShpInfoAct1, expression.Length + 2)

                            ' The value, now free of the handled placeholders, is evaluated as a
                            ' formula against the object's own attributes. The result is a string
                            ' that is then converted per column type.
                            Dim assignValue2 As String = k.OOCFormulaEvalJS(assignValue, Geom.Attributes, Nothing, 0)

                            Try
                                ' Conversion is chosen by the column's .NET type name. Boolean and
                                ' DateTime columns are reported but never written.
                                Select Case DestRow.Table.Columns(assignName).DataType.Name
                                    Case GetType(Boolean).Name
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Nicht umgesetzter Datentyp <Boolean> '" & DestRow.Table.Columns(assignName).DataType.Name & "'")
                                    Case GetType(Byte).Name
                                        'CDbl might vail, so: Convert float string representation to inv-culture double!
                                        Dim bVal As Byte = CByte(Val(assignValue2.Replace(",", ".")))
                                        ' Val stops at the first character it cannot read and
                                        ' always uses "." as the decimal separator. A zero result
                                        ' leaves the column's previous value untouched.
                                        If bVal <> 0 Then DestRow(assignName) = bVal
                                    Case GetType(DateTime).Name
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Nicht umgesetzter Datentyp <DateTime> '" & DestRow.Table.Columns(assignName).DataType.Name & "'")
                                    Case GetType(Single).Name 'Eher mal gebraucht:
                                        Dim fValue As Single = CSng(Val(assignValue2.Replace(",", "."))) 'CDbl might vail, so: Convert float string representation to inv-culture double!
                                        If fValue <> 0 Then DestRow(assignName) = fValue
                                    Case GetType(Double).Name
                                        'CDbl might vail, so: Convert float string representation to inv-culture double!
                                        Dim dbValue As Double = Val(assignValue2.Replace(",", "."))
                                        ' Double columns can receive zero, but only when the
                                        ' evaluated text is exactly "0". A result such as "abc"
                                        ' also gives 0 and is skipped, so the old value stays.
                                        If dbValue <> 0 OrElse assignValue2 = "0" Then DestRow(assignName) = dbValue
                                    Case GetType(Short).Name
                                        Dim shortValue As Short = CShort(Val(assignValue2.Replace(",", ".")))
                                        ' As with the other integer types, CShort rounds the Val
                                        ' result. A value outside the Short range throws and lands
                                        ' in the type-error message below.
                                        If (shortValue <> 0) Then DestRow(assignName) = shortValue
                                    Case GetType(Int32).Name
                                        Dim intValue As Integer = CInt(Val(assignValue2.Replace(",", ".")))
                                        If intValue <> 0 Then DestRow(assignName) = intValue
                                    Case GetType(Int64).Name 'Eher mal gebraucht:
                                        Dim longValue As Long = CLng(Val(assignValue2.Replace(",", "."))) 'CDbl might vail, so: Convert float string representation to inv-culture double!
                                        If longValue <> 0 Then DestRow(assignName) = longValue
                                    Case GetType(String).Name
                                        Dim tempStr As String = assignValue2
                                        ' In VB "\n" is the two-character text backslash-n, not a
                                        ' line break. The loop collapses repeated markers, so
                                        ' "a\n\n\nb" becomes "a\nb".
                                        While tempStr.IndexOf("\n\n") >= 0
                                            tempStr = tempStr.Replace("\n\n", "\n")
                                        End While 'while
                                        tempStr = tempStr.Trim
                                        If (tempStr.EndsWith("\n")) Then
                                            ' Two characters are removed because the marker is two
                                            ' characters long. "text\n" becomes "text".
                                            tempStr = Left(tempStr, tempStr.Length - 2)
                                        End If
                                        If (tempStr = "\n") Then
                                            tempStr = ""
                                        End If
                                        ' An empty result leaves the column as it was. The
                                        ' trailing comment notes that other routines rely on the
                                        ' existing value staying.
                                        If (tempStr.Trim.Length > 0) Then DestRow(assignName) = tempStr 'else: no change! (internal note used by some Shape-Creation-Routines!)
                                    Case GetType(Teigha.DatabaseServices.Entity).Name
                                        'FINE, used in 'ExchangeMain.shpExportDoIt()'
                                    Case GetType(System.Object).Name
                                        'FINE, used in 'ExchangeMain.shpExportDoIt()'
                                    Case Else
                                        ' Any column type not listed above is logged as a critical
                                        ' message, and the column is not written.
                                        MessageAdd2("Nicht definierter Datentyp '" & DestRow.Table.Columns(assignName).DataType.Name & "'", , Error_Critical)
                                End Select
                            Catch ex As Exception
                                ' A conversion failure is logged with the column type and
                                ' evaluated text, and the loop continues with the next entry.
                                MessageAdd2("Fehler bei Daten/Datentyp '" & DestRow.Table.Columns(assignName).DataType.Name & "' und Wert:'" & assignValue2 & "'", ex)
                            End Try
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Only exceptions outside the per-entry conversion block reach this point, for example
            ' a missing row column or a failed lookup. They abort the whole routine with False.
            MessageAdd2("Fehler beim Speichern von Attributen in den SHP-Record.", ex)
            Return False
        End Try

    End Function

    Public Shared Sub OOCExchange_ShapeExportToFDO()

        ' Every step below runs only while success is still True, so the first failure skips all
        ' later steps except the lock release and the failure message.
        Dim success As Boolean = True

        Dim doc As Document = Nothing
        Dim docLock As DocumentLock = Nothing

        Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = Nothing
        Dim DispRep As OOCDispRep = Nothing

        ' These option variables are passed to the options call and then used by the preparation
        ' step.
        Dim ExportAllToOneGroup_EsriSHP As Boolean = False
        Dim ExportAlsoSingleObjects_EsriSHP As Boolean = True
        Dim FdoStructDS As DataSet = Nothing

        Dim DefaultDecimalPrecision As Integer = 0

        Dim ExportObjects As Collection = Nothing

        If success Then
            ' Without an active document nothing else runs. The failure message is added and the
            ' final error notice is shown.
            doc = AcadDocument_Current

            success = Not doc Is Nothing
            If Not success Then MessageAdd2("Kein aktives Dokument (keine aktive Zeichnung)")
        End If 'if

        If success Then

            KernelConnDoc = KernelConnApp.KernelConnDocActive
            success = Not KernelConnDoc Is Nothing
            If Not success Then MessageAdd2("Kein aktiver OOC-Kern (AutoCAD neu starten)")
        End If 'if

        If success Then
            Dim fileName As String = ""
            Dim useDefaultName As Boolean = False

            ' Export group handling, decimal precision, display representation and the set of
            ' export objects are taken from the options call. The file name and default-name flag
            ' are not used later in this command.
            success = ExChangeMain.ShpExportgetOptions(doc, KernelConnDoc.pOOCConfigData.OOCDispRepColl, False, DispRep, fileName, useDefaultName, _
                                          ExportAllToOneGroup_EsriSHP, ExportAlsoSingleObjects_EsriSHP, _
                                          DefaultDecimalPrecision, ExportObjects)
            If success Then
                ' A missing or empty object collection is treated as failure, so an empty
                ' selection ends the command.
                success = Not ExportObjects Is Nothing AndAlso ExportObjects.Count > 0
                If Not success Then MessageAdd2("Kein Shape-Daten zum Export markiert")
            End If 'if
        End If 'if

        Dim manualInputs As TORTERIOTypeDesc = Nothing
        If success Then
            ' A returned Nothing together with success means no tagged attributes exist, and the
            ' dialog is skipped. Preparation then receives Nothing as manualInputs.
            success = ExChangeMain.getManualInputAttributDefinitions(KernelConnDoc.pOOCConfigData.OOCObjectColl, DispRep, manualInputs)
            'False: war Fehler.
            'True: OK, mit getaggten Attribute (döf TORTERIOTypeDesc).
            'True: OK, ohne getaggte Attribute (KEIN TORTERIOTypeDesc).
            If success AndAlso Not manualInputs Is Nothing Then
                Dim form As New F_OOCAttributes
                form.setLocation(Bricscad.ApplicationServices.Application.MainWindow)
                form.ManualAttributes = manualInputs
                form.ShowAsFilter = 0
                ' The dialog is modal. The edited attribute set is read back afterwards, and only
                ' the OK button lets the export continue.
                form.ShowDialog()
                manualInputs = form.ManualAttributes
                success = form.ButtonPressed_OK
                If Not success Then
                    'Formular abgebrochen (Cancel) oder mit Fehler (X) geschlossen!
                End If
            End If
        End If 'if

        If success Then
            ' The structure dataset is built from the selected objects. A dataset without tables
            ' counts as failure.
            FdoStructDS = OOCFdoLink_internal.getFdoStructure_as_Dataset(doc, True, ExportObjects)
            success = Not FdoStructDS Is Nothing AndAlso FdoStructDS.Tables.Count > 0
        End If 'if

        If success Then
            ' The lock is taken only once the preparation step is reached, because that step
            ' changes the drawing.
            docLock = doc.LockDocument()
            success = prepareEntsForExportToFDO(doc, KernelConnDoc, DispRep, FdoStructDS, _
                                        ExportAllToOneGroup_EsriSHP, ExportAlsoSingleObjects_EsriSHP, _
                                        DefaultDecimalPrecision, manualInputs)
        End If 'if

        ' Writing uses only the prepared dataset and runs while the document lock is still held.
        If success Then success = writeEntsToFDO(FdoStructDS)


        ' The lock is released whether preparation or writing succeeded or failed. When no lock
        ' was taken, nothing is disposed.
        If Not docLock Is Nothing Then
            docLock.Dispose()
            docLock = Nothing
        End If 'if
        ' Detailed messages were already logged by the failing step. The command line only points
        ' the user to the log.
        If Not success Then AcSendMessage(ControlChars.NewLine & "Fehler bei ShapeExport, siehe Log(TORTERIOMessages)", True)

        ' Focus returns to the drawing window in every case, including failure.
        AcSetFocus()

    End Sub

End Class
