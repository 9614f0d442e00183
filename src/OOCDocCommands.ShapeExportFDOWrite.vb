' Holds the shape-export helpers of the document command class: a sort-key wrapper for drawing
' object ids, a routine that passes each table of a DataSet to the FDO writer, and two lookups
' that compute an exported attribute value from a sub-object's configured draw functions.
' Attribute definitions are strings of entries separated by "|||", each shaped
' "NAME,...:expression". An expression starting with "=" is evaluated by Kernel_FormulaEval
' against a collection built from the sub-object's attribute defaults; any other expression is
' returned as literal text. Failures are reported through TORTERIOMessaging rather than thrown.
Imports System.IO 'Contains types that allow reading and writing to files and data streams and types that provide basic file and directory support.
Imports System.Xml 'Provides standards-based support for processing XML.
Imports System.Data.Common
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools


Partial Public Class OOCDocCommands


    ''' <summary>
    ''' Pairs a drawing object id with a short sort key so that a list of entities can be ordered by
    ''' that key through IComparable.
    ''' </summary>
    Private Class EntToSort
        Implements IComparable
        ''' <summary>
        ''' Id of the drawing entity; the constructor copies it in even though it receives it ByRef.
        ''' </summary>
        Friend pObjID As Teigha.DatabaseServices.ObjectId
        ''' <summary>
        ''' Sort key used by CompareTo; ordering is ascending by this value.
        ''' </summary>
        Friend pSortID As Short
        Friend Sub New(ByVal SortID As Short, ByRef ObjID As Teigha.DatabaseServices.ObjectId)
            Me.pObjID = ObjID
            Me.pSortID = SortID
        End Sub
        ''' <summary>
        ''' Compares only pSortID, so entities with equal keys compare as equal. Passing an object
        ''' that is not an EntToSort fails in the cast, and passing Nothing fails when its pSortID
        ''' is read.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return pSortID.CompareTo(CType(obj, EntToSort).pSortID)
        End Function

    End Class



    'document commands for BricsCad
    'OOC commands around Export


