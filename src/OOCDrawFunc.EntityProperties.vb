Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports ISHDBConnSelect_x64
Imports OOCConfig.OOCConfigData
Imports OOCConfig
Imports HMap
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOGis
Imports IFCExport

Partial Public Class OOCDrawFunc

#Region "Private Methods OOC-Kernel..."
#Region "Building geometric objects from OOC code"

    ''' <summary>
    ''' Get the offset of the given polygons. The offset depends on "OffsetToOuterSign".
    ''' If "Offset" is positive, it will be past on if "OffsetToOuterSign" is negative
    ''' (*(-1) reverses the sign)
    ''' </summary>
    ''' <param name="KernelConnDoc">The OOC-Kernel document</param>
    ''' <param name="BasePolys">Base polygons</param>
    ''' <param name="Offset">Offset in drawing units</param>
    ''' <param name="OffsetToOuterSign">-1 or 1</param>
    ''' <returns>DBObjectCollection of curves with offset</returns>
    Private Shared Function Kernel_GetPolyOffset(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef BasePolys As DBObjectCollection, ByRef Offset As Double, ByRef OffsetToOuterSign As Double) As DBObjectCollection
        ' Returns an empty collection when BasePolys is Nothing or empty.
        Dim RetArr As New DBObjectCollection
        Dim dblOffset As Double
        Dim colOffset As DBObjectCollection
        If Not (BasePolys Is Nothing) AndAlso BasePolys.Count > 0 Then
            If System.Math.Abs(Offset) > 0.0 Then
                ' Example: Offset 2.5 with OffsetToOuterSign -1 gives -2.5.
                dblOffset = Offset * OffsetToOuterSign
                For Each Poly As Curve In BasePolys
                    ' A curve that fails to offset is reported and skipped. The remaining curves
                    ' are still processed.
                    Try
                        colOffset = TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.offsetCurve(KernelConnDoc.AcadDoc, Poly, dblOffset, True, 0, -1.0)
                        If Not (colOffset Is Nothing) AndAlso colOffset.Count > 0 Then
                            For Each pline As Curve In colOffset
                                RetArr.Add(pline)
                            Next
                        End If
                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Offset", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
                    End Try
                Next
            Else
                'Don't offset, simply copy lines
                For Each Poly As Curve In BasePolys
                    RetArr.Add(Poly.Clone)
                Next
            End If
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' Get the Z-values from DGM entity along polyline with given chord height
    ''' </summary>
    ''' <param name="KernelConnDoc">The OOC-Kernel document</param>
    ''' <param name="TrAct">Active transaction to use</param>
    ''' <param name="Poly">The polyline to calculate Z-values along</param>
    ''' <returns>3D points with Z value from DGM</returns>
    Private Shared Function OOCDrawObjectSingle_getDgmPntsAlongPolyline(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                                          ByRef TrAct As Transaction,
                                                          ByRef Poly As Polyline,
                                                          ByVal DgmObjID As ObjectId) As Point3dCollection
        ' Returns Nothing on failure or when no heights are found, and never an empty collection.
        Dim DGMPntsFromPoly As Point3dCollection = Nothing

        Try

            Dim getDGMPoints As New Point3dCollection
            ' The chord height setting controls how finely arcs are segmented when heights are
            ' sampled along the curve.
            getDGMPoints = HMap.HMapDGM.getDGMPointsFromCurve(TrAct, KernelConnDoc.AcadDoc, DgmObjID, Poly, My.Settings.OOCArcSegmentation_DGM_ChordHeight)

            If Not (getDGMPoints Is Nothing) AndAlso getDGMPoints.Count > 0 Then
                'Als Ergebnis die neuen 3D-Koordinaten mit Z-Wert auf DGM weitergeben
                DGMPntsFromPoly = getDGMPoints
            End If

        Catch ex As Exception
            ' Any failure while reading heights is reported here, and the caller gets Nothing.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Ermittlung der Höhen aus Gelände entlang Polylinie", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
        End Try

        Return DGMPntsFromPoly
    End Function

    ''' <summary>
    ''' Sets normal properties for Autocad entities (colors,...)
    ''' based on the information from the given RepGroupObjectDrawProfile
    ''' </summary>
    ''' <param name="KernelConnDoc">The OOC-Kernel document</param>
    ''' <param name="TrAct">Active transaction to use</param>
    ''' <param name="DBEntity">Autocad entity to work with</param>
    ''' <param name="OOCDrawFuncPropsA">Config data container</param>
    ''' <param name="DispRepInfo">Display representation props from layer table</param>
    ''' <returns>0 = Successful, Errorcode != 0 on fault</returns>
    ''' <remarks>Added coloring settings</remarks>
    Private Shared Function OOCDrawObjectSingle_SetDefaultProperties(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                        ByRef TrAct As Transaction,
                                        ByRef DBEntity As Entity,
                                        ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                        ByRef DispRepInfo As OOCAcad.LstItemDispRep,
                                        ByRef OOCObjectAttributes As Microsoft.VisualBasic.Collection,
                                        Optional ByVal SpecialColorIndex As Integer = 0) As Integer
        ' Always returns 0. Failures are only reported through the message list, so callers cannot
        ' detect them from the result.
        Dim RetErr As Integer = 0
        Try
            If Not DBEntity Is Nothing AndAlso Not OOCDrawFuncPropsA Is Nothing Then
                'Properties from OOCDrawFuncProps (from layer table info)
                If Not DBEntity.IsWriteEnabled Then DBEntity.UpgradeOpen()
                With OOCDrawFuncPropsA
                    'OOCDrawFuncPropsA.LayerName carries the name of the entity layer in normal case and the name of the 
                    'object layer when coloring by layer is activated in the document settings
                    If .LayerName.Length > 0 Then
                        Dim sEntLayer As String = .LayerName
                        ' A layer name containing << and >> is a formula evaluated against the
                        ' object's attributes. Any < or > left in the result is replaced by _
                        ' because layer names cannot contain them. For example, "A<1>" becomes
                        ' "A_1_".
                        If sEntLayer.Contains("<<") AndAlso sEntLayer.Contains(">>") Then
                            sEntLayer = KernelConnDoc.Kernel_FormulaEval(.LayerName, OOCObjectAttributes, Nothing, DispRepInfo.DrawScale, Nothing)
                            If sEntLayer.Contains("<") Then sEntLayer = sEntLayer.Replace("<", "_")
                            If sEntLayer.Contains(">") Then sEntLayer = sEntLayer.Replace(">", "_")
                        End If
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.setEntLayer(TrAct, KernelConnDoc.AcadDocDB, DBEntity, sEntLayer, .LayerColor, .LayerTrueColor, .LayerLineWeightInternal, .LayerLineType, .LayerPlotable, .LayerTransparency)
                    End If

                    ' Colour and transparency are chosen by SpecialColorIndex and set after the
                    ' layer, so they apply on top of the layer assignment.
                    OOCDrawObjectSingle_SetColorPropertiesSpecial(DBEntity, OOCDrawFuncPropsA, SpecialColorIndex)

                    If .EntLineType.Length > 0 Then
                        ' First assume the line type is already loaded. Only when assignment
                        ' throws is it loaded from ISHOOC.lin, then from ACAD.lin. Only the last
                        ' failure is reported, and the entity then keeps its line type.
                        Try
                            DBEntity.Linetype = .EntLineType
                        Catch ex1 As Exception
                            Try
                                KernelConnDoc.AcadDocDB.LoadLineTypeFile(.EntLineType, "ISHOOC.lin")
                                DBEntity.Linetype = .EntLineType
                            Catch ex2 As Exception
                                Try
                                    KernelConnDoc.AcadDocDB.LoadLineTypeFile(.EntLineType, "ACAD.lin")
                                    DBEntity.Linetype = .EntLineType
                                Catch ex3 As Exception
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Linientyp nicht geladen ('" & .EntLineType & "')", ex3, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
                                End Try
                            End Try
                        End Try
                    End If

                    Dim dblLineTypeScale As Double = .EntLineTypeScale
                    If .EntLineTypeScale > 0.0 Then
                        'Dash length was given in config in drawing units. Now scale according to m1-settings.
                        'Get multiplier for linetype scale if present.
                        Dim sLineTypeScaleAtt As String = OOCDrawFuncPropsA.LTypeScaleMultiplierAtt.Trim
                        If sLineTypeScaleAtt.Length > 0 Then
                            ' Val returns 0 for a non-numeric formula result. The positive check
                            ' below ignores that, so the base scale stays.
                            Dim dblLineTypeScaleAtt As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.LTypeScaleMultiplierAtt, OOCObjectAttributes, Nothing, DispRepInfo.DrawScale, Nothing))
                            ' The multiplier only scales the configured value. A multiplier of 3
                            ' on base 2 gives 6 before the M1 recalculation.
                            If dblLineTypeScaleAtt > 0.0 Then dblLineTypeScale = dblLineTypeScale * dblLineTypeScaleAtt
                        End If
                        If My.Settings.OOCLineTypeScale_RecalcByScale AndAlso DispRepInfo.M1 <> DispRepInfo.DrawScale.ToString Then
                            ' The configured dash length assumes scale M1, so it is moved to the
                            ' drawing scale. Base 2 with M1 "500" and DrawScale 1000 gives 2 / 500
                            ' * 1000 = 4. M1 is text and is compared with DrawScale as a string,
                            ' so "500" against 500 counts as equal and no recalculation happens.
                            DBEntity.LinetypeScale = dblLineTypeScale / Val(DispRepInfo.M1) * DispRepInfo.DrawScale
                        Else
                            DBEntity.LinetypeScale = dblLineTypeScale
                        End If
                    Else
                        If My.Settings.OOCLineTypeScale_RecalcByScale AndAlso DispRepInfo.M1 <> DispRepInfo.DrawScale.ToString Then
                            ' With no own scale configured, only the ratio is applied, and only
                            ' when recalculation is on. DrawScale 1000 with M1 "500" gives 2.
                            ' Otherwise the entity keeps its current linetype scale.
                            DBEntity.LinetypeScale = DispRepInfo.DrawScale / Val(DispRepInfo.M1)
                        End If
                    End If

                    ' Index 5 takes the bottom colours like index 2, but the annotation line
                    ' weight. Every other index uses the entity line weight.
                    If SpecialColorIndex = 5 Then
                        DBEntity.LineWeight = .AnnoLineWeightInternal 'Set line weight from modified full layer definition
                    Else
                        DBEntity.LineWeight = .EntLineWeightInternal 'Set line weight from modified full layer definition 
                    End If

                    If Not .MaterialName Is Nothing AndAlso .MaterialName.Length > 0 Then
                        'Create material and assign to object
                        Dim MaterialID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcMaterial.createMaterial(TrAct, KernelConnDoc.AcadDocDB, .MaterialName, System.Drawing.Color.FromArgb(.EntTrueColor), 0.5)
                        ' A warning is reported when the material id is invalid or erased, or when
                        ' assignment fails. Drawing continues either way.
                        If Not (MaterialID.IsValid AndAlso Not MaterialID.IsErased) OrElse Not TORTERIO.TORTERIOAcadConn.TORTERIOAcMaterial.setMaterial(DBEntity, MaterialID) Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating/assigning material '" & .MaterialName & "'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Errors_and_Warnings, False, Nothing)
                        End If
                    End If
                End With

            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No entity or no properties for entity found", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Errors_and_Warnings, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der Standard-AutoCAD-Elementeigenschaften", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Errors_and_Warnings, False, Nothing)
        End Try
        Return RetErr
    End Function

    ''' <summary>
    ''' Sets special color properties for Autocad entities
    ''' based on the information from the given RepGroupObjectDrawProfile
    ''' </summary>
    ''' <param name="DBEntity">Autocad entity to work with</param>
    ''' <param name="OOCDrawFuncPropsA">Config data container</param>
    ''' <param name="Index">0/1 = Normal objects, 2/5 = Bottom objects below the main object, 3 = Top object above the main object, 4 = Green object over the current object</param>
    ''' <returns>0 = Successful, Errorcode != 0 on fault</returns>
    ''' <remarks>Added coloring settings, added transparency settings</remarks>
    Private Shared Function OOCDrawObjectSingle_SetColorPropertiesSpecial(ByRef DBEntity As Entity,
                                                                          ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                          ByVal Index As Integer) As Integer
        Dim RetErr As Integer = 0
        Dim propEntColor As Int16
        Dim propEntTrueColor As Int32
        Dim propEntTransparency As Int16
        Try
            '0,1 = Normal
            '2,5 = Bottom objects below the main object
            '3 = Top object
            '4 = Green object over the current object (?)
            Select Case Index
                Case 0, 1
                    propEntColor = OOCDrawFuncPropsA.EntColor
                    propEntTrueColor = OOCDrawFuncPropsA.EntTrueColor
                    propEntTransparency = OOCDrawFuncPropsA.EntTransparency
                Case 2, 5 'Bottom
                    propEntColor = OOCDrawFuncPropsA.EntColor2
                    propEntTrueColor = OOCDrawFuncPropsA.EntTrueColor2
                    propEntTransparency = OOCDrawFuncPropsA.EntTransparency2
                Case 3 'Top
                    propEntColor = OOCDrawFuncPropsA.EntColor3
                    propEntTrueColor = OOCDrawFuncPropsA.EntTrueColor3
                    propEntTransparency = OOCDrawFuncPropsA.EntTransparency3
                Case 4 'Green = current workflow object (?)
                    propEntColor = OOCDrawFuncPropsA.EntColor4
                    propEntTrueColor = OOCDrawFuncPropsA.EntTrueColor4
                    propEntTransparency = OOCDrawFuncPropsA.EntTransparency4
            End Select

            ' An ACI index 0..255 wins over true colour. True colour is used only when the index
            ' is exactly -1 and the true colour is not negative. Every other case falls back to
            ' ByLayer.
            If propEntColor > -1 AndAlso propEntColor < 256 Then
                DBEntity.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, propEntColor)
            ElseIf propEntColor = -1 AndAlso propEntTrueColor > -1 Then
                ' Example: 16744512 (hex 00FF8040) gives R 255, G 128, B 64. Bits above the low 24
                ' are masked off.
                Dim R As Byte = CByte((propEntTrueColor And 16711680) / 256 / 256)
                Dim G As Byte = CByte((propEntTrueColor And 65280) / 256)
                Dim B As Byte = CByte(propEntTrueColor And 255)
                DBEntity.Color = Teigha.Colors.Color.FromRgb(R, G, B)
            Else
                DBEntity.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
            End If

            ' Transparency is applied for every Index, including one that matched no case.
            TORTERIOAcadConn.AcadVersionSpecific.setEntTransparency(DBEntity, propEntTransparency)

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der AutoCAD-Farbeigenschaften", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Errors_and_Warnings, False, Nothing)
        End Try
        Return RetErr
    End Function

    ''' <summary>
    ''' Sets the DrawOrder of the given DBObj to what was given in the OOCDrawFuncPropsA
    ''' </summary>
    ''' <param name="AcadDoc">Current document</param>
    ''' <param name="DBObj">Object to work with</param>
    ''' <param name="OOCDrawFuncPropsA">OOC object draw settings</param>
    Private Shared Sub OOCDrawObjectSingle_SetDrawOrder(ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                        ByRef DBObj As DBObject,
                                                        ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA)
        ' Only the DispOrder value of the settings is used: below 0 means bottom, 0 means keep,
        ' above 0 means top.
        OOCDrawObjectSingle_SetDrawOrder(AcadDoc, DBObj, OOCDrawFuncPropsA.DispOrder)
    End Sub

    ''' <summary>
    ''' Sets the DrawOrder of the given DBObj to the given direction
    ''' </summary>
    ''' <param name="AcadDoc">Current document</param>
    ''' <param name="DBObj">Object to work with</param>
    ''' <param name="DispOrder">Direction of draworder to set on object</param>
    Private Shared Sub OOCDrawObjectSingle_SetDrawOrder(ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                        ByRef DBObj As DBObject,
                                                        ByVal DispOrder As Integer)
        Select Case DispOrder
            Case Is < 0 'Bottom
                TORTERIOAcadConn.TORTERIOAcTools.setObjectDrawOrder(AcadDoc, DBObj.ObjectId, True, False, True)
            Case 0 'As recorded
                'SOLID filled hatch is sent to the very bottom
                If DBObj.GetType.Equals(GetType(Hatch)) AndAlso CType(DBObj, Hatch).PatternName.ToUpper = "SOLID" Then
                    TORTERIOAcadConn.TORTERIOAcTools.setObjectDrawOrder(AcadDoc, DBObj.ObjectId, True, False, True)
                End If
            Case Is > 0 'Top
                ' Moving to the top is skipped for SOLID hatches, so a solid fill is never brought
                ' to the front.
                If Not DBObj.GetType.Equals(GetType(Hatch)) OrElse CType(DBObj, Hatch).PatternName.ToUpper <> "SOLID" Then
                    TORTERIOAcadConn.TORTERIOAcTools.setObjectDrawOrder(AcadDoc, DBObj.ObjectId, False, False, True)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sets Hatch properties as given in the OOCDrawFuncProps and applies the rotation to the pattern.
    ''' </summary>
    ''' <param name="TrAct">Active transaction to work with</param>
    ''' <param name="Hatch">The Hatch to work on</param>
    ''' <param name="OOCDrawFuncPropsA">Config data container</param>
    ''' <param name="RotationDegree">Rotation</param>
    ''' <param name="UseAlternatePatternName">Use HatchPatternName2 instead of HatchPatternName</param>
    ''' <returns>On success = True, on error = False</returns>
    Private Shared Function OOCDrawObjectSingle_SetHatchProperties(ByRef TrAct As Transaction,
                                                                   ByRef Hatch As Hatch,
                                                                   ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                   ByVal RotationDegree As Double,
                                                                   Optional ByVal UseAlternatePatternName As Boolean = False) As Boolean
        Dim RetVal As Boolean = True
        Try
            If Not Hatch Is Nothing AndAlso Not OOCDrawFuncPropsA Is Nothing Then
                Dim useHatchPatternName As String = OOCDrawFuncPropsA.HatchPatternName
                ' HatchPatternName2 replaces the normal pattern name only when
                ' UseAlternatePatternName is set.
                If UseAlternatePatternName Then useHatchPatternName = OOCDrawFuncPropsA.HatchPatternName2

                Try
                    ' This resets general entity properties to the database defaults. Anything set
                    ' on this hatch before this call is overwritten.
                    Hatch.SetDatabaseDefaults()
                    If useHatchPatternName.ToUpper <> "SOLID" Then
                        Try
                            Hatch.SetHatchPattern(HatchPatternType.PreDefined, useHatchPatternName)
                            Hatch.PatternAngle = RotationDegree / 180 * Math.PI
                        Catch ex As Exception
                            Try
                                Hatch.SetHatchPattern(HatchPatternType.CustomDefined, useHatchPatternName)
                                Hatch.PatternAngle = RotationDegree / 180 * Math.PI
                            Catch ex2 As Exception
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen des Schraffurmusters '" & useHatchPatternName & "'", ex2, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
                                RetVal = False
                            End Try
                        End Try
                        ' The angle is set again here, whichever pattern call above succeeded.
                        ' Degrees are converted to radians, so 90 gives π/2.
                        Hatch.PatternAngle = RotationDegree / 180 * Math.PI
                    Else
                        ' SOLID gets no pattern angle.
                        Hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                    End If
                Catch ex1 As Exception
                    ' If the defaults or the SOLID pattern throw, one more custom-pattern attempt
                    ' is made. Only its failure makes the result False.
                    Try
                        Hatch.SetHatchPattern(HatchPatternType.CustomDefined, useHatchPatternName)
                    Catch ex2 As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen des Schraffurmusters '" & useHatchPatternName & "'", ex2, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
                        RetVal = False
                    End Try
                End Try
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Schraffur oder keine Zieleigenschaft für Schraffur uebergeben", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Errors_and_Warnings, False, Nothing)
                RetVal = False
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der Standard-AutoCAD-Elementeigenschaften", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
            RetVal = False
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Get the offset of the given vertizes.
    ''' </summary>
    ''' <param name="KernelConnDoc">The OOC-Kernel document</param>
    ''' <param name="Vertizes">TORTERIOArray of Host vertizes to offset</param>
    ''' <param name="Offset">Offset in drawing units</param>
    ''' <returns>TORTERIOArray with path points</returns>
    Private Shared Function Kernel_GetArcOffset(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                                ByRef Vertizes As TORTERIO.OOC.OOCKernel.TORTERIOArray,
                                                ByRef Offset As Double) As TORTERIO.OOC.OOCKernel.TORTERIOArray
        ' Returns Nothing when the host line cannot be built or the offset yields nothing.
        Dim RetArr As TORTERIO.OOC.OOCKernel.TORTERIOArray = Nothing
        Dim HostLine As Curve = createPLineFromVertArr(Vertizes, KernelConnDoc.Tolerance)
        If Not HostLine Is Nothing Then
            Dim offsetCollection As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset(KernelConnDoc.AcadDoc, HostLine, Offset, False)
            If Not (offsetCollection Is Nothing) AndAlso offsetCollection.Count > 0 Then
                ' Only the first offset result is read. All results and the temporary host line
                ' are disposed, so the caller gets points and no entities.
                RetArr = getPointsFromEntity(CType(offsetCollection(0), Polyline), 0.0) 'Only one single poly is given back
                While offsetCollection.Count > 0
                    Dim PPoly As DBObject
                    PPoly = offsetCollection.Item(0)
                    offsetCollection.RemoveAt(0)
                    PPoly.Dispose()
                End While
            End If
            HostLine.Dispose()
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Offset", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
        End If
        Return RetArr
    End Function

    ''' <summary>
    ''' Get the offset of the given polygons.
    ''' </summary>
    ''' <param name="KernelConnDoc">The OOC-Kernel document</param>
    ''' <param name="BasePolys">Base polygons</param>
    ''' <param name="Offset">Offset in drawing units</param>
    ''' <returns>DBObjectCollection of polylines with offset</returns>
    Private Shared Function Kernel_GetArcOffset(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef BasePolys As DBObjectCollection, ByRef Offset As Double) As DBObjectCollection
        Dim RetArr As New DBObjectCollection
        Dim colOffset As DBObjectCollection
        ' Unlike Kernel_GetPolyOffset, a zero offset returns an empty collection with no copies,
        ' and no sign is applied to Offset.
        If System.Math.Abs(Offset) > 0.0 Then
            If Not (BasePolys Is Nothing) AndAlso BasePolys.Count > 0 Then
                For Each Poly As Curve In BasePolys
                    Try
                        colOffset = TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.offsetCurve(KernelConnDoc.AcadDoc, Poly, Offset, True, 0, -1.0)
                        If Not (colOffset Is Nothing) AndAlso colOffset.Count > 0 Then
                            For Each pline As Curve In colOffset
                                RetArr.Add(pline)
                            Next
                        End If
                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Offset", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error_or_Failure, False, Nothing)
                    End Try
                Next
            End If
        End If
        Return RetArr
    End Function

    Private Shared Function OOCDrawObjectSingle_CreatePLine2DFromVertArr(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                                                         ByRef VertArr As TORTERIO.OOC.OOCKernel.TORTERIOArray) As Polyline2d
        Dim RetVal As Polyline2d = Nothing
        ' At least two vertices are needed, otherwise the result is Nothing.
        If Not VertArr Is Nothing AndAlso VertArr.Count > 1 Then
            ' If the constructor below throws, this empty polyline is returned instead of Nothing.
            RetVal = New Polyline2d()
            Dim pts As New Point3dCollection()
            Dim bulges As New DoubleCollection()
            For Each vert As OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR In VertArr
                pts.Add(New Point3d(vert.X, vert.Y, vert.Z))
                ' Every bulge is 0, so all segments are straight and the R value of the vertices
                ' is not carried over.
                bulges.Add(0.0)
            Next
            If pts.Count > 1 Then
                Try
                    ' The polyline is closed when the first and last points lie within tolerance.
                    ' The last point stays in the list in that case.
                    Dim closed As Boolean = (pts(0).DistanceTo(pts(pts.Count - 1)) < KernelConnDoc.Tolerance)
                    Dim newPoly As New Polyline2d(Poly2dType.SimplePoly, pts, 0.0, closed, 0.0, 0.0, bulges)
                    RetVal.Dispose()
                    RetVal = newPoly
                Catch ex As Exception

                End Try
            End If
            ' Only the point collection is disposed here. The polyline built from it is returned
            ' to the caller.
            pts.Dispose()
        End If
        Return RetVal
    End Function

