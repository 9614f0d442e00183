' Holds the handlers of a CAD-side utility panel that work on the active drawing through the OOC
' kernel connection. Most handlers follow one pattern. They remember the last message ID, switch
' the connection's drawing events off, lock the document and open a transaction, and then do the
' work. In Finally they dispose the transaction and lock and restore the event flag, and
' afterwards they show only the messages added since the remembered ID. The shapefile export walks
' kernel themes into GIS datasets. The block, elevation, legend and CSV commands act on selected
' drawing objects, and the nested group class builds one layout drawing per index value from a
' template.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.TORTERIOTools
Imports Teigha.Colors

''' <summary>
''' Panel control whose button handlers each run as a self-contained command. The only instance
''' state they share is the layout-export settings below and the remembered control size.
''' </summary>
Public Class UC_OOCDevEnv
    'Testdaten für OOCAssignToAcadEnt
    Private Const OOCAssign_MdbFileName As String = "C:\WORK\DEVELOPMENT_DATA2006\ZalsaVex\EchtDaten\FLWI_WORK03\ImportedFromGeom.mdb"
    Private Const OOCAssign_DBTable As String = "Q_DgnImported_AllAttributed_NoAnnotations_OOCObjectID_CACHED"
    Private Const OOCAssign_DBFieldDwgName As String = "DwgName"
    Private Const OOCAssign_DBFieldHandle As String = "MainHandle"
    ''' <summary>
    ''' Attribute name that, when met during the shapefile export, makes the row receive the
    ''' configured object's name and description plus the geometry's coordinates, length or area.
    ''' </summary>
    Private Const OOCAssign_DBFieldOOCObjectID As String = "OOCObjectID"
    Private Const OOCAssign_DBFieldOOCAttributes As String = "OOCAttributes"
    'für insert von Abkehrpunkten
    Private Const OOCAssign_DBTable_Nodes As String = "Q_DgnImported_AllAttributed_Nodes_OOCObjectID_XY_CACHED"
    Private Const OOCAssign_DBField_NodesInsX As String = "EntBlock_InsX"
    Private Const OOCAssign_DBField_NodesInsY As String = "EntBlock_InsY"
    Private Const OOCAssign_DBField_NodesInsRot As String = "EntRotation"
    Private Const OOCAssign_DBTable_Annotations As String = "Q_DgnImported_AllAttributed_Annotations_OOCObjectID_XY_CACHED"
    Private Const OOCAssign_DBField_AnnoInsHandle As String = "InsertHandle"
    Private Const OOCAssign_DBField_AnnoInsX As String = "EntBlock_InsX"
    Private Const OOCAssign_DBField_AnnoInsY As String = "EntBlock_InsY"
    Private Const OOCAssign_DBField_AnnoInsRot As String = "EntRotation"
    Private Const OOCAssign_DBField_AnnoThemeID As String = "OOCTheme_ID"

    Private Const pExitOnFirstError As Boolean = True

    ''' <summary>
    ''' Floor attribute name. Its value is read as a number: the elevation command turns it into the
    ''' polyline elevation, and the layout export uses it to separate the floors of one index group.
    ''' </summary>
    Private Const pAttName_GESCHOSSID As String = "GeschossNr"
    ''' <summary>
    ''' Layer that the floor commands filter their selection on; they consider only polyline-type
    ''' objects on it.
    ''' </summary>
    Private Const pLayName_GIS As String = "P_RA_FW_FWG2___LP"
    Private Const pAttName_GESCHOSSNAME As String = "GechossName"
    Private Const pAttName_ADR As String = "Adresse"
    Private Const pAttName_BESITZER As String = "Besitzer"
    ''' <summary>
    ''' Index attribute whose value sorts floor objects into one output drawing each; objects
    ''' without it share the group "unbekannt_kein Indexattribut".
    ''' </summary>
    Private Const pAttName_INDEX As String = "Z_Index"
    Private Const pSkBlockName As String = "SK_Attributes"
    ''' <summary>
    ''' Layout export settings. All but the layer name are overwritten with the trimmed dialog
    ''' entries before the layout export uses them, and the layer name always keeps its value here.
    ''' </summary>
    Private pTemplateName As String = "C:\WORK\KUNDEN\2012\ZALSAVEX\support\20120224_OOCLayoutsAusGeschosswidmungen\Layout 4_AN05.dwg"
    Private pLayoutName As String = "Anhang 4"
    Private pDestDirName As String = "C:\TEMP"
    Private pDestFileNamePrefix As String = "FWP_mehrGeschWid_"
    Private pAcBlockName_GeschossBlatt As String = "SK_GeschossBlatt"
    Private pAcLayerName_GeschossBlatt As String = "X_RA_AL_SK___B___$_____$SKBlattGeschoss"

    Private Const pOOCObjectID As Int32 = 400015101

    ''' <summary>
    ''' Pairs a numeric OOC object ID with a drawing ObjectId. The constructor only reads its ByRef
    ''' parameters, so the caller's variables stay unchanged.
    ''' </summary>
    Friend Class ObjForOOC
        Friend OOCObjectID As Long
        Friend ObjID As ObjectId
        Public Sub New(ByRef OOCObjectID As Long, ByRef ObjID As ObjectId)
            Me.OOCObjectID = OOCObjectID
            Me.ObjID = ObjID
        End Sub
    End Class

    Private Sub UC_OOCDevEnv_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TXT_DevEnv_AppName.Text = My.Application.Info.AssemblyName
        Me.TXT_DevEnv_AppVersion.Text = My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.MinorRevision.ToString

        Me.TXT_ExportScaleFilter.Text = My.Settings.OOCExportPrimitiv_ScaleFilter.ToString
    End Sub
    ''' <summary>
    ''' Public way to dispose the control through the base class Dispose.
    ''' </summary>
    Public Sub myFinalize()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Last size handled by the resize handler. Because it starts at 0×0, the first real resize
    ''' always counts as a change.
    ''' </summary>
    Private tPrevSize As System.Drawing.Size = New System.Drawing.Size(0, 0)

    ''' <summary>
    ''' Repaints only when the size differs from the last one handled and then remembers the new
    ''' size, so repeated Resize events at an unchanged size do no work.
    ''' </summary>
    Private Sub UC_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Not Me.Size = tPrevSize Then
            Me.Update()
            tPrevSize = Me.Size
        End If
    End Sub

    Private Sub CMD_Kernel_OpenForm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_Kernel_OpenForm.Click
        ' With Resume Next, any exception from showing the kernel form is dropped. Only problems
        ' that the kernel posts to the shared message list after the remembered ID are shown.
        On Error Resume Next
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        OOCAcad.OOCKernelConnApp.Kernel_FormShow()
        If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(tLastError) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Passes the checkbox state straight to the kernel; any exception is ignored.
    ''' </summary>
    Private Sub CHK_Kernel_setDebugDrawEnable(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK_Kernel_DebugDrawEnable.CheckedChanged
        On Error Resume Next
        OOCAcad.OOCKernelConnApp.Kernel_setDebugDrawEnable(Me.CHK_Kernel_DebugDrawEnable.Checked)
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Fills the placeholders &lt;&lt;ATT0&gt;&gt;, &lt;&lt;ATT1&gt;&gt; and &lt;&lt;ATT2&gt;&gt;
    ''' in turn with the three row values, matching case exactly. For example,
    ''' "&lt;&lt;ATT0&gt;&gt;-&lt;&lt;ATT1&gt;&gt;" with "A", "B", "C" gives "A-B", while
    ''' "&lt;&lt;att0&gt;&gt;" is left as it is.
    ''' </summary>
    Private Function preEvaluateAtts(ByVal AttStr As String, ByVal RowAtt0 As String, ByVal RowAtt1 As String, ByVal RowAtt2 As String) As String
        Dim tRetStr As String = ""

        tRetStr = Replace(AttStr, "<<ATT0>>", RowAtt0, , , vbBinaryCompare)
        tRetStr = Replace(tRetStr, "<<ATT1>>", RowAtt1, , , vbBinaryCompare)
        tRetStr = Replace(tRetStr, "<<ATT2>>", RowAtt2, , , vbBinaryCompare)

        Return tRetStr
    End Function

    Private Sub CMD_OOCExChange_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OOCExChange.Click
    End Sub

    ''' <summary>
    ''' Public entry that runs the export exactly as the button does. The handler reads neither
    ''' sender nor event args, so passing Nothing for both changes nothing.
    ''' </summary>
    Public Sub ExportPrimitiv()
        Me.CMD_ExportPrim_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Writes one shapefile per kernel theme that yields at least one record. For each theme it
    ''' builds a GIS dataset with geometry-type fields and adds one column per attribute name found
    ''' on any of the theme's geometries. It then adds a record per geometry and fills in its
    ''' values. Errors go to the message list, and the transaction is stopped and the event flag
    ''' restored in Finally.
    ''' </summary>
    Private Sub CMD_ExportPrim_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_ExportPrim.Click
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        Dim tDoc As Document = Nothing
        Dim tTrAct As Transaction = Nothing

        Dim tOOCConn As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
        Dim tOOCKernel As OOCKernel.Application = tOOCConn.OOCKernel
        Dim tOOCAcadEvents As Boolean = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Dim tCmdName As String = "OOCShapeExport"

        ' The scale filter box is saved to the settings first. Val reads the leading digits, so an
        ' empty box gives 0, which turns off scale filtering of points.
        My.Settings.OOCExportPrimitiv_ScaleFilter = CInt(Val(Me.TXT_ExportScaleFilter.Text))

        Try
            ' The connection's drawing events are switched off for the export. The previous value
            ' is restored in Finally, so an exception cannot leave them off.
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            tDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

            ' One transaction is opened through the kernel connection and used for the per-point
            ' info lookups below; Finally stops it.
            tTrAct = tOOCConn.AcadDocDB_TransActionAdd(True)

            Dim tOOCThemes As TORTERIOArray = tOOCKernel.Themes
            ' Without themes nothing is written and no message is added.
            If Not tOOCThemes Is Nothing AndAlso tOOCThemes.Count > 0 Then
                For Each tOOCTheme As cOOCTheme In tOOCThemes

                    Dim tLayerName As String = tOOCTheme.Name
                    Dim tGisDatasetType As TORTERIOGisDataset.GisType = TORTERIOGisDataset.GisType.Kein
                    Dim tGisDatasetSubType As TORTERIOGisDataset.GisSubType = TORTERIOGisDataset.GisSubType.übrig
                    Dim tGisDataset As TORTERIOGisDataset = Nothing

                    If Not tOOCTheme.GeomObjects Is Nothing AndAlso tOOCTheme.GeomObjects.Count > 0 Then
                        ' The theme type picks the dataset geometry type and its measure columns.
                        ' Points get X and Y, lines get a length, and every type numerically at or
                        ' above the area type gets length and area. The common ID, name and
                        ' description columns follow for all types.
                        Select Case tOOCTheme.Type
                            Case OOCConfigData.OOCGeomType.Punkt
                                tGisDatasetType = TORTERIOGisDataset.GisType.Punkt
                                tGisDataset = New TORTERIOGisDataset(tLayerName, tGisDatasetType, tGisDatasetSubType)
                                tGisDataset.addField("OOCEntX", GetType(Double), 16)
                                tGisDataset.addField("OOCEntY", GetType(Double), 16)

                            Case OOCConfigData.OOCGeomType.Linie
                                tGisDatasetType = TORTERIOGisDataset.GisType.Linie
                                tGisDataset = New TORTERIOGisDataset(tLayerName, tGisDatasetType, tGisDatasetSubType)
                                tGisDataset.addField("OOCEntLen", GetType(Double), 16)

                            Case Is >= OOCConfigData.OOCGeomType.Fläche
                                tGisDatasetType = TORTERIOGisDataset.GisType.Fläche
                                tGisDataset = New TORTERIOGisDataset(tLayerName, tGisDatasetType, tGisDatasetSubType)
                                tGisDataset.addField("OOCEntLen", GetType(Double), 16)
                                tGisDataset.addField("OOCEntArea", GetType(Double), 16)

                        End Select
                        tGisDataset.addField("ExternalID", GetType(Long), 32)
                        tGisDataset.addField("OOCObjName", GetType(String), 254)
                        tGisDataset.addField("OOCObjDesc", GetType(String), 254)

                        'Attribute mit OOCAttributes anlegen
                        For Each tGeomInfoItem As OOCKernel.OOCGeom.OOCGeomBase In tOOCTheme.GeomObjects
                            ' The columns are the union of attribute names over all geometries of
                            ' the theme, so a geometry lacking an attribute leaves that cell
                            ' empty. A name that is already present keeps the type and length of
                            ' its first occurrence.
                            For Each tAtt As OOCKernel.TORTERIOAttribute In tGeomInfoItem.Attributes
                                Dim AttFieldName As String = ""
                                Dim AttFieldType As Type = GetType(String)
                                Dim AttFieldLen As Integer = 254

                                ' Attributes whose names start with the sub-object prefix and
                                ' separator get no column of their own; they all share the single
                                ' text column "SubObjTEXT" of length 254.
                                If tAtt.Name.StartsWith(OOCGeomInfo.SubObjPrefix & OOCGeomInfo.SubObjSep) Then
                                    AttFieldName = "SubObjTEXT"
                                Else
                                    AttFieldName = tAtt.Name

                                    ' The column type follows the runtime type of the first value
                                    ' seen. Lengths are 1 for Boolean, 16 for Int32 and Double, 32
                                    ' for Int64 and 254 for anything else, so a Date value gives a
                                    ' 254-wide column.
                                    AttFieldType = tAtt.Value.GetType
                                    Select Case AttFieldType
                                        Case GetType(Boolean)
                                            AttFieldLen = 1
                                        Case GetType(Int32)
                                            AttFieldLen = 16
                                        Case GetType(Int64)
                                            AttFieldLen = 32
                                        Case GetType(Double)
                                            AttFieldLen = 16
                                        Case Else
                                            AttFieldLen = 254

                                    End Select

                                End If

                                If Not tGisDataset.containsField(AttFieldName) Then
                                    tGisDataset.addField(AttFieldName, AttFieldType, AttFieldLen)
                                End If
                            Next
                        Next

                        'Items im GisDataset anlegen
                        For Each tGeomInfoItem As OOCKernel.OOCGeom.OOCGeomBase In tOOCTheme.GeomObjects
                            Dim tGisGeomItem As TORTERIOGisGeom.GisGeomBase = Nothing

                            ' Points pass a scale check. A filter of 0 exports every point;
                            ' otherwise the drawing entity behind the point's handle is looked up
                            ' and asked, and a point whose info cannot be built is skipped because
                            ' tShowByScale stays False.
                            If tOOCTheme.Type = OOCConfigData.OOCGeomType.Punkt Then
                                Dim tShowByScale As Boolean = (My.Settings.OOCExportPrimitiv_ScaleFilter = 0)
                                If Not tShowByScale Then
                                    Dim tInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(tOOCConn, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(tDoc.Database, tGeomInfoItem.ExternalID), tTrAct)
                                    If Not tInfo Is Nothing Then
                                        tShowByScale = tInfo.getShowByScale(My.Settings.OOCExportPrimitiv_ScaleFilter)
                                    End If
                                End If
                                If tShowByScale Then
                                    ' The first vertex of a point geometry supplies X, Y and Z.
                                    Dim tPt As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(tGeomInfoItem.Vertizes.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                    tGisGeomItem = New TORTERIOGisGeom.GisPoint(tPt.X, tPt.Y, tPt.Z)
                                End If

                            ElseIf tOOCTheme.Type = OOCConfigData.OOCGeomType.Linie Then
                                ' Lines are rebuilt as a polyline from the kernel vertices, using
                                ' the connection's tolerance, and wrapped as a GIS polyline.
                                Dim tPLine As Polyline = OOCDrawFunc.createPLineFromVertArr(tGeomInfoItem.Vertizes, tOOCConn.Tolerance)
                                Dim tCurve As Curve = CType(tPLine, Curve)
                                tGisGeomItem = New TORTERIOGisGeom.GisPolyline(tCurve)

                            ElseIf tOOCTheme.Type = OOCConfigData.OOCGeomType.Fläche Then
                                ' Areas become a polygon, with the outer ring from the kernel
                                ' vertices and the inner rings from the kernel's dissolved child
                                ' outlines. Child outlines that yield no polyline are skipped, and
                                ' with no children the inner ring list stays Nothing.
                                Dim tPLine As Polyline = OOCDrawFunc.createPLineFromVertArr(tGeomInfoItem.Vertizes, tOOCConn.Tolerance)
                                Dim tCurve As Curve = CType(tPLine, Curve)
                                Dim tPolyLineItemOuter As New TORTERIOGisGeom.GisPolylineItem(tCurve)
                                Dim tListChildPLineItem As List(Of TORTERIOGisGeom.GisPolylineItem) = Nothing
                                Dim tChildData As TORTERIOArray = tOOCKernel.GetChildDisolvedOutline(New OOCKernel.OOCKernelMessage, CType(tGeomInfoItem, OOCKernel.OOCGeom.OOCGeomPoly))

                                If Not tChildData Is Nothing AndAlso tChildData.Count > 0 Then
                                    tListChildPLineItem = New List(Of TORTERIOGisGeom.GisPolylineItem)
                                    For Each tChildPoints As TORTERIOArray In tChildData
                                        tPLine = OOCDrawFunc.createPLineFromVertArr(tChildPoints, tOOCConn.Tolerance)
                                        If Not tPLine Is Nothing Then
                                            tCurve = CType(tPLine, Curve)
                                            tListChildPLineItem.Add(New TORTERIOGisGeom.GisPolylineItem(tCurve))
                                        End If
                                    Next
                                End If

                                tGisGeomItem = New TORTERIOGisGeom.GisPolygon(tPolyLineItemOuter, tListChildPLineItem)
                            End If

                            ' Only geometries that produced a shape get a record. Points filtered
                            ' out by scale, and geometries of any type other than point, line or
                            ' area, add no rows, and a theme without rows writes no file.
                            If Not tGisGeomItem Is Nothing Then
                                Dim tGisDataRow As DataRow = tGisDataset.addRecord(tGisGeomItem)
                                For Each tAtt As OOCKernel.TORTERIOAttribute In tGeomInfoItem.Attributes
                                    ' Sub-object attributes are collected into the shared text
                                    ' column. Names with no further separator after a fixed
                                    ' position add their tail, joined with "||||", and the leading
                                    ' "||||" of the first entry is stripped. So tails "A" then "B"
                                    ' give "A||||B". Other sub-object attributes then append "|"
                                    ' and their value, for example "A||||B|V".
                                    If tAtt.Name.StartsWith(OOCGeomInfo.SubObjPrefix & OOCGeomInfo.SubObjSep) Then
                                        If tAtt.Name.IndexOf(OOCGeomInfo.SubObjSep, 14) < 0 Then
                                            Dim tVal As Object = tGisDataset.getFieldVal(tGisDataRow, "SubObjTEXT")
                                            Dim TextVal As String = ""
                                            If Not tVal Is Nothing Then
                                                TextVal = tVal.ToString()
                                            End If
                                            tGisDataset.setFieldVal(tGisDataRow, "SubObjTEXT", TextVal & "||||" & Mid(tAtt.Name, 14))
                                            Dim tStr As String = tGisDataset.getFieldVal(tGisDataRow, "SubObjTEXT").ToString
                                            If tStr.StartsWith("||||") Then
                                                tGisDataset.setFieldVal(tGisDataRow, "SubObjTEXT", Mid(tStr, 5))
                                            End If

                                        Else
                                            Dim tVal As Object = tGisDataset.getFieldVal(tGisDataRow, "SubObjTEXT")
                                            Dim TextVal As String = ""
                                            If Not tVal Is Nothing Then
                                                TextVal = tVal.ToString()
                                            End If
                                            tGisDataset.setFieldVal(tGisDataRow, "SubObjTEXT", TextVal & "|" & tAtt.Value.ToString)
                                        End If

                                    Else
                                        ' Plain attributes go into the column of the same name
                                        ' created above.
                                        tGisDataset.setFieldVal(tGisDataRow, tAtt.Name, tAtt.Value)

                                        If tAtt.Name = OOCAssign_DBFieldOOCObjectID Then
                                            ' The attribute value is the key into the configured
                                            ' object collection. Name, description and the
                                            ' type-specific measures are filled only for
                                            ' geometries that carry this attribute; the length is
                                            ' the 2D length and the area is the net area.
                                            Dim tOOCObj As OOCConfigData.OOCObject = CType(OOCAcad.OOC_UiMain.OOCConfigData.OOCObjectColl.Item(tAtt.Value.ToString), OOCConfigData.OOCObject)
                                            tGisDataset.setFieldVal(tGisDataRow, "OOCObjName", tOOCObj.Name)
                                            tGisDataset.setFieldVal(tGisDataRow, "OOCObjDesc", tOOCObj.Description)

                                            Select Case tOOCTheme.Type
                                                Case OOCConfigData.OOCGeomType.Punkt
                                                    tGisDataset.setFieldVal(tGisDataRow, "OOCEntX", CType(tGeomInfoItem.Vertizes.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).X)
                                                    tGisDataset.setFieldVal(tGisDataRow, "OOCEntY", CType(tGeomInfoItem.Vertizes.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Y)

                                                Case OOCConfigData.OOCGeomType.Linie
                                                    tGisDataset.setFieldVal(tGisDataRow, "OOCEntLen", tGeomInfoItem.Length2D)

                                                Case Is >= OOCConfigData.OOCGeomType.Fläche
                                                    tGisDataset.setFieldVal(tGisDataRow, "OOCEntLen", tGeomInfoItem.Length2D)
                                                    tGisDataset.setFieldVal(tGisDataRow, "OOCEntArea", tGeomInfoItem.AreaNetto)

                                            End Select

                                        End If
                                    End If

                                Next
                            End If
                        Next

                    End If

                    If Not tGisDataset Is Nothing AndAlso tGisDataset.Count > 0 Then
                        ' The shapefile name is derived from the drawing name, e.g.
                        ' "C:\x\plan.dwg" with theme "Nutzung" gives "C:\x\plan_Nutzung.SHP". Any
                        ' other extension is dropped the same way before the suffix is added; the
                        ' empty name of an unsaved drawing is passed on, and the save then fails.
                        Dim tFileName As String = tDoc.Database.Filename
                        If tFileName.ToUpper.EndsWith(".DWG") Then
                            tFileName = Microsoft.VisualBasic.Left(tFileName, tFileName.Length - 4) & "_" & tLayerName & ".SHP"
                        ElseIf tFileName.Length > 0 Then
                            tFileName = System.IO.Path.ChangeExtension(tFileName, Nothing) & "_" & tLayerName & ".SHP"
                        End If
                        tGisDataset.saveDatasetToSHP(tFileName, True, True, False, True, "")
                    End If
                Next

            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Export aufgetreten", ex)
        Finally
            ' Runs on success and on failure alike, so the connection's transaction is always
            ' stopped and the event flag goes back to the value read before the export.
            tOOCConn.AcadDocDB_TransActionStop(tTrAct, False)
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tOOCAcadEvents

            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
        End Try

        ' Shows only the messages added during this export, counted from the ID remembered at the
        ' start.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID > tLastError Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If
    End Sub

    Private Sub CMD_ExportPrim_ClickOLD(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Anlegen der Objektdatentabelle(n), Funktion in OoC basierend auf BricsCAD (noch) nicht unterstützt.")

        If TORTERIOTools.TORTERIOMessaging.MessagesLastID > tLastError Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If
        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()

    End Sub

    Private Sub CMD_ImportPrim_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_ImportPrim.Click
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Diese Funktion ist in OoC basierend auf BricsCAD (noch) nicht implementiert.")

        If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(tLastError) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If

        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()

    End Sub

    Private Sub CMD_CreateAnnoWin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_CreateAnnoWin.Click
        OOCDocCommands.CreateAnnoByWindow()
    End Sub

    ''' <summary>
    ''' Runs the block cleanup over every ordinary block definition of the current drawing.
    ''' Anonymous, proxy, dynamic, external-reference and layout blocks are skipped, as are erased
    ''' or invalid IDs. All changes happen in one transaction, and afterwards a full regeneration is
    ''' sent so that references show the new block content.
    ''' </summary>
    Private Sub CMD_BlockVisibility_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_BlockVisibility.Click
        Dim tDoc As Document = Nothing
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrAct As Transaction = Nothing

        Dim tOOCConn As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
        Dim tOOCAcadEvents As Boolean = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
        Dim tLastMsgID As Long = TORTERIOMessaging.MessagesLastID

        Try
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            tDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            ' The document is locked before the write transaction, as code called from a panel
            ' outside a drawing command must do before changing the database. Finally releases the
            ' transaction first and then the lock.
            tDocLock = tDoc.LockDocument()
            tTrAct = tDoc.Database.TransactionManager.StartTransaction()

            Dim tBlockTable As BlockTable = CType(tTrAct.GetObject(tDoc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each tBlDefObjID As ObjectId In tBlockTable
                If tBlDefObjID.IsValid AndAlso Not tBlDefObjID.IsErased Then
                    Dim tBlDef As BlockTableRecord = CType(tTrAct.GetObject(tBlDefObjID, OpenMode.ForRead), BlockTableRecord)
                    If Not tBlDef.IsAnonymous AndAlso Not tBlDef.IsAProxy AndAlso Not tBlDef.IsDynamicBlock AndAlso Not tBlDef.IsFromExternalReference AndAlso Not tBlDef.IsLayout Then
                        BlockVisibilityRecalc(tTrAct, tBlDef.ObjectId)
                    End If
                End If
            Next

            ' All blocks are committed together. An exception outside the per-block handling skips
            ' the commit and is added to the messages, so nothing is changed.
            tTrAct.Commit()

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Blockdefinitionsupdate", ex)
        Finally
            If Not tTrAct Is Nothing Then
                tTrAct.Dispose()
                tTrAct = Nothing
            End If
            If Not tDocLock Is Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
            If TORTERIOMessaging.MessagesLastID > tLastMsgID Then
                TORTERIOMessaging.MessagesShow(tLastMsgID)
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tOOCAcadEvents

            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_regenall" & Chr(13))
        End Try

    End Sub


    ''' <summary>
    ''' Reorders the entities of one block definition when it holds a visible solid hatch or a white
    ''' polyline on layer 0 or on a layer matching X_*_F___. Each visible entity except yellow
    ''' (245,230,0) hatches on layer 0 is then cloned and erased, and the clone is appended again.
    ''' This happens in three groups: hatches on those layers and white polylines on layer 0 first,
    ''' then all other entities, and last hatches on X_*_F___$*WEISS layers.
    ''' </summary>
    Private Function BlockVisibilityRecalc(ByRef TrAct As Transaction, ByVal BlDefObjID As ObjectId) As Boolean
        Dim tRetVal As Boolean = True
        Dim tUseProcedure As Boolean = True

        ' Without a transaction nothing is done and False is returned. In every other case the
        ' result is True, even when the processing below logs an error.
        If TrAct Is Nothing Then
            tUseProcedure = False
            tRetVal = False
            If System.Diagnostics.Debugger.IsAttached Then
                MsgBox("BricsCAD invalid TransAction usage, object return after TrAct.commit results in crashes")
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage")
            End If
        End If

        If tUseProcedure Then
            Try
                Dim tAcBlockDefTable As BlockTableRecord = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, BlDefObjID, OpenMode.ForWrite), BlockTableRecord)
                ' The first pass only decides whether to reorder. It stops at the first visible
                ' qualifying entity, so a single solid hatch or a single white polyline on a
                ' matching layer is enough.
                Dim tAllInvisible As Boolean = False
                For Each tObjID As ObjectId In tAcBlockDefTable
                    Dim tEntity As Entity = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, tObjID, OpenMode.ForRead), Entity)
                    ' The layer test ignores case, because the name is uppercased before the Like
                    ' match, and "_" is a literal character in Like. So "x_abc_f___" matches,
                    ' while "X_ABC_F___$1" does not.
                    If tEntity.Visible AndAlso (tEntity.Layer = "0" OrElse tEntity.Layer.ToUpper Like "X_*_F___") Then
                        ' Exact type checks are used, so subclasses of Hatch or Polyline do not
                        ' count.
                        If tEntity.GetType.Equals(GetType(Hatch)) Then
                            If CType(tEntity, Hatch).PatternName.ToUpper = "SOLID" Then
                                tAllInvisible = True
                                Exit For
                            End If
                        ElseIf tEntity.GetType.Equals(GetType(Polyline)) Then
                            If tEntity.Color = Color.FromRgb(255, 255, 255) Then
                                tAllInvisible = True
                                Exit For
                            End If
                        End If
                    End If
                Next

                If tAllInvisible Then
                    Dim tColl As New DBObjectCollection
                    Dim tColl2 As New DBObjectCollection
                    Dim tColl3 As New DBObjectCollection
                    For Each tObjID As ObjectId In tAcBlockDefTable
                        Dim tEntity As Entity = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, tObjID, OpenMode.ForWrite), Entity)
                        ' Invisible entities are neither cloned nor erased, so they keep their
                        ' place.
                        If tEntity.Visible _
                            Then

                            ' Yellow hatches on layer 0 fall into this empty branch, so they are
                            ' neither cloned nor erased. Because this test comes first, they never
                            ' reach the general hatch branch below.
                            If tEntity.GetType.Equals(GetType(Hatch)) _
                                AndAlso tEntity.Layer = "0" _
                                AndAlso tEntity.Color = Color.FromRgb(245, 230, 0) _
                                Then

                            ElseIf tEntity.GetType.Equals(GetType(Hatch)) _
                                AndAlso (tEntity.Layer = "0" OrElse tEntity.Layer.ToUpper Like "X_*_F___") _
                                Then
                                ' Cloning creates a copy that is not yet in the database; the
                                ' original is erased, and the copy is appended later. The order of
                                ' the ElseIf tests matters: a hatch on a WEISS layer never reaches
                                ' this branch, because its layer does not end in _F___.
                                tColl3.Add(tEntity.Clone)
                                tEntity.Erase(True)

                            ElseIf tEntity.GetType.Equals(GetType(Polyline)) _
                                AndAlso tEntity.Layer = "0" _
                                AndAlso tEntity.Color = Color.FromRgb(255, 255, 255) _
                                Then
                                tColl3.Add(tEntity.Clone)
                                tEntity.Erase(True)

                            ElseIf tEntity.GetType.Equals(GetType(Hatch)) _
                                AndAlso tEntity.Layer.ToUpper Like "X_*_F___$*WEISS" _
                                Then
                                tColl2.Add(tEntity.Clone)
                                tEntity.Erase(True)

                            Else
                                ' Everything else that is visible, text and block references
                                ' included, goes to the middle group.
                                tColl.Add(tEntity.Clone)
                                tEntity.Erase(True)
                            End If
                        End If
                    Next

                    ' Clones are appended group by group once all erasing is done. Each clone must
                    ' be both appended to the block definition and registered with the transaction
                    ' so the commit writes it. For example, a block with a solid hatch, a text and
                    ' a WEISS hatch ends with hatch, text and WEISS hatch in that order after any
                    ' untouched entities.
                    If tColl3.Count > 0 Then
                        For Each tChangeObject As Entity In tColl3
                            tAcBlockDefTable.AppendEntity(tChangeObject)
                            TrAct.AddNewlyCreatedDBObject(tChangeObject, True)
                        Next
                    End If

                    If tColl.Count > 0 Then
                        For Each tChangeObject As Entity In tColl
                            tAcBlockDefTable.AppendEntity(tChangeObject)
                            TrAct.AddNewlyCreatedDBObject(tChangeObject, True)
                        Next
                    End If
                    If tColl2.Count > 0 Then
                        For Each tChangeObject As Entity In tColl2
                            tAcBlockDefTable.AppendEntity(tChangeObject)
                            TrAct.AddNewlyCreatedDBObject(tChangeObject, True)
                        Next
                    End If
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Blockdefinitionsupdate", ex)
            End Try
        End If

        Return tRetVal
    End Function

    Private Sub CMD_CopyAttBetweenThems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_CopyAttBetweenThemes.Click
        OOCDocCommands.OOCCommandStartFromInternal("CopyAttBetweenThemes")
    End Sub
    Private Sub CMD_CopyAttBetweenThemes_NutzungZalsaVex_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_CopyAttBetweenThemes_NutzungZalsaVex.Click
        OOCDocCommands.OOCCommandStartFromInternal("CopyAttBetweenThemes2")
    End Sub


    ''' <summary>
    ''' Only digits and backspace get through; every other key is swallowed, which keeps the box
    ''' numeric for the export's Val conversion.
    ''' </summary>
    Private Sub TXT_ExportScaleFilter_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TXT_ExportScaleFilter.KeyPress
        If InStr("0123456789" & Chr(8), e.KeyChar) > 0 Then
            'OK
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds one layout drawing per index value. It collects the polylines on the GIS layer that
    ''' carry the floor attribute and asks for template, layout, block, target folder and file
    ''' prefix in a dialog. It then groups the objects by their index attribute and calls
    ''' createDrawing for each group in key order. The source transaction is only read through and
    ''' is disposed without commit.
    ''' </summary>
    Private Sub CMD_LayoutsMehrgeschossig_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_MehrgeschossigLayoutsCreate.Click
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()

        Dim tDoc As Document = Nothing
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrAct As Transaction = Nothing

        Dim tOOCConn As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
        Dim tOOCAcadEvents As Boolean = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Try
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            tDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            tDocLock = tDoc.LockDocument()
            tTrAct = tDoc.TransactionManager.StartTransaction()

            'Dieser Verarbeitungsschritt ist nur für den Sonderfall in der Gemeide ZalsaVex und der Planerstellung im "Dirty_Pap-Format", geplant.
            'Deshalb erfolgt nachstehend eine "hartverdrahtete" Datenerfassung und Ausgabe.
            Dim tOK As Boolean = True
            Dim tObjInfoList As New List(Of OOCGeomInfo)

            If tOK Then
                Dim tSS As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(tDoc.Editor, "*POLY*", pLayName_GIS, True)
                If Not tSS Is Nothing AndAlso tSS.GetObjectIds.Length > 0 Then
                    Dim tObjIDs() As ObjectId = tSS.GetObjectIds
                    For C_Obj As Integer = 0 To tObjIDs.Length - 1
                        Dim tObjID As ObjectId = tObjIDs(C_Obj)
                        Dim tObjInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(tOOCConn, tObjID, tTrAct)

                        If Not tObjInfo Is Nothing AndAlso Not tObjInfo.OOCAttributes Is Nothing Then
                            ' Only polylines on the GIS layer that carry the floor attribute
                            ' count. Attribute keys carry the "TORTERIOKey_" prefix.
                            If tObjInfo.OOCAttributes.Contains("TORTERIOKey_" & pAttName_GESCHOSSID) Then
                                tObjInfoList.Add(tObjInfo)
                            End If
                        End If
                    Next
                    ' An empty selection, or one with no object carrying a floor attribute, ends
                    ' the run with one message.
                    tOK = tObjInfoList.Count > 0
                Else
                    tOK = False
                End If

                If Not tOK Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("keine Mehrgeschoßwidmungen gefunden")
                End If
            End If

            'dann, falls noch keine ausgewählt, die angleterbaren Dinge abfragen
            Dim tOOCExportMehrgeschossWidmungen As F_OOCExportMehrgeschossWidmungen = Nothing

            If tOK Then
                tOOCExportMehrgeschossWidmungen = New F_OOCExportMehrgeschossWidmungen()

                If Bricscad.ApplicationServices.Application.ShowModalDialog(tOOCExportMehrgeschossWidmungen) = System.Windows.Forms.DialogResult.OK Then
                    pDestDirName = tOOCExportMehrgeschossWidmungen.TXT_DestDirName.Text.Trim
                    pDestFileNamePrefix = tOOCExportMehrgeschossWidmungen.TXT_FileNamePrefix.Text.Trim()
                    pAcBlockName_GeschossBlatt = tOOCExportMehrgeschossWidmungen.TXT_TemplateBlockName_GeschossBlatt.Text.Trim
                    pTemplateName = tOOCExportMehrgeschossWidmungen.TXT_TemplateFile.Text.Trim()
                    pLayoutName = tOOCExportMehrgeschossWidmungen.TXT_TemplateLayout.Text.Trim()

                    ' All five entries must be non-empty after trimming, or the run stops with a
                    ' message. Cancelling the dialog stops it without a message.
                    If pDestDirName.Length > 0 AndAlso pDestFileNamePrefix.Length > 0 AndAlso pAcBlockName_GeschossBlatt.Length > 0 AndAlso pTemplateName.Length > 0 AndAlso pLayoutName.Length > 0 Then
                        'ok
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("fehlende Angaben in Abfragedialog")
                        tOK = False
                    End If
                Else
                    tOK = False
                End If

            End If

            'Objekte gruppieren nach pAttName_INDEX + pAttName_GESCHOSSID
            Dim tMehrGeschItemColl As New SortedList(Of String, MehrGeschGroupItem)

            If tOK Then
                For Each tObjInfo As OOCGeomInfo In tObjInfoList
                    Dim tIndexVal As String = "unbekannt_kein Indexattribut"

                    If tObjInfo.OOCAttributes.Contains("TORTERIOKey_" & pAttName_INDEX) Then
                        tIndexVal = CType(tObjInfo.OOCAttributes("TORTERIOKey_" & pAttName_INDEX), OOCKernel.TORTERIOAttribute).Value.ToString
                    End If

                    ' The grouping key is the trimmed, uppercased index, so "a1 " and "A1" fall
                    ' into one group. That group's display name keeps the trimmed casing of the
                    ' first object seen, and the SortedList orders the groups by key, which sets
                    ' the processing order.
                    Dim tKey As String = MehrGeschGroupItem.getKey(tIndexVal)

                    Dim tMehrGeschItem As MehrGeschGroupItem = Nothing
                    If tMehrGeschItemColl.ContainsKey(tKey) Then
                        tMehrGeschItem = tMehrGeschItemColl.Item(tKey)
                    Else
                        tMehrGeschItem = New MehrGeschGroupItem(tIndexVal)
                        tMehrGeschItemColl.Add(tKey, tMehrGeschItem)
                    End If

                    ' addItem also records the object's floor value as an elevation and fetches
                    ' the kernel annotations lying in the object.
                    tMehrGeschItem.addItem(tObjInfo, pAttName_GESCHOSSID, tOOCConn)
                Next

                tOK = tMehrGeschItemColl.Count > 0
                If Not tOK Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Ordnen von Mehrgeschoßwidmungen nach Index")
                End If
            End If

            'verarbeiten
            If tOK Then
                For Each tMehrGeschItem As MehrGeschGroupItem In tMehrGeschItemColl.Values
                    Dim tOK1 As Boolean = True
                    tOK1 = tMehrGeschItem.createDrawing(pTemplateName, pLayoutName, tTrAct, pDestDirName, pDestFileNamePrefix, pAttName_GESCHOSSID, pAcBlockName_GeschossBlatt, pAcLayerName_GeschossBlatt)
                    tOK = tOK AndAlso tOK1
                    If Not tOK1 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen der Layouts für Mehrgeschoßwidmungen, Index: '" & tMehrGeschItem.pIndexStr & "'.")
                        ' The halt flag is fixed at True, so the loop ends at the first group that
                        ' fails. Drawings already saved for earlier groups remain on disk.
                        Dim tHaltOnError As Boolean = True
                        tOK = False
                        If tHaltOnError Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion durch ersten Fehler gesamt abgebrochen.")
                            Exit For
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured", ex)
        Finally
            If Not tTrAct Is Nothing Then
                tTrAct.Dispose()
                tTrAct = Nothing
            End If
            If Not tDocLock Is Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tOOCAcadEvents
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_regenall" & Chr(13))
        End Try

        If tLastError < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If
    End Sub


    ''' <summary>
    ''' Sets the elevation of each polyline on the GIS layer to its floor number, so a floor value
    ''' "3" gives elevation 3.0. Objects with floor 0 or without the attribute keep their elevation.
    ''' A value that CInt cannot convert raises an exception, which the outer handler logs, and the
    ''' transaction is then disposed without commit, so no polyline changes.
    ''' </summary>
    Private Sub CMD_MehrgeschossigObjectsToZ_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_MehrgeschossigObjectsToZ.Click
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()

        Dim tDoc As Document = Nothing
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrAct As Transaction = Nothing

        Dim tOOCConn As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
        Dim tOOCAcadEvents As Boolean = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Try
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            tDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            tDocLock = tDoc.LockDocument()
            tTrAct = tDoc.TransactionManager.StartTransaction()

            Dim tSS As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(tDoc.Editor, "*POLY*", pLayName_GIS, True)
            If Not tSS Is Nothing AndAlso tSS.GetObjectIds.Length > 0 Then
                Dim tObjIDs() As ObjectId = tSS.GetObjectIds
                For C_Obj As Integer = 0 To tObjIDs.Length - 1
                    Dim tObjID As ObjectId = tObjIDs(C_Obj)
                    Dim tObjInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(tOOCConn, tObjID, tTrAct)

                    If Not tObjInfo Is Nothing AndAlso Not tObjInfo.OOCAttributes Is Nothing Then
                        If tObjInfo.OOCAttributes.Contains("TORTERIOKey_" & pAttName_GESCHOSSID) Then
                            Dim GeschossIDVal As Integer = CInt(CType(tObjInfo.OOCAttributes("TORTERIOKey_" & pAttName_GESCHOSSID), OOCKernel.TORTERIOAttribute).Value)

                            If GeschossIDVal <> 0 Then
                                Dim tPolyline As Polyline = CType(tTrAct.GetObject(tObjID, OpenMode.ForWrite), Polyline)
                                tPolyline.Elevation = GeschossIDVal

                            End If
                        End If
                    End If
                Next

                ' Commits only when the selection found objects; otherwise the message below is
                ' added and nothing is written.
                tTrAct.Commit()
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("keine Mehrgeschoßwidmungen gefunden")
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured", ex)
        Finally
            If Not tTrAct Is Nothing Then
                tTrAct.Dispose()
                tTrAct = Nothing
            End If
            If Not tDocLock Is Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tOOCAcadEvents
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_regenall" & Chr(13))
        End Try

        If tLastError < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If
    End Sub

    ''' <summary>
    ''' Inserts an OOCLegendList block beside each selected GIS object and fills its name,
    ''' description and ID attributes from the object's configured object. The selection covers
    ''' inserts and polyline-type objects on layers matching *___LP*, and objects without attributes
    ''' or not flagged as GIS geometry are dropped. The block name is resolved through the
    ''' configured block paths.
    ''' </summary>
    Private Sub CMD_CreateLegendTextBesideAnnotation_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_CreateLegendTextBesideAnnotation.Click
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

        Dim tDoc As Document = Nothing
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrAct As Transaction = Nothing

        Dim tOOCConn As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
        Dim tOOCAcadEvents As Boolean = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Dim tModSpace As BlockTableRecord
        Try
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            tDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            tDocLock = tDoc.LockDocument()
            tTrAct = tDoc.TransactionManager.StartTransaction()

            tModSpace = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tTrAct, tDoc.Database, OpenMode.ForWrite)

            Dim tOK As Boolean = True

            Dim tObjsToAnno As New List(Of OOCGeomInfo)
            If tOK Then
                Dim tSS As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(tDoc.Editor, "INSERT,*POLY*", "*___LP*", True, True, "Zu beschriftende Objekte auswählen: ")

                If Not tSS Is Nothing AndAlso tSS.GetObjectIds.Length > 0 Then
                    Dim tObjIDs() As ObjectId = tSS.GetObjectIds
                    For C_Obj As Integer = 0 To tObjIDs.Length - 1
                        Dim tObjID As ObjectId = tObjIDs(C_Obj)
                        Dim tObjInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(tOOCConn, tObjID, tTrAct)
                        If Not tObjInfo Is Nothing AndAlso Not tObjInfo.OOCAttributes Is Nothing _
                            AndAlso tObjInfo.IsGisGeom _
                            Then
                            tObjsToAnno.Add(tObjInfo)
                        End If
                    Next

                    tOK = tObjsToAnno.Count > 0
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine OoC-GIS-Objekte gewählt, Abbruch!")
                    tOK = False
                End If

            End If

            Dim tBlockName As String = ""
            If tOK Then
                tBlockName = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(tTrAct, tOOCConn.AcadDocDB, "OOCLegendList", OOCDeclarations.OOCConfig_BlockPaths, tOOCConn.BlInsert_SearchAllDirectories)
                If String.IsNullOrEmpty(tBlockName) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block 'OOCLegendList' für Beschriftung nicht gefunden, Abbruch!")
                    tOK = False
                End If
            End If

            Dim tOffsetX As Double = My.Settings.OOCLegendBlock_OffsetX
            Dim tOffsetY As Double = My.Settings.OOCLegendBlock_OffsetY
            Dim tScaleZ As Double = My.Settings.OOCLegendBlock_Scale

            If tOK Then
                ' The offsets and scale are asked for with the stored settings as defaults; each
                ' value the prompt returns is saved to the settings for the next run.
                If TORTERIOAcadConn.TORTERIOAcTools.getDouble(tDoc.Editor, "Offset nach rechts/X: ", tOffsetX, True, True, tOffsetX) Then
                    My.Settings.OOCLegendBlock_OffsetX = tOffsetX
                    My.Settings.Save()
                End If
                If TORTERIOAcadConn.TORTERIOAcTools.getDouble(tDoc.Editor, "Offset nach oben/Y: ", tOffsetY, True, True, tOffsetY) Then
                    My.Settings.OOCLegendBlock_OffsetY = tOffsetY
                    My.Settings.Save()
                End If
                If TORTERIOAcadConn.TORTERIOAcTools.getDouble(tDoc.Editor, "Scale: ", tScaleZ, True, True, tScaleZ) Then
                    My.Settings.OOCLegendBlock_Scale = tScaleZ
                    My.Settings.Save()
                End If
            End If

            If tOK Then
                'objects loop
                Dim tObjLayerID As ObjectId = tDoc.Database.Clayer
                Dim tScale As Scale3d = New Scale3d(tScaleZ)
                For Each tObjInfo As OOCGeomInfo In tObjsToAnno
                    ' Each object has its own Try, so an object whose extents or attributes fail
                    ' is skipped silently and the others are still labelled.
                    Try
                        Dim tObjExt As Extents3d = tObjInfo.AcadEnt.GeometricExtents
                        ' The insertion point is the centre of the object's extents plus the
                        ' offsets, at Z 0. For example, extents (10,20)-(30,60) with offsets 5 and
                        ' -2 give (25,38).
                        Dim tInsPt As New Point3d((tObjExt.MinPoint.X + tObjExt.MaxPoint.X) / 2 + tOffsetX, (tObjExt.MinPoint.Y + tObjExt.MaxPoint.Y) / 2 + tOffsetY, 0.0)
                        Dim tBlRefID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(tTrAct, tModSpace, tBlockName, tInsPt, tObjLayerID, tScale, 0.0, True)

                        Dim tBlRef As BlockReference = CType(tTrAct.GetObject(tBlRefID, OpenMode.ForRead), BlockReference)
                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(tTrAct, tBlRef.AttributeCollection, "OOC_OBJNAME", tObjInfo.OOCObject.Name, True)
                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(tTrAct, tBlRef.AttributeCollection, "OOC_OBJNAME", tObjInfo.OOCObject.Name, True)
                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(tTrAct, tBlRef.AttributeCollection, "OOC_OBJDESC", tObjInfo.OOCObject.Description, True)
                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(tTrAct, tBlRef.AttributeCollection, "OOC_OBJID", tObjInfo.OOCObject.ID.ToString, True)

                    Catch ex As Exception

                    End Try


                Next
            End If

            ' tOK does not change inside the insert loop, so once that loop has run the
            ' transaction is committed.
            If tOK Then
                tTrAct.Commit()
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured", ex)
        Finally
            If Not tTrAct Is Nothing Then
                tTrAct.Dispose()
                tTrAct = Nothing
            End If
            If Not tDocLock Is Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tOOCAcadEvents
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_regenall" & Chr(13))
        End Try

        If tLastError < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If
    End Sub

    ''' <summary>
    ''' Holds the floor objects that share one index value and so make up one output drawing. It
    ''' keeps the objects, their distinct floor values as sorted elevations, and the kernel
    ''' annotations lying in them. createDrawing copies all of this into a template drawing and lays
    ''' out one sheet block with a viewport per floor.
    ''' </summary>
    Private Class MehrGeschGroupItem
        Friend pIndexStr As String = ""
        ''' <summary>
        ''' Keys and values are the same number; the SortedList only serves as an ordered set, so
        ''' the floors are laid out in ascending order from left to right.
        ''' </summary>
        Private pElevations As New SortedList(Of Double, Double)
        Private pGeomInfoList As New List(Of OOCGeomInfo)
        Private pGeomAnnoList As New List(Of OOCGeomAnnotation)

        Friend Sub New(ByVal IndexStr As String)
            ' An empty or blank index becomes "unknown Index", which matches the fallback used by
            ' getKey.
            If IndexStr.Trim.Length > 0 Then
                pIndexStr = IndexStr.Trim()
            Else
                pIndexStr = "unknown Index"
            End If
        End Sub

        Friend Sub addItem(ByRef GeomInfoItem As OOCGeomInfo, ByVal AttName_Elevation As String, ByRef KernelConnDoc As OOCKernelConnDoc)
            pGeomInfoList.Add(GeomInfoItem)
            If GeomInfoItem.OOCAttributes.Contains("TORTERIOKey_" & AttName_Elevation) Then
                ' Floor values are parsed with Val after turning a comma into a dot, so "2,5"
                ' gives 2.5 and a non-numeric value gives 0. Equal values are kept only once.
                Dim tElevation As Double = Val(CType(GeomInfoItem.OOCAttributes("TORTERIOKey_" & AttName_Elevation), OOCKernel.TORTERIOAttribute).Value.ToString.Replace(",", "."))
                If Not pElevations.ContainsKey(tElevation) Then
                    pElevations.Add(tElevation, tElevation)
                End If
            End If

            ' Annotations are fetched from the kernel by the object's theme and external ID;
            ' createDrawing copies them along with the objects.
            Dim tArrData As TORTERIOArray = KernelConnDoc.Kernel_GetAnnotationsInPoly(GeomInfoItem.OOCThemeID, GeomInfoItem.ExternalID)

            If Not tArrData Is Nothing AndAlso tArrData.Count > 0 Then
                For Each tGeomAnno As OOCKernel.OOCGeom.OOCGeomAnnotation In tArrData
                    pGeomAnnoList.Add(tGeomAnno)
                Next

            End If

        End Sub

        ''' <summary>
        ''' Keys are prefixed, trimmed and uppercased, so " b12" gives "TORTERIOKey_B12" and a blank
        ''' index gives "TORTERIOKey_UNKNOWN INDEX".
        ''' </summary>
        Friend Shared Function getKey(ByVal IndexStr As String) As String
            Return "TORTERIOKey_" & IIf(IndexStr.Trim.Length > 0, IndexStr.Trim.ToUpper, "unknown Index".ToUpper()).ToString
        End Function

        ''' <summary>
        ''' Opens the template as a new document and copies the group's objects and annotations into
        ''' its model space. It then rebuilds the kernel data and display there and inserts one
        ''' sheet block with a fitted viewport per floor into the named layout. Finally it saves the
        ''' drawing as prefix plus index in the target folder and closes it. It returns True only
        ''' after saving; a failing step posts a message and skips the steps after it.
        ''' </summary>
        Friend Function createDrawing(ByVal TemplateName As String, ByVal LayoutName As String _
                    , ByRef SourceTrAct As Transaction _
                    , ByVal DestDirName As String, ByVal DestFileNamePrefix As String _
                    , ByVal AttName_ELEV As String _
                    , ByVal BlockName_GeschossBlatt As String _
                    , ByVal LayerName_GeschossBlatt As String _
                    ) As Boolean

            Dim RetVal As Boolean = False

            Dim tDesTrAct As Transaction = Nothing
            Dim tDesDoc As Document = Nothing
            Dim tDesDocLock As DocumentLock = Nothing

            Dim tOK As Boolean
            Try
                tOK = True

                If tOK Then
                    tOK = FileIO.FileSystem.FileExists(TemplateName)
                    If Not tOK Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Vorlagendatei für Layouterstellung existiert nicht '" & TemplateName & "'.")
                    End If
                End If

                If tOK Then
                    ' The opened template must become the active document, because the kernel
                    ' connection taken further down is the one of the active document.
                    tDesDoc = TORTERIOAcadConn.AcadVersionSpecific.openAcadDocument(Bricscad.ApplicationServices.Application.DocumentManager, TemplateName, False)
                    tOK = tDesDoc.IsActive

                    tDesDocLock = tDesDoc.LockDocument()

                End If
                If tOK Then
                    'daten aus SourceDrawing nach DestDrawing übergeben
                    Dim tObjIDs As ObjectIdCollection = getObjIDs()
                    ' The source database comes from the first ID. A group always holds at least
                    ' one object, because groups are created only while adding one.
                    Dim tSourceObjID As ObjectId = tObjIDs(0)

                    Dim tSourceDB As Database = tSourceObjID.Database
                    Dim tDestDB As Database = tDesDoc.Database

                    Dim tTrAct As Transaction = Nothing
                    Try
                        Dim tDestModID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(tDestDB)
                        Dim tIDMapObjects As IdMapping = New IdMapping
                        ' WblockCloneObjects copies the entities across databases into the
                        ' template's model space. With DuplicateRecordCloning.Ignore, any layer,
                        ' block or other record whose name already exists in the template keeps
                        ' the template's definition.
                        tSourceDB.WblockCloneObjects(tObjIDs, tDestModID, tIDMapObjects, DuplicateRecordCloning.Ignore, False)
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error during copy to Layout-DWG occured", ex)
                        tOK = False
                    Finally
                        If Not tTrAct Is Nothing Then
                            tTrAct.Dispose()
                            tTrAct = Nothing
                        End If
                    End Try

                End If

                ' This connection belongs to the template document, which is now active, and not
                ' to the source drawing.
                Dim tOOCConn As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

                If tOK Then
                    'Delete old DispReps by Geometry
                    OOCDocCommands.OOCDispRepDelete_ThemeID = -1
                    OOCDocCommands.OOCDispRepDelete_ObjectID = -1
                    'Geometrie auf Symbole ohne Textdarstellung umstellen, Geometrie neu Prüfen/anpassen/optimieren

                    Dim tOOCAutoSetAnno As Boolean = My.Settings.GeomAdd_AutoSetAnno
                    Try
                        ' Automatic annotation on geometry add is switched off for the reload and
                        ' restored from the saved value in Finally.
                        My.Settings.GeomAdd_AutoSetAnno = False

                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(ControlChars.Cr & "Darstellung löschen", True, False, True)

                        OOCDocCommands.DrawingDispRep_Delete()

                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Geometrie zur Korrektur/Optimierung aufbereiten", True, False, True)

                        OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

                        ' The kernel is loaded twice. It is first cleared and filled with the
                        ' repair flag set, then cleared and filled again with the flag cleared.
                        ' The flag is also reset in Finally, so a failure cannot leave it set.
                        tOOCConn.pGeomIsInRepair = True
                        tOOCConn.Kernel_ClearAll(True)
                        tOOCConn.OOCGeomToKernel(, True)

                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Geometrie neu laden", True, False, True)
                        tOOCConn.pGeomIsInRepair = False

                        tOOCConn.Kernel_ClearAll(False)
                        tOOCConn.OOCGeomToKernel(, False)


                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Korrektur/Optimierung abgeschlossen", True, False, True)
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieneuübergabe", ex)
                        tOK = False
                    Finally
                        tOOCConn.pGeomIsInRepair = False
                        OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = True

                        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                        My.Settings.GeomAdd_AutoSetAnno = tOOCAutoSetAnno
                    End Try
                End If
                'Erstellen Annotations
                If tOK Then
                    Try
                        ' The drawing-function switch is on only for this display rebuild and is
                        ' reset in Finally. A failure here only clears tOK, without adding a
                        ' message.
                        OOCDrawFunc.getAnnoByPolygon_whenNotGisControlled = True
                        OOCDocCommands.OOCDispRepRegen_ThemeID = -1
                        OOCDocCommands.OOCDispRepRegen_ObjectID = -1

                        OOCDocCommands.DrawingDispRep_Create()
                    Catch ex As Exception
                        tOK = False
                    Finally
                        OOCDrawFunc.getAnnoByPolygon_whenNotGisControlled = False
                    End Try
                End If

                If tOK Then
                    OOCDocCommands.DrawOrderRegen(False)
                End If

                Dim tDestLayout As Layout = Nothing
                Dim tDestLayoutTableRecord As BlockTableRecord = Nothing

                If tOK Then
                    If tDesTrAct Is Nothing Then
                        tDesTrAct = tDesDoc.TransactionManager.StartTransaction
                    End If
                    ' The layout lookup ignores case. A missing layout or sheet block stops this
                    ' drawing with a message naming the template file.
                    tDestLayout = getLayout(tDesDoc.Database, tDesTrAct, LayoutName)

                    If Not tDestLayout Is Nothing Then
                        tDestLayoutTableRecord = CType(tDesTrAct.GetObject(tDestLayout.BlockTableRecordId, OpenMode.ForWrite), BlockTableRecord)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error finding Layout '" & LayoutName & "' in drawing: '" & tDesDoc.Database.Filename & "'.")
                        tOK = False
                    End If
                End If
                Dim tDestBlockTableRecord As BlockTableRecord = Nothing
                If tOK Then
                    tDestBlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(tDesTrAct, tDesDoc.Database, BlockName_GeschossBlatt, OpenMode.ForRead)
                    If tDestBlockTableRecord Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error finding Block '" & BlockName_GeschossBlatt & "' in drawing: '" & tDesDoc.Database.Filename & "'.")
                        tOK = False
                    End If
                End If

                If tOK Then

                    Dim tGeschosseCount As Integer = Me.pElevations.Count

                    ' Sheet blocks are placed left to right. tDestX starts at -148 and grows by
                    ' the step before each insert; the first step is 185, and later steps are the
                    ' width of the first inserted block. With a 190-wide block, sheets sit at X
                    ' 37, 227 and 417, and the closing line sits one step further right.
                    Dim tDestX As Double = -148
                    Dim tDestY As Double = 15

                    Dim tDestLayerID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(tDesTrAct, tDesDoc.Database, LayerName_GeschossBlatt, 7S, -1, 0.0, "", True, True)

                    Dim tInsScaleX As Double = 185

                    Dim tBlInsCtrDestOffsetXYSet As Boolean = False
                    'Einfügen Block (pro Geschoß)
                    For Each tElevation As Double In Me.pElevations.Values
                        'Attribute eintragen
                        Dim tGeomInfoList As List(Of OOCGeomInfo) = Me.findGeomInfoByGeschoss(AttName_ELEV, tElevation.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        ' The extents cover the whole group rather than this floor, so every
                        ' viewport in the drawing is centred on the same point; only the layer
                        ' visibility differs per floor.
                        Dim tGeomInfoExt As Extents3d = getGeomInfoExtentsByGroup()

                        Dim tViewCenter As New Point2d((tGeomInfoExt.MinPoint.X + tGeomInfoExt.MaxPoint.X) / 2, (tGeomInfoExt.MinPoint.Y + tGeomInfoExt.MaxPoint.Y) / 2)

                        ' Objects of this floor are matched numerically against the
                        ' invariant-culture elevation text. A floor with no matching objects gets
                        ' no sheet and does not move the position on.
                        If Not tGeomInfoList Is Nothing AndAlso tGeomInfoList.Count > 0 Then
                            tDestX += tInsScaleX
                            Dim tBlRefID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(tDesTrAct, tDestLayoutTableRecord, BlockName_GeschossBlatt, New Point3d(tDestX, tDestY, 0), tDestLayerID, New Scale3d(1, 1, 1), 0, True)
                            If tBlRefID.IsValid Then
                                Dim tBlRef As BlockReference = CType(tDesTrAct.GetObject(tBlRefID, OpenMode.ForRead), BlockReference)

                                ' The width of the first inserted block becomes the step for all
                                ' later sheets and for the closing line.
                                If Not tBlInsCtrDestOffsetXYSet Then
                                    Dim tExtBl As Extents3d = tBlRef.GeometricExtents
                                    tInsScaleX = tExtBl.MaxPoint.X - tExtBl.MinPoint.X
                                    tBlInsCtrDestOffsetXYSet = True
                                End If

                                If Not tBlRef.AttributeCollection Is Nothing AndAlso tBlRef.AttributeCollection.Count > 0 Then
                                    For Each tAttID As ObjectId In tBlRef.AttributeCollection
                                        If tAttID.IsValid AndAlso Not tAttID.IsErased Then
                                            Dim tAttRef As AttributeReference = CType(tDesTrAct.GetObject(tAttID, OpenMode.ForWrite), AttributeReference)
                                            Dim tStr As String = tAttRef.TextString
                                            ' Values come only from the first geometry of this
                                            ' floor. Both the Contains test and Replace ignore
                                            ' case, so "<<GeschossNr>>" and "<<GESCHOSSNR>>" in
                                            ' the template attribute are both filled.
                                            For Each tAttItem As OOCKernel.TORTERIOAttribute In tGeomInfoList(0).OOCAttributes
                                                If tStr.ToUpper.Contains("<<" & tAttItem.Name.ToUpper & ">>") Then
                                                    tAttRef.TextString = Replace(tAttRef.TextString, "<<" & tAttItem.Name & ">>", tAttItem.Value.ToString, , , vbTextCompare)
                                                End If
                                            Next
                                            tStr = tAttRef.TextString
                                            ' Placeholders left without a value are removed. The
                                            ' text is split at "<<" and each part loses everything
                                            ' up to its ">>", so "Geschoss <<X>> von <<Y>>"
                                            ' becomes "Geschoss  von ".
                                            If tStr.Contains("<<") AndAlso tStr.Contains(">>") Then
                                                Dim tStrSplit() As String = Split(tStr, "<<")
                                                Dim tResStr As String = ""
                                                For Each tStrLoop As String In tStrSplit
                                                    If tStrLoop.Contains(">>") Then
                                                        ' IndexOf is zero-based, so adding 3 turns it into
                                                        ' Mid's one-based start and skips the two ">>"
                                                        ' characters; for "X>> von " this starts at position
                                                        ' 4 and gives " von ".
                                                        tResStr = tResStr & Mid(tStrLoop, tStrLoop.IndexOf(">>") + 3)
                                                    Else
                                                        tResStr = tResStr & tStrLoop
                                                    End If
                                                Next
                                                tAttRef.TextString = tResStr
                                            End If
                                        End If
                                    Next
                                End If

                                Dim tViewportCreated As Boolean = False

                                ' Only the first viewport in the sheet block definition is used.
                                ' It is cloned, moved with the block reference's transform to the
                                ' sheet's position, appended to the layout and pointed at the
                                ' group centre.
                                For Each tObjID As ObjectId In tDestBlockTableRecord
                                    If tObjID.IsValid AndAlso Not tObjID.IsErased AndAlso tObjID.ObjectClass.DxfName = "VIEWPORT" Then
                                        Dim tDestViewport As Viewport = CType(tDesTrAct.GetObject(tObjID, OpenMode.ForRead).Clone, Viewport)
                                        tDestViewport.TransformBy(tBlRef.BlockTransform)
                                        tDestLayoutTableRecord.AppendEntity(tDestViewport)
                                        tDesTrAct.AddNewlyCreatedDBObject(tDestViewport, True)
                                        tDestViewport.On = True
                                        tDestViewport.ViewCenter = tViewCenter

                                        ' Freezing first and thawing second leaves only this
                                        ' floor's layers visible in the viewport. All layers
                                        ' matching *$AH4__$* are frozen, then those ending in
                                        ' $AH4__$ followed by the floor value are thawed again, so
                                        ' floor 2 thaws layers matching *$AH4__$2.
                                        Dim tLayerIDs1 As ObjectIdCollection = Me.getLayerIDsByName(tDesDoc.Database, tDesTrAct, "*$AH4__$*")
                                        Dim tLayerIDs2 As ObjectIdCollection = Me.getLayerIDsByName(tDesDoc.Database, tDesTrAct, "*$AH4__$" & tElevation.ToString)

                                        tDestViewport.FreezeLayersInViewport(tLayerIDs1.GetEnumerator)
                                        tDestViewport.ThawLayersInViewport(tLayerIDs2.GetEnumerator)

                                        tViewportCreated = True
                                        Exit For
                                    End If
                                Next

                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error inserting Block '" & BlockName_GeschossBlatt & "' in drawing: '" & tDesDoc.Database.Filename & "'.")
                                tOK = False
                            End If
                        End If

                    Next
                    'Linie mit konstanten Abständen einzeichnen
                    tDestX += tInsScaleX
                    ' The closing line runs from Y 15 up to Y 302 at one step right of the last
                    ' sheet, on the sheet layer.
                    Dim tLn As New Line
                    tLn.StartPoint = New Point3d(tDestX, tDestY, 0)
                    tLn.EndPoint = New Point3d(tDestX, tDestY + 287, 0)
                    tLn.LayerId = tDestLayerID
                    tDestLayoutTableRecord.AppendEntity(tLn)
                    tDesTrAct.AddNewlyCreatedDBObject(tLn, True)

                End If

                If tOK Then
                    tDesTrAct.Commit()
                End If

                If tOK Then
                    ' The target name is folder plus prefix plus group index, with ".dwg" added
                    ' unless already present; for example, prefix "FWP_" and index "B12" give
                    ' "FWP_B12.dwg". An existing file of that name is deleted first, and a missing
                    ' folder is created.
                    Dim tFileNameAcad As String = My.Computer.FileSystem.CombinePath(DestDirName, DestFileNamePrefix & Me.pIndexStr)
                    If Not tFileNameAcad.ToUpper.EndsWith(".DWG") Then
                        tFileNameAcad = tFileNameAcad & ".dwg"
                    End If

                    If FileIO.FileSystem.FileExists(tFileNameAcad) Then
                        My.Computer.FileSystem.DeleteFile(tFileNameAcad)
                    End If

                    If Not My.Computer.FileSystem.DirectoryExists(DestDirName) Then
                        My.Computer.FileSystem.CreateDirectory(DestDirName)
                    End If

                    ' The transaction and document lock are released before SaveAs, so the save
                    ' runs with neither open; Finally then finds both set to Nothing.
                    If Not tDesTrAct Is Nothing Then
                        tDesTrAct.Dispose()
                        tDesTrAct = Nothing
                    End If

                    If Not tDesDocLock Is Nothing Then
                        tDesDocLock.Dispose()
                        tDesDocLock = Nothing
                    End If

                    tDesDoc.Database.SaveAs(tFileNameAcad, DwgVersion.AC1032)

                    TORTERIOAcadConn.AcadVersionSpecific.closeAcadDocument(Bricscad.ApplicationServices.Application.DocumentManager, tDesDoc, True)

                    RetVal = True
                End If

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured", ex)
                RetVal = False
            Finally
                If Not tDesTrAct Is Nothing Then
                    tDesTrAct.Dispose()
                    tDesTrAct = Nothing
                End If

                If Not tDesDocLock Is Nothing Then
                    tDesDocLock.Dispose()
                    tDesDocLock = Nothing
                End If

                ' On an earlier failure the unsaved template document is closed and disposed here.
                ' After a successful save it was already closed, and this runs only if the object
                ' is not yet disposed.
                If Not tDesDoc Is Nothing AndAlso Not tDesDoc.IsDisposed Then
                    Try
                        TORTERIOAcadConn.AcadVersionSpecific.closeAcadDocument(Bricscad.ApplicationServices.Application.DocumentManager, tDesDoc, True)
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured", ex)
                    Finally
                        tDesDoc.Dispose()
                        tDesDoc = Nothing
                    End Try
                End If
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Returns the group's object IDs followed by its annotations' IDs. Each annotation's
        ''' external ID is used as a handle and looked up in the database of the first object.
        ''' </summary>
        Private Function getObjIDs() As ObjectIdCollection
            Dim RetColl As New ObjectIdCollection
            Dim tSourceDB As Database = Nothing

            For Each tGeomInfo As OOCGeomInfo In pGeomInfoList
                RetColl.Add(tGeomInfo.AcadEnt.ObjectId)
                If tSourceDB Is Nothing Then
                    tSourceDB = tGeomInfo.AcadEnt.Database
                End If
            Next

            For Each tAnnoInfo As OOCKernel.OOCGeom.OOCGeomAnnotation In pGeomAnnoList
                RetColl.Add(tSourceDB.GetObjectId(False, New Handle(tAnnoInfo.ExternalID), 0))
            Next

            Return RetColl
        End Function

        ''' <summary>
        ''' Walks the block table for layout blocks and returns the first layout whose name equals
        ''' the given one ignoring case, or Nothing.
        ''' </summary>
        Private Function getLayout(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, ByVal LayoutName As String) As Layout
            Dim RetLayout As Layout = Nothing

            Dim tLayoutDict As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each tObjID As ObjectId In tLayoutDict
                If tObjID.IsValid AndAlso Not tObjID.IsErased Then
                    Dim tLayoutTableRecord As BlockTableRecord = CType(TrAct.GetObject(tObjID, OpenMode.ForRead), BlockTableRecord)
                    If tLayoutTableRecord.IsLayout Then
                        Dim tLayout As Layout = CType(TrAct.GetObject(tLayoutTableRecord.LayoutId, OpenMode.ForRead), Layout)
                        If tLayout.LayoutName.ToUpper = LayoutName.ToUpper Then
                            RetLayout = tLayout
                            Exit For
                        End If
                    End If
                End If
            Next

            Return RetLayout
        End Function

        ''' <summary>
        ''' Matches numerically. Both sides go through Val, with a comma in the stored value turned
        ''' into a dot first, so a stored "2,5" matches the requested "2.5" and non-numeric values
        ''' match "0".
        ''' </summary>
        Private Function findGeomInfoByGeschoss(ByVal AttName_GESCHOSSID As String, ByVal GeschossID As String) As List(Of OOCGeomInfo)
            Dim RetVal As New List(Of OOCGeomInfo)

            For Each tGeomInfoItem As OOCGeomInfo In pGeomInfoList
                If tGeomInfoItem.OOCAttributes.Contains("TORTERIOKey_" & AttName_GESCHOSSID) Then
                    Dim tGeschossVal As String = CType(tGeomInfoItem.OOCAttributes("TORTERIOKey_" & AttName_GESCHOSSID), OOCKernel.TORTERIOAttribute).Value.ToString
                    If Val(tGeschossVal.Replace(",", ".")) = Val(GeschossID) Then
                        RetVal.Add(tGeomInfoItem)
                    End If
                End If
            Next

            Return RetVal
        End Function

        Private Function getGeomInfoExtentsByGeschoss(ByVal AttName_GESCHOSSID As String, ByVal GeschossID As String) As Extents3d
            Dim RetVal As Extents3d = Nothing
            Dim tExtValid As Boolean
            For Each tGeomInfoItem As OOCGeomInfo In pGeomInfoList
                If tGeomInfoItem.OOCAttributes.Contains("TORTERIOKey_" & AttName_GESCHOSSID) Then
                    Dim tGeschossVal As String = CType(tGeomInfoItem.OOCAttributes("TORTERIOKey_" & AttName_GESCHOSSID), OOCKernel.TORTERIOAttribute).Value.ToString
                    If tGeschossVal.ToUpper = GeschossID.ToUpper Then
                        For Each tPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR In tGeomInfoItem.KernelPointColl
                            Dim tPt3d As New Point3d(tPoint.X, tPoint.Y, tPoint.Z)
                            If tExtValid Then
                                RetVal.AddPoint(tPt3d)
                            Else
                                RetVal = New Extents3d(tPt3d, tPt3d)
                            End If
                        Next
                    End If
                End If
            Next

            Return RetVal
        End Function

        ''' <summary>
        ''' Builds a bounding box over every kernel point of every object in the group. The first
        ''' point seeds the box and each further point widens it; with no points at all, the default
        ''' extents are returned.
        ''' </summary>
        Private Function getGeomInfoExtentsByGroup() As Extents3d
            Dim RetVal As Extents3d = Nothing
            Dim tExtValid As Boolean

            For Each tGeomInfoItem As OOCGeomInfo In pGeomInfoList
                For Each tPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR In tGeomInfoItem.KernelPointColl
                    Dim tPt3d As New Point3d(tPoint.X, tPoint.Y, tPoint.Z)
                    If tExtValid Then
                        RetVal.AddPoint(tPt3d)
                    Else
                        RetVal = New Extents3d(tPt3d, tPt3d)
                        tExtValid = True
                    End If
                Next

            Next

            Return RetVal
        End Function

        ''' <summary>
        ''' Both name and filter are uppercased before Like, so matching ignores case, while "*",
        ''' "?", "#" and "[ ]" in the filter keep their wildcard meaning.
        ''' </summary>
        Private Function getLayerIDsByName(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, ByVal FilterStr As String) As ObjectIdCollection
            Dim RetColl As New ObjectIdCollection

            Dim tLayerTable As LayerTable = CType(TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead), LayerTable)
            For Each tLayerID As ObjectId In tLayerTable
                If tLayerID.IsValid AndAlso Not tLayerID.IsErased Then
                    Dim tLayerTableRecord As LayerTableRecord = CType(TrAct.GetObject(tLayerID, OpenMode.ForRead), LayerTableRecord)
                    If tLayerTableRecord.Name.ToUpper Like FilterStr.ToUpper Then
                        RetColl.Add(tLayerTableRecord.ObjectId)
                    End If
                End If
            Next

            Return RetColl
        End Function

    End Class

    ''' <summary>
    ''' Writes a semicolon-separated summary of the selected GIS objects. Each line holds theme
    ''' description, object name, index, text, legend text, twelve-digit object ID and object group,
    ''' optionally the handle, and then a count. Two yes/no prompts and a save dialog come first,
    ''' each answer is stored in the settings, and any cancel stops the run.
    ''' </summary>
    Private Sub CMD_CreateIndexList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_CreateIndexList.Click
        Dim tLastError As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID

        Dim tDoc As Document = Nothing
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrAct As Transaction = Nothing

        Dim tOOCConn As OOCAcad.OOCKernelConnDoc = OOCAcad.OOCKernelConnApp.KernelConnDocActive_shared
        Dim tOOCAcadEvents As Boolean = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Dim tModSpace As BlockTableRecord
        Try
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            tDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            tDocLock = tDoc.LockDocument()
            tTrAct = tDoc.TransactionManager.StartTransaction()

            tModSpace = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tTrAct, tDoc.Database, OpenMode.ForWrite)

            Dim tOK As Boolean = True

            'objects to list
            Dim tObjsToList As New List(Of OOCGeomInfo)
            If tOK Then
                Dim tSS As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(tDoc.Editor, "INSERT,*POLY*", "*___LP*", True, True, "Auszuwertende Objekte auswählen: ")

                If Not tSS Is Nothing AndAlso tSS.GetObjectIds.Length > 0 Then
                    Dim tObjIDs() As ObjectId = tSS.GetObjectIds
                    For C_Obj As Integer = 0 To tObjIDs.Length - 1
                        Dim tObjID As ObjectId = tObjIDs(C_Obj)
                        Dim tObjInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(tOOCConn, tObjID, tTrAct)
                        If Not tObjInfo Is Nothing AndAlso Not tObjInfo.OOCAttributes Is Nothing _
                            AndAlso tObjInfo.IsGisGeom _
                            AndAlso Not tObjInfo.OOCAttributes Is Nothing _
                            Then
                            tObjsToList.Add(tObjInfo)
                        End If
                    Next

                    tOK = tObjsToList.Count > 0
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine OoC-GIS-Objekte gewählt, Abbruch!")
                    tOK = False
                End If

            End If

            Dim tExportIdxOnly As Boolean = My.Settings.OOCZTEXTLEGENDList_IndexOnly
            If tOK Then
                Dim tKeywordOptions As New PromptKeywordOptions("Nur Objekte mit Z_INDEX? ")
                tKeywordOptions.Message = "Nur Objekte mit Z_INDEX? "
                tKeywordOptions.Keywords.Add("Ja")
                tKeywordOptions.Keywords.Add("Nein")
                tKeywordOptions.AllowNone = False

                Dim tPromptRes As PromptResult = tDoc.Editor.GetKeywords(tKeywordOptions)

                If tPromptRes.Status = PromptStatus.OK Then
                    ' Any answer not starting with N counts as yes; the keyword list limits the
                    ' answers to Ja and Nein.
                    tExportIdxOnly = Not tPromptRes.StringResult.ToUpper().StartsWith("N")
                    My.Settings.OOCZTEXTLEGENDList_IndexOnly = tExportIdxOnly
                    My.Settings.Save()
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Angabe für '... nur mit Z_INDEX' angegeben, Abbruch!")
                    tOK = False
                End If
            End If

            Dim tExportHandle As Boolean = My.Settings.OOCZTEXTLEGENDList_IncludeHandle
            If tOK Then
                Dim tKeywordOptions As New PromptKeywordOptions("Nur Objekte mit Z_INDEX? ")
                tKeywordOptions.Message = "Handle mit exportieren? "
                tKeywordOptions.Keywords.Add("Ja")
                tKeywordOptions.Keywords.Add("Nein")
                tKeywordOptions.AllowNone = False

                Dim tPromptRes As PromptResult = tDoc.Editor.GetKeywords(tKeywordOptions)

                If tPromptRes.Status = PromptStatus.OK Then
                    tExportHandle = Not tPromptRes.StringResult.ToUpper().StartsWith("N")
                    My.Settings.OOCZTEXTLEGENDList_IncludeHandle = tExportHandle
                    My.Settings.Save()
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Angabe für '...Handle exportieren' angegeben, Abbruch!")
                    tOK = False
                End If
            End If

            Dim tFileName As String = My.Settings.OOCZTEXTLEGENDList_FileName
            If tOK Then
                Dim tSaveDialog As New System.Windows.Forms.SaveFileDialog()
                tSaveDialog.CheckFileExists = False
                tSaveDialog.CheckPathExists = True

                tSaveDialog.Filter = "CSV-Datei|*.csv"
                tSaveDialog.DefaultExt = "csv"
                tSaveDialog.AddExtension = True
                tSaveDialog.InitialDirectory = "C:\"
                tSaveDialog.OverwritePrompt = True
                ' The last used file name seeds the dialog's folder and name; otherwise the dialog
                ' starts at the drive root set above.
                If Not String.IsNullOrEmpty(tFileName) Then
                    tSaveDialog.InitialDirectory = My.Computer.FileSystem.GetParentPath(tFileName)
                    tSaveDialog.FileName = tFileName
                End If
                tSaveDialog.Title = "Pfad/Name für Ausgabedatei (CSV) wählen: "

                If tSaveDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    tFileName = tSaveDialog.FileName
                    ' An existing file is deleted right away, and if it still exists afterwards
                    ' the run stops with a message.
                    If FileIO.FileSystem.FileExists(tFileName) Then
                        My.Computer.FileSystem.DeleteFile(tFileName)
                    End If

                    If FileIO.FileSystem.FileExists(tFileName) Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Datei existiert und kann nicht überschrieben werden, Abbruch!")
                        tOK = False
                    Else
                        My.Settings.OOCZTEXTLEGENDList_FileName = tFileName
                        My.Settings.Save()
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Ausgabedatei angegeben, Abbruch!")
                    tOK = False

                End If
            End If

            If tOK Then
                Dim tOutputList As New SortedList(Of String, Integer)
                For Each tObjInfo As OOCGeomInfo In tObjsToList
                    Dim tVal_Idx As String = ""
                    If tObjInfo.OOCAttributes.Contains("TORTERIOKey_Z_INDEX") Then
                        tVal_Idx = CType(tObjInfo.OOCAttributes("TORTERIOKey_Z_INDEX"), TORTERIOAttribute).Value.ToString
                    End If
                    ' When index-only is chosen, objects whose index is missing or empty are left
                    ' out.
                    If tExportIdxOnly AndAlso tVal_Idx.Length = 0 Then
                        Continue For
                    End If
                    Dim tVal_ZText As String = ""
                    If tObjInfo.OOCAttributes.Contains("TORTERIOKey_Z_TEXT") Then
                        tVal_ZText = CType(tObjInfo.OOCAttributes("TORTERIOKey_Z_TEXT"), TORTERIOAttribute).Value.ToString
                    End If
                    Dim tVal_ZTextLegende As String = ""
                    If tObjInfo.OOCAttributes.Contains("TORTERIOKey_Z_TEXT_LEGENDE") Then
                        tVal_ZTextLegende = CType(tObjInfo.OOCAttributes("TORTERIOKey_Z_TEXT_LEGENDE"), TORTERIOAttribute).Value.ToString
                    End If
                    Dim tVal_ThemeName As String = tObjInfo.OOCObject.OOCTheme.Description
                    Dim tVal_ObjectGroupName As String = tObjInfo.OOCObject.Node.Parent.Text

                    ' Format pads the object ID to twelve digits, so 4711 becomes "000000004711".
                    Dim tLine As String = tVal_ThemeName & ";" _
                        & tObjInfo.OOCObject.Name & ";" _
                        & tVal_Idx & ";" _
                        & tVal_ZText & ";" _
                        & tVal_ZTextLegende & ";" _
                        & Format(tObjInfo.OOCObjectID, "000000000000") & ";" _
                        & tVal_ObjectGroupName
                    If tExportHandle Then
                        tLine = tLine & ";" & tObjInfo.GisGeomHandle
                    End If
                    ' The line text is the key, so two objects with identical values become one
                    ' row with count 2. Lines that include the handle also differ by handle. The
                    ' SortedList orders the output by the full line, which means by theme
                    ' description first.
                    If Not tOutputList.ContainsKey(tLine) Then
                        tOutputList.Add(tLine, 1)
                    Else
                        tOutputList(tLine) += 1
                    End If
                Next

                Dim tOutputStr As String = "OOCObjectTheme" & ";" _
                                           & "OOCObjectName" & ";" _
                                           & "Z_INDEX" & ";" _
                                           & "Z_TEXT" & ";" _
                                           & "Z_TEXT_LEGENDE" & ";" _
                                           & "OOCObjectID" & ";" _
                                           & "OOCObjectGroup"
                If tExportHandle Then
                    tOutputStr &= ";HANDLE;ANZAHL"
                Else
                    tOutputStr &= ";ANZAHL"
                End If
                tOutputStr &= Chr(13) & Chr(10)

                For Each tItem As KeyValuePair(Of String, Integer) In tOutputList
                    tOutputStr = tOutputStr & tItem.Key & ";" & tItem.Value.ToString & Chr(13) & Chr(10)

                Next

                ' The whole text is written at once in UTF-8. The transaction served only for
                ' reading and is disposed without commit.
                My.Computer.FileSystem.WriteAllText(tFileName, tOutputStr, False, System.Text.Encoding.UTF8)
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured", ex)
        Finally
            If Not tTrAct Is Nothing Then
                tTrAct.Dispose()
                tTrAct = Nothing
            End If
            If Not tDocLock Is Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tOOCAcadEvents
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
        End Try

        If tLastError < TORTERIOTools.TORTERIOMessaging.MessagesLastID Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(tLastError)
        End If
    End Sub

End Class
