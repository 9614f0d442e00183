' Interactive drawing commands that connect picked drawing objects to the OOC kernel and manage a
' helper layer named in the settings. The edit commands (break, reverse, erase) save the
' connector's AcadEventsActive flag, switch it off, and restore it in Finally. Most commands lock
' the document and open a transaction that Finally disposes, so only an explicit Commit keeps
' changes. The point queries ask the kernel for elements at a picked point, collect theme and
' object data in a DataTable, and show it in F_OOCObjectsList. selEntityByHandle turns hex handle
' text, such as the OOCHandle column holds, back into an ObjectId and selects it, while the
' helper-layer commands create that layer on demand, make it current, move non-OOC objects onto
' it, and highlight or erase what lies on it.
Imports TORTERIOTools = TORTERIO.TORTERIOTools, TORTERIOAcadConn = TORTERIO.TORTERIOAcadConn
Imports OOCKernel = TORTERIO.OOC.OOCKernel, OOCConfig = TORTERIO.OOC.OOCConfig
Imports OOCAcad = TORTERIO.OOC.OOCAcad

Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Splits an OOC line element at the curve the user picks. The curve must resolve through
    ''' getOOCGeomInfo to GIS base geometry of type GIS_Line. Otherwise a message explains why it
    ''' cannot be broken. The split itself is done by OOCModify_Split, given the kernel object and
    ''' the picked ObjectId.
    ''' </summary>
    Public Shared Sub OOCGeomPedit_PlineBreak()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim thisOOCKernelConnDOC As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

        ' Keeps the connector's event flag for the length of the command, so Finally restores
        ' whatever value it had rather than forcing True.
        Dim _AcadEventsActive_Store As Boolean
        Dim thisDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
        Dim thisPLine As Teigha.DatabaseServices.Polyline = Nothing

        Try

            _AcadEventsActive_Store = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            ' Switched off before any drawing access and restored in Finally on every path,
            ' including the exception path.
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            ' The lock is taken before the transaction starts, and Finally releases them in
            ' reverse order: the transaction first, then the lock.
            thisDocLock = thisDrawing.LockDocument
            trans = thisDrawing.Database.TransactionManager.StartTransaction

            ' An invalid or erased ID from this selection falls through all the checks below
            ' without any message.
            Dim pLinzugID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.selectSingleCurve_asID(trans, thisDrawing, "Linienzug wählen: ", False)
            If pLinzugID.IsValid Then
                If pLinzugID.IsErased = False Then
                    ' Opened ForWrite, although this method only reads it before the transaction
                    ' is ended.
                    Dim pLinzugLine As Teigha.DatabaseServices.Curve = trans.GetObject(pLinzugID, Teigha.DatabaseServices.OpenMode.ForWrite)
                    If Not pLinzugLine Is Nothing Then
                        ' object is a curve
                        Dim pOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc:=thisOOCKernelConnDOC, ObjID:=pLinzugLine.ObjectId, TrAct:=trans)
                        If Not pOOCGeomInfo Is Nothing Then
                            If pOOCGeomInfo.IsGisGeom Then
                                If pOOCGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Line Then

                                    ' The transaction ends uncommitted before the kernel call,
                                    ' which closes the curve that was opened for write. Nothing
                                    ' was changed here, so nothing is lost. The Nothing check in
                                    ' Finally prevents a second Dispose.
                                    If Not trans Is Nothing Then
                                        trans.Dispose()
                                        trans = Nothing
                                    End If

                                    ' Nothing is passed as the second argument. The kernel gets
                                    ' its own object plus the drawing ID of the picked curve.
                                    thisOOCKernelConnDOC.OOCModify_Split(pOOCGeomInfo.OOCObject, Nothing, pLinzugID)

                                Else
                                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("gezeigtes Element ist kein OOC-Linienelement (Flächen-/Punktelemente können nicht gebrochen werden)", True, False, True)
                                End If
                            Else
                                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("gezeigtes Element ist kein OOC-Basiselement, Darstellungselemente können nicht gebrochen werden", True, False, True)
                            End If
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("gezeigtes Element ist kein OOC-Element", True, False, True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Polylinienbearbeitung", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)

        Finally

            If Not thisPLine Is Nothing Then
                thisPLine.Dispose()
                thisPLine = Nothing
            End If

            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If Not thisDocLock Is Nothing Then
                thisDocLock.Dispose()
                thisDocLock = Nothing
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = _AcadEventsActive_Store

        End Try

    End Sub
    ''' <summary>
    ''' Reverses the direction of an OOC line element. Unlike the break command, it also accepts
    ''' display geometry, but it still requires the GIS_Line theme type.
    ''' </summary>
    Public Shared Sub OOCGeomPedit_PlineReverse()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim thisOOCKernelConnDOC As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

        Dim _AcadEventsActive_Store As Boolean
        Dim thisDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
        Dim thisPLine As Teigha.DatabaseServices.Polyline = Nothing

        Try

            _AcadEventsActive_Store = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            thisDocLock = thisDrawing.LockDocument
            trans = thisDrawing.Database.TransactionManager.StartTransaction

            Dim pLinzugID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.selectSingleCurve_asID(trans, thisDrawing, "Linienzug wählen: ", False)
            If pLinzugID.IsValid Then
                If pLinzugID.IsErased = False Then
                    Dim pLinzugLine As Teigha.DatabaseServices.Curve = trans.GetObject(pLinzugID, Teigha.DatabaseServices.OpenMode.ForWrite)
                    If Not pLinzugLine Is Nothing Then
                        ' object is a curve
                        Dim pOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc:=thisOOCKernelConnDOC, ObjID:=pLinzugLine.ObjectId, TrAct:=trans)
                        If Not pOOCGeomInfo Is Nothing Then
                            ' Either base (GIS) or display geometry passes here, while the break
                            ' command accepts base geometry only.
                            If pOOCGeomInfo.IsGisGeom OrElse pOOCGeomInfo.IsDispGeom Then
                                If pOOCGeomInfo.OOCThemeGeomType = OOCAcad.OOCGeomInfo.OOCGisObjectTypes.GIS_Line Then

                                    If Not trans Is Nothing Then
                                        trans.Dispose()
                                        trans = Nothing
                                    End If

                                    ' GisGeomHandle is hex text, and the "&h" prefix makes CLng
                                    ' parse it as hexadecimal, so "2F" becomes 47. The transaction
                                    ' is disposed first, for the same reason as in the break
                                    ' command.
                                    thisOOCKernelConnDOC.Kernel_GISPolyReverse(CLng("&h" & pOOCGeomInfo.GisGeomHandle))

                                Else
                                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("gezeigtes Element ist kein OOC-Linienelement (Flächen-/Punktelemente können nicht gewendet werden)", True, False, True)
                                End If
                            Else
                                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("gezeigtes Element ist kein OOC-Basiselement", True, False, True)
                            End If
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("gezeigtes Element ist kein OOC-Element", True, False, True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Polylinienbearbeitung", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)

        Finally

            If Not thisPLine Is Nothing Then
                thisPLine.Dispose()
                thisPLine = Nothing
            End If

            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If Not thisDocLock Is Nothing Then
                thisDocLock.Dispose()
                thisDocLock = Nothing
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = _AcadEventsActive_Store

        End Try

    End Sub

    ''' <summary>
    ''' Lists every kernel element found at a picked point, using Kernel_GetElementsByPointALL. Each
    ''' row shows the theme, object name and hex handle, and the list opens in F_OOCObjectsList with
    ''' selection options. No lock or transaction is taken, because only kernel and configuration
    ''' data are read.
    ''' </summary>
    Public Shared Sub OOCGeomSelAtPoint()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim thisOOCKernelConnDOC As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

        Try
            'get the Point
            Dim pPoint As Teigha.Geometry.Point3d
            Dim pPointOK As Boolean = False

            ' Column order matters, because Rows.Add below passes its values by position in this
            ' order.
            Dim pOOCObjectlist As New System.Data.DataTable
            pOOCObjectlist.Columns.Add(New System.Data.DataColumn("OOCThemeID", GetType(System.Int32)))
            pOOCObjectlist.Columns.Add(New System.Data.DataColumn("OOCThemeName", GetType(System.String)))
            pOOCObjectlist.Columns.Add(New System.Data.DataColumn("OOCObjectID", GetType(System.Int32)))
            pOOCObjectlist.Columns.Add(New System.Data.DataColumn("OOCObjectName", GetType(System.String)))
            pOOCObjectlist.Columns.Add(New System.Data.DataColumn("OOCHandle", GetType(System.String)))

            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

            ' getPoint fills pPoint and pPointOK. If pPointOK stays False, the table stays empty
            ' and no dialog opens.
            TORTERIOAcadConn.TORTERIOAcTools.getPoint(thisDrawing.Editor, "Position für Informationsabfrage zeigen: ", pPoint, pPointOK, (588), False)
            If pPointOK Then

                Dim pWcsPoint As Teigha.Geometry.Point3d = TORTERIOAcadConn.TORTERIOAcTools.getWcsPoint(AcadDoc, pPoint)

                ' The picked point goes through getWcsPoint, and its X, Y and Z go to the kernel;
                ' the last two constructor arguments are zero.
                Dim pOOCArray As OOCKernel.TORTERIOArray = thisOOCKernelConnDOC.Kernel_GetElementsByPointALL(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(pWcsPoint.X, pWcsPoint.Y, pWcsPoint.Z, 0, 0))


                If pOOCArray IsNot Nothing AndAlso pOOCArray.Count > 0 Then
                    For Each PgeomObj As OOCKernel.OOCGeom.OOCGeomBase In pOOCArray
                        'get name
                        Dim pOOCObjectID As String = CType(PgeomObj.Attributes.Item("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString
                        ' The string form of the object ID attribute is the key into
                        ' OOCObjectColl. This command shows the config entry's Name, whereas
                        ' OOCGeomInfoAtPoint shows its Description.
                        Dim pOOCObjectName As String = CType(thisOOCKernelConnDOC.pOOCConfigData.OOCObjectColl.Item(pOOCObjectID), OOCConfig.OOCConfigData.OOCBaseClass).Name

                        ' ExternalID is written as hex without a prefix, the form
                        ' selEntityByHandle accepts. For example, 419 becomes "1A3".
                        Dim pOOCExtID As String = Hex(PgeomObj.ExternalID)
                        ' Val turns the ID text into a number, giving 0 for text that does not
                        ' start with digits. CInt then fits it to the Int32 column.
                        pOOCObjectlist.Rows.Add({PgeomObj.Theme.ID, PgeomObj.Theme.Description, CInt(Val(pOOCObjectID)), pOOCObjectName, pOOCExtID})
                    Next
                Else
                    ' This path only logs a message. With zero rows, the dialog below is skipped.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein OOC-Objekt an angegebener Position vorhanden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
                End If

            End If


            'display recordset in form
            If pOOCObjectlist.Rows.Count > 0 Then

                ' A new modal form is created for each call and disposed once the user closes it.
                Dim _F_OOCObjectsList As New F_OOCObjectsList
                _F_OOCObjectsList.setLocation(Bricscad.ApplicationServices.Application.MainWindow)
                _F_OOCObjectsList.withSelectionOptions = True
                _F_OOCObjectsList.DataSource = pOOCObjectlist
                _F_OOCObjectsList.ShowDialog()
                _F_OOCObjectsList.Dispose()
                _F_OOCObjectsList = Nothing

            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Themen/Objektanfrage", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
        End Try

        ' Runs after the Try on both success and error, handing the command line its prompt back.
        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()

    End Sub
    ''' <summary>
    ''' Selects the drawing entity whose handle is given as hex text, with or without a leading
    ''' "&amp;h", and passes the same ID to the connector's selection handler. Any failure ends the
    ''' method silently because the Catch is empty. Examples are text that is not hex, or a handle
    ''' that is not in the database.
    ''' </summary>
    Public Shared Sub selEntityByHandle(ByRef HandleHexStr As String)

        Dim thisDrawing As Bricscad.ApplicationServices.Document = Nothing

        Try
            thisDrawing = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument

            Dim pHandle As String = "&h" & HandleHexStr
            ' The prefix is always added and then a doubled prefix is collapsed. So both "1A3" and
            ' "&h1A3" end up as "&h1A3".
            pHandle = pHandle.Replace("&h&h", "&h")
            ' VB's string-to-Int64 conversion reads the "&h" prefix as hexadecimal, so "&h1A3"
            ' becomes 419.
            Dim pHandleInt64 As Int64 = CType(pHandle, Int64)
            Dim pHandleDb As New Teigha.DatabaseServices.Handle(pHandleInt64)

            ' get object id
            Dim pObjId As Teigha.DatabaseServices.ObjectId = thisDrawing.Database.GetObjectId(False, pHandleDb, 0)

            If pObjId.IsValid Then

                Dim thisOOCKernelConnDOC As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

                ' The editor's implied selection is set and the connector is told directly, so
                ' both see the same single ID.
                thisDrawing.Editor.SetImpliedSelection({pObjId})
                thisOOCKernelConnDOC.pNEW_SelectionChanged({pObjId})

                TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Lists theme/object pairs, either at a picked point or, when no point is given, for every
    ''' geometry object in every kernel theme. Rows are sorted by theme and object ID and repeats of
    ''' the previous pair are dropped. Object descriptions are then looked up and the result is
    ''' shown in F_OOCObjectsList. Unlike the other commands here, it is an instance method.
    ''' </summary>
    Public Sub OOCGeomInfoAtPoint()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim thisOOCKernelConnDOC As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

        Try
            'get the Point
            Dim pPoint As Teigha.Geometry.Point3d
            Dim pPointOK As Boolean = False

            ' The raw table gets one row per geometry object, so a theme/object pair can appear
            ' several times before the pass below condenses it.
            Dim pOOCGeomInfolist As New System.Data.DataTable
            pOOCGeomInfolist.Columns.Add(New System.Data.DataColumn("OOCThemeID", GetType(System.Int32)))
            pOOCGeomInfolist.Columns.Add(New System.Data.DataColumn("OOCThemeName", GetType(System.String)))
            pOOCGeomInfolist.Columns.Add(New System.Data.DataColumn("OOCObjectID", GetType(System.Int32)))
            pOOCGeomInfolist.Columns.Add(New System.Data.DataColumn("OOCObjectName", GetType(System.String)))

            ' Any answer that leaves pPointOK False, not only Enter, takes the all-themes branch
            ' below.
            TORTERIOAcadConn.TORTERIOAcTools.getPoint(thisDrawing.Editor, "Position für Informationsabfrage zeigen (Enter für alle Themen): ", pPoint, pPointOK, (588), False)
            If pPointOK Then

                Dim pWcsPoint As Teigha.Geometry.Point3d = TORTERIOAcadConn.TORTERIOAcTools.getWcsPoint(AcadDoc, pPoint)

                ' Uses Kernel_GetElementsByPoint here, rather than the ALL variant used by
                ' OOCGeomSelAtPoint.
                Dim pOOCArray As OOCKernel.TORTERIOArray = thisOOCKernelConnDOC.Kernel_GetElementsByPoint(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(pWcsPoint.X, pWcsPoint.Y, pWcsPoint.Z, 0, 0))


                If pOOCArray IsNot Nothing AndAlso pOOCArray.Count > 0 Then
                    For Each PgeomObj As OOCKernel.OOCGeom.OOCGeomBase In pOOCArray
                        Dim pOOCObjectID As String = CType(PgeomObj.Attributes.Item("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString
                        pOOCGeomInfolist.Rows.Add({PgeomObj.Theme.ID, PgeomObj.Theme.Description, CInt(Val(pOOCObjectID))})
                    Next
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein OOC-Objekt an angegebener Position vorhanden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
                End If

            Else
                ' Walks every theme of the kernel and skips themes whose GeomObjects is Nothing or
                ' empty.
                For Each thisTheme As OOCKernel.cOOCTheme In thisOOCKernelConnDOC.OOCKernel.Themes

                    If Not thisTheme.GeomObjects Is Nothing AndAlso thisTheme.GeomObjects.Count > 0 Then
                        For Each PgeomObj As OOCKernel.OOCGeom.OOCGeomBase In thisTheme.GeomObjects
                            Dim pOOCObjectID As String = CType(PgeomObj.Attributes.Item("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString
                            pOOCGeomInfolist.Rows.Add({PgeomObj.Theme.ID, PgeomObj.Theme.Description, CInt(Val(pOOCObjectID))})
                        Next
                    End If

                Next

            End If

            'display recordset in form
            If pOOCGeomInfolist.Rows.Count > 0 Then

                ' The empty filter keeps every current row. Sorting by theme and then object ID
                ' puts equal pairs next to each other, which the duplicate check below needs,
                ' since it only compares each row with the one before it.
                Dim thisRowSort As New System.Data.DataView(pOOCGeomInfolist, "", "OOCThemeID,OOCObjectID", System.Data.DataViewRowState.CurrentRows)

                ' Chooses command-line text instead of the dialog; with the value False, the
                ' dialog path runs.
                Dim pOnlyMessage As Boolean = False

                Dim pOOCGeomInfoSorted As New System.Data.DataTable
                If pOnlyMessage Then
                    'write sorted to command line 
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(ControlChars.NewLine & "ThemeID   Name/Beschreibung", True, False, True)

                Else

                    ' The same four columns as the source table, with the fourth now holding the
                    ' looked-up description.
                    pOOCGeomInfoSorted.Columns.Add(New System.Data.DataColumn("OOCThemeID", GetType(System.Int32)))
                    pOOCGeomInfoSorted.Columns.Add(New System.Data.DataColumn("OOCThemeName", GetType(System.String)))
                    pOOCGeomInfoSorted.Columns.Add(New System.Data.DataColumn("OOCObjectID", GetType(System.Int32)))
                    pOOCGeomInfoSorted.Columns.Add(New System.Data.DataColumn("OOCObjectName", GetType(System.String)))
                End If

                ' These keys of the last emitted row are kept as strings, because the comparison
                ' below reads the row values through ToString.
                Dim pOOCObjectID As String = ""
                Dim pOOCThemeID As String = ""
                For Each rowView As System.Data.DataRowView In thisRowSort

                    ' Only a change from the previous row's theme ID or object ID adds a row. pOOCObjectID
                    ' starts empty, so the first row is always taken. Sorted rows
                    ' (1,5),(1,5),(2,5) give (1,5),(2,5), so the same object ID still appears once
                    ' for each theme it occurs in.
                    If Not (rowView.Row.ItemArray(2).ToString = pOOCObjectID AndAlso rowView.Row.ItemArray(0).ToString = pOOCThemeID) Then
                        'get name
                        Dim pOOCObjectName As String = CType(thisOOCKernelConnDOC.pOOCConfigData.OOCObjectColl.Item(rowView.Row.ItemArray(2).ToString), OOCConfig.OOCConfigData.OOCBaseClass).Description

                        ' In command-line form, the theme part is padded with 30 spaces and then
                        ' cut to 30 characters, so "3: Roads" gets 22 trailing spaces. The object
                        ' part is cut at 47 characters.
                        If pOnlyMessage Then
                            'write sorted to command line 
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(Left(rowView.Row.ItemArray(0).ToString & ": " & rowView.Row.ItemArray(1).ToString & Space(30), 30) & " / " & Left(rowView.Row.ItemArray(2).ToString & ": " & pOOCObjectName, 47), True, False, True)
                        Else
                            pOOCGeomInfoSorted.Rows.Add({rowView.Row.ItemArray(0), rowView.Row.ItemArray(1), rowView.Row.ItemArray(2), pOOCObjectName})
                        End If

                        ' Updated only when a row is emitted. A skipped row already equals these
                        ' keys, so the outcome is the same.
                        pOOCObjectID = rowView.Row.ItemArray(2).ToString
                        pOOCThemeID = rowView.Row.ItemArray(0).ToString
                    End If
                Next

                If Not pOnlyMessage Then
                    If pOOCGeomInfoSorted.Rows.Count > 0 Then

                        Dim _F_OOCObjectsList As New F_OOCObjectsList
                        With _F_OOCObjectsList
                            ' Row-only selection is switched off, and withSelectionOptions is left
                            ' unset here, unlike in OOCGeomSelAtPoint.
                            .selectionByRowOnly = False

                            _F_OOCObjectsList.setLocation(Bricscad.ApplicationServices.Application.MainWindow)
                            _F_OOCObjectsList.DataSource = pOOCGeomInfoSorted
                            _F_OOCObjectsList.ShowDialog()
                            _F_OOCObjectsList.Dispose()
                            _F_OOCObjectsList = Nothing
                        End With
                    ElseIf pOOCGeomInfoSorted.Rows.Count = 0 Then

                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(ControlChars.NewLine & "keine OOCObjects vorhanden", True, False, True)
                    End If
                End If
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Themen/Objektanfrage", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
        End Try

        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()

    End Sub
    ''' <summary>
    ''' Makes sure the helper layer named in the settings exists, then makes it the current layer.
    ''' </summary>
    Public Shared Sub OOCTempLayerSet()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc

        Dim thisDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing

        Try

            thisDocLock = thisDrawing.LockDocument

            trans = thisDrawing.Database.TransactionManager.StartTransaction

            ' The arguments after the name and colour are fixed values passed to createLayer. The
            ' transaction is committed only for a valid layer ID; otherwise Finally disposes it
            ' uncommitted.
            Dim pLayID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(trans, thisDrawing.Database, My.Settings.TempLayer_Name, My.Settings.TempLayer_Color, -1, 0, "", True, True, 0)
            If pLayID.IsValid Then
                trans.Commit()
            End If

            'set layer current
            Dim thisDrawingCOM As BricscadApp.IAcadDocument
            ' The current layer is set through the COM document by looking the layer up by name.
            ' This runs after the commit, so the layer is already in the database.
            thisDrawingCOM = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(thisDrawing, False)
            thisDrawingCOM.ActiveLayer = thisDrawingCOM.Layers.Item(My.Settings.TempLayer_Name)


        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellen/Aktivsetzen des Hilfslayers", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
        Finally

            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If Not thisDocLock Is Nothing Then
                thisDocLock.Dispose()
                thisDocLock = Nothing
            End If


        End Try

    End Sub

    ''' <summary>
    ''' Moves entities the user selects onto the helper layer, except those carrying OOC extended
    ''' data, and reports how many were left in place.
    ''' </summary>
    Public Shared Sub OOCTempLayerMoveObjectsTo()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc

        Dim thisDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing

        Try

            thisDocLock = thisDrawing.LockDocument

            trans = thisDrawing.Database.TransactionManager.StartTransaction

            ' The layer is created or fetched before selecting, and everything below depends on
            ' its ID being valid.
            Dim pLayID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(trans, thisDrawing.Database, My.Settings.TempLayer_Name, My.Settings.TempLayer_Color, -1, 0, "", True, True, 0)
            If pLayID.IsValid Then

                'get entities
                Dim selectedObjIDColl As Teigha.DatabaseServices.ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_byUser_asIDs(thisDrawing.Editor, "Objekte für Hilfslayer-Setzen wählen: ", False, "")

                ' A Nothing or empty selection skips the loop but still reaches Commit, so a newly
                ' created helper layer is kept.
                If Not selectedObjIDColl Is Nothing AndAlso selectedObjIDColl.Count > 0 Then
                    'set to temp layer
                    Dim noOOCInfoCount As Int32 = 0
                    ' Each entity has its own Try with an empty Catch. If one entity cannot be
                    ' opened or changed, it is skipped and the rest are still moved.
                    For Each pObjID As Teigha.DatabaseServices.ObjectId In selectedObjIDColl
                        Try
                            Dim pMoveIT As Boolean = True

                            Dim selEntity As Teigha.DatabaseServices.Entity = trans.GetObject(pObjID, Teigha.DatabaseServices.OpenMode.ForWrite)

                            If Not selEntity.XData Is Nothing Then
                                Dim pDBXData As Teigha.DatabaseServices.TypedValue() = selEntity.XData.AsArray
                                For Each rbType As Teigha.DatabaseServices.TypedValue In pDBXData
                                    ' Group code 1001 starts an XData block and carries its
                                    ' registered application name. Any such name containing "OOC"
                                    ' marks the entity as OOC data and keeps it on its current
                                    ' layer.
                                    If rbType.TypeCode = 1001 Then
                                        If rbType.Value.ToString Like "*OOC*" Then
                                            noOOCInfoCount += 1
                                            pMoveIT = False
                                            ' Exit For leaves only the XData scan, so each entity
                                            ' is counted at most once.
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                            ' For example, five selected entities, two of them with an OOC
                            ' application name, give three moved entities and a reported count of
                            ' 2.
                            If pMoveIT Then selEntity.LayerId = pLayID

                        Catch ex As Exception

                        End Try
                    Next

                    If noOOCInfoCount > 0 Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(ControlChars.NewLine & "Elemente mit OOC-Informationen nicht verschoben: " & noOOCInfoCount.ToString, True, False, True)
                    End If

                End If

                ' A single commit applies all layer changes together, after the loop has finished.
                trans.Commit()

            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Verschieben von Elementen auf Hilfslayer", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
        Finally

            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If Not thisDocLock Is Nothing Then
                thisDocLock.Dispose()
                thisDocLock = Nothing
            End If


        End Try

    End Sub

    ''' <summary>
    ''' Highlights every entity that getSelectionSet returns when given the helper layer name.
    ''' </summary>
    Public Shared Sub OOCTempLayerObjectsHighlight()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc

        Dim thisDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing

        Try

            thisDocLock = thisDrawing.LockDocument

            trans = thisDrawing.Database.TransactionManager.StartTransaction


            'get entities
            Dim selSet As Bricscad.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(thisDrawing.Editor, My.Settings.TempLayer_Name, False, False, "")

            ' Guards against a Nothing or empty set. The transaction is committed whether or not
            ' anything was found.
            If Not selSet Is Nothing AndAlso selSet.GetObjectIds().Length > 0 Then

                For Each selectedObject As Bricscad.EditorInput.SelectedObject In selSet
                    Dim pthisObjID As Teigha.DatabaseServices.ObjectId = selectedObject.ObjectId
                    ' Each entity is highlighted through setObjectHighlight within the same open
                    ' transaction.
                    TORTERIOAcadConn.TORTERIOAcTools.setObjectHighlight(trans, pthisObjID, True)
                Next

            End If

            trans.Commit()

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Highlight von Elementen auf Hilfslayer", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
        Finally

            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If Not thisDocLock Is Nothing Then
                thisDocLock.Dispose()
                thisDocLock = Nothing
            End If


        End Try

    End Sub
    ''' <summary>
    ''' Erases every entity returned for the helper layer name, with the connector's event flag
    ''' switched off as in the edit commands.
    ''' </summary>
    Public Shared Sub OOCTempLayerObjectsErase()

        Dim thisDrawing As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc

        Dim _AcadEventsActive_Store As Boolean
        Dim thisDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing

        Try

            _AcadEventsActive_Store = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            thisDocLock = thisDrawing.LockDocument

            trans = thisDrawing.Database.TransactionManager.StartTransaction


            'get entities
            Dim selSet As Bricscad.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(thisDrawing.Editor, My.Settings.TempLayer_Name, False, False, "")

            If Not selSet Is Nothing AndAlso selSet.GetObjectIds().Length > 0 Then

                For Each selectedObject As Bricscad.EditorInput.SelectedObject In selSet
                    ' Erase(True) marks each entity as erased inside the transaction. If any step
                    ' throws, Commit is skipped and Finally disposes the transaction uncommitted,
                    ' so none of the erasures take effect.
                    trans.GetObject(selectedObject.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite).Erase(True)
                Next

            End If

            trans.Commit()

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Löschen von Elementen auf Hilfslayer", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys, False, Nothing)
        Finally

            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If Not thisDocLock Is Nothing Then
                thisDocLock.Dispose()
                thisDocLock = Nothing
            End If

            ' Restored last, after the transaction and lock are released, whether or not the erase
            ' succeeded.
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = _AcadEventsActive_Store

        End Try

    End Sub
End Class
