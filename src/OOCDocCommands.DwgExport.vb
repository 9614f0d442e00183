' Exports the content of user-picked boundary curves from the active drawing into separate DWG
' files. Each file is named after the source drawing plus the boundary's hex handle. Setup is a
' chain of guarded steps sharing one success flag: find the current document and the active kernel
' document, lock it, pick the curves in a short transaction, then read the export options from the
' F_OOCCopyPaste dialog. For each boundary, the elements the kernel finds inside it are wblocked
' into a fixed temp DWG. That file is opened as a document, optionally clipped to the boundary,
' and its model space is wblocked again into a template-based or blank database saved under the
' final name. Boundaries whose output already exists are skipped, and an error on one boundary is
' logged without stopping the others.
Imports TORTERIO.OOC.TORTERIOData
Imports TORTERIO.OOC.OOCAcad.OOCXData
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.OOC.OOCKernel.TORTERIOFunctions
Imports Bricscad.Windows
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports System.IO
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.AcadVersionSpecific
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnApp
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports Teigha.Runtime

Partial Public Class OOCDocCommands

#Region "Doc-Export"

    Public Shared Sub OOCExchange_DwgExport()

        ' Each setup stage checks this flag, so the first failing step skips all later setup and
        ' triggers the summary message at the end. Failures inside the per-boundary loop never
        ' reset it, so that message reports only setup or dialog problems.
        Dim myRetBool As Boolean = True

        Dim myDoc As Document = Nothing
        Dim myDocLock As DocumentLock = Nothing
        Dim myTrans As Transaction = Nothing
        Dim myKernelDoc As OOCKernelConnDoc = Nothing
        Dim myF As F_OOCCopyPaste = Nothing

        If myRetBool Then
            ' This comes first because the lock, the selection transaction and the output file
            ' names all derive from this document.
            myDoc = TORTERIOAcConn.AcadDocument_Current
            myRetBool = (Not IsNothing(myDoc))
            If Not myRetBool Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein aktives Dokument (keine aktive Zeichnung)")
            End If
        End If

        If myRetBool Then
            ' The kernel document supplies the tolerance for point extraction, the spatial query
            ' by polygon and the mapping from kernel objects back to ObjectIds.
            myKernelDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            myRetBool = Not IsNothing(myKernelDoc)
            If Not myRetBool Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein aktiver OOC-Kern (AutoCAD neu starten)")
            End If
        End If

        If myRetBool Then
            ' The lock stays held through the whole export loop and is released only near the end.
            ' The transaction serves only the selection and is disposed before the loop.
            myDocLock = myDoc.LockDocument()
            myTrans = myDoc.TransactionManager.StartTransaction
            myRetBool = (Not IsNothing(myDocLock) AndAlso Not IsNothing(myTrans))
        End If

        '' Polys waehlen
        Dim myObjIDsCol As ObjectIdCollection = Nothing
        Dim myTargetDoc As Document = Nothing
        ' The three clip flags are passed straight to ClipObjectsAll. Clipping runs only when at
        ' least one of them is True.
        Dim myTargetDocClipPolys As Boolean = False
        Dim myTargetDocClipArcs As Boolean = False
        Dim myTargetDocClipPoints As Boolean = False
        ' An empty string means no template, so the target database is then created blank instead
        ' of read from a file.
        Dim myTargetDocTemplateFileName As String = ""
        If myRetBool Then
            ' Reset to False so that only an OK from the dialog counts as success. An empty
            ' selection, Cancel or a dialog exception ends the command with the summary error.
            myRetBool = False
            ' The picked curves are opened through myTrans, so the transaction must already exist
            ' at this point.
            myObjIDsCol = selectMultipleCurves(myTrans, myDoc, "Bereichsumgrenzungen waehlen: ", "*", True, OpenMode.ForRead, True, False, True, False)
            If Not IsNothing(myObjIDsCol) AndAlso myObjIDsCol.Count > 0 Then
                Try
                    myF = New F_OOCCopyPaste
                    myF.ObjectsSelected = myObjIDsCol
                    myF.setLocation(Bricscad.ApplicationServices.Application.MainWindow)

                    ' The dialog is modal. Its option properties are read only after it returns
                    ' OK.
                    Dim myRes As DialogResult = myF.ShowDialog()
                    If myRes = DialogResult.OK Then
                        myTargetDoc = myF.DestDoc
                        myTargetDocTemplateFileName = myF.TemplateFileName
                        myTargetDocClipPolys = myF.ClipPolygons
                        myTargetDocClipArcs = myF.ClipArcs
                        myTargetDocClipPoints = myF.ClipPoints

                        myRetBool = True
                    End If
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Dialogangaben aufgetreten",
                                                      ex)
                Finally

                    ' The Finally block closes and disposes the form on every path, including
                    ' Cancel and exceptions thrown while it was shown.
                    If Not IsNothing(myF) Then
                        If myF.Visible Then
                            myF.Close()
                        End If

                        If Not myF.IsDisposed Then
                            myF.Dispose()
                        End If
                        myF = Nothing
                    End If

                End Try
            Else
                ' Nothing was picked, so myRetBool stays False and the summary error also appears.
                TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Bereichsgrenzen gewaehlt", True, False, True)
            End If
        End If

        '' Trans disposen
        If Not IsNothing(myTrans) Then
            ' The transaction is disposed without Commit, which is fine because it only read
            ' objects. The loop opens its own short transactions instead of reusing this one.
            myTrans.Dispose()
            myTrans = Nothing
        End If

        If myRetBool Then
            ' One fixed temp path is reused for every boundary. The previous copy is deleted
            ' before each wblock, so only the last intermediate file remains afterwards.
            Dim myExportedDocname As String = My.Computer.FileSystem.CombinePath(Path.GetTempPath, "OOCTempExportDwg.dwg")

            ''' Polys
            For Each myObjID As ObjectId In myObjIDsCol
                Try
                    ' Example: source C:\p\plan.dwg with handle value 0x2A5 gives
                    ' C:\p\plan_2A5.dwg. Left drops the last four characters, which assumes a
                    ' four-character extension such as .dwg.
                    Dim myExportDocname As String = myDoc.Database.Filename

                    myExportDocname = Left(myExportDocname, myExportDocname.Length - 4) &
                                      "_" & Hex(myObjID.Handle.Value) &
                                      ".dwg"

                    ' A boundary whose output file already exists is skipped with a notice.
                    ' Running the command again therefore exports only the boundaries that have no
                    ' file yet; to re-export one, delete its file.
                    If Not FileIO.FileSystem.FileExists(myExportDocname) Then
                        '' Punkte der Poly abholen
                        myTrans = myDoc.TransactionManager.StartTransaction

                        ' This short transaction only extracts the boundary points. It is disposed
                        ' before the kernel query and before another document is opened. myPoints
                        ' is kept for the later clipping step.
                        Dim myEnt As Entity = myTrans.GetObject(myObjID, OpenMode.ForRead)
                        Dim myPoints As TORTERIOArray
                        myPoints = OOCDrawFunc.getPointsFromEntity(myEnt, myKernelDoc.Tolerance)
                        myTrans.Dispose()
                        myTrans = Nothing
                        ''' Objekte ausfiltern
                        Dim myElementsInPoly As TORTERIOArray
                        myElementsInPoly = myKernelDoc.OOCKernel.GetElementsByPoly(myPoints, True)
                        If Not IsNothing(myElementsInPoly) AndAlso myElementsInPoly.Count > 0 Then

                            Dim myObjIDs As ObjectIdCollection
                            ' Kernel objects are mapped back to drawing ObjectIds. If the mapping
                            ' is empty, the boundary is skipped silently, unlike an empty kernel
                            ' result, which is reported.
                            myObjIDs = myKernelDoc.getObjIDsFromKernelObjArr(myElementsInPoly)
                            If Not IsNothing(myObjIDs) AndAlso myObjIDs.Count > 0 Then
                                '' DEST doc oeffnen und speichern
                                Dim myWblockDocDest As Database = Nothing
                                Dim myWblockOK As Boolean = False
                                Try
                                    ' The stale temp file from the previous boundary is removed so
                                    ' that SaveAs writes a fresh file.
                                    If FileIO.FileSystem.FileExists(myExportedDocname) Then
                                        My.Computer.FileSystem.DeleteFile(myExportedDocname)
                                    End If

                                    myWblockDocDest = New Database(True, True)
                                    ' Wblock copies only the selected entities, with Replace for
                                    ' duplicate records, into a new default database. It uses
                                    ' Point3d.Origin as the base, so coordinates stay the same as
                                    ' in the source drawing.
                                    myDoc.Database.Wblock(myWblockDocDest,
                                                          myObjIDs,
                                                          Point3d.Origin,
                                                          DuplicateRecordCloning.Replace)
                                    myWblockDocDest.SaveAs(myExportedDocname, DwgVersion.AC1032)
                                    ' This flag is set only after SaveAs succeeds, so the opening
                                    ' step below runs only on a completely written temp file.
                                    myWblockOK = True

                                Catch ex As Exception
                                    TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler bei Erstellung Temporaerzeichnung (Polylinie Handle: '" &
                                                            Hex(myObjID.Handle.Value) &
                                                            "')",
                                                            True,
                                                            False,
                                                            True)
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung Temporaerzeichnung (Polylinie Handle: '" &
                                                                      Hex(myObjID.Handle.Value) &
                                                                      "')",
                                                                      ex)
                                Finally
                                    ' The temp database is disposed whether or not saving worked.
                                    ' Later steps use only the file on disk.
                                    If Not IsNothing(myWblockDocDest) Then
                                        myWblockDocDest.Dispose()
                                        myWblockDocDest = Nothing
                                    End If
                                End Try

                                If myWblockOK Then
                                    ' Doc oeffnen
                                    Dim myDocDest As Document = openAcadDocument(AcadDocCOLL,
                                                                                 myExportedDocname,
                                                                                 False)
                                    Dim myWblockDocDestXport As Database = Nothing
                                    Dim myTrans2 As Transaction = Nothing
                                    Try
                                    ' The clipping below goes through KernelConnDocActive_shared,
                                    ' not myKernelDoc. It therefore acts on whatever kernel
                                    ' document is active after this call, with the temp drawing
                                    ' just opened.
                                    OOCKernelConnApp.OOCKernelConnApp_Shared.AcadDocMan_DocumentCreatedFinished(Nothing, Nothing)
                                    AcadAppCOM.ZoomExtents()

                                    If myTargetDocClipPolys OrElse
                                        myTargetDocClipArcs OrElse
                                        myTargetDocClipPoints Then
                                        Dim myClipArr As New TORTERIOArray

                                        ' The source boundary points are added as the single clip
                                        ' region. They still match the temp drawing because the
                                        ' first wblock kept the coordinates.
                                        myClipArr.Add(myPoints)
                                        KernelConnDocActive_shared.OOCKernel.ClipObjectsAll(myClipArr,
                                                                                            True,
                                                                                            myTargetDocClipPolys,
                                                                                            myTargetDocClipArcs,
                                                                                            myTargetDocClipPoints)
                                    End If

                                    '' Target doc speichern als <Zeichnungsname>_<PolyID als Handle>

                                        '' Vorlage einlesen
                                        If myTargetDocTemplateFileName <> "" Then
                                            ' The database is created without default contents and
                                            ' the template DWG is read into it. With Ignore
                                            ' cloning at the second wblock, any table record the
                                            ' template already has takes priority over a
                                            ' same-named one from the temp drawing.
                                            myWblockDocDestXport = New Database(False, True)
                                            myWblockDocDestXport.ReadDwgFile(myTargetDocTemplateFileName,
                                                                             FileShare.ReadWrite,
                                                                             True,
                                                                             Nothing)
                                        Else
                                            ' Without a template, a default database receives the
                                            ' model space content.
                                            myWblockDocDestXport = New Database(True, True)

                                        End If

                                        ' This transaction on the opened temp document is used
                                        ' only to read its model space record.
                                        myTrans2 = myDocDest.TransactionManager.StartTransaction
                                        ' hole Modelspace aller Objekte die _nicht_ in blockdefinitionen liegen
                                        Dim myBlTblRecModelspace As BlockTableRecord =
                                      getModelSpace(
                                                   myTrans2,
                                                   myDocDest.Database,
                                                   OpenMode.ForRead)
                                        '' //////////////////////////////////////////////////////////////////////////
                                        '' Alle Objekte im Modelspace
                                        Dim myModelSpaceIDs As New ObjectIdCollection
                                        ' Iterating the model space record yields the IDs of the
                                        ' entities placed directly in model space. Objects inside
                                        ' block definitions come along only through their
                                        ' references.
                                        For Each myOID As ObjectId In myBlTblRecModelspace
                                            myModelSpaceIDs.Add(myOID)
                                        Next
                                        '' //////////////////////////////////////////////////////////////////////////
                                        If myModelSpaceIDs.Count > 0 Then
                                            ' If model space is empty after clipping, nothing is
                                            ' saved and no message is shown.
                                            myDocDest.Database.Wblock(myWblockDocDestXport,
                                                                      myModelSpaceIDs,
                                                                      Point3d.Origin,
                                                                      DuplicateRecordCloning.Ignore)

                                            If FileIO.FileSystem.FileExists(myExportDocname) Then
                                                My.Computer.FileSystem.DeleteFile(myExportDocname)
                                            End If

                                            ' The final file uses the same DwgVersion value as the
                                            ' temp file.
                                            myWblockDocDestXport.SaveAs(myExportDocname, DwgVersion.AC1032)
                                        End If
                                    Catch ex As Exception
                                        TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler bei Erstellung Zielzeichnung (Polylinie Handle: '" &
                                                                        Hex(myObjID.Handle.Value) & "')",
                                                                        True,
                                                                        False,
                                                                        True)
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung Zielzeichnung (Polylinie Handle: '" &
                                                                        Hex(myObjID.Handle.Value) & "')",
                                                                          ex)
                                    Finally
                                        ' Cleanup happens in this order: the transaction is
                                        ' disposed before the database it read from, and the
                                        ' opened temp document is closed through closeAcadDocument
                                        ' and then disposed. This order runs even when template
                                        ' reading, wblock or saving fails.
                                        If Not IsNothing(myTrans2) Then
                                            myTrans2.Dispose()
                                            myTrans2 = Nothing
                                        End If
                                        If Not IsNothing(myWblockDocDestXport) Then
                                            myWblockDocDestXport.Dispose()
                                            myWblockDocDestXport = Nothing
                                        End If
                                        If Not IsNothing(myDocDest) Then
                                            closeAcadDocument(Bricscad.ApplicationServices.Application.DocumentManager,
                                                            myDocDest,
                                                            True,
                                                            False)
                                            myDocDest.Dispose()
                                            myDocDest = Nothing
                                        End If
                                    End Try

                                End If
                            End If

                        Else

                            ' An empty kernel result for the boundary is reported on the command
                            ' line and in the message log. The loop then continues with the next
                            ' boundary.
                            TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Elemente fuer Bereichsgrenze gefunden (Polylinie Handle: '" &
                                                                    Hex(myObjID.Handle.Value) &
                                                                    "')",
                                                                    True,
                                                                    False,
                                                                    True)
                            ' The log entry uses a message type built from a numeric cast rather
                            ' than the default used for errors.
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Elemente fuer Bereichsgrenze gefunden (Polylinie Handle: '" &
                                                                        Hex(myObjID.Handle.Value) &
                                                                        "')",
                                                              Nothing,
                                                              CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes))
                        End If
                    Else
                        ' The skip notice goes to the command line and to the log, so a partly
                        ' repeated run shows which boundaries were left untouched.
                        TORTERIOAcConn.AcSendMessage(vbCrLf & "Zeichnung für diese Grenze existiert bereits (Polylinie Handle: '" &
                                                Hex(myObjID.Handle.Value) &
                                                "'), wird daher nicht erneut exportiert.",
                                                True,
                                                False,
                                                True)
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zeichnung für diese Grenze existiert bereits (Polylinie Handle: '" &
                                                              Hex(myObjID.Handle.Value) &
                                                              "'), wird daher nicht erneut exportiert.",
                                                          False, CType(64, TORTERIOTools.TORTERIOMessaging.MsgTypes))
                    End If

                Catch ex As Exception
                    ' Any unexpected error for one boundary is logged with its handle. The For
                    ' Each loop then continues with the next boundary.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Erstellung der Daten aus Bereichsgrenze (Polylinie Handle: '" &
                                                      Hex(myObjID.Handle.Value) &
                                                      "')",
                                                      ex)
                Finally
                    ' This disposes the point-extraction transaction if an exception occurred
                    ' between its start and its normal disposal.
                    If Not IsNothing(myTrans) Then
                        myTrans.Dispose()
                        myTrans = Nothing
                    End If
                End Try
            Next

            If IsNothing(myTargetDoc) Then

            Else

            End If
        End If

        '' Docs disposen
        If Not IsNothing(myDocLock) Then
            ' The lock is released only after every boundary has been processed and every temp
            ' document has been closed.
            myDocLock.Dispose()
            myDocLock = Nothing
        End If

        ' The summary message appears only when setup, selection or the dialog failed.
        ' Per-boundary errors have already been reported individually.
        If Not myRetBool Then
            TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler bei DwgExport, siehe Log(TORTERIOMessages)",
                                    True,
                                    False,
                                    True)
        End If

        ' Runs on every exit path, including failed setup.
        TORTERIOAcConn.AcSetFocus()

    End Sub

#End Region

End Class
