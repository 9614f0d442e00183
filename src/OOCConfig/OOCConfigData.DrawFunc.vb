Namespace OOCConfig

    Partial Public Class OOCConfigData

        ''' <summary>
        ''' A draw function of an object: which function (OOCDefDrawFunc, its "Name"), for
        ''' which display representation, with which settings (OOCDrawFuncPropsA) and of which
        ''' sub-type (OOCDrawFuncPropsSubType, an instance of one of the OOCObjectDrawFuncProps_*
        ''' or OOCObjectExchangeFunc_* classes).
        ''' </summary>
        Public Class OOCObjectDrawFunc
            ''' <summary>
            ''' Key of the function in its object's draw function collection, as ID.ToString. When
            ''' OOCDrawFuncColl(True) merges in sub-objects, a sub-object's function with an ID the
            ''' object already holds is left out, so the ID decides which of two functions is kept.
            ''' </summary>
            Public Property ID As Integer
            Public Property OOCObject As OOCObject
            Public Property OOCDispRep As OOCDispRep
            Public Property DispReprVID As Integer
            ''' <summary>Value-list row of the draw function; its "Name" selects the drawing code.</summary>
            Public Property OOCDefDrawFunc As Object
            ''' <summary>
            ''' Settings of this function. A settings object built with ConfigRow Nothing carries
            ''' only its defaults.
            ''' </summary>
            Public Property OOCDrawFuncPropsA As OOCObjectDrawFuncPropA
            ''' <summary>
            ''' Held as Object, so callers tell the kind by the run-time type. That type is one of
            ''' the empty marker classes below, which carry no data of their own.
            ''' </summary>
            Public Property OOCDrawFuncPropsSubType As Object
            Public Property GridTxt As String = ""
            Public Property IsErased As Boolean
            ''' <summary>True when the drawing depends on the neighbouring objects.</summary>
            Public Property isNeighbourDepending As Boolean
        End Class

        ''' <summary>
        ''' The settings of one draw function. An instance made without a configuration row holds
        ''' the defaults.
        ''' </summary>
        Public Class OOCObjectDrawFuncPropA

            ''' <summary>How the base height of 3D bodies is taken from the terrain.</summary>
            Public Enum Base3DHeightTypes As Integer
                ''' <summary>
                ''' These numbers are what a configuration row gives for ThreeDBaseHeightType, since
                ''' enum settings are parsed from integers.
                ''' </summary>
                EDT_3DBase_HT_Min = 0
                EDT_3DBase_HT_Mid = 1
                EDT_3DBase_HT_Max = 2
                EDT_3DBase_HT_Abs = 3
                EDT_3DBase_HTEval_Abschnitte = 4
                EDT_3DBase_HTEval_HoehenBez = 5
            End Enum

            Private pOOCConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData

            ''' <summary>
            ''' Property initializers run before this body, so the instance starts with defaults
            ''' such as BlockScale 1, EntColor 256 and EntTrueColor -1, and keeps them when
            ''' ConfigRow is Nothing or no row matches. Rows are applied in order, so a repeated
            ''' name ends with its last readable value.
            ''' </summary>
            Public Sub New(ByVal ConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData, ByVal ConfigRow As Object)
                pOOCConfigData = ConfigData
                ' ConfigRow: the settings' rows (ObjectDrawFuncVID, Name, Value) of one draw function;
                ' each row sets the property of its name. Unknown names and unreadable values are
                ' logged and leave the defaults.
                If ConfigRow IsNot Nothing Then
                    ' The casts to IEnumerable and DataRow sit outside the Try, so a ConfigRow of
                    ' another kind throws out of the constructor instead of being logged.
                    For Each PropRow As DataRow In CType(ConfigRow, IEnumerable)
                        ' The name is trimmed but its case is kept; the special-name test and the
                        ' property lookup both ignore case.
                        Dim PropName As String = CStr(PropRow("Name")).Trim
                        ' A DBNull value becomes empty text. A String property is then cleared, a
                        ' Boolean becomes False, and a number or enum fails to parse, is logged
                        ' and keeps its default.
                        Dim PropValue As String = If(IsDBNull(PropRow("Value")), "", CStr(PropRow("Value")))
                        Try
                            ' Checked before the reflection lookup because its target properties
                            ' are Hashtables, which the type filter below would reject as unknown.
                            If PropName.ToUpper = "OOCOBJIDSNEIGHBOURSNODISPREP" Then
                                ' "ID;ID@n;...": every ID keys the first table, those with "@n" the second too
                                For Each Entry As String In PropValue.Split(";"c)
                                    ' Example: the Value "12; 15@2 ;;@4" gives keys "12" and "15"
                                    ' in the first table, each mapped to itself, and "15" mapped
                                    ' to "15@2" in the second. The empty entry and "@4" have no ID
                                    ' and are skipped.
                                    Dim EntryID As String = Entry.Split("@"c)(0).Trim
                                    If EntryID.Length = 0 Then Continue For
                                    ' Assigning through the indexer overwrites a repeated ID
                                    ' instead of throwing as Add would. Entries add to what
                                    ' earlier rows stored rather than replacing it.
                                    OOCObjIDsNeighboursNoDispRep_AsHashtable(EntryID) = EntryID
                                    ' The whole entry is trimmed, so " 15@2 " is stored as "15@2"
                                    ' under the key "15".
                                    If Entry.Contains("@") Then OOCObjIDsNeighboursNoDispRep_AsHashtable2(EntryID) = Entry.Trim
                                Next
                                ' Skips the generic property assignment below, which would reject
                                ' this name.
                                Continue For
                            End If
                            ' The match ignores case, so a row named "blockscale" sets BlockScale.
                            Dim Prop As System.Reflection.PropertyInfo = Me.GetType.GetProperty(PropName, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase)
                            ' Accepts only writable public instance properties of primitive, enum
                            ' or String type. Boolean, Short, Integer, Double and the LineWeight
                            ' and Base3DHeightTypes enums can be set. OOCObjectDrawFunc and the
                            ' two Hashtables cannot, and are reported like unknown names.
                            If Prop Is Nothing OrElse Not Prop.CanWrite OrElse Not (Prop.PropertyType.IsPrimitive OrElse Prop.PropertyType.IsEnum OrElse Prop.PropertyType Is GetType(String)) Then
                                ' Only a warning is logged; the loop goes on with the next row.
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zeichenfunktion " & CStr(PropRow("ObjectDrawFuncVID")) & ": Eigenschaft '" & PropName & "' unbekannt", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                            ElseIf Prop.PropertyType Is GetType(String) Then
                                ' Text is stored exactly as given, untrimmed, unlike the values of
                                ' the other types.
                                Prop.SetValue(Me, PropValue, Nothing)
                            ElseIf Prop.PropertyType Is GetType(Boolean) Then
                                ' "1", "-1" and "true" in any case give True. Every other text,
                                ' including "yes" or empty, gives False, so this branch never
                                ' throws.
                                Prop.SetValue(Me, PropValue.Trim = "1" OrElse PropValue.Trim = "-1" OrElse PropValue.Trim.ToUpper = "TRUE", Nothing)
                            ElseIf Prop.PropertyType.IsEnum Then
                                ' Enums are configured by number, not by member name. "2" for
                                ' ThreeDBaseHeightType gives EDT_3DBase_HT_Max, while
                                ' "EDT_3DBase_HT_Max" fails Integer.Parse and is logged.
                                Prop.SetValue(Me, [Enum].ToObject(Prop.PropertyType, Integer.Parse(PropValue.Trim, System.Globalization.CultureInfo.InvariantCulture)), Nothing)
                            Else
                                ' Numbers are parsed with the invariant culture, so decimals take
                                ' a point, as in "0.5". A Short such as EntColor given "40000"
                                ' overflows, and an Integer given "1.5" fails. Both are caught and
                                ' logged like any failure here.
                                Prop.SetValue(Me, Convert.ChangeType(PropValue.Trim, Prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture), Nothing)
                            End If
                        Catch ex As System.Exception
                            ' The property keeps the value it had before this row: its default or
                            ' an earlier row's value.
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zeichenfunktion " & CStr(PropRow("ObjectDrawFuncVID")) & ": Wert '" & PropValue & "' der Eigenschaft '" & PropName & "' ungültig", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                        End Try
                    Next
                End If
            End Sub

            ''' <summary>The draw function these settings belong to.</summary>
            Public Property OOCObjectDrawFunc As OOCObjectDrawFunc

            ' Text values (names, formulas, lists); empty when not configured
            Public Property DrawFilterEval As String = ""
            ''' <summary>
            ''' Like every text setting, kept verbatim from the row, surrounding spaces included,
            ''' and cleared by an empty or DBNull Value; nothing here parses or checks these
            ''' formulas and lists.
            ''' </summary>
            Public Property BlockName As String = ""
            Public Property AttFill As String = ""
            Public Property BackGroundBlockName As String = ""
            Public Property BlockDistStr As String = ""
            Public Property BlockDistVariaStr As String = ""
            Public Property BlockRotationVariaStr As String = ""
            Public Property BlockScaleVariaStr As String = ""
            Public Property GlobalScaleAttribute_Multiplicator As String = ""
            Public Property FollowLineDistAMultiplierAtt As String = ""
            Public Property FollowLineDistBMultiplierAtt As String = ""
            Public Property WidthMultiplyFormula As String = ""
            Public Property HatchScaleMultiplierAtt As String = ""
            Public Property HatchAngleAdditiveAtt As String = ""
            Public Property HatchPatternName As String = ""
            Public Property HatchPatternName2 As String = ""
            Public Property SegAngle As String = ""
            Public Property SegHatchDistAMultiplierAtt As String = ""
            Public Property SegHatchDistBMultiplierAtt As String = ""
            Public Property SymbVertexStart_BlockName As String = ""
            Public Property SymbVertexEnd_BlockName As String = ""
            Public Property ThreeDBaseHeightAddValueStr As String = ""
            Public Property ThreeDExtrusionHeightStr As String = ""
            Public Property DgmMoveUpStr As String = ""
            Public Property DgmDestName As String = ""
            Public Property DgmGradingDestHeightType As String = ""
            Public Property DgmGradingDestHeightStr As String = ""
            Public Property DgmGradingNeigungStr As String = ""
            Public Property BlockRotAdditiveAtt As String = ""
            Public Property BlockScaleAddFormula As String = ""
            Public Property ThreeDBlockZScaleStr As String = ""
            Public Property TextStyle As String = ""
            Public Property TextHorizontalAlignment As String = ""
            Public Property TextVerticalAlignment As String = ""
            Public Property TextValue As String = ""
            Public Property TxtBorderScaleMultiplierAtt As String = ""
            Public Property AnnoBlockNameA As String = ""
            Public Property AnnoBlockNameB As String = ""
            Public Property DissolveName As String = ""
            Public Property DissolveOOCObjIDs As String = ""
            Public Property DissolveIncludeAttNames As String = ""
            Public Property DissolveExludeAttNames As String = ""
            Public Property OffsetDistAttribute As String = ""
            Public Property LayerName As String = ""
            Public Property LayerLineType As String = ""
            Public Property EntLineType As String = ""
            Public Property LTypeScaleMultiplierAtt As String = ""
            Public Property MaterialName As String = ""
            Public Property ShpExchange_ShapeFileName As String = ""
            Public Property ShpIn_ObjectIdEval As String = ""
            Public Property ShpIn_AttributesEval As String = ""
            Public Property ShpIn_RotationEval As String = ""
            Public Property ShpIn_DispAbsXEval As String = ""
            Public Property ShpIn_DispAbsYEval As String = ""
            Public Property ShpIn_AnnoDisplayScaleFilter As String = ""
            Public Property ShpIn_AnnoScale As String = ""
            Public Property ShpOut_AttributesEval As String = ""

            ' Switches
            Public Property AnnoLineDraw As Boolean
            Public Property AnnoLineToBorder As Boolean
            Public Property BlockDistIsAbsolute As Boolean
            Public Property EntExplode As Boolean
            Public Property FillFromSubObjects As Boolean
            Public Property PolyLineGen As Boolean
            ''' <summary>
            ''' Both polylines default to drawn, so a configuration that names neither still draws
            ''' them; only a row with a false value turns one off.
            ''' </summary>
            Public Property PLineDraw1 As Boolean = True
            Public Property PLineDraw2 As Boolean = True
            ''' <summary>
            ''' Both segment hatches default to visible in the same way.
            ''' </summary>
            Public Property SegHatchVisible1 As Boolean = True
            Public Property SegHatchVisible2 As Boolean = True
            Public Property DgmRemoveInsideData As Boolean
            Public Property DgmExpToFaces As Boolean
            Public Property OffsetDistIsAbsolute As Boolean
            ''' <summary>
            ''' Layers default to plottable unless a row gives a false value.
            ''' </summary>
            Public Property LayerPlotable As Boolean = True
            Public Property ShpIn_DispAbs_AsAnnoPosition As Boolean

            ' Lengths, scales and angles
            Public Property Width As Double
            ''' <summary>
            ''' Scale factors here and in the hatch, vertex symbol and annotation block settings
            ''' default to 1, while the other lengths and angles default to 0.
            ''' </summary>
            Public Property BlockScale As Double = 1
            Public Property RotationRad As Double
            Public Property OffsetDist As Double
            Public Property FollowLineDistA As Double
            Public Property FollowLineDistB As Double
            Public Property FollowLineCountB As Double
            Public Property FollowLineDistStartEnd As Double
            Public Property FollowLineDistType2MIN As Double
            Public Property FollowLineRotAddPerItem As Double
            Public Property HatchPatternScale As Double = 1
            Public Property HatchPatternScale2 As Double = 1
            Public Property HatchPatternAngle As Double
            Public Property HatchPatternAngle2 As Double
            Public Property SegHatchDist As Double
            Public Property SegHatchDist2 As Double
            Public Property PLineWidth1 As Double
            Public Property PLineWidth2 As Double
            Public Property SymbVertexStart_Scale As Double = 1
            Public Property SymbVertexStart_DistFromStart As Double
            Public Property SymbVertexStart_SegMinSize As Double
            Public Property SymbVertexStart_SegMinAngle As Double
            Public Property SymbVertexStart_Angle As Double
            Public Property SymbVertexEnd_Scale As Double = 1
            Public Property SymbVertexEnd_DistFromEnd As Double
            Public Property SymbVertexEnd_SegMinSize As Double
            Public Property SymbVertexEnd_SegMinAngle As Double
            Public Property SymbVertexEnd_Angle As Double
            Public Property TextHeight As Double
            Public Property BackGroundBlockDist As Double
            Public Property AnnoLineMinDist As Double
            Public Property AnnoBlockScaleA As Double = 1
            Public Property AnnoBlockScaleB As Double = 1
            Public Property EntLineTypeScale As Double

            ' Codes, theme IDs and true colours (0xRRGGBB, -1 none)
            Public Property DispOrder As Integer
            Public Property FollowLineDistType As Integer
            Public Property FollowLineSymbAlignment As Integer
            Public Property SegBaseThemeID As Integer
            Public Property SymbVertexStart_AngleType As Integer
            Public Property SymbVertexEnd_AngleType As Integer
            Public Property SymbVertexStart_SymbAlignment As Integer
            Public Property SymbVertexEnd_SymbAlignment As Integer
            Public Property BlockScaleAddAttScaleType As Integer
            Public Property TextLesbar As Integer
            Public Property AnnoLineToBorderThemeID As Integer
            ''' <summary>
            ''' Set from a decimal integer: an RGB value such as 0x00FF00 is written "65280", and
            ''' the text "0x00FF00" fails to parse and is logged.
            ''' </summary>
            Public Property EntTrueColor As Integer = -1
            Public Property EntTrueColor2 As Integer = -1
            Public Property EntTrueColor3 As Integer = -1
            Public Property EntTrueColor4 As Integer = -1
            Public Property LayerTrueColor As Integer = -1

            ' Draw order, ACI colours (256 by layer, -1 true colour) and transparencies
            Public Property DrawOrderFinal As Short = 50
            ''' <summary>
            ''' The four entity colours start at 256 and the layer colour at 7. They are read as
            ''' Short, so text outside that range is logged and the default kept.
            ''' </summary>
            Public Property EntColor As Short = 256
            Public Property EntColor2 As Short = 256
            Public Property EntColor3 As Short = 256
            Public Property EntColor4 As Short = 256
            ''' <summary>
            ''' The transparencies start at 0 unless a row sets them.
            ''' </summary>
            Public Property EntTransparency As Short
            Public Property EntTransparency2 As Short
            Public Property EntTransparency3 As Short
            Public Property EntTransparency4 As Short
            Public Property LayerColor As Short = 7
            Public Property LayerTransparency As Short

            ' Line weights
            Public Property AnnoLineWeightInternal As Teigha.DatabaseServices.LineWeight = Teigha.DatabaseServices.LineWeight.ByLayer
            Public Property EntLineWeightInternal As Teigha.DatabaseServices.LineWeight = Teigha.DatabaseServices.LineWeight.ByLayer
            Public Property LayerLineWeightInternal As Teigha.DatabaseServices.LineWeight = Teigha.DatabaseServices.LineWeight.ByLayer

            ' Kind of base height of 3D bodies
            Public Property ThreeDBaseHeightType As Base3DHeightTypes = Base3DHeightTypes.EDT_3DBase_HT_Min

            ''' <summary>Objects whose neighbourhood gets no display: keyed by the OOCObjectID string.</summary>
            Public Property OOCObjIDsNeighboursNoDispRep_AsHashtable As New System.Collections.Hashtable
            ''' <summary>The same objects as values "OOCObjectID@n".</summary>
            Public Property OOCObjIDsNeighboursNoDispRep_AsHashtable2 As New System.Collections.Hashtable
        End Class

        ''' <summary>Sub-type marker: polyline.</summary>
        Public Class OOCObjectDrawFuncProps_PLine
        End Class

        ''' <summary>Sub-type marker: polyline over the dissolved outline.</summary>
        Public Class OOCObjectDrawFuncProps_PLineDissolved
        End Class

        ''' <summary>Sub-type marker: hatch.</summary>
        Public Class OOCObjectDrawFuncProps_Hatch
        End Class

        ''' <summary>Sub-type marker: segmented hatch.</summary>
        Public Class OOCObjectDrawFuncProps_HatchSegmented
        End Class

        ''' <summary>Sub-type marker: text annotation.</summary>
        Public Class OOCObjectDrawFuncProps_TextAnno
        End Class

        ''' <summary>Sub-type marker: block reference annotation.</summary>
        Public Class OOCObjectDrawFuncProps_BlockRefAnno
        End Class

        ''' <summary>Sub-type marker: shapefile import of geometries.</summary>
        Public Class OOCObjectExchangeFunc_ImportGeom
        End Class

        ''' <summary>Sub-type marker: shapefile import of annotations.</summary>
        Public Class OOCObjectExchangeFunc_ImportAnnotation
        End Class

    End Class

End Namespace
