' Transfers entities built from shapefile data sets into the OoC kernel, and also offers an
' export-preparation entry point that only reports a message. For the transfer, each DataTable row
' names an OOC object and a draw function. The row's CAD entities are looked up by handle in one
' document transaction and gathered into parallel, index-aligned arrays: one set for geometries
' and one for point annotations. Formula strings from the draw function properties are filled from
' the row by FormulaReplaceVariables and evaluated by FormulaEval to give attribute values,
' rotations and display offsets. The transaction is committed before the arrays go to
' Kernel_GeomAdd and Kernel_GeomAnnotationAdd, and each batch may then be erased in a fresh
' transaction.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel.OOCReport
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOFollowLine
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOGeneral
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.Language.Translations
Imports Bricscad.EditorInput
Imports Teigha.Runtime

Partial Public Class OOCDocCommands

  ''' <summary>
  ''' Moves shapefile-derived entities into the kernel in two passes over every table. The first
  ''' pass collects islands and the second collects the other geometries and point annotations. The
  ''' document transaction is committed before the kernel is called, and source entities are erased
  ''' afterwards only when CadGeom_Delete is set. Exceptions in the outer block are reported.
  ''' </summary>
  Private Shared Function transferEntsToKernel(ByRef AcadDoc As Document,
                                               ByRef KernelConnDoc As OOCKernelConnDoc,
                                               ByRef ConfigData As OOCConfigData,
                                               ByRef DS As DataSet, ByVal ShpImportEvalMode As Integer) As Boolean
    ' RetValue becomes True only if the whole outer Try finishes. Per-row, per-attribute and erase
    ' failures are reported and swallowed, so True does not mean every row was transferred.
    Dim RetValue As Boolean = False
    ' The kernel's GeomDrawEnable flag is captured here and written back in Finally, so the caller
    ' sees the original value again whatever the kernel calls did to it.
    Dim KernelGeomEnable As Boolean = KernelConnDoc.OOCKernel.GeomDrawEnable
    ' The geometry arrays are filled in lock step, with one entry per geometry in each of ThemeID,
    ' EntHandle, Points, Attrib and DispRel. The n-th entries of all five always describe the same
    ' entity.
    Dim GeomInsOoCThemeID As New TORTERIOArray
    Dim GeomInsEntHandle As New TORTERIOArray
    Dim GeomInsPoints As New TORTERIOArray
    Dim GeomInsAttrib As New TORTERIOArray
    Dim GeomInsDispRel As New TORTERIOArray

    ' The annotation arrays follow the same lock-step rule. AnnoInsPosition holds one single-point
    ' array per annotation.
    Dim AnnoInsOoCThemeID As New TORTERIOArray
    Dim AnnoInsEntHandle As New TORTERIOArray
    Dim AnnoInsPosition As New TORTERIOArray
    Dim AnnoInsDispAbs As New TORTERIOArray

    ' These are the ObjectIds of entities queued for the kernel, erased after the matching kernel
    ' call only when CadGeom_Delete is set. Entities moved to the error layer are never added
    ' here.
    Dim GeomObjectID_del As New ObjectIdCollection
    Dim AnnoObjectID_del As New ObjectIdCollection

    Dim DocTrans As Transaction = Nothing

    Try
      ' One transaction covers both collection passes, including the entity lookups by handle. If
      ' anything throws before the commit below, Finally disposes it uncommitted, which aborts the
      ' changes made through it.
      DocTrans = AcadDoc.TransactionManager.StartTransaction
      Dim ms As BlockTableRecord = getModelSpace(DocTrans, AcadDoc.Database, OpenMode.ForWrite)

      'OOC-Objekte für die Annotationsdatei ermitteln (entspricht nicht dem 1:1 abzuarbeitenden Datensatz)
      If Not DS Is Nothing AndAlso Not DS.Tables Is Nothing AndAlso DS.Tables.Count > 0 Then
        Dim DSTotalCount As Integer = 0
        ' Pass one gathers only islands, from two sources: the ExpIsLands collection stored on a
        ' row, and rows flagged EntIsIsland themselves. Running it over all tables before pass two
        ' puts every island ahead of ordinary geometry in the arrays.
        For Each DT As DataTable In DS.Tables
          'Daten für den Import vorbereiten 										
          'Geometrien aus shp herausholen
          Dim Entities() As DataRow = DT.Select("", "EntIsIsland DESC,EntLen DESC")	'sonst muss beim Löschen von Inseln die Umgebung neu berechnet werden!
          ' Rows are sorted islands first, then by EntLen descending. For example, an island row
          ' of length 50 comes before a non-island row of length 200.
          For Each Ent As DataRow In Entities
            ' A negative OOCObjectID excludes the row from both passes. A row with ExpIsLands
            ' takes this branch even when it is itself flagged as an island, so its own entity is
            ' not added in pass one; if it is not flagged, pass two adds it as normal geometry.
            If CType(Ent("OOCObjectID"), Integer) >= 0 AndAlso
            DT.Columns.Contains("ExpIsLands") AndAlso Not IsDBNull(Ent("ExpIsLands")) Then
              'Check auf Inselobjekt
              Try
                ' Assigning the cell to a DBObjectCollection throws if the cell holds another
                ' type. The surrounding Try reports that as an island assignment error and
                ' continues with the next row.
                Dim IsLands As DBObjectCollection = Ent("ExpIsLands")
                ' An empty collection, or an OOCObjectID missing from OOCObjectColl, makes the row
                ' contribute nothing here, with no message.
                If Not IsLands Is Nothing AndAlso IsLands.Count > 0 AndAlso
                ConfigData.OOCObjectColl.Contains(Ent("OOCObjectID").ToString) Then
                  Dim ConfigObject As OOCConfigData.OOCObject = ConfigData.OOCObjectColl(Ent("OOCObjectID").ToString)
                  'Die OoC-Zuweisung ist hier immer der Theme-InselDefaultObject
                  If Not ConfigObject.OOCTheme.DefaultObject Is Nothing Then
                    Dim EntAcad As Entity
                    ' Each entity in the collection becomes its own kernel geometry using the
                    ' theme's default object. A zero relative display offset is queued with it to
                    ' keep DispRel aligned with the other arrays.
                    For Each EntAcad In IsLands
                      ' ThemeID, EntHandle, Points, Attrib and DispRel are appended together for each
                      ' geometry. This keeps them index-aligned for Kernel_GeomAdd.
                      GeomInsOoCThemeID.Add(ConfigObject.OOCTheme.ID)
                      Dim OOCGeomInfo As New OOCGeomInfo(KernelConnDoc)
                      OOCGeomInfo.OOCObject = ConfigObject.OOCTheme.DefaultObject
                      ' Handle.Value is the numeric handle passed to the kernel; the ObjectId
                      ' recorded below is kept for the later erase.
                      GeomInsEntHandle.Add(EntAcad.Handle.Value)
                      GeomInsPoints.Add(OOCDrawFunc.getPointsFromEntity(EntAcad, KernelConnDoc.Tolerance))
                      GeomInsAttrib.Add(OOCGeomInfo.OOCAttributes)
                      GeomInsDispRel.AddP(New OOCGeomBaseXYZR(0, 0, 0))
                      GeomObjectID_del.Add(EntAcad.ObjectId)
                    Next

                  Else
                    MessageAdd2("Für OOCObject '" & Ent("OOCObjectID").ToString & "' ist keine Definition/Inseldefinition vorhanden", Nothing, MsgTypes.All, False, Nothing)
                    ' When the theme lacks a default object, every island entity of the row goes
                    ' to the error layer and nothing is queued, so none of them is erased later.
                    Dim EntAcad As Entity
                    For Each EntAcad In IsLands
                      'Entity auf Fehlerlayer setzen
                      Call ExChangeMain.setEntToErrLayer(Nothing, AcadDoc, EntAcad, ExChangeMain.LayerNameSuffix_Err)
                    Next
                  End If
                End If
              Catch ex As Exception
                MessageAdd2("Zuweisungsfehler Inselobjekt", ex, MsgTypes.All, False, Nothing)
              End Try
            ElseIf CType(Ent("OOCObjectID"), Integer) >= 0 AndAlso
            DT.Columns.Contains("EntIsIsLand") AndAlso Not IsDBNull(Ent("EntIsIsLand")) AndAlso CBool(Ent("EntIsIsland")) AndAlso
            ConfigData.OOCObjectColl.Contains(Ent("OOCObjectID").ToString) Then
              Dim ConfigObject As OOCConfigData.OOCObject = ConfigData.OOCObjectColl(Ent("OOCObjectID").ToString)
              ' The island row's own entity is found from its EntHandle string and opened for
              ' write in the shared transaction. Unlike the ExpIsLands branch, this branch has no
              ' Try of its own, so a failure here ends the whole transfer in the outer Catch.
              Dim EntObjectID As ObjectId = getObjectIDByHandle(AcadDoc.Database, CStr(Ent("EntHandle")))
              Dim EntFromDB As Entity = DocTrans.GetObject(EntObjectID, OpenMode.ForWrite)
              'Die OoC-Zuweisung ist hier immer der Theme-InselDefaultObject
              If Not ConfigObject.OOCTheme.DefaultObject Is Nothing Then
                GeomInsOoCThemeID.Add(ConfigObject.OOCTheme.ID)
                Dim OOCGeomInfo As New OOCGeomInfo(KernelConnDoc)
                OOCGeomInfo.OOCObject = ConfigObject.OOCTheme.DefaultObject
                GeomInsEntHandle.Add(EntFromDB.Handle.Value)
                GeomInsPoints.Add(OOCDrawFunc.getPointsFromEntity(EntFromDB, KernelConnDoc.Tolerance))
                GeomInsAttrib.Add(OOCGeomInfo.OOCAttributes)
                GeomInsDispRel.AddP(New OOCGeomBaseXYZR(0, 0, 0))
                ' Only this error-free path records the ObjectId for erasure.
                GeomObjectID_del.Add(EntFromDB.ObjectId)
              Else
                MessageAdd2("Für OOCObject '" & Ent("OOCObjectID").ToString & "' ist keine Definition/Inseldefinition vorhanden", Nothing, MsgTypes.All, False, Nothing)
                'Entity auf Fehlerlayer setzen
                Call ExChangeMain.setEntToErrLayer(Nothing, AcadDoc, EntFromDB, ExChangeMain.LayerNameSuffix_Err)
              End If
            End If
          Next
        Next

        'Objekte anlegen
        Dim ObjQty As Integer = 0
        Dim AreaQty As Integer = 0
        ' Pass two handles every non-island row with a non-negative OOCObjectID, using the same
        ' sort order. The row's draw function decides between geometry import and annotation
        ' import, and rows whose function is neither type are skipped silently.
        For Each DT As DataTable In DS.Tables
          'Daten für den Import vorbereiten 										
          'Geometrien aus shp herausholen
          Dim Entities() As DataRow = DT.Select("", "EntIsIsland DESC,EntLen DESC")	'sonst muss beim Löschen von Inseln die Umgebung neu berechnet werden!
          For Each Ent As DataRow In Entities
            ' A missing EntIsIsland column or a DBNull value counts as not being an island.
            If CType(Ent("OOCObjectID"), Integer) >= 0 AndAlso
            (Not DT.Columns.Contains("EntIsIsland") OrElse IsDBNull(Ent("EntIsIsland")) OrElse Not CBool(Ent("EntIsIsland"))) Then

              ' Any failure within one row, such as an unknown OOCDrawFuncID or an unresolvable
              ' handle, is reported as an assignment error and the loop goes on with the next row.
              Try
                If ConfigData.OOCObjectColl.Contains(Ent("OOCObjectID").ToString) Then
                  'Config zum Planelement
                  Dim ConfigObject As OOCConfigData.OOCObject = ConfigData.OOCObjectColl(Ent("OOCObjectID").ToString)
                  'Export-DisplayFunc zum OOCObject in Record ermitteln
                  Dim csOOCDispFunc As OOCConfigData.OOCObjectDrawFuncPropA = CType(ConfigObject.OOCDrawFuncColl(False).Item(Ent("OOCDrawFuncID").ToString), OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA
                  'Typ von Exportfunc abfragen
                  Dim EntObjectID As ObjectId = getObjectIDByHandle(AcadDoc.Database, Ent("EntHandle").ToString)
                  Dim EntFromDB As Entity = DocTrans.GetObject(EntObjectID, OpenMode.ForWrite)
                  If Not EntFromDB Is Nothing Then
                    ' The branch is chosen by comparing the full type name of
                    ' OOCDrawFuncPropsSubType with the names of the two import function types, so
                    ' only those two exact types have any effect.
                    Dim ExportDispFuncSubType As String = csOOCDispFunc.OOCObjectDrawFunc.OOCDrawFuncPropsSubType.ToString
                    Select Case ExportDispFuncSubType
                      Case GetType(OOCConfigData.OOCObjectExchangeFunc_ImportGeom).ToString
                        'Import Geometrie
                        GeomInsOoCThemeID.Add(ConfigObject.OOCTheme.ID)
                        Dim OOCGeomInfo As New OOCGeomInfo(KernelConnDoc)
                        ' Here OOCObject is the row's configured object itself, not the theme
                        ' default object used for islands.
                        OOCGeomInfo.OOCObject = ConfigObject
                        GeomInsEntHandle.Add(EntFromDB.Handle.Value)
                        GeomInsPoints.Add(OOCDrawFunc.getPointsFromEntity(EntFromDB, KernelConnDoc.Tolerance))
                        'Attributswerte via Formel eval
                        Dim AttributesEvaluated As String = ""
                        ' After the row's values are substituted, ShpIn_AttributesEval must yield
                        ' "key:value" pairs separated by "|||", and a value may begin with "=".
                        ' For example, "Name:'A'|||Width:=2*3" gives key Name with value 'A' and
                        ' key Width with formula 2*3.
                        If Not csOOCDispFunc.ShpIn_AttributesEval Is Nothing AndAlso csOOCDispFunc.ShpIn_AttributesEval.Length > 0 Then
                          AttributesEvaluated = ExChangeMain.FormulaReplaceVariables(Ent, csOOCDispFunc.ShpIn_AttributesEval)
                          If Not AttributesEvaluated Is Nothing AndAlso AttributesEvaluated.Length > 0 Then
                            Dim AttributeValues() As String = Split(AttributesEvaluated, "|||")
                            AttributesEvaluated = ""
                            For p As Integer = 0 To AttributeValues.GetUpperBound(0)
                              ' The key is part 0 of the pair split at ":". Mid then starts two
                              ' characters after the key's length, skipping the colon; for
                              ' "Width:=2*3" the key Width has length 5, and Mid from position 7
                              ' gives "=2*3".
                              Dim AttributeKey As String = TORTERIOString.TORTERIO_StringPart(AttributeValues(p), 0, ":")
                              Dim AttributeValue As String = Mid(AttributeValues(p), AttributeKey.Length + 2)
                              If AttributeValue.StartsWith("=") Then AttributeValue = Mid(AttributeValue, 2)
                              ' Every value, formula or not, goes through FormulaEval. A result
                              ' containing SYNTAXERROR or EXCEPTION in any case is discarded and
                              ' the unevaluated text is kept, so a plain literal that fails to
                              ' evaluate still arrives as written.
                              Dim FormulaEvaluated As String = ExChangeMain.FormulaEval(AttributeValue, ShpImportEvalMode).ToString
                              If Not FormulaEvaluated.ToUpper Like "*SYNTAXERROR*" AndAlso Not FormulaEvaluated.ToUpper Like "*EXCEPTION*" Then
                                AttributeValue = FormulaEvaluated
                              End If
                              ' An empty value is never stored; if its formula also reported an
                              ' error, that error is messaged instead.
                              If AttributeValue.Length > 0 Then
                                ' After evaluation, one enclosing pair of single quotes and then
                                ' one enclosing pair of double quotes is removed, so 'A' becomes
                                ' A.
                                If AttributeValue.StartsWith("'") AndAlso AttributeValue.EndsWith("'") Then AttributeValue = Mid(AttributeValue, 2, AttributeValue.Length - 2)
                                If AttributeValue.StartsWith("""") AndAlso AttributeValue.EndsWith("""") Then AttributeValue = Mid(AttributeValue, 2, AttributeValue.Length - 2)
                                Try
                                  ' Attributes are stored under "TORTERIOKey_" plus the key. An
                                  ' unknown key is reported, not thrown, and the remaining pairs
                                  ' are still processed.
                                  If OOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & AttributeKey) Then
                                    CType(OOCGeomInfo.OOCAttributes.Item("TORTERIOKey_" & AttributeKey), OOCKernel.TORTERIOAttribute).Value = AttributeValue
                                  Else
                                    MessageAdd2("Fehler bei Übernahme von Attribut '" & AttributeKey & "', Attributswert '" & AttributeValue & "' (" & ConfigObject.Description & ")", Nothing, MsgTypes.All, False, Nothing)
                                  End If
                                Catch ex As Exception
                                  MessageAdd2("Fehler bei Übernahme von Attribut '" & AttributeKey & "', Attributswert '" & AttributeValue & "'", ex, MsgTypes.All, False, Nothing)
                                End Try
                              ElseIf FormulaEvaluated.ToUpper Like "*SYNTAXERROR*" OrElse FormulaEvaluated.ToUpper Like "*EXCEPTION*" Then
                                MessageAdd2("Fehler bei Formel " & AttributeValue & vbCrLf & "retournierte: " & FormulaEvaluated, Nothing, MsgTypes.All, False, Nothing)
                              End If
                            Next
                          End If
                        End If

                        ' The attribute collection is queued even when some pairs failed, so the
                        ' geometry is still transferred with those attributes unchanged.
                        GeomInsAttrib.Add(OOCGeomInfo.OOCAttributes)
                        GeomObjectID_del.Add(EntFromDB.ObjectId)
                        'Anzeigeinfo - CSDispRecord - Geometrieinfo abhandeln
                        Dim geomIns As New OOCGeomBaseXYZR(0, 0, 0)
                        'Bei Flächen die Rotation aus dem Massenpunkt übernehmen
                        If ConfigObject.OOCTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Point Then
                          ' geomInsMP is the first entry of the point list just queued for this
                          ' entity, read back through the last index of GeomInsPoints.
                          Dim geomInsMP As OOCGeomBaseXYZR = CType(GeomInsPoints(GeomInsPoints.Count - 1), TORTERIOArray)(0) 'Massenpunkt
                          If Not csOOCDispFunc.ShpIn_RotationEval Is Nothing AndAlso csOOCDispFunc.ShpIn_RotationEval.Length > 0 Then
                            Dim ValueFromFormulaTmp As String = ExChangeMain.FormulaReplaceVariables(Ent, csOOCDispFunc.ShpIn_RotationEval)
                            Dim ValueFromFormula As Object = ExChangeMain.FormulaEval("(" & ValueFromFormulaTmp & ")", ShpImportEvalMode)
                            If Not ValueFromFormula Is Nothing AndAlso ValueFromFormula.ToString.Length > 0 Then
                              ' Val after replacing "," with "." accepts decimal commas, so "12,5"
                              ' gives 12.5. Val reads only the leading numeric part and gives 0
                              ' for text without one.
                              geomInsMP.Rotation = Val(ValueFromFormula.ToString.Replace(",", "."))
                            End If
                          End If

                          ' The X and Y formulas give absolute display coordinates and are wrapped
                          ' in parentheses before evaluation.
                          If Not csOOCDispFunc.ShpIn_DispAbsXEval Is Nothing AndAlso csOOCDispFunc.ShpIn_DispAbsXEval.Length > 0 Then
                            Dim ValueFromFormulaTmp As String = ExChangeMain.FormulaReplaceVariables(Ent, csOOCDispFunc.ShpIn_DispAbsXEval)
                            Dim ValueFromFormula As Object = ExChangeMain.FormulaEval("(" & ValueFromFormulaTmp & ")", ShpImportEvalMode)
                            If Not ValueFromFormula Is Nothing AndAlso ValueFromFormula.ToString.Length > 0 Then
                              geomIns.X = Val(ValueFromFormula.ToString.Replace(",", "."))
                            End If
                          End If

                          If Not csOOCDispFunc.ShpIn_DispAbsYEval Is Nothing AndAlso csOOCDispFunc.ShpIn_DispAbsYEval.Length > 0 Then
                            Dim ValueFromFormulaTmp As String = ExChangeMain.FormulaReplaceVariables(Ent, csOOCDispFunc.ShpIn_DispAbsYEval)
                            Dim ValueFromFormula As Object = ExChangeMain.FormulaEval("(" & ValueFromFormulaTmp & ")", ShpImportEvalMode)
                            If Not ValueFromFormula Is Nothing AndAlso ValueFromFormula.ToString.Length > 0 Then
                              geomIns.Y = Val(ValueFromFormula.ToString.Replace(",", "."))
                            End If
                          End If
                          ' A result of 0 means no offset and stays zero; any other value is made
                          ' relative to the mass point. For example, formula X 105 with mass point
                          ' X 100 stores offset 5. An absolute coordinate of exactly 0 therefore
                          ' also yields no offset.
                          If Not geomIns.X = 0 Then			'= 0: reale Koordinate ist in GeomInsPointes hinterlegt!
                            geomIns.X -= geomInsMP.X 'GeometriePunkt ohne RotationWert
                          End If
                          If Not geomIns.Y = 0 Then			'= 0: reale Koordinate ist in GeomInsPointes hinterlegt!
                            geomIns.Y -= geomInsMP.Y 'GeometriePunkt ohne RotationWert
                          End If
                        End If

                        ' Island entries from the first pass added a zero offset to GeomInsDispRel
                        ' in that pass.
                        GeomInsDispRel.AddP(geomIns)
                      ' Annotation import accepts only entities whose exact runtime type is
                      ' DBPoint. Derived types and all other entities go to the error layer
                      ' through the document transaction and are not queued.
                      Case GetType(OOCConfigData.OOCObjectExchangeFunc_ImportAnnotation).ToString
                        'Import Annotationen
                        If EntFromDB.GetType.Equals(GetType(DBPoint)) Then
                          AnnoInsOoCThemeID.Add(ConfigObject.OOCTheme.ID)
                          AnnoInsEntHandle.Add(EntFromDB.Handle.Value)
                          Dim Point As Point3d = CType(EntFromDB, DBPoint).Position
                          ' Rotation starts at 0 and is replaced only when the rotation formula
                          ' yields non-empty text.
                          Dim PointWithRotation As New OOCGeomBaseXYZR(Point.X, Point.Y, Point.Z, 0)
                          Dim Island As New TORTERIOArray
                          If Not csOOCDispFunc.ShpIn_RotationEval Is Nothing AndAlso csOOCDispFunc.ShpIn_RotationEval.Length > 0 Then
                            Dim ValueFromFormulaTmp As String = ExChangeMain.FormulaReplaceVariables(Ent, csOOCDispFunc.ShpIn_RotationEval)
                            Dim ValueFromFormula As Object = ExChangeMain.FormulaEval("(" & ValueFromFormulaTmp & ")", ShpImportEvalMode)
                            If Not ValueFromFormula Is Nothing AndAlso ValueFromFormula.ToString.Length > 0 Then
                              PointWithRotation.Rotation = Val(ValueFromFormula.ToString.Replace(",", "."))
                            End If
                          End If
                          Dim DispAbs As New OOCGeomBaseXYZR(0, 0, 0, 0)
                          If Not csOOCDispFunc.ShpIn_DispAbsXEval Is Nothing AndAlso csOOCDispFunc.ShpIn_DispAbsXEval.Length > 0 Then
                            Dim ValueFromFormulaTmp As String = ExChangeMain.FormulaReplaceVariables(Ent, csOOCDispFunc.ShpIn_DispAbsXEval)
                            Dim ValueFromFormula As Object = ExChangeMain.FormulaEval("(" & ValueFromFormulaTmp & ")", ShpImportEvalMode)
                            If Not ValueFromFormula Is Nothing AndAlso ValueFromFormula.ToString.Length > 0 Then
                              DispAbs.X = Val(ValueFromFormula.ToString.Replace(",", "."))
                            End If
                          End If

                          If Not csOOCDispFunc.ShpIn_DispAbsYEval Is Nothing AndAlso csOOCDispFunc.ShpIn_DispAbsYEval.Length > 0 Then
                            Dim ValueFromFormulaTmp As String = ExChangeMain.FormulaReplaceVariables(Ent, csOOCDispFunc.ShpIn_DispAbsYEval)
                            Dim ValueFromFormula As Object = ExChangeMain.FormulaEval("(" & ValueFromFormulaTmp & ")", ShpImportEvalMode)
                            If Not ValueFromFormula Is Nothing AndAlso ValueFromFormula.ToString.Length > 0 Then
                              DispAbs.Y = Val(ValueFromFormula.ToString.Replace(",", "."))
                            End If
                          End If
                          ' ShpIn_DispAbs_AsAnnoPosition decides how the formula coordinates are
                          ' used. When set, a non-zero value moves the annotation itself and the
                          ' offset stays zero; otherwise the value becomes an offset from the
                          ' point. With point X 100 and formula X 103, set gives position 103 and
                          ' offset 0, unset gives position 100 and offset 3.
                          If csOOCDispFunc.ShpIn_DispAbs_AsAnnoPosition Then
                            If Not DispAbs.X = 0 Then
                              PointWithRotation.X = DispAbs.X
                              DispAbs.X = 0
                            End If
                            If Not DispAbs.Y = 0 Then
                              PointWithRotation.Y = DispAbs.Y
                              DispAbs.Y = 0
                            End If
                          Else
                            If Not DispAbs.X = 0 Then
                              DispAbs.X -= Point.X		'DispAbx = res-geometrie! initiale x-Geometrie dann GeomMP.x in Formel eval und da bereits das X
                            End If
                            If Not DispAbs.Y = 0 Then
                              DispAbs.Y -= Point.Y		'DispAbx = res-geometrie! initiale y-Geometrie dann GeomMP.y in Formel eval und da bereits das Y
                            End If
                          End If

                          ' The kernel receives each annotation position as a one-element array
                          ' holding the point together with its rotation.
                          Island.AddP(PointWithRotation)
                          AnnoInsPosition.Add(Island)
                          AnnoInsDispAbs.Add(DispAbs)
                          AnnoObjectID_del.Add(EntFromDB.ObjectId)
                        Else
                          Call ExChangeMain.setEntToErrLayer(DocTrans, AcadDoc, EntFromDB, ExChangeMain.LayerNameSuffix_Err)
                        End If
                    End Select

                  End If
                End If

              Catch ex As Exception
                'Kein Zuweisungsdefinitionsarray gefunden!
                MessageAdd2("Zuweisungsfehler", ex, MsgTypes.All, False, Nothing)
              End Try
            End If
          Next
        Next
        'Commit des Docs, bevor mit dem Kernel irgendwelche Modifikationen gemacht werden!!!
        If Not DocTrans Is Nothing Then
          DocTrans.Commit()
          DocTrans.Dispose()
          ' Setting DocTrans to Nothing keeps the outer Finally from disposing it a second time
          ' and lets the erase blocks reuse the variable.
          DocTrans = Nothing
        End If

        ' With no queued geometry the kernel is not called and nothing is erased.
        If GeomInsEntHandle.Count > 0 Then
          'Änderungen an den Kernel übergeben
          AcSendMessage(vbCr & GeomInsEntHandle.Count.ToString & " Elemente werden an OoC-Kernel übergeben", True, False, True)
          '---------------------------------------------------------------
          Dim DoChangeKODObjects As Integer
          ' The returned integer is only reported as the count taken over. Erasure below does not
          ' depend on it, so every queued entity is erased when CadGeom_Delete is set.
          DoChangeKODObjects = KernelConnDoc.Kernel_GeomAdd(GeomInsOoCThemeID, GeomInsEntHandle, GeomInsPoints, GeomInsAttrib, Nothing, GeomInsDispRel, False)
          '---------------------------------------------------------------
          AcSendMessage(vbCr & DoChangeKODObjects.ToString & " Elemente übernommen", True, False, True)
          'Löschen der referenzierten Entities
          If My.Settings.CadGeom_Delete AndAlso GeomObjectID_del.Count > 0 Then
            ' Erasure runs in its own transaction after the kernel call. If any erase throws, the
            ' commit is skipped and none of this batch is erased; the exception is reported.
            Try
              DocTrans = AcadDoc.TransactionManager.StartTransaction
              For Each geomObjectID As ObjectId In GeomObjectID_del
                ' Invalid or already erased ids are skipped rather than opened.
                If geomObjectID.IsValid AndAlso Not geomObjectID.IsErased Then
                  DocTrans.GetObject(geomObjectID, OpenMode.ForWrite).Erase()
                End If
              Next
              DocTrans.Commit()
            Catch ex As Exception
              MessageAdd2("Fehler beim Löschen der übernommenen Elemente", ex, MsgTypes.All, False, Nothing)
            Finally
              If Not DocTrans Is Nothing Then
                DocTrans.Dispose()
                DocTrans = Nothing
              End If
            End Try
          End If
        End If

        ' Annotations are sent after geometries. A failed geometry erase does not stop them, but
        ' an exception from Kernel_GeomAdd ends the method before this point.
        If AnnoInsEntHandle.Count > 0 Then
          'Änderungen an den Kernel übergeben
          AcSendMessage(vbCr & AnnoInsEntHandle.Count.ToString & " Annotations werden an OoC-Kernel übergeben", True, False, True)
          '---------------------------------------------------------------
          Dim DoChangeKODObjects As Integer
          DoChangeKODObjects = KernelConnDoc.Kernel_GeomAnnotationAdd(AnnoInsOoCThemeID, AnnoInsEntHandle, AnnoInsPosition, True, AnnoInsDispAbs, Nothing, Nothing)
          '---------------------------------------------------------------
          AcSendMessage(vbCr & DoChangeKODObjects.ToString & " Annotations übernommen", True, False, True)
          'Löschen der referenzierten Entities
          If My.Settings.CadGeom_Delete AndAlso AnnoObjectID_del.Count > 0 Then
            ' This uses the same erase pattern as for geometries: any failure skips the commit, so
            ' none of the annotation batch is erased.
            Try
              DocTrans = AcadDoc.TransactionManager.StartTransaction
              For Each geomObjectID As ObjectId In AnnoObjectID_del
                If geomObjectID.IsValid AndAlso Not geomObjectID.IsErased Then
                  DocTrans.GetObject(geomObjectID, OpenMode.ForWrite).Erase()
                End If
              Next
              DocTrans.Commit()
            Catch ex As Exception
              MessageAdd2("Fehler beim Löschen der übernommenen Elemente", ex, MsgTypes.All, False, Nothing)
            Finally
              If Not DocTrans Is Nothing Then
                DocTrans.Dispose()
                DocTrans = Nothing
              End If
            End Try
          End If
        End If
      End If
      ' This line is also reached when DS is Nothing or has no tables. The transaction opened
      ' above is then never committed and is disposed in Finally, leaving the drawing unchanged.
      RetValue = True

    Catch ex As Exception
      MessageAdd2("Fehler bei Übergabe an den OoC-Kernel", ex, MsgTypes.All, False, Nothing)
    Finally
      ' Disposes a transaction left open by an exception, which aborts its pending changes.
      If Not DocTrans Is Nothing Then
        DocTrans.Dispose()
        DocTrans = Nothing
      End If
      KernelConnDoc.OOCKernel.GeomDrawEnable = KernelGeomEnable
    End Try
    Return RetValue
  End Function


  ''' <summary>
  ''' Reports through MessageAdd2 that the function is not available on BricsCAD and returns False.
  ''' No parameter is read or changed.
  ''' </summary>
  Private Shared Function prepareEntsForExport(ByRef AcadDoc As Document, ByRef KernelConnDoc As OOCKernelConnDoc, ByRef OOCConfigObjects As Collection, ByRef OOCExportDispRep As OOCConfigData.OOCDispRep,
                                          ByRef StructureDS As DataSet, ByVal ShpNamePrefix As String,
                                          ByRef RetLayerNames As Collection,
                                          ByRef RetGeomTypes As Collection,
                                          ByRef ManualInputValues As TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc,
                                          ByRef DissolveBeforeExport As Boolean,
                                          ByVal ExportViaFDO As Boolean, ByVal ExportScaleFilter As Integer) As Boolean
    Dim RetValue As Boolean = True


    MessageAdd2("Funktion in OoC basierend auf BricsCAD (noch) nicht implementiert.", Nothing, MsgTypes.All, False, Nothing)
    RetValue = False

    Return RetValue
  End Function


End Class