#End Region

#Region "Helper Routine Herausnehmen"

    ''' <summary>
    ''' ExternalID is the entity handle. Returns Nothing when the handle does not resolve, the
    ''' entity is erased, or reading fails.
    ''' </summary>
    Friend Shared Function getPointsFromEntity(ByRef AcadDocDB As Database, ByVal ExternalID As Long, ByVal Tolerance As Double) As TORTERIO.OOC.OOCKernel.TORTERIOArray
        Dim RetArr As New TORTERIO.OOC.OOCKernel.TORTERIOArray
        Dim TrAct As Transaction = Nothing
        Try
            TrAct = AcadDocDB.TransactionManager.StartTransaction
            'Try to identify and read entity in AutoCAD via external ID
            Dim LineEntID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, ExternalID)
            If LineEntID.IsValid AndAlso Not LineEntID.IsErased Then
                Dim LineEnt As Entity = CType(TrAct.GetObject(LineEntID, OpenMode.ForRead), Entity)
                RetArr = getPointsFromEntity(LineEnt, Tolerance)
                LineEnt.Dispose()
            Else
                RetArr = Nothing
            End If
        Catch ex As Exception
            RetArr = Nothing
        Finally
            ' The transaction is only read from and is disposed without a commit, on both success
            ' and failure.
            If Not (TrAct Is Nothing) Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return RetArr
    End Function

#End Region
#End Region

End Class
