' Commands that regenerate or delete display elements through the active kernel document
' connection, export chosen sheet blocks as TIFF images or layouts, turn picked points, texts and
' blocks into annotations of a chosen theme, and restack display elements by their draw order.
' Each command saves the AcadEventsActive flag, switches it off while it works, and restores the
' saved value in a Finally block. Commands that change or read the drawing take a document lock
' and a transaction, commit before handing work to output or kernel calls, and dispose anything
' still open in Finally. Errors are caught inside each command and reported through MessageAdd2
' instead of propagating to the caller.
Imports System.IO
Imports System.Text

Imports System.Data.SqlClient

Imports System.Xml.Serialization

Imports Bricscad.ApplicationServices
Imports Bricscad.Runtime
Imports Bricscad.EditorInput
Imports Bricscad.Windows


Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.BoundaryRepresentation
Imports Teigha.Geometry

Imports Teigha.Colors
Imports Teigha.Windows

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

'#####################################################################
'#####################################################################

Partial Public Class OOCDocCommands

    '#####################################################################
    '#####################################################################

    Public Shared Sub DrawingDispRep_Create()
        ' Initialised to True, so if reading the flag fails, the Finally block switches events
        ' back on instead of leaving them off.
        Dim AcadEventsActiveOld As Boolean = True
        Try
            AcadEventsActiveOld = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "OOC-Darstellung generieren ...", True, False, True)
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            ' A one-element ID array holding -1 is passed to both kernel calls, together with the
            ' shared regen theme and object filters.
            Dim ObjIDs(0) As Integer
            ObjIDs(0) = -1
            Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            ' The remove call runs before the create call with identical arguments. Because both
            ' sit in the same Try, an exception in the remove skips the create.
            KernelConnDoc.OOCDispRepObjectsRemove(ObjIDs, OOCDispRepRegen_ThemeID, OOCDispRepRegen_ObjectID)

            KernelConnDoc.OOCDispRepObjectsCreate(ObjIDs, OOCDispRepRegen_ThemeID, OOCDispRepRegen_ObjectID)

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Neugenerieren der Darstellungselemente", ex, TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
        Finally
            ' Restoring in Finally keeps events from staying disabled after an exception in either
            ' kernel call.
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActiveOld
        End Try
        ' The regen filters are reset to -1 after every run, including failed ones, so a later
        ' call uses -1 unless a caller sets them again first.
        OOCDispRepRegen_ThemeID = -1
        OOCDispRepRegen_ObjectID = -1
    End Sub

    ''' <summary>
    ''' Same pattern as DrawingDispRep_Create, but it only removes, using the separate delete
    ''' filters.
    ''' </summary>
    Public Shared Sub DrawingDispRep_Delete()
        Dim AcadEventsActiveOld As Boolean = True
        Try
            AcadEventsActiveOld = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            Dim ObjIDs(0) As Integer
            ObjIDs(0) = -1
            KernelConnDoc.OOCDispRepObjectsRemove(ObjIDs, OOCDispRepDelete_ThemeID, OOCDispRepDelete_ObjectID)

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Löschen der Darstellungselemente", ex, TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
        Finally
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActiveOld
        End Try

        ' The delete filters are reset after each run, so they apply to a single call only.
        OOCDispRepDelete_ThemeID = -1
        OOCDispRepDelete_ObjectID = -1
    End Sub

    '#####################################################################
    '#####################################################################

    Public Shared Sub OOCPlot()
        ' The transaction opened below is only used to read the selection and the layer table. It
        ' is committed before any file or layout is produced.
        Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
        Dim acDoc As Document = AcadDoc
        Dim acDocEventsActiveOld As Boolean
        Dim acDocLock As DocumentLock = Nothing
        Dim acTrans As Transaction = Nothing

        Try
            acDocEventsActiveOld = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            acDocLock = acDoc.LockDocument()

            acTrans = acDoc.Database.TransactionManager.StartTransaction()

            Dim colMblInfo As New Collection
            Dim ObjIDsMbl As New ObjectIdCollection
            Dim ObjIDsLayer As New ObjectIdCollection


            ' PrintPrepare gates the whole export; when it returns False, only an error message is
            ' issued.
            If (PrintPrepare(acDoc)) = True Then

                Dim BlockNameMbl As String = ""
                Dim LayerNameMbl As String = ""

                TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

                Dim selRes As SelectionSet
                selRes = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(acDoc.Editor, "*", True, True, "Mappenblatt-Block/Blöcke wählen: ")
                If selRes IsNot Nothing Then
                    If selRes.GetObjectIds.Length > 0 Then
                        For Each ResOneEnt As SelectedObject In selRes
                            Dim PlotLoopEnt As DBObject = acTrans.GetObject(ResOneEnt.ObjectId, OpenMode.ForRead)
                            ' Exact type equality is used, so only objects whose runtime type is
                            ' BlockReference itself count as sheet blocks.
                            If PlotLoopEnt.GetType.Equals(GetType(BlockReference)) Then
                                ' Only the first sheet block's name and layer are kept; they drive
                                ' the follow-up search for same-named sheet blocks further down.
                                If BlockNameMbl = "" Then
                                    BlockNameMbl = TORTERIOAcTools.getBlockName(acTrans, CType(PlotLoopEnt, BlockReference), True)
                                    LayerNameMbl = CType(PlotLoopEnt, BlockReference).Layer
                                End If
                                Dim acBlkRef As BlockReference = CType(PlotLoopEnt, BlockReference)
                                ' getMblInfo can return Nothing, and such blocks produce no
                                ' output. Their layer is still recorded below because that step is
                                ' outside the Nothing check.
                                Dim MblInfos As OOCMblPlotInfo = OOCMblPlotInfo.getMblInfo(acTrans, acBlkRef)
                                If MblInfos IsNot Nothing Then
                                    colMblInfo.Add(MblInfos)
                                End If
                                ' Contains prevents the same layer ID being added twice when
                                ' several selected blocks share a layer.
                                If ObjIDsLayer.Contains(acBlkRef.LayerId) = False Then
                                    ObjIDsLayer.Add(acBlkRef.LayerId)
                                End If
                            End If
                        Next
                    End If
                End If

                'Zusatzschritt: Alle Mappenblatt-Objekte selectieren, die den gleichen Namen haben
                '(durch EinzelSel im Normalfall überschrieben, bei Commands am Stück nützlich, um die Abhängigkeit zu Dynamic Block zu entfernen)

                Dim colMblInfoAdd As New Collection

                If BlockNameMbl IsNot Nothing Then
                    If BlockNameMbl.Length > 0 Then
                        Dim selResAdd As ObjectIdCollection
                        ' Blocks found by dynamic block name and layer go into colMblInfoAdd,
                        ' which is only passed to createLayout and never used for raster output.
                        selResAdd = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(acDoc.Editor, acTrans, BlockNameMbl, LayerNameMbl, True, False, "")
                        If selResAdd IsNot Nothing Then
                            If selRes.GetObjectIds.Length > 0 Then
                                For Each MblRefID As ObjectId In selResAdd
                                    ' Invalid or erased IDs are skipped. The cast on the next line
                                    ' throws for any object that is not a BlockReference, and the
                                    ' outer Catch then aborts the whole command.
                                    If MblRefID.IsValid = True Then
                                        If MblRefID.IsErased = False Then
                                            Dim acBlkRef As BlockReference = CType(acTrans.GetObject(MblRefID, OpenMode.ForRead), BlockReference)
                                            Dim MblInfos As OOCMblPlotInfo = OOCMblPlotInfo.getMblInfo(acTrans, acBlkRef)
                                            If MblInfos IsNot Nothing Then
                                                colMblInfoAdd.Add(MblInfos)
                                            End If
                                        End If
                                    Else
                                        'fehlerhafte MblID
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

                Dim acLaytbl As LayerTable
                acLaytbl = acTrans.GetObject(acDoc.Database.LayerTableId, OpenMode.ForRead)

                ' Layers that are on and thawed but marked not plottable are appended to the layer
                ' list that getImage receives. There is no Contains check here, so a layer added
                ' above can appear twice.
                For Each acLayID As ObjectId In acLaytbl
                    Dim acLaymgd As LayerTableRecord = acTrans.GetObject(acLayID, OpenMode.ForRead)
                    If Not acLaymgd.IsFrozen AndAlso Not acLaymgd.IsOff _
                        AndAlso Not acLaymgd.IsPlottable Then ObjIDsLayer.Add(acLaymgd.ObjectId)
                Next
                If acTrans IsNot Nothing Then
                    ' The transaction is committed and set to Nothing here, so the Finally block
                    ' does not dispose it a second time.
                    acTrans.Commit()
                    acTrans.Dispose()
                    acTrans = Nothing
                End If


                Dim EntSpaceID As ObjectId = New ObjectId
                ' The model space ID tells getImage which block's content to render.
                EntSpaceID = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(acDoc.Database)

                Dim iFilesOk As Integer = 0
                Dim iLayoutsOk As Integer = 0
                Dim bPlotConfigChanged As Boolean = False

                If colMblInfo IsNot Nothing Then
                    If colMblInfo.Count > 0 Then

                        For Each onePrint As OOCMblPlotInfo In colMblInfo

                            ' A sheet can be both exported as raster and turned into a layout; the
                            ' two checks are independent.
                            If onePrint.isForRasterOut = True Then
                                ' This takes the drawing's folder, for example "C:\Proj" from
                                ' "C:\Proj\net.dwg" (by the system's separator). Every "<DwgDir>"
                                ' in the setting is then replaced with it, ignoring case.
                                Dim TiffOutDir As String = IO.Path.GetDirectoryName(acDoc.Name)
                                TiffOutDir = Replace(My.Settings.OOCMBPlot_TiffOutDir, "<DwgDir>", TiffOutDir, 1, -1, CompareMethod.Text)
                                ' The output folder is created on demand, so a missing folder does
                                ' not make the save fail.
                                If My.Computer.FileSystem.DirectoryExists(TiffOutDir) = False Then
                                    My.Computer.FileSystem.CreateDirectory(TiffOutDir)
                                End If

                                ' The drawing's file name: "C:\Proj\net.dwg" gives "net.dwg".
                                ' The next line cuts the last four characters, which assumes a
                                ' three-letter extension, and appends the sheet number, giving
                                ' "net_12".
                                Dim TiffZeichName As String = IO.Path.GetFileName(acDoc.Name)
                                TiffZeichName = Left(TiffZeichName, TiffZeichName.Length - 4) & "_" & onePrint.MblNr

                                ' The path has no extension yet; ".tif" is appended at save time,
                                ' and the same base path is passed to createTfwFile.
                                Dim FullPfadName As String = My.Computer.FileSystem.CombinePath(TiffOutDir, TiffZeichName)

                                ' The sheet extents define the model-space window that is rendered
                                ' into the image.
                                Dim MblExtMin As Point3d = New Point3d(onePrint.ExtMin)
                                Dim MblExtMax As Point3d = New Point3d(onePrint.ExtMax)

                                Dim MblImgSize As New System.Drawing.Size(5000, 5000)
                                Try
                                    ' The pixel size is read from the page format name. For
                                    ' example, "OOCTiffOut_4000x3000px" becomes "4000X3000" after
                                    ' upper-casing and removing the prefix and "PX", splits into
                                    ' "4000" and "3000", and gives 4000 by 3000.
                                    Dim arrSize() As String = onePrint.PageFormatName.ToUpper.Replace("OOCTIFFOUT_", "").Replace("OOCBMPOUT_", "").Replace("PX", "").Split("X"c)

                                    ' If the name has fewer than two parts or a part is not
                                    ' numeric, the empty Catch keeps the 5000 by 5000 default; any
                                    ' parts after the second are ignored.
                                    MblImgSize = New System.Drawing.Size(CInt(arrSize(0)), CInt(arrSize(1)))
                                Catch ex As System.Exception
                                End Try

                                Dim LWScaleUse As Double = My.Settings.OOCMBPlotAtt_LineweightScaleDcToPlot
                                ' The layer list gathered above and the lineweight scale from the
                                ' settings are handed to getImage. When it returns Nothing, no
                                ' file is written and the counter is not increased.
                                Dim TiffImg As System.Drawing.Image = TORTERIOAcadConn.TORTERIOAcBlockPreview.getImage(AcadDoc,
                                                EntSpaceID, MblExtMin, MblExtMax, MblImgSize, False,
                                                ObjIDsLayer, LWScaleUse)
                                If TiffImg IsNot Nothing Then
                                    If My.Settings.OOCMBPlotAtt_ConvertTiffTo24bit = True Then
                                        ' The image is converted by drawing it unscaled onto a new
                                        ' 24-bit bitmap of the same size. Copying the resolution
                                        ' first keeps the DPI that the saved TIFF reports.
                                        Dim ImageConv As New System.Drawing.Bitmap(TiffImg.Width, TiffImg.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

                                        ImageConv.SetResolution(TiffImg.HorizontalResolution, TiffImg.VerticalResolution)
                                        Dim GrConv As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(ImageConv)
                                        GrConv.DrawImageUnscaled(TiffImg, 0, 0)
                                        GrConv.Dispose()
                                        ' The source image is disposed once it has been copied.
                                        ' From here on, TiffImg refers to the converted bitmap,
                                        ' which is the one saved and later disposed.
                                        TiffImg.Dispose()
                                        TiffImg = ImageConv
                                    End If

                                    TiffImg.Save(FullPfadName & ".tif", System.Drawing.Imaging.ImageFormat.Tiff)

                                    'TFW-file schreiben
                                    TORTERIO.OOC.OOCPlot.createTfwFile(onePrint, TiffImg.Width, TiffImg.Height, FullPfadName)
                                    ' createTfwFile receives the pixel width and height before the
                                    ' image is released.
                                    TiffImg.Dispose()

                                    iFilesOk += 1
                                End If
                            End If
                            If onePrint.isForLayoutCreate = True Then
                                ' bPlotConfigChanged is only read after being passed to
                                ' createLayout, so only that call can make it True. The counter
                                ' grows only when createLayout reports success.
                                If createLayout(KernelConnDoc, acDoc, onePrint, colMblInfoAdd, False, True, bPlotConfigChanged) = True Then
                                    iLayoutsOk += 1
                                End If
                            End If
                            ' A running total of files plus layouts is printed after each sheet.
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Dateien/Layouts erzeugt: " & (iLayoutsOk + iFilesOk).ToString() & vbCrLf, True, False, True)

                        Next
                        If bPlotConfigChanged = True Then
                            ' RegenAll is sent once after all sheets, and only when some layout
                            ' changed the plot configuration.
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("RegenAll" & vbCr)
                        End If
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "RasterFiles:  " & iFilesOk.ToString() & " / Layouts: " & iLayoutsOk.ToString() & " erzeugt", True, False, True)
                    Else
                        ' This is reached when no selected block yielded sheet information,
                        ' including when nothing was selected.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("keine ausreichenden Mappenblattinformationen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
                    End If
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Setzen der Voreinstellungen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)

            End If

        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung Plotdatei", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
        Finally
            ' Closes a transaction left open by an exception before the commit, then releases the
            ' lock and restores the saved events flag.
            If acTrans IsNot Nothing Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = acDocEventsActiveOld
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first installed encoder whose MIME type matches case-insensitively, or Nothing
    ''' when none matches.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
        Dim ret As System.Drawing.Imaging.ImageCodecInfo = Nothing
        Dim encoders() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()

        For j As Integer = 0 To encoders.Length - 1
            If encoders(j).MimeType.ToUpper() = mimeType.ToUpper() Then
                ret = encoders(j)
                Exit For
            End If
        Next
        Return ret
    End Function

    '#####################################################################
    '#####################################################################

    Public Shared Sub OOCCreateAnnoFromGeoms()

        Dim acDoc As Document = AcadDoc
        Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
        Dim acDocEventsActiveOld As Boolean
        Dim acDocLock As DocumentLock = Nothing
        Dim acTrans As Transaction = Nothing
        Try
            Dim selRes As SelectionSet
            ' Points, texts, multiline texts and block references are used below; any other
            ' selected type is ignored.
            selRes = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(acDoc.Editor, "*", True, True, vbCr & "Punktelemente fuer Annotationbeschriftung waehlen (Punkte, Bloecke, Texte, MTexte): ")
            If selRes IsNot Nothing AndAlso selRes.GetObjectIds.Length > 0 Then

                Dim promptThemeID As PromptResult = acDoc.Editor.GetString("ThemeID für die Annotationvergabe")
                ' Val reads the leading number, so "12abc" gives 12 and text without digits gives
                ' 0, which is rejected. CInt rounds, so "3.6" becomes theme 4.
                If promptThemeID IsNot Nothing AndAlso promptThemeID.Status = PromptStatus.OK AndAlso CInt(Val(promptThemeID.StringResult)) > 0 Then
                    Dim ThemeIDtoTake As Integer = CInt(Val(promptThemeID.StringResult))
                    ' The theme collection is keyed by the ID as a string. The lock and
                    ' transaction are only taken after this check succeeds.
                    If KernelConnDoc.pOOCConfigData.OOCThemeColl IsNot Nothing AndAlso KernelConnDoc.pOOCConfigData.OOCThemeColl.Contains(ThemeIDtoTake.ToString()) Then
                        Dim Theme As OOCConfig.OOCConfigData.OOCTheme = CType(KernelConnDoc.pOOCConfigData.OOCThemeColl.Item(ThemeIDtoTake.ToString()), OOCConfig.OOCConfigData.OOCTheme)

                        acDocEventsActiveOld = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
                        OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
                        acDocLock = acDoc.LockDocument()
                        acTrans = acDoc.Database.TransactionManager.StartTransaction()
                        Dim ObjVerts As New Point3dCollection

                        ' Objects are opened for write because plain ones are erased after their
                        ' position is taken.
                        For Each SSobjID As ObjectId In selRes.GetObjectIds
                            Dim acDbObj As DBObject = acTrans.GetObject(SSobjID, OpenMode.ForWrite)
                            ' Types are matched by full type name, so only exact DBPoint, DBText,
                            ' MText and BlockReference objects are handled.
                            Select Case acDbObj.GetType.ToString
                                Case GetType(DBPoint).ToString
                                    ' Entities that already carry OOC geometry information are
                                    ' left untouched. Each plain entity adds one vertex, its
                                    ' position or text point, and is erased.
                                    If checkIfEntIsOOCDefined(acTrans, KernelConnDoc, acDbObj) = False Then
                                        ObjVerts.Add((CType(acDbObj, DBPoint)).Position)
                                        acDbObj.Erase()
                                    End If
                                Case GetType(DBText).ToString
                                    If checkIfEntIsOOCDefined(acTrans, KernelConnDoc, acDbObj) = False Then
                                        ObjVerts.Add(TORTERIOAcTools.getTextPositionPoint(CType(acDbObj, DBText)))
                                        acDbObj.Erase()
                                    End If
                                Case GetType(MText).ToString
                                    If checkIfEntIsOOCDefined(acTrans, KernelConnDoc, acDbObj) = False Then
                                        ObjVerts.Add(CType(acDbObj, MText).Location)
                                        acDbObj.Erase()
                                    End If
                                Case GetType(BlockReference).ToString
                                    If checkIfEntIsOOCDefined(acTrans, KernelConnDoc, acDbObj) = False Then
                                        ObjVerts.Add(CType(acDbObj, BlockReference).Position)
                                        acDbObj.Erase()
                                    End If
                            End Select
                        Next
                        ' The erasures are committed, and the lock and events flag are released
                        ' before the kernel call, so that call runs without this command's lock or
                        ' transaction.
                        acTrans.Commit()
                        acTrans.Dispose()
                        acTrans = Nothing

                        acDocLock.Dispose()
                        acDocLock = Nothing
                        OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = acDocEventsActiveOld

                        Dim AnnosCreated As Integer = 0
                        ' The kernel is called only when at least one plain entity supplied a
                        ' position; otherwise zero annotations are reported.
                        If ObjVerts.Count > 0 Then
                            AnnosCreated = KernelConnDoc.OOCGeomToKernel_MultipleAnnotationsObj(ObjVerts, Theme)
                        End If
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(AnnosCreated.ToString & " Annotations uebernommen", True, False, True)

                    Else
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Kein gültiges Thema ausgewählt", True, False, True)
                    End If
                Else
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Kein (gültiges) Thema ausgewählt", True, False, True)
                End If
            Else
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Objekte ausgewählt", True, False, True)
            End If


        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellen der Annotations", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
        Finally
            If acTrans IsNot Nothing Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = acDocEventsActiveOld
            ' The command prompt is restored on every exit path, including after errors.
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
        End Try


    End Sub
    ''' <summary>
    ''' Returns True when getOOCGeomInfo finds information for the object. On an exception it
    ''' reports the error and returns False, so the caller treats the object as plain and erases it.
    ''' </summary>
    Private Shared Function checkIfEntIsOOCDefined(ByRef TrAct As Transaction, ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef DBObj As DBObject) As Boolean
        Dim ret As Boolean = False
        Try
            Dim InfoOOC As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, DBObj.ObjectId, TrAct)
            ret = InfoOOC IsNot Nothing
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellen der Annotations", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
        End Try
        Return ret
    End Function

    '#####################################################################
    '#####################################################################

    Public Shared Sub DrawOrderRegen()
        ' The parameterless overload reports an empty result with a message box.
        DrawOrderRegen(True)
    End Sub

    Public Shared Sub DrawOrderRegen(ShowMsgBoxOnError As Boolean)
        Dim acDoc As Document = AcadDoc

        Dim acDocEventsActiveOld As Boolean
        Dim acDocLock As DocumentLock = Nothing
        Dim acTrans As Transaction = Nothing
        Dim acModSpc As BlockTableRecord = Nothing

        Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive

        Try
            acDocEventsActiveOld = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            acDocLock = acDoc.LockDocument()

            acTrans = acDoc.Database.TransactionManager.StartTransaction
            ' Model space is opened for write because its draw order table is modified below.
            acModSpc = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acTrans, acDoc.Database, OpenMode.ForWrite)

            Dim selRes As SelectionSet
            ' Only entities carrying extended data under the "ISHXOOC_DispRep" application name
            ' are collected.
            selRes = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByEEDAppName(acDoc.Editor, "ISHXOOC_DispRep", False, "", False)
            If selRes IsNot Nothing AndAlso selRes.GetObjectIds.Length > 0 Then
                Dim arrObjIds As New ArrayList
                For Each onePickedEnt As SelectedObject In selRes
                    If onePickedEnt.ObjectId.IsValid = True AndAlso onePickedEnt.ObjectId.IsErased = False Then
                        Dim GeomInfos As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, onePickedEnt.ObjectId, acTrans)
                        ' Entities without OOC geometry information are left out of the
                        ' reordering.
                        If GeomInfos Is Nothing Then Continue For
                        ' The sort key is the final draw order times ten, converted to Short. For
                        ' example, 2.5 gives 25; values beyond the Short range throw and end up in
                        ' the Catch.
                        Dim CurrLayerOrder As Short = CShort(GeomInfos.DispRepDrawOrderFinal * 10)

                        ' A solid hatch gets one less than its key, for example 24 instead of 25.
                        ' It therefore sorts just below other elements with the same draw order.
                        If GeomInfos.AcadEnt.GetType.Equals(GetType(Hatch)) AndAlso CType(GeomInfos.AcadEnt, Hatch).PatternName.ToUpper = "SOLID" Then
                            CurrLayerOrder -= 1S
                        End If

                        arrObjIds.Add(New EntToSort(CurrLayerOrder, onePickedEnt.ObjectId))
                        GeomInfos.myFinalize()
                        GeomInfos = Nothing
                    End If
                Next
                If arrObjIds.Count > 0 Then
                    ' ArrayList.Sort relies on EntToSort's comparison. The loop below reads the
                    ' list from the end and treats the last entry as holding the highest key.
                    arrObjIds.Sort()

                    Dim acDrwOrdTab As DrawOrderTable = CType(acTrans.GetObject(acModSpc.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
                    If acDrwOrdTab IsNot Nothing Then
                        Dim colObjIDs As New Teigha.DatabaseServices.ObjectIdCollection
                        ' Grouping starts with the key of the last entry.
                        Dim CurrentDrawOrder As Short = CType(arrObjIds.Item(arrObjIds.Count - 1), EntToSort).pSortID

                        ' The loop walks backwards and collects entities with equal keys into one
                        ' group. A group is flushed when the key drops below the current one.
                        For lc As Integer = arrObjIds.Count - 1 To 0 Step -1
                            Dim oneObj2Sort As EntToSort = CType(arrObjIds.Item(lc), EntToSort)
                            If oneObj2Sort.pSortID < CurrentDrawOrder Then
                                ' Each flushed group is moved to the bottom, so later groups end
                                ' up beneath earlier ones. For keys 30, 30, 20, 10, the two 30s go
                                ' down first, then 20 below them, then 10 at the very bottom.
                                acDrwOrdTab.MoveToBottom(colObjIDs)
                                acDrwOrdTab = Nothing
                                acTrans.Commit()
                                acTrans.Dispose()
                                acTrans = Nothing
                                ' After each group's move is committed, a new transaction reopens
                                ' model space and the draw order table before the next group is
                                ' collected.
                                acTrans = acDoc.Database.TransactionManager.StartTransaction
                                acModSpc = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acTrans, acDoc.Database, OpenMode.ForWrite)

                                acDrwOrdTab = CType(acTrans.GetObject(acModSpc.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
                                colObjIDs.Clear()
                                CurrentDrawOrder = oneObj2Sort.pSortID
                            End If
                            colObjIDs.Add(oneObj2Sort.pObjID)

                        Next

                        ' The last group is still pending after the loop and is moved here.
                        If colObjIDs.Count > 0 Then
                            acDrwOrdTab.MoveToBottom(colObjIDs)
                        End If
                        acDrwOrdTab = Nothing
                        ' acTrans is not set to Nothing after this commit, so the Finally block
                        ' disposes it.
                        acTrans.Commit()
                    End If
                End If
            Else
                ' The caller decides whether an empty result shows a message box or is logged with
                ' the drawing's file name.
                If ShowMsgBoxOnError = True Then
                    MsgBox("Keine OOC-Darstellungselemente vorhanden")
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine OOC-Darstellungselemente vorhanden" & vbCrLf & "Zeichnung '" & acDoc.Database.Filename & "'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)

                End If
            End If
        Catch ex As System.Exception
            ' Any failure during reordering, including a key overflow, lands here with a hint to
            ' run the draw order command once and retry.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Darstellungsreihenfolge berechnen" & vbCrLf &
                                              "TIP: in AutoCAD den Befehl '_draworder' einmal starten, dann Funktion wiederholen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.OOCError, False, Nothing)
        Finally
            If acTrans IsNot Nothing Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = acDocEventsActiveOld
        End Try


    End Sub

    '#####################################################################
    '#####################################################################

End Class

'#####################################################################
'#####################################################################
