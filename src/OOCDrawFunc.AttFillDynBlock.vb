' Provides three shared helpers for drawing a configured object as a block reference inside a
' caller's open Transaction: one writes formula-driven values into attribute references, one works
' out an annotation rotation from an alignment mode, and one inserts a block (dynamic, or
' converted to a static block per visibility value) and then applies scale formulas. Configuration
' strings separate entries with "|||", and each entry splits at a colon into a key or property
' name and a value. Values are evaluated through KernelConnDoc.Kernel_FormulaEval against the
' geometry object's attributes. Errors are mostly reported through MessageAdd2 rather than thrown,
' so drawing continues after a single failed attribute or property.
Imports TORTERIO.Oracle
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCAcad.OOCConfigDataConn

Imports TORTERIO.OOC.OOCKernel
Imports Bricscad.ApplicationServices
Imports Bricscad.Internal
Imports Bricscad.EditorInput
Imports TORTERIO.FollowLine
Imports System.Runtime.InteropServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.OOC.OOCKernel.OOCDebug
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Partial Public Class OOCDrawFunc
    ''' <summary>
    ''' Fills attribute references from OOCDrawFuncPropsA.AttFill, adds a hyperlink for the
    ''' OOCHYPERLINK key, and turns multi-line values into extra cloned attributes stacked below the
    ''' original. The function returns False on every path, so callers cannot use the result to tell
    ''' whether anything was written.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AttFill(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                        ByRef TrAct As Transaction,
                                                        ByRef BlRef As BlockReference, ByRef AttColl As AttributeCollection,
                                                        ByRef KernelGeomObj As OOCGeom.OOCGeomBase,
                                                        ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                                        ByVal OOCSubObj As OOCObject,
                                                        ByVal DispRepScale As Double,
                                                        Optional ByRef GeomAnno As OOCAcad.OOCGeomInfo = Nothing) As Boolean
        Dim ret As Boolean = False

        ' Without a geometry object, draw properties or a non-blank AttFill string there is
        ' nothing to evaluate, so the method leaves the block untouched.
        If IsNothing(KernelGeomObj) Then Return ret
        If IsNothing(OOCDrawFuncPropsA) Then Return ret
        If IsNothing(OOCDrawFuncPropsA.AttFill) Then Return ret
        If OOCDrawFuncPropsA.AttFill.Trim.Length <= 0 Then Return ret

        Dim OOCDrawFuncPropsAAttFillColl As New Collection
        Dim strArr() As String
        ' Each entry has the form "Key: value" or "Key:=formula", and entries are separated by
        ' "|||".
        strArr = Split(OOCDrawFuncPropsA.AttFill.Trim, "|||")
        If strArr.GetUpperBound(0) < 0 Then Return ret
        Dim tempValKey As String
        Dim tempValKeyRaw As String
        Dim tempValFormula As String
        Dim tempVal As String

        ' By default, formulas see the geometry object's own attributes. When a sub-object is
        ' given, they see only the sub-object's attribute defaults (Name → ValDefault) instead.
        Dim KernelGeomObjAttributes As Collection = KernelGeomObj.Attributes
        If Not IsNothing(OOCSubObj) Then
            KernelGeomObjAttributes = New Collection
            If Not IsNothing(OOCSubObj.OOCAttributeColl) AndAlso OOCSubObj.OOCAttributeColl.Count > 0 Then
                For Each OOCConfigDataSubObjAtt As OOCConfigData.OOCObjectAttribute In OOCSubObj.OOCAttributeColl
                    Dim TORTERIOAttribute As New TORTERIOAttribute(OOCConfigDataSubObjAtt("Name").ToString, OOCConfigDataSubObjAtt("ValDefault").ToString)
                    ' A VB Collection throws on a duplicate key, so two sub-object attributes with
                    ' the same key end this method with an exception.
                    KernelGeomObjAttributes.Add(TORTERIOAttribute, TORTERIOAttribute.Key)
                Next
            End If
        End If
        For i As Integer = 0 To strArr.GetUpperBound(0) Step 1
            Dim strCheck As String = strArr(i).Trim
            If strCheck.Trim.Length > 0 Then
                ' Entries without a colon are skipped. Only the first colon splits the entry, so
                ' later colons stay part of the value.
                If strCheck.IndexOf(":"c) >= 0 Then
                    tempValKeyRaw = Left(strCheck, strCheck.IndexOf(":"c)).Trim
                    tempValKey = tempValKeyRaw.ToUpper
                    ' Mid is 1-based, so IndexOf + 2 is the character right after the colon. For
                    ' example, "Nr:=A" has its colon at index 2, and Mid(s, 4) gives "=A", so the
                    ' key becomes "NR".
                    tempValFormula = Mid(strCheck, strCheck.IndexOf(":"c) + 2).Trim
                    tempVal = ""
                    ' Only values starting with "=" are evaluated, using the first vertex and the
                    ' display scale; anything else is written literally. Vertizes(0) requires the
                    ' geometry to have at least one vertex.
                    If tempValFormula.StartsWith("=") Then
                        tempVal = KernelConnDoc.Kernel_FormulaEval(tempValFormula, KernelGeomObjAttributes, KernelGeomObj.Vertizes(0), DispRepScale, KernelGeomObj)
                    Else
                        tempVal = tempValFormula
                    End If
                    ' Keys are stored in upper case to match AttRef.Tag.ToUpper below. A key
                    ' repeated in AttFill makes Collection.Add throw, and that exception is not
                    ' caught here.
                    OOCDrawFuncPropsAAttFillColl.Add(tempVal, tempValKey)
                End If
            End If
        Next
        If OOCDrawFuncPropsAAttFillColl.Count > 0 Then
            If Not IsNothing(AttColl) AndAlso AttColl.Count > 0 Then
                For Each ObjID As ObjectId In AttColl
                    ' The attribute is opened for write even when erased or on a locked layer, and
                    ' TryCast leaves AttRef as Nothing for anything that is not an attribute
                    ' reference.
                    Dim AttRef As AttributeReference = TryCast(TrAct.GetObject(ObjID, OpenMode.ForWrite, True, True), AttributeReference)
                    If Not IsNothing(AttRef) Then
                        If OOCDrawFuncPropsAAttFillColl.Contains(AttRef.Tag.ToUpper) Then
                            Dim attTextStr As String
                            attTextStr = OOCDrawFuncPropsAAttFillColl(AttRef.Tag.ToUpper).ToString
                            ' A value is single-line only if it has neither a real line feed nor
                            ' the two-character text "\n". Both forms count as line breaks.
                            If attTextStr.IndexOf(vbLf) < 0 AndAlso attTextStr.IndexOf("\n") < 0 Then
                                AttRef.TextString = attTextStr
                            Else
                                Dim attTextStrArr() As String
                                ' The literal "\n" is normalised to vbLf before splitting, so
                                ' "A\nB" becomes the lines "A" and "B".
                                attTextStrArr = Split(attTextStr.Replace("\n", vbLf), vbLf)
                                Try
                                    Dim i As Integer
                                    Dim attTextStrArrIndexOffset As Integer = 0
                                    ' The first non-blank line replaces the original attribute's
                                    ' text, and the offset records where the remaining lines
                                    ' begin. If every line is blank, the attribute keeps its
                                    ' previous text and the offset stays 0.
                                    For i = 0 To attTextStrArr.GetUpperBound(0) Step 1
                                        If attTextStrArr(i).Trim.Length > 0 Then
                                            AttRef.TextString = attTextStrArr(i)
                                            attTextStrArrIndexOffset = i + 1
                                            Exit For
                                        End If
                                    Next
                                    'Attribute kopieren und in eigenem Koordinatensystem um -attRefHeight*1.4 nach unten kopieren.'
                                    'Copy attributes and copy them [-attRefHeight*1.4] in own coordinate system'
                                    Dim AttVertCount As Integer = 1
                                    ' Each further non-blank line becomes a clone whose tag gets a
                                    ' two-digit counter suffix (TAG01, TAG02, …), so clones never
                                    ' share the original tag.
                                    For i = attTextStrArrIndexOffset To attTextStrArr.GetUpperBound(0) Step 1
                                        If attTextStrArr(i).Trim.Length > 0 Then
                                            Dim attRefClone As AttributeReference
                                            attRefClone = AttRef.Clone
                                            attRefClone.Tag = attRefClone.Tag & Format(AttVertCount, "00")
                                            ' Each clone is shifted perpendicular to the text
                                            ' direction by AttVertCount × height × 1.4. With
                                            ' rotation 0 and height 2.5, the first clone moves (0,
                                            ' −3.5) and the second (0, −7). At rotation π/2, the
                                            ' first moves (+3.5, 0).
                                            Dim tempVect As New Vector3d(AttVertCount * AttRef.Height * 1.4 * Math.Sin(AttRef.Rotation), -AttVertCount * AttRef.Height * 1.4 * Math.Cos(AttRef.Rotation), 0)
                                            attRefClone.TransformBy(Matrix3d.Displacement(tempVect))
                                            attRefClone.TextString = attTextStrArr(i)
                                            ' The clone must be appended to the reference's
                                            ' attribute collection before the transaction is told
                                            ' about it, so it is owned by the block reference when
                                            ' registered.
                                            AttColl.AppendAttribute(attRefClone)
                                            TrAct.AddNewlyCreatedDBObject(attRefClone, True)
                                            AttVertCount += 1
                                        ElseIf attTextStrArr(i).Trim.Length = 0 Then
                                            Dim strTemp As String = attTextStrArr(i)
                                            Dim charIdx As Integer = 0
                                            While charIdx < strTemp.Length

                                                AttVertCount += 1

                                                charIdx += 1
                                            End While
                                        End If
                                    Next
                                Catch ex As Exception
                                    ' A failure here is only reported, so the loop carries on with
                                    ' the block's remaining attributes.
                                    MessageAdd2("Fehler bei Erstellung mehrzeiliger Attribute", ex)
                                End Try
                            End If
                            ' A non-empty OOCHYPERLINK value is also attached to the block
                            ' reference as a hyperlink, using the same text for name and
                            ' description.
                            If AttRef.Tag.ToUpper = "OOCHYPERLINK" AndAlso attTextStr.Length > 0 Then
                                Dim tempHyperlink As New HyperLink
                                tempHyperlink.Description = attTextStr
                                tempHyperlink.Name = attTextStr
                                BlRef.Hyperlinks.Add(tempHyperlink)
                            End If
                        End If
                    End If
                    ' Readability adjustment runs for every attribute in the collection, whether
                    ' or not AttFill supplied a value for it, using the block position as
                    ' reference.
                    If OOCDrawFuncPropsA.TextLesbar > 0 Then
                        TextLesbarWCS(AttRef, OOCDrawFuncPropsA.TextLesbar, BlRef.Position)
                    End If
                Next
            ElseIf OOCDrawFuncPropsAAttFillColl.Contains("OOCHYPERLINK") Then
                Dim attHyperlink As String = OOCDrawFuncPropsAAttFillColl("OOCHYPERLINK").ToString
                If attHyperlink.Trim.Length > 0 Then
                    Dim tempHyperlink As New HyperLink
                    tempHyperlink.Description = attHyperlink
                    tempHyperlink.Name = attHyperlink
                    tempHyperlink.SubLocation = attHyperlink
                    BlRef.Hyperlinks.Add(tempHyperlink)
                End If
            End If
            If Not IsNothing(AttColl) AndAlso AttColl.Count > 0 AndAlso Not IsNothing(GeomAnno) AndAlso GeomAnno.AttMoveAnnoExists Then
                Dim iC As Integer = 0
                For Each ObjID As ObjectId In AttColl
                    Dim attMoveX As Double
                    Dim attMoveY As Double
                    Select Case iC
                        Case 0
                            attMoveX = GeomAnno.AttMoveX0
                            attMoveY = GeomAnno.AttMoveY0
                        Case 1
                            attMoveX = GeomAnno.AttMoveX1
                            attMoveY = GeomAnno.AttMoveY1
                        Case 2
                            attMoveX = GeomAnno.AttMoveX2
                            attMoveY = GeomAnno.AttMoveY2
                        Case Else
                    End Select
                    If attMoveX = 0 And attMoveY = 0 Then

                    Else
                        Dim AttRef As AttributeReference = TryCast(TrAct.GetObject(ObjID, OpenMode.ForWrite, True, True), AttributeReference)
                        If Not IsNothing(AttRef) Then
                            Dim TextStr As String = AttRef.TextString
                            If Not String.IsNullOrEmpty(TextStr) Then


                            End If 'If Not String.IsNullOrEmpty(TextStr) Then
                        End If 'If Not IsNothing(AttRef) Then
                    End If 'If attMoveX = 0 And attMoveY = 0 Then
                Next
            End If 'If Not IsNothing(AttColl) AndAlso AttColl.Count > 0 AndAlso Not IsNothing(GeomAnno) AndAlso GeomAnno.AttMoveAnnoExists Then

        End If 'If OOCDrawFuncPropsAAttFillColl.Count > 0 Then


        Return ret
    End Function
    ''' <summary>
    ''' Returns a rotation in radians for an annotation. Modes −1/−100 take BaseRotation, modes
    ''' 5/500 take the direction of the polyline segment at BasePnt, and every other mode starts
    ''' from 0. RotationRad is added in all cases, and the result is normalised into 0…2π. Modes
    ''' with magnitude above 99 are additionally flipped so the angle reads upright.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_SetAnnotationRotation(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                                      ByVal BasePnt As Point3d,
                                                                      ByVal BaseRotation As Double,
                                                                      ByRef GeomEnt As Polyline,
                                                                      ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA) As Double
        Dim ret As Double = 0

        Select Case OOCDrawFuncPropsA.FollowLineSymbAlignment
            Case -1, -100  'haengend
                ret = BaseRotation
            Case 0  'auf Linie
            Case 1, 100  'stehend
            Case 2, 200
            Case 3, 300
            Case 4, 400
            Case 5, 500   'LeaderLeftSide
                If Not IsNothing(GeomEnt) Then
                    ' On a polyline, the integer part of the parameter is the index of the
                    ' segment's start vertex. At EndParam there is no following vertex, so the
                    ' parameter is stepped back one. For example, parameter 2.4 uses vertices 2
                    ' and 3, and an end parameter of 4 uses vertices 3 and 4.
                    Dim d1 As Double = GeomEnt.GetParameterAtPoint(BasePnt)
                    If d1 = GeomEnt.EndParam Then
                        d1 = d1 - 1
                    End If
                    Dim d1Pnt0 As Point3d = GeomEnt.GetPointAtParameter(Int(d1))
                    Dim d1Pnt1 As Point3d = GeomEnt.GetPointAtParameter(Int(d1) + 1)
                    ret = getAngle(d1Pnt0, d1Pnt1)
                End If
        End Select
        ret += OOCDrawFuncPropsA.RotationRad
        ' Brings the angle into range by whole turns; for example, −0.5 becomes about 5.78. A
        ' value of exactly 2π is left as it is.
        While ret < 0
            ret += 2 * Math.PI
        End While
        While ret > 2 * Math.PI
            ret -= 2 * Math.PI
        End While
        If Math.Abs(OOCDrawFuncPropsA.FollowLineSymbAlignment) > 99 Then
            ' For modes with magnitude above 99, angles strictly between π/2 and 3π/2 are turned
            ' by π. For example, 200° becomes 20°, while exactly 90° or 270° stay unchanged.
            If ret > Math.PI / 2 AndAlso ret < Math.PI + Math.PI / 2 Then
                ret -= Math.PI
            End If
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Inserts a block at Pnt and returns its reference, or Nothing if insertion fails. The spec is
    ''' "BlockName|||Prop:value|||…", taken from AlternativBlockNameProps or from splitting
    ''' BlockName. A sole "Sichtbarkeit:=" entry selects a static copy of the dynamic block for that
    ''' visibility; otherwise dynamic properties are set directly. Afterwards, the scale and Z-scale
    ''' formulas are applied.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_DynBlockInsert(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                               ByRef TrAct As Transaction,
                                                               ByRef KernelGeomObj As OOCGeom.OOCGeomBase,
                                                               ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                                               ByRef ModelSpace As BlockTableRecord,
                                                               ByVal Pnt As Point3d,
                                                               ByVal BlScale As Scale3d,
                                                               ByVal Rotation As Double,
                                                               ByVal DispRepScale As Double,
                                                               Optional ByVal AlternativBlockNameProps() As String = Nothing) As BlockReference
        OOCDrawObjectSingle_DynBlockInsert = Nothing
        Dim AlternativBlockNameProps_strArr() As String = Nothing
        If Not IsNothing(AlternativBlockNameProps) Then
            AlternativBlockNameProps_strArr = AlternativBlockNameProps
        Else
            AlternativBlockNameProps_strArr = Split(OOCDrawFuncPropsA.BlockName, "|||")
        End If

        ' A block name containing "<<" is treated as a formula and evaluated against the geometry
        ' attributes and first vertex.
        If AlternativBlockNameProps_strArr(0).Contains("<<") Then
            AlternativBlockNameProps_strArr(0) = KernelConnDoc.Kernel_FormulaEval(AlternativBlockNameProps_strArr(0), KernelGeomObj.Attributes, KernelGeomObj.Vertizes(0), DispRepScale, Nothing)
        End If

        Dim RotationTmp As Double = Rotation
        ' The additive rotation formula yields degrees; for example, 90 adds π/2. Val reads only a
        ' leading number, so text that is not numeric gives 0 and leaves the rotation unchanged.
        If OOCDrawFuncPropsA.BlockRotAdditiveAtt.Trim.Length > 0 Then
            Dim BlRotAdAtt As String = KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.BlockRotAdditiveAtt, KernelGeomObj.Attributes, Nothing, 0, Nothing)
            Dim BlRotAdditiveAtt As Double = Val(BlRotAdAtt)
            If Not BlRotAdditiveAtt = 0 Then
                RotationTmp = RotationTmp + (BlRotAdditiveAtt * Math.PI / 180)
            End If
        End If
        ' With three or more entries, everything after the block name is rejoined with "|||" so
        ' that a "<<OOCSUBOBJ" reference can be detected across all of them.
        If AlternativBlockNameProps_strArr.GetUpperBound(0) > 1 Then
            Dim AlternativBlockNameProps_Str As String = AlternativBlockNameProps_strArr(1)
            For iCount As Integer = 2 To AlternativBlockNameProps_strArr.GetUpperBound(0) Step 1
                AlternativBlockNameProps_Str = AlternativBlockNameProps_Str & "|||" & AlternativBlockNameProps_strArr(iCount)
            Next
            If AlternativBlockNameProps_Str.ToUpper.Contains("<<OOCSUBOBJ") Then
                ' Mid(…, 15) drops the first 14 characters, and the remaining text, stripped of <,
                ' > and quotes, is the attribute name to look up.
                Dim tempStr As String = Mid(AlternativBlockNameProps_Str, 15).Replace("<", "").Replace(">", "").Replace("'", "").ToUpper
                For Each KernelGeomObj_Att As TORTERIOAttribute In KernelGeomObj.Attributes
                    If KernelGeomObj_Att.Name.ToUpper = tempStr Then
                        ' The matching attribute's value becomes a visibility entry, and the array
                        ' is cut to two elements so the visibility branch below handles it. If no
                        ' attribute matches, entry 1 keeps its original text.
                        AlternativBlockNameProps_strArr(1) = "Sichtbarkeit:='" & KernelGeomObj_Att.Value.ToString & "'"
                    End If
                Next
                ReDim Preserve AlternativBlockNameProps_strArr(1)
            End If
        End If
        ' The visibility path needs exactly two entries, the second starting with "Sichtbarkeit:="
        ' in any letter case.
        If AlternativBlockNameProps_strArr.GetUpperBound(0) = 1 AndAlso AlternativBlockNameProps_strArr(1).ToUpper.StartsWith("SICHTBARKEIT:=") Then
            ' Mid(…, 15) skips the 14 characters of "Sichtbarkeit:=", so "Sichtbarkeit:='Ventil'"
            ' passes "'Ventil'" to the evaluator.
            Dim Sichtbarkeit As String = KernelConnDoc.Kernel_FormulaEval(Mid(AlternativBlockNameProps_strArr(1), 15), KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
            ' The static block name is derived from block name and visibility, and the conversion
            ' only runs when that definition is not yet in the document, so later inserts reuse
            ' it.
            Dim BlockName_NewInsert As String = getDynBlockReplaceName(AlternativBlockNameProps_strArr(0), Sichtbarkeit)
            Dim BlockReplaceRef_ObjectId As ObjectId = ObjectId.Null
            If Not BlockExistsInDocument(TrAct, KernelConnDoc.AcadDoc, BlockName_NewInsert) Then
                Dim BlInsertName As String = BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, AlternativBlockNameProps_strArr(0), OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                Dim tempLayerInsertPreview As ObjectId = createLayer(TrAct, KernelConnDoc.AcadDocDB, "0", 7, -1, 0, "", True, True, 0)
                ' The dynamic block is first inserted temporarily at the origin on layer 0, with
                ' unit scale and no rotation, so its visibility can be set before conversion.
                Dim tempObjId As ObjectId = BlockRefInsert(TrAct, ModelSpace, BlInsertName, Point3d.Origin, tempLayerInsertPreview, New Scale3d(1, 1, 1), 0)
                If tempObjId.IsValid Then
                    ' The visibility change is committed in its own transaction before
                    ' BlockDefConvertToStatic is given the reference's id and database.
                    Dim tempTrAct As Transaction = KernelConnDoc.AcadDocDB.TransactionManager.StartTransaction
                    Try
                    Dim tempDynBlRef As BlockReference = tempTrAct.GetObject(tempObjId, OpenMode.ForWrite)
                    Dim dynProp As Teigha.DatabaseServices.DynamicBlockReferencePropertyCollection
                    dynProp = tempDynBlRef.DynamicBlockReferencePropertyCollection
                    If Not IsNothing(dynProp) AndAlso dynProp.Count > 0 Then
                        For Each dynPropitem As DynamicBlockReferenceProperty In dynProp
                            ' Only the first property named SICHTBARKEIT (any case) is set, and
                            ' read-only ones are skipped. Reading the value back reports a
                            ' visibility the block did not accept, but conversion still goes
                            ' ahead.
                            If dynPropitem.PropertyName.ToUpper = "SICHTBARKEIT" Then
                                If dynPropitem.ReadOnly = False Then
                                    dynPropitem.Value = Sichtbarkeit
                                End If
                                Dim tempValTest As String = dynPropitem.Value.ToString
                                If Not tempValTest = Sichtbarkeit Then
                                    MessageAdd2("Fehler bei Konvertierung dynamischer zu statischer Block für Block: '" & AlternativBlockNameProps_strArr(0) & "', Sichtbarkeit: '" & Sichtbarkeit & "'")
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    tempTrAct.Commit()
                    Finally
                    tempTrAct.Dispose()
                    End Try
                    tempTrAct = Nothing
                    ' A failed conversion is reported, and the static insert below is still
                    ' attempted under the new name.
                    If Not BlockDefConvertToStatic(KernelConnDoc.AcadDocDB, tempObjId, BlockName_NewInsert, True) Then
                        MessageAdd2("Fehler bei Konvertierung dynamischem Block zu statischem Block ('" & BlockName_NewInsert & "')")
                    End If
                End If
            End If
            Dim BlockReplaceRef As BlockReference
            ' The resulting block reference is returned only if the insert yields a valid id;
            ' otherwise the function result stays Nothing.
            Dim BlockReplaceRef_ObjId As ObjectId = BlockRefInsert(TrAct,
                                                                   ModelSpace,
                                                                   BlockName_NewInsert,
                                                                   Pnt,
                                                                   Nothing,
                                                                   BlScale,
                                                                   RotationTmp)
            If BlockReplaceRef_ObjId.IsValid Then
                BlockReplaceRef = TrAct.GetObject(BlockReplaceRef_ObjId, OpenMode.ForWrite)
                OOCDrawObjectSingle_DynBlockInsert = BlockReplaceRef
            End If
        Else
            ' Without a visibility entry, the block is resolved to a full name by searching all
            ' configured directories; an empty result means nothing is inserted and a message is
            ' logged.
            Dim BlInsertName As String = BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, AlternativBlockNameProps_strArr(0), OOCConfig_BlockPaths, True)
            If BlInsertName.Length > 0 Then
                Dim BlrefObjId As ObjectId
                BlrefObjId = BlockRefInsert(TrAct,
                                           ModelSpace,
                                           BlInsertName, Pnt, Nothing, BlScale, RotationTmp)
                If BlrefObjId.IsValid Then
                    OOCDrawObjectSingle_DynBlockInsert = TrAct.GetObject(BlrefObjId, OpenMode.ForWrite)

                End If
                Try
                    If Not IsNothing(OOCDrawObjectSingle_DynBlockInsert) AndAlso OOCDrawObjectSingle_DynBlockInsert.IsDynamicBlock Then
                        If AlternativBlockNameProps_strArr.GetUpperBound(0) > 0 Then
                            For i As Integer = 1 To AlternativBlockNameProps_strArr.GetUpperBound(0) Step 1
                                ' Each entry splits at every colon, and only the text between the
                                ' first and second colon is used as the formula. For example,
                                ' "Winkel:=45" gives property "Winkel" and formula "=45".
                                Dim tempsplit() As String = AlternativBlockNameProps_strArr(i).Split(CType(":", Char))
                                If tempsplit.GetUpperBound(0) > 0 Then
                                    Dim tempPropName As String = tempsplit(0)
                                    Dim tempPropVal As String = KernelConnDoc.Kernel_FormulaEval(tempsplit(1), KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
                                    Dim dynProp As Teigha.DatabaseServices.DynamicBlockReferencePropertyCollection
                                    dynProp = OOCDrawObjectSingle_DynBlockInsert.DynamicBlockReferencePropertyCollection
                                    If Not IsNothing(dynProp) AndAlso dynProp.Count > 0 Then
                                        For Each dynPropitem As DynamicBlockReferenceProperty In dynProp
                                            If dynPropitem.PropertyName.ToUpper = tempPropName.ToUpper Then
                                                If dynPropitem.ReadOnly = False Then
                                                    Dim tempValTypeStr As String = dynPropitem.Value.GetType.ToString
                                                    ' The new value follows the property's current type.
                                                    ' For doubles, a comma is turned into a point
                                                    ' because Val only reads points, so "2,5" becomes
                                                    ' 2.5. Integer types go through Val and are then
                                                    ' truncated, and everything else is assigned as
                                                    ' text.
                                                    If tempValTypeStr = "System.Double" Then
                                                        dynPropitem.Value = Val(tempPropVal.Replace(",", "."))
                                                    ElseIf tempValTypeStr = "System.Integer" OrElse tempValTypeStr = "System.Int16" OrElse tempValTypeStr = "System.Int32" Then
                                                        dynPropitem.Value = CType(Val(tempPropVal), Integer)
                                                    Else
                                                        dynPropitem.Value = tempPropVal
                                                    End If
                                                End If
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    MessageAdd2("Fehler in Auswertung dynamischer Blöcke", ex)
                End Try
            Else
                MessageAdd2("Blockinsertion failed ('" & AlternativBlockNameProps_strArr(0) & "')")
            End If
        End If

        If Not IsNothing(OOCDrawObjectSingle_DynBlockInsert) Then
            ' An optional "label:" prefix is dropped, keeping only the text after the first colon.
            ' Only a positive evaluated factor changes the scale.
            If Not OOCDrawFuncPropsA.BlockScaleAddFormula.Trim.Length = 0 Then
                Dim scaleFormulaStr As String = OOCDrawFuncPropsA.BlockScaleAddFormula.Trim
                If scaleFormulaStr.IndexOf(":"c) >= 0 Then
                    scaleFormulaStr = Mid(scaleFormulaStr, scaleFormulaStr.IndexOf(":"c) + 2).Trim

                End If
                Dim scaleFactorStr As String = KernelConnDoc.Kernel_FormulaEval(scaleFormulaStr, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
                If scaleFactorStr.Trim.Length > 0 Then
                    Dim scaleFactorDbl As Double = Val(scaleFactorStr.Trim.Replace(",", "."))
                    If scaleFactorDbl > 0 Then
                        ' Every type multiplies the current X scale by the factor and uses it for
                        ' all axes. For example, X = 2 with factor 1.5 gives 3. Type 0 delegates
                        ' to BlockRefScale; types 1–3 set the scale directly, so any differing Y
                        ' or Z factor is replaced.
                        Select Case OOCDrawFuncPropsA.BlockScaleAddAttScaleType
                            Case 0
                                Dim tmpDbl As Double = OOCDrawObjectSingle_DynBlockInsert.ScaleFactors.X * scaleFactorDbl
                                BlockRefScale(TrAct, OOCDrawObjectSingle_DynBlockInsert, tmpDbl)
                            Case 1
                                Dim tmpDbl As Double = OOCDrawObjectSingle_DynBlockInsert.ScaleFactors.X * scaleFactorDbl
                                OOCDrawObjectSingle_DynBlockInsert.ScaleFactors = New Scale3d(tmpDbl, tmpDbl, tmpDbl)
                                If Not IsNothing(OOCDrawObjectSingle_DynBlockInsert.AttributeCollection) AndAlso OOCDrawObjectSingle_DynBlockInsert.AttributeCollection.Count > 0 Then
                                    For Each ObjID As ObjectId In OOCDrawObjectSingle_DynBlockInsert.AttributeCollection
                                        Dim AttR As AttributeReference = TrAct.GetObject(ObjID, OpenMode.ForWrite)
                                        Dim AttPnt As Point3d = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(AttR)
                                        ' Type 1 also moves each attribute away from the block
                                        ' position by the same factor, so an attribute 2 units
                                        ' right of the insertion point ends up 3 units right for
                                        ' factor 1.5.
                                        Dim vec As Vector3d = OOCDrawObjectSingle_DynBlockInsert.Position.TORTERIOGetVectorTo(AttPnt)
                                        Dim vecScaled As Vector3d = vec.MultiplyBy(scaleFactorDbl)
                                        TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(AttR, OOCDrawObjectSingle_DynBlockInsert.Position + vecScaled)
                                    Next
                                End If
                            Case 2
                                Dim tmpDbl As Double = OOCDrawObjectSingle_DynBlockInsert.ScaleFactors.X * scaleFactorDbl
                                OOCDrawObjectSingle_DynBlockInsert.ScaleFactors = New Scale3d(tmpDbl, tmpDbl, tmpDbl)
                                If Not IsNothing(OOCDrawObjectSingle_DynBlockInsert.AttributeCollection) AndAlso OOCDrawObjectSingle_DynBlockInsert.AttributeCollection.Count > 0 Then
                                    For Each ObjID As ObjectId In OOCDrawObjectSingle_DynBlockInsert.AttributeCollection
                                        Dim AttR As AttributeReference = TrAct.GetObject(ObjID, OpenMode.ForWrite)
                                        ' Type 2 instead multiplies each attribute's text height
                                        ' by the factor, leaving attribute positions as they were.
                                        AttR.Height = AttR.Height * scaleFactorDbl
                                    Next
                                End If
                            Case 3
                                Dim tmpDbl As Double = OOCDrawObjectSingle_DynBlockInsert.ScaleFactors.X * scaleFactorDbl
                                OOCDrawObjectSingle_DynBlockInsert.ScaleFactors = New Scale3d(tmpDbl, tmpDbl, tmpDbl)
                        End Select

                    End If
                End If
            End If
            ' The Z scale formula sets the Z factor absolutely rather than multiplying it, and
            ' keeps the current X and Y factors. A "label:" prefix is dropped the same way as for
            ' the scale formula.
            If Not OOCDrawFuncPropsA.ThreeDBlockZScaleStr.Trim.Length = 0 Then
                Dim scaleFormulaStr As String = OOCDrawFuncPropsA.ThreeDBlockZScaleStr.Trim
                If scaleFormulaStr.IndexOf(":"c) >= 0 Then
                    scaleFormulaStr = Mid(scaleFormulaStr, scaleFormulaStr.IndexOf(":"c) + 2).Trim
                End If
                Dim scaleFactorStr As String = KernelConnDoc.Kernel_FormulaEval(scaleFormulaStr, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
                If scaleFactorStr.Trim.Length > 0 Then
                    Dim scaleFactorDbl As Double = Val(scaleFactorStr.Trim.Replace(",", "."))
                    If scaleFactorDbl > 0 Then
                        OOCDrawObjectSingle_DynBlockInsert.ScaleFactors = New Scale3d(OOCDrawObjectSingle_DynBlockInsert.ScaleFactors.X,
                                                                                      OOCDrawObjectSingle_DynBlockInsert.ScaleFactors.Y,
                                                                                      scaleFactorDbl)
                    End If
                End If
            End If

        End If
    End Function


End Class