#Region "FDO Export"

    ''' <summary>
    ''' Returns True only if DS holds at least one table and every table was written; a failing
    ''' table is reported, and the remaining tables are still exported.
    ''' </summary>
    Private Shared Function writeEntsToFDO(ByRef DS As System.Data.DataSet) As Boolean
        Dim blnReturn As Boolean = True
        ' A missing DataSet, missing Tables or zero tables is treated as a call error and yields
        ' False.
        If Not DS Is Nothing AndAlso DS.Tables IsNot Nothing AndAlso DS.Tables.Count > 0 Then
            For Each DT As System.Data.DataTable In DS.Tables()

                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Export Shape '" & DT.TableName & "'", True, True, True)
                ' Each DataTable is exported as one shape, and its TableName appears as the shape
                ' name in the progress and error messages.
                If Not OOCFdoLink_internal.writeEntsToFDO(DT) Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Export in Shape: '" & DT.TableName & "' aufgetreten", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    blnReturn = False
                End If
            Next
        Else
            TORTERIOMessaging.MessageAdd2("Unzureichende Parameter bei Funktionsaufruf", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            blnReturn = False
        End If
        Return blnReturn
    End Function

#End Region


#Region "attribute exports for single shape"
    ''' <summary>
    ''' Returns "" when nothing matches. DispRepShpName may list several shape names joined by "|";
    ''' each one is tried, and a later successful match overwrites sRet.
    ''' </summary>
    Private Shared Function getSubObjectExportEvalStr(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef MasterObject As OOCConfig.OOCConfigData.OOCObject, ByRef MastGeomInfo As OOCAcad.OOCGeomInfo, ByRef DispRepID As Integer, ByRef DispRepShpName As String, ByRef VariableName As String) As String
        Dim sRet = ""
        ' Shape names are uppercased and the ".SHP" extension is dropped on both sides, so
        ' "Roads.shp" matches a draw function configured as "ROADS".
        Dim sShapeFileName = DispRepShpName.ToUpper
        Dim arrShapeNames = sShapeFileName.Split("|"c)
        For Each it In arrShapeNames
            sShapeFileName = it
            Dim blnFoundShape As Boolean = False
            If sShapeFileName.EndsWith(".SHP") Then sShapeFileName = Microsoft.VisualBasic.Left(sShapeFileName, sShapeFileName.Length - 4)
            Dim oOOCSubObject As OOCConfig.OOCConfigData.OOCObject = Nothing
            ' Only a master object with exactly one sub-object is handled; with zero or several
            ' sub-objects this name is skipped and sRet keeps its value. The index 1 reflects the
            ' 1-based Collection.
            If MastGeomInfo.OOCObject.OOCSubObjects.Count = 1 Then
                oOOCSubObject = MastGeomInfo.OOCObject.OOCSubObjects(1)
                Dim AttColl As New Collection
                If oOOCSubObject.OOCAttributeColl IsNot Nothing AndAlso oOOCSubObject.OOCAttributeColl.Count > 0 Then
                    For Each OOCAtt As OOCConfig.OOCConfigData.OOCObjectAttribute In oOOCSubObject.OOCAttributeColl
                        Dim OOCKernelAttr = New OOCKernel.TORTERIOAttribute(OOCAtt("Name").ToString, OOCAtt("ValDefault").ToString)
                        ' Attribute defaults are keyed by TORTERIOAttribute.Key. A duplicate
                        ' key makes Collection.Add raise an error.
                        AttColl.Add(OOCKernelAttr, OOCKernelAttr.Key)
                    Next
                End If
                ' The first draw function whose display representation and shape name both match
                ' ends the search, even if it does not define VariableName.
                For Each OOCDrawF As OOCConfig.OOCConfigData.OOCObjectDrawFunc In oOOCSubObject.OOCDrawFuncColl
                    If OOCDrawF.OOCDispRep.ID = DispRepID Then
                        Dim sShape As String = OOCDrawF.OOCDrawFuncPropsA.ShpExchange_ShapeFileName.ToUpper
                        If sShape.EndsWith(".SHP") Then sShape = Microsoft.VisualBasic.Left(sShape, sShape.Length - 4)
                        If sShape.ToUpper = sShapeFileName.ToUpper Then
                            'passenden drawfunc gefunden...
                            Dim blnOKForExport = True
                            'jetzt Filter testen
                            If OOCDrawF.OOCDrawFuncPropsA.DrawFilterEval IsNot Nothing AndAlso OOCDrawF.OOCDrawFuncPropsA.DrawFilterEval.Length > 0 Then
                                ' The filter is evaluated against the attribute defaults only. A
                                ' result starting with "TRUE" allows the export, a result starting
                                ' with "ERROR" is reported and still allows it, and any other
                                ' result blocks this draw function.
                                Dim strRes = KernelConnDoc.Kernel_FormulaEval(OOCDrawF.OOCDrawFuncPropsA.DrawFilterEval, AttColl, Nothing, 0, Nothing)
                                If strRes.ToUpper.StartsWith("ERROR") Then
                                    TORTERIOMessaging.MessageAdd2("Fehler bei Formelauswertung des Filters '" & OOCDrawF.OOCDrawFuncPropsA.DrawFilterEval & "'" & vbCrLf & strRes, Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                                    blnOKForExport = True
                                ElseIf strRes.ToUpper.StartsWith("TRUE") Then
                                    blnOKForExport = True
                                Else
                                    blnOKForExport = False
                                End If
                            End If
                            If blnOKForExport Then
                                'is OK, jetzt eval. attributes
                                If ("|||" & OOCDrawF.OOCDrawFuncPropsA.ShpOut_AttributesEval).ToUpper.Contains("|||" & VariableName.ToUpper & ",") Then
                                    'ok, gefunden
                                    Dim arrAtt = Split(OOCDrawF.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")
                                    For Each strAttr As String In arrAtt
                                        ' The entry must begin with the name followed by a comma,
                                        ' case-insensitively, so "WIDTH" does not match an entry
                                        ' named "WIDTHMAX".
                                        If strAttr.ToUpper.StartsWith(VariableName.ToUpper & ",") Then
                                            'ok, gefunden, eval...
                                            If strAttr.Contains(":") Then
                                                'there is an expression available
                                                Dim strExpres = Mid(strAttr, strAttr.IndexOf(":") + 2)
                                                ' Mid is 1-based while IndexOf is 0-based, so the +2
                                                ' starts just after the colon. For "WIDTH,C:=x"
                                                ' IndexOf gives 7 and Mid(…, 9) gives "=x". The text
                                                ' is not trimmed here, so a leading space makes a
                                                ' formula count as a constant.
                                                If strExpres.StartsWith("=") Then
                                                    'is formula
                                                    sRet = KernelConnDoc.Kernel_FormulaEval(strExpres, AttColl, Nothing, 5000, Nothing)
                                                Else
                                                    'is const
                                                    sRet = strExpres
                                                End If
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' The shape is marked as found even when VariableName has no entry
                                ' or no expression, which stops further draw functions from being
                                ' tried.
                                blnFoundShape = True
                                Exit For
                            End If

                        End If
                    End If
                    If blnFoundShape Then Exit For
                Next
            End If
        Next
        Return sRet
    End Function
#End Region

#Region "attribute exports for multiple shapes"
    ''' <summary>
    ''' Unlike the single-shape lookup, this visits every sub-object and concatenates all non-empty
    ''' values with Separator. For sub-object results "A", "" and "B" with ";" the result is "A;B".
    ''' An empty or blank AttName returns "".
    ''' </summary>
    Private Shared Function getSubObjectsInfo(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef OOCConfigObjects As Collection, ByRef OOCExportDispRep As OOCConfig.OOCConfigData.OOCDispRep, ByRef GeomInfo As OOCAcad.OOCGeomInfo, ByRef AttName As String, ByRef Separator As String, ByVal DispRepScale As Double) As String
        Dim sReturn = ""
        Dim sAttName = AttName.ToUpper.Trim
        If sAttName.Length > 0 Then
            If GeomInfo.OOCObject.OOCSubObjects IsNot Nothing AndAlso GeomInfo.OOCObject.OOCSubObjects.Count > 0 Then
                Dim SubObjColl = GeomInfo.OOCObject.OOCSubObjects
                For Each sSubObj As OOCConfig.OOCConfigData.OOCObject In SubObjColl
                    ' The kernel picks the draw function used for shape export of this sub-object
                    ' in the given display representation; sub-objects without one add nothing.
                    Dim sSubObjDrawFunc = KernelConnDoc.OOCDrawObjectSingle_getSubDrawFuncShapeExport(sSubObj, OOCExportDispRep.ID)
                    If sSubObjDrawFunc IsNot Nothing Then
                        Dim strAttList As String = sSubObjDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval
                        If strAttList.Length > 0 Then
                            Dim arrAttEntries = Split(strAttList, "|||")
                            ' Every entry is checked, so several entries with the same name in one
                            ' list each contribute a value.
                            For i = arrAttEntries.GetLowerBound(0) To arrAttEntries.GetUpperBound(0)
                                Dim sAttEntry = arrAttEntries(i)
                                If sAttEntry.ToUpper.StartsWith(sAttName & ",") Then
                                    'found the wanted attribute in eval string...

                                    Dim AttColl As New Collection
                                    ' The attribute-default collection is rebuilt for each
                                    ' matching entry; a duplicate attribute key makes
                                    ' Collection.Add raise an error.
                                    If sSubObj.OOCAttributeColl IsNot Nothing AndAlso sSubObj.OOCAttributeColl.Count > 0 Then
                                        For Each OOCAtt As OOCConfig.OOCConfigData.OOCObjectAttribute In sSubObj.OOCAttributeColl
                                            Dim OOCKernelAttr = New OOCKernel.TORTERIOAttribute(OOCAtt("Name").ToString, OOCAtt("ValDefault").ToString)
                                            AttColl.Add(OOCKernelAttr, OOCKernelAttr.Key)
                                        Next
                                    End If


                                    'and eval it...
                                    Dim strExpres = If(sAttEntry.Contains(":"), Mid(sAttEntry, sAttEntry.IndexOf(":"c) + 2).Trim, "")
                                    Dim strRet As String = ""
                                    ' The expression is trimmed first, so " =a+b" is still
                                    ' evaluated as a formula. DispRepScale is passed through to
                                    ' the evaluator.
                                    If strExpres.StartsWith("=") Then
                                        'is fomula
                                        strRet = KernelConnDoc.Kernel_FormulaEval(strExpres, AttColl, Nothing, DispRepScale, Nothing)
                                    Else
                                        'is const
                                        strRet = strExpres
                                    End If
                                    If strRet IsNot Nothing AndAlso strRet.Length > 0 Then
                                        ' A result so far that is only whitespace is replaced
                                        ' instead of joined, so no leading separator appears.
                                        If sReturn Is Nothing OrElse sReturn.Trim.Length = 0 Then
                                            sReturn = strRet
                                        Else
                                            sReturn = sReturn & Separator & strRet
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End If
        ' Returns "" when no sub-object has a matching entry or when every evaluated value is
        ' empty.
        Return sReturn
    End Function
#End Region

End Class
