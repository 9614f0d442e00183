' Draws topology-audit markers into the model space of the drawing tied to this document object,
' and manages the transactions and the document lock that those drawing steps run under. The
' island check pairs dangle and loop points returned by the kernel and draws a line for each pair
' that no existing line covers. The overlap check draws the first polygon of each returned bundle
' as a polyline. Both checks open and close their transaction through AcadDocDB_TransActionAdd and
' AcadDocDB_TransActionStop, which count the transactions opened here and share one document lock:
' the lock is taken with the first transaction and released when the count or the platform's
' active transaction count reaches zero, so each Add needs a matching Stop. A nested class parses
' lines of an auto-assign config file into match rules and tests block references, single-line
' texts and points against layer, type, block, text, attribute and extended-data patterns.
Option Explicit On
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Runtime
Imports TORTERIO
Imports TORTERIO.TORTERIOTools

Namespace OOCAcad

    '''<summary>
    '''Klasse mit dem editieren von OOC-Komponenten verbundenen Funktionen und Daten
    '''</summary>
    Partial Public Class OOCKernelConnDoc

        ''' <summary>
        ''' tool to find islands
        ''' </summary>
        Public Function OOCFindIslands(ByVal ThemeID As Integer) As Boolean
            ' False is returned when the kernel call or anything before the drawing step throws,
            ' because the outer Catch leaves this value unchanged.
            Dim RetBool As Boolean = False
            ' The input array carries the theme ID as its only element for the kernel call.
            Dim Input As New OOCKernel.TORTERIOArray

            Try
                '' 0..Dangle,1..Loop
                Input.Add(ThemeID)
                Dim WithOutOutlinePoints As Boolean = False
                ' The result is used only when it holds exactly two arrays; the i-th dangle point
                ' is later paired with the i-th loop point.
                Dim ReturnArr As OOCKernel.TORTERIOArray = Me.Kernel_GetIslandPoints(Input, WithOutOutlinePoints)
                If ReturnArr Is Nothing OrElse ReturnArr.Count <> 2 Then
                    ' Nothing, or any count other than two, counts as no islands: True is returned
                    ' and the drawing is not touched.
                    RetBool = True
                Else
                    Dim TrAct As Transaction = Nothing
                    Dim AcadBTR As BlockTableRecord = Nothing
                    ' In the drawing branch the result starts as True and the first line that has
                    ' to be drawn turns it False, so True means every dangle-loop pair already had
                    ' a line or there were no pairs.
                    RetBool = True
                    Try
                        ' The transaction is started with document locking, so it takes the shared
                        ' document lock if none is held; the Finally block pairs it with a stop.
                        TrAct = Me.AcadDocDB_TransActionAdd(True)
                        AcadBTR = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, Me.AcadDocDB, OpenMode.ForWrite)
                        Dim OOCTheme As OOCConfig.OOCConfigData.OOCTheme = pOOCConfigData.OOCThemeColl(ThemeID.ToString)
                        ' Existing marker lines are looked for on the theme's layer name followed
                        ' by the suffix from settings, while new lines go to the audit layer
                        ' obtained below.
                        Dim OOCLayerName As String = OOCTheme.OOCLayerName & My.Settings.GeomAudit_CheckIgnoreSuffixLayerName
                        '' bereits erzeugte Lines ermitteln!
                        Dim AcadLineColl As New DBObjectCollection
                        ' Only LINE entities on that layer are collected; invalid or erased IDs
                        ' are skipped and the rest are opened for read in this transaction.
                        Dim SelSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(Me.AcadDoc.Editor, "LINE", OOCLayerName, True, False, "")
                        If Not SelSet Is Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
                            For Each AcadObjectID As ObjectId In SelSet.GetObjectIds()
                                If AcadObjectID.IsValid AndAlso Not AcadObjectID.IsErased Then
                                    AcadLineColl.Add(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AcadObjectID, OpenMode.ForRead))
                                End If
                            Next
                        End If
                        ' The layer named by GeomAudit_LayerName supplies the layer ID given to
                        ' each new line.
                        Dim AcadLayerID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, Me.AcadDocDB, My.Settings.GeomAudit_LayerName, 7, -1, 0, "", True, True, 0)
                        Dim DangleArr, LoopArr As OOCKernel.TORTERIOArray

                        DangleArr = DirectCast(ReturnArr.Item(0), OOCKernel.TORTERIOArray)
                        LoopArr = DirectCast(ReturnArr.Item(1), OOCKernel.TORTERIOArray)
                        ' The loop bound is the dangle count and LoopArr is read at the same
                        ' index, so both arrays are expected to be equally long.
                        For i As Integer = 0 To DangleArr.Count - 1
                            Dim DanglePnt, LoopPnt As OOCKernel.OOCGeom.OOCGeomBaseXYZR
                            DanglePnt = DangleArr.Item(i)
                            LoopPnt = LoopArr.Item(i)
                            Dim Pnt1, Pnt2 As Point3d
                            ' Only X and Y of the kernel points are used, and Z is set to 0, so
                            ' the markers lie in the XY plane.
                            Pnt1 = New Point3d(DanglePnt.X, DanglePnt.Y, 0)
                            Pnt2 = New Point3d(LoopPnt.X, LoopPnt.Y, 0)
                            Dim DrawLine As Boolean = True
                            ' An existing line covers the pair in either direction within
                            ' Tolerance; for example, a line from (0,0) to (5,0) covers dangle
                            ' (5,0) with loop (0,0) through the second test.
                            For Each Line1 As Teigha.DatabaseServices.Line In AcadLineColl
                                If Line1.StartPoint.DistanceTo(Pnt1) <= Tolerance AndAlso Line1.EndPoint.DistanceTo(Pnt2) <= Tolerance Then
                                    DrawLine = False
                                ElseIf Line1.StartPoint.DistanceTo(Pnt2) <= Tolerance AndAlso Line1.EndPoint.DistanceTo(Pnt1) <= Tolerance Then
                                    DrawLine = False
                                End If
                                If Not DrawLine Then
                                    ' Removing the matched line lets one existing line cover only
                                    ' one pair, so a repeated pair gets a new line; Exit For
                                    ' follows at once, so the enumeration does not continue over
                                    ' the changed collection.
                                    AcadLineColl.Remove(Line1)
                                    Exit For
                                End If
                            Next
                            If DrawLine Then
                                ' Any newly drawn line makes the result False, which tells the
                                ' caller that new markers were added.
                                RetBool = False
                                Dim Acad_Line As New Teigha.DatabaseServices.Line(Pnt1, Pnt2)
                                Acad_Line.LayerId = AcadLayerID
                                AcadBTR.AppendEntity(Acad_Line)
                                ' The new entity has to be registered with the transaction to be
                                ' kept when the transaction is committed.
                                TrAct.AddNewlyCreatedDBObject(Acad_Line, True)
                            End If
                        Next
                        ' The commit happens here; the Finally block still calls the stop method
                        ' with Commit False, which disposes the transaction, lowers the counter
                        ' and releases the lock.
                        TrAct.Commit()
                    Catch ex As Exception
                        ' An error while drawing returns False, and the Finally stop disposes the
                        ' uncommitted transaction, so any lines added so far are discarded.
                        RetBool = False
                        TORTERIOMessaging.MessageAdd2("Fehler bei Darstellung der Fehlerlinien", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Finally
                        ' This runs both on success and on error, so each transaction from
                        ' AcadDocDB_TransActionAdd is matched by one stop.
                        If Not TrAct Is Nothing Then Me.AcadDocDB_TransActionStop(TrAct, False, False)
                    End Try
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Topologie-Löcher-Analyse", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
            End Try

            Return RetBool
        End Function

        ''' <summary>
        ''' tool to find overlaying polys
        ''' </summary>
        Public Function OOCFindDoublePolys(ByVal ThemeID As Integer) As Boolean
            ' The result stays False unless the kernel reports no overlapping polygons, so False
            ' covers both overlaps found and errors.
            Dim RetBool As Boolean = False

            Try
                Dim ReturnArr As OOCKernel.TORTERIOArray
                ReturnArr = Me.Kernel_GetDoublePolys(ThemeID)
                ' Nothing or an empty result means there are no overlaps: True is returned without
                ' opening a transaction.
                If ReturnArr Is Nothing OrElse ReturnArr.Count <= 0 Then
                    RetBool = True
                Else
                    Dim TrAct As Transaction = Nothing
                    Dim AcadBTR As BlockTableRecord = Nothing
                    Try
                        TrAct = Me.AcadDocDB_TransActionAdd(True)
                        AcadBTR = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, Me.AcadDocDB, OpenMode.ForWrite)
                        Dim AcadLayerID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, Me.AcadDocDB, My.Settings.GeomAudit_LayerName, 7, -1, 0, "", True, True, 0)
                        ' Each bundle is expected to be an array whose first item is an
                        ' OOCGeomPoly; only that first polygon is drawn, and bundles that are
                        ' Nothing or empty are skipped.
                        For Each Bundle As OOCKernel.TORTERIOArray In ReturnArr
                            If Not Bundle Is Nothing AndAlso Bundle.Count > 0 AndAlso Not Bundle.Item(0) Is Nothing Then
                                Dim Poly As OOCKernel.OOCGeom.OOCGeomPoly = Bundle.Item(0)
                                ' The polyline is built from the polygon's vertex array, with the
                                ' class Tolerance passed to the helper.
                                Dim Acad_Poly As Polyline = OOCDrawFunc.createPLineFromVertArr(Poly.Vertizes, Tolerance)
                                Acad_Poly.LayerId = AcadLayerID
                                AcadBTR.AppendEntity(Acad_Poly)
                                TrAct.AddNewlyCreatedDBObject(Acad_Poly, True)
                            End If
                        Next
                        ' The commit goes through the stop method, which also sets TrAct to
                        ' Nothing through its ByRef parameter, so on success the Finally check
                        ' finds nothing left to stop.
                        Me.AcadDocDB_TransActionStop(TrAct, True, False)
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Fehler bei Topologie-Flächenüberlagerungs-Analyse", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Finally
                        ' A live transaction is only left here after an exception; stopping it
                        ' without a commit discards the polylines drawn so far.
                        If Not TrAct Is Nothing Then Me.AcadDocDB_TransActionStop(TrAct, False, False)
                    End Try
                End If
            Catch ex As Exception
                ' Errors from the kernel call land here and leave the result False.
                TORTERIOMessaging.MessageAdd2("Fehler bei Topologie-Flächenüberlagerungs-Analyse", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
            End Try

            Return RetBool
        End Function

        ''' <summary>
        ''' Starts a transaction on this document's database and, when LockDocument is True, first
        ''' makes sure the shared document lock is held; returns Nothing when locking or starting
        ''' fails.
        ''' </summary>
        Public Function AcadDocDB_TransActionAdd(Optional ByVal LockDocument As Boolean = True) As Transaction
            '' wird eine Transaction erstellt, so wird FALLS NOCH UEBERHAUPT KEINE TRANSACTION Aktiv ist, das Dokument gesperrt
            On Error Resume Next

            ' Nothing is returned unless a transaction is actually started.
            Dim TrActAcadDoc As Transaction = Nothing
            '' ----------------------------------- '' Lock Document
            If LockDocument Then
                ' The lock is taken only when none is held, so nested transactions share the
                ' single lock stored in pAcadDocLock.
                If Me.pAcadDocLock Is Nothing Then
                    Me.AcadDocDB_DocumentLockAdd()
                End If
            End If

            ' When locking was requested but no lock could be obtained, no transaction is started
            ' and Nothing is returned.
            If LockDocument AndAlso Me.pAcadDocLock Is Nothing Then
                '' Abbruch, da griff neu anfordern aber nicht möglich, evtl ' Hinweis auf laufende Command-Sperr Doc-Transaction
            Else
                ' Under On Error Resume Next a failure here does not throw; it is detected through
                ' Err.Number in the next test.
                TrActAcadDoc = Me.AcadDocDB.TransactionManager.StartTransaction
                If TrActAcadDoc Is Nothing Or Err.Number <> 0 Then
                    If Not TrActAcadDoc Is Nothing Then
                        ' A transaction object that exists while an error is pending is disposed,
                        ' so the caller never receives a half-started transaction.
                        TrActAcadDoc.Dispose()
                        TrActAcadDoc = Nothing
                    End If
                    TORTERIOMessaging.MessageAdd2("Starting TransAction failed ('" & Me.NameShort & "')", Err, TORTERIOMessaging.MsgTypes.Err Or TORTERIOMessaging.MsgTypes.Dialog Or TORTERIOMessaging.MsgTypes.File, False, Nothing)
                Else
                    ' This counts only transactions started through this method;
                    ' AcadDocDB_TransActionStop lowers it and uses it to decide when to release
                    ' the lock.
                    Me.AcadDocDB_NumberOfActiveTrAct_OoC = Me.AcadDocDB_NumberOfActiveTrAct_OoC + 1
                End If
            End If

            ' With debug output on, the command line shows the platform's active transaction count
            ' next to this class's own count, and whether the lock is held.
            If Me.pEnableEvents_DebugAcadWrite Then
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("TransActionAdd (Acad/OoC): " & _
                    " " & Me.AcadDocDB.TransactionManager.NumberOfActiveTransactions.ToString & "/" & pAcadDocDB_NumberOfActiveTrAct_OoC.ToString & " Transactions active, DocumentLocked: " & (Not Me.pAcadDocLock Is Nothing).ToString & vbCrLf, True, False, True)
            End If

            '' Rückgabe des aktuellen Status
            AcadDocDB_TransActionAdd = TrActAcadDoc

            On Error GoTo 0
        End Function


        ''' <summary>
        ''' Commits when asked, or always when pAcadTransActionAlwaysCommit is set, then disposes
        ''' the transaction, lowers the counter, releases the lock after the last transaction and
        ''' clears the caller's variable. Returns False when the transaction was Nothing, already
        ''' disposed, or stopping raised an error.
        ''' </summary>
        Public Function AcadDocDB_TransActionStop(ByRef TrAct As Transaction, ByVal Commit As Boolean, Optional ByVal SuppressRegen As Boolean = False) As Boolean
            '' wird eine Transaction abgeschlossen, so wird FALLS DIES die letzte TRANSACTION ist das Dokument entsperrt
            On Error Resume Next

            AcadDocDB_TransActionStop = True

            If Not TrAct Is Nothing AndAlso Not TrAct.IsDisposed Then
                ' Without a commit the transaction is only disposed, which in this API aborts it
                ' and drops its changes.
                If Commit Or Me.pAcadTransActionAlwaysCommit Then
                    TrAct.Commit()
                Else
                End If
                TrAct.Dispose()

                ' Err here covers both Commit and Dispose; the counter is lowered only when
                ' neither of them failed.
                If Err.Number <> 0 Then
                    TORTERIOMessaging.MessageAdd2("Stopping TransAction failed ('" & Me.NameShort & "')", Err, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    AcadDocDB_TransActionStop = False
                Else
                    Me.AcadDocDB_NumberOfActiveTrAct_OoC = Me.AcadDocDB_NumberOfActiveTrAct_OoC - 1
                End If
            Else
                ' A transaction that is Nothing or already disposed leaves the counter unchanged
                ' and is reported as a failure.
                TORTERIOMessaging.MessageAdd2("Stopping TransAction failed, no active Transaction ('" & Me.NameShort & "')", Err, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                AcadDocDB_TransActionStop = False
            End If

            ' The lock is released as soon as either count reaches zero. For example, with two
            ' nested transactions, the first stop brings the own count from 2 to 1 and the lock is
            ' kept; the second brings it to 0 and the lock is released.
            If Me.AcadDocDB.TransactionManager.NumberOfActiveTransactions = 0 OrElse Me.AcadDocDB_NumberOfActiveTrAct_OoC = 0 Then Me.AcadDocDB_DocumentLockStop()

            ' The screen is refreshed only after an explicitly requested commit on the active
            ' document; commits forced by pAcadTransActionAlwaysCommit do not trigger the refresh.
            If Commit AndAlso Not SuppressRegen AndAlso Me.AcadDocED.Document.IsActive Then Me.AcadDocED.UpdateScreen()

            If Me.pEnableEvents_DebugAcadWrite Then
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("TransActionStop (Acad/OoC): " & _
                    "" & Me.AcadDocDB.TransactionManager.NumberOfActiveTransactions.ToString & "/" & Me.AcadDocDB_NumberOfActiveTrAct_OoC.ToString & " Transactions active, DocumentLocked: " & (Not Me.pAcadDocLock Is Nothing).ToString & vbCrLf, True, False, True)
            End If
            ' Because TrAct is ByRef, the caller's variable becomes Nothing, which lets a caller
            ' test it in a Finally block and avoid stopping twice.
            TrAct = Nothing
        End Function

        ''' <summary>
        ''' Locks the open document whose database is this object's database and keeps the lock in
        ''' pAcadDocLock; returns False when no lock could be obtained.
        ''' </summary>
        Private Function AcadDocDB_DocumentLockAdd() As Boolean
            On Error Resume Next

            AcadDocDB_DocumentLockAdd = True

            ' An existing lock is kept as it is, so a repeated call does not lock twice.
            If Me.pAcadDocLock Is Nothing Then
                Dim AcadDocFirst As Bricscad.ApplicationServices.Document = Nothing
                Dim FirstDocFound As Boolean = False
                For Each AcadDocument As Bricscad.ApplicationServices.Document In Bricscad.ApplicationServices.Application.DocumentManager
                    ' Takes the open document whose database is this one, and locks that
                    ' document.
                    If AcadDocument.Database.Equals(Me.AcadDocDB) Then
                        AcadDocFirst = AcadDocument
                        Me.pAcadDocLock = AcadDocFirst.LockDocument
                        FirstDocFound = True
                        Exit For
                    End If
                Next
                ' When no open document uses this database, this message is followed by the
                ' general failure message below.
                If Not FirstDocFound Then
                    TORTERIOMessaging.MessageAdd2("Error locking document as the current document not found.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            End If

            ' Or evaluates both sides, so either a missing lock or any pending error counts as a
            ' failure.
            If Me.pAcadDocLock Is Nothing Or Err.Number <> 0 Then
                TORTERIOMessaging.MessageAdd2("Locking Document failed ('" & Me.NameShort & "')", Err, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                AcadDocDB_DocumentLockAdd = False
            Else

            End If

            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Disposes the held document lock and clears the field, so the next
        ''' AcadDocDB_DocumentLockAdd creates a new lock; returns True when no lock was held.
        ''' </summary>
        Private Function AcadDocDB_DocumentLockStop() As Boolean
            AcadDocDB_DocumentLockStop = True

            If Not Me.pAcadDocLock Is Nothing Then
                Try
                    Me.pAcadDocLock.Dispose()
                    ' The field is cleared only after Dispose succeeds; if Dispose throws, the
                    ' field still refers to the lock.
                    Me.pAcadDocLock = Nothing
                    AcadDocDB_DocumentLockStop = True
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Unlocking Document failed ('" & Me.NameShort & "')", Err, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    AcadDocDB_DocumentLockStop = False
                End Try
            End If
        End Function

        ''' <summary>
        ''' Returns the document's Name, or an empty string when reading it fails, for instance when
        ''' AcadDoc is Nothing; both the error and the empty name are reported.
        ''' </summary>
        Public Shared Function DocName_FromDocDB(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As String
            On Error Resume Next

            ' The preset makes a failed read under On Error Resume Next return an empty string
            ' rather than Nothing.
            DocName_FromDocDB = ""
            DocName_FromDocDB = AcadDoc.Name

            If Err.Number <> 0 Or DocName_FromDocDB = "" Then
                TORTERIOMessaging.MessageAdd2("Name of AcadDoc not retreivable", Err, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

            On Error GoTo 0
        End Function

        ''' <summary>
        ''' match from autoassignconfigfile
        ''' </summary>
        Partial Private Class OOCAutoAssignMatch
            ''' <summary>
            ''' This is the configured object that a matching drawing object is assigned to, taken
            ''' from the collection in getAssignMatchItem.
            ''' </summary>
            Friend pOOCObj As OOCConfig.OOCConfigData.OOCObject
            ''' <summary>
            ''' The layer, object type and block name patterns are stored upper-cased and compared
            ''' with Like, so * ? # and [ ] act as wildcards.
            ''' </summary>
            Private pAcLayerName As String
            Private pAcObjectName As String
            ''' <summary>
            ''' The text pattern is stored exactly as written in the config line.
            ''' </summary>
            Private pTextString As String
            Private pAcBlockName As String
            ''' <summary>
            ''' These hold the attribute and Eed rule lists; every rule in a list has to be met for
            ''' the object to match.
            ''' </summary>
            Private pAcAttValues As Microsoft.VisualBasic.Collection
            Private pAcEEDValues As Microsoft.VisualBasic.Collection
            ''' <summary>
            ''' This decides whether a matched text returns the centre of its extents or its
            ''' position point.
            ''' </summary>
            Private pTextAlignmentCentered As Boolean

            ''' <summary>
            ''' Holds the part of the first config field that is derived when that field contains
            ''' "(", and stays empty otherwise.
            ''' </summary>
            Friend pOOCAttDef As String

            Friend pCreateAsAnnotation As Boolean

            Public Sub New()

                MyBase.New()

                ' "*" accepts any layer, object type or text, so a config line that leaves these
                ' entries out does not restrict the match on them.
                pAcLayerName = "*"
                pAcObjectName = "*"
                pTextString = "*"
                pAcBlockName = ""
                pAcAttValues = New Microsoft.VisualBasic.Collection
                pAcEEDValues = New Microsoft.VisualBasic.Collection
                pTextAlignmentCentered = False
                pOOCAttDef = ""
                pCreateAsAnnotation = False
            End Sub

            ''' <summary>
            ''' Tests one drawing object against this rule's patterns. On a match it returns the
            ''' insertion point and rotation for block references and texts; for points they are
            ''' left as passed in.
            ''' </summary>
            Friend Function MatchingInfo(ByRef TrAct As Transaction, ByRef DBObj As DBObject, _
                                    ByRef RetOOCObject As OOCConfig.OOCConfigData.OOCObject, _
                                    ByRef RetInsPnt As Point3d, ByRef RetRotation As Double) As Boolean
                MatchingInfo = False

                '' überprüfen der Übergabe Layer-/ObjektName/Blockname/TextString/und Att-Values gegen einen vorgegebenen Block
                Dim AcObjectName As String = DBObj.GetType.Name.ToUpper

                ' The type name carries no namespace, e.g. "BLOCKREFERENCE" for a block reference; it is
                ' compared with the same prefix that getAssignMatchItem gives the configured ObjectName.
                If pAcObjectName = "*" OrElse ("Autodesk.AutoCAD.DatabaseServices." & AcObjectName).ToUpper Like pAcObjectName Then
                    ' The layer is read through the COM entity behind the managed object and
                    ' upper-cased to fit the stored pattern.
                    Dim AcLayerName As String = DirectCast(DBObj.AcadObject, BricscadDb.AcadEntity).Layer.ToUpper
                    If pAcLayerName = "*" OrElse AcLayerName Like pAcLayerName Then
                        ' Only block references, single-line texts and points can match; any other
                        ' type falls through to Case Else and returns False.
                        Select Case AcObjectName
                            Case "BlockReference".ToUpper
                                Dim AcBlockName As String = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TrAct, DirectCast(DBObj, BlockReference), True).ToUpper
                                If pAcBlockName = "*" OrElse AcBlockName Like pAcBlockName Then
                                    If pAcAttValues.Count = 0 Then
                                        '' keine Attributsvorgaben vorgegeben, dann ist es ein Match
                                        MatchingInfo = True
                                    Else
                                        '' Attributsvorgabe übergeben, Match wenn alle Att-Values zutreffen
                                        Dim AcBlkAttCol As AttributeCollection = DirectCast(DBObj, BlockReference).AttributeCollection
                                        If Not AcBlkAttCol Is Nothing AndAlso AcBlkAttCol.Count > 0 Then
                                            Dim MatchCount As Integer = 0
                                            ' Each rule adds at most one, at the first attribute
                                            ' that satisfies it, and the block matches when this
                                            ' count equals the number of rules. A block without
                                            ' attributes never matches while attribute rules
                                            ' exist.
                                            For Each AttMatch As OOCAutoAssignMatch.AttMatchValue In pAcAttValues
                                                For Each AcAttrID As ObjectId In AcBlkAttCol
                                                    ' Each attribute reference is opened for read in the
                                                    ' caller's transaction.
                                                    Dim AcAttr As AttributeReference = TrAct.GetObject(AcAttrID, OpenMode.ForRead)
                                                    Dim AcAttTagString As String = AcAttr.Tag.ToUpper
                                                    Dim AcAttTextString As String = AcAttr.TextString.ToUpper
                                                    ' The tag test passes on "*", on exact equality or
                                                    ' on a Like match; the text test below has no
                                                    ' separate "*" shortcut, but Like "*" accepts any
                                                    ' text.
                                                    If AttMatch.pAttTagString = "*" OrElse AcAttTagString = AttMatch.pAttTagString OrElse AcAttTagString Like AttMatch.pAttTagString Then
                                                        If AcAttTextString = AttMatch.pAttTextString OrElse AcAttTextString Like AttMatch.pAttTextString Then
                                                            MatchCount = MatchCount + 1
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                            Next
                                            If MatchCount = pAcAttValues.Count Then
                                                MatchingInfo = True
                                            End If
                                        End If
                                    End If
                                End If

                                If MatchingInfo Then
                                    ' The insertion point and rotation are returned only after the
                                    ' block name and attribute checks have passed.
                                    RetInsPnt = DirectCast(DBObj, BlockReference).Position
                                    RetRotation = DirectCast(DBObj, BlockReference).Rotation
                                End If
                            Case "DBText".ToUpper
                                Dim AcDBtext As DBText = DirectCast(DBObj, DBText)
                                ' The text string is compared with Like without upper-casing, and
                                ' the pattern keeps the case it had in the config file.
                                If pTextString = "*" OrElse AcDBtext.TextString Like pTextString Then MatchingInfo = True

                                If MatchingInfo Then
                                    '' falls Justification links oben beisst sich die Katze in den Schwanz, da der Justificationpunkt
                                    '' und das gesamte Format/Position sich erst durch den Aufruf AdjustAlignment ermitteln lässt aber dieses
                                    '' wiederum eine Transaction braucht. Also in REGEL immer mit justierten Text arbeiten

                                    If pTextAlignmentCentered Then
                                        ' This is the centre of the geometric extents; for
                                        ' example, extents from (0,0,0) to (10,2,0) give (5,1,0).
                                        Dim AcDBTextExt As Extents3d = TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(AcDBtext)
                                        RetInsPnt = New Point3d((AcDBTextExt.MinPoint.X + AcDBTextExt.MaxPoint.X) / 2, _
                                                                (AcDBTextExt.MinPoint.Y + AcDBTextExt.MaxPoint.Y) / 2, _
                                                                (AcDBTextExt.MinPoint.Z + AcDBTextExt.MaxPoint.Z) / 2)
                                    Else
                                        ' Otherwise the helper's position point for the text is
                                        ' returned.
                                        RetInsPnt = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(AcDBtext)
                                    End If

                                    RetRotation = AcDBtext.Rotation
                                End If
                            ' A point matches without setting RetInsPnt or RetRotation, so the
                            ' caller keeps its own values.
                            Case "DBPoint".ToUpper
                                '' Punktobjekte gelten immer, hier sind keine weiteren Bedingungen nötig
                                MatchingInfo = True
                            Case Else
                        End Select

                        ' Eed rules are checked only after the type-specific test has passed; the
                        ' result is reset and set again only when all Eed rules are met, so an
                        ' object without XData fails here.
                        If MatchingInfo AndAlso pAcEEDValues.Count > 0 Then
                            '' Prüfung auf EED-App und Values
                            MatchingInfo = False
                            If Not DBObj.XData Is Nothing Then
                                Dim XDataArr As TypedValue() = DBObj.XData.AsArray
                                Dim stepper As Integer = 0
                                Dim matchcount As Integer = 0
                                Dim MatchedEED As New System.Collections.Generic.List(Of EEDMatchValue)
                                ' stepper is the index of the current entry. Each application-name
                                ' entry (group code 1001) starts a check of every Eed rule,
                                ' reading the value pEEDValIndex entries after it; for example,
                                ' XData [1001 "APP", 1000 "A"] with a rule for APP at index 1
                                ' compares "A".
                                For Each TypedVal As TypedValue In XDataArr
                                    If TypedVal.TypeCode = 1001 Then
                                        '' wenn passende EEDAppName
                                        Dim EEDAppName As String = TypedVal.Value.ToString.ToUpper
                                        For Each EEDVal As EEDMatchValue In pAcEEDValues
                                            If EEDVal.pEEDAppName = "*" OrElse EEDAppName = EEDVal.pEEDAppName OrElse EEDAppName Like EEDVal.pEEDAppName Then
                                                ' A rule whose offset points past the end of the
                                                ' XData is skipped for that application entry.
                                                If XDataArr.GetUpperBound(0) >= stepper + EEDVal.pEEDValIndex Then
                                                    '' wenn anzahl Typedvals "stimmt"
                                                    Dim EEDValIn As String = XDataArr(stepper + EEDVal.pEEDValIndex).Value.ToString
                                                    ' The value is compared in its string form, passing
                                                    ' on "*", on equality or on a Like match.
                                                    If EEDVal.pEEDValue.ToString = "*" OrElse EEDValIn = EEDVal.pEEDValue.ToString OrElse EEDValIn Like EEDVal.pEEDValue.ToString Then
                                                        If Not MatchedEED.Contains(EEDVal) Then
                                                            MatchedEED.Add(EEDVal)
                                                            matchcount = matchcount + 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    stepper = stepper + 1
                                Next
                                ' Each rule matched by at least one application entry adds one. The
                                ' object matches when the count equals the number of Eed rules.
                                If matchcount = pAcEEDValues.Count Then
                                    MatchingInfo = True
                                End If
                            End If
                        End If

                    End If
                End If
            End Function

            ''' <summary>
            ''' Parses one config line into a match rule. Returns Nothing for empty lines, for
            ''' comment lines starting with ' or #, and for lines whose first field is not a key of
            ''' OOCObjectColl; LineIndex only feeds the error messages.
            ''' </summary>
            Friend Shared Function getAssignMatchItem(ByRef OOCObjectColl As Microsoft.VisualBasic.Collection, ByRef ConfigLine As String, ByVal LineIndex As Integer) As OOCAutoAssignMatch
                getAssignMatchItem = Nothing

                '' werte aus einer ConfigFileLine auslesen und zurückgeben

                Try
                    If Not ConfigLine Is Nothing AndAlso ConfigLine.Length > 0 AndAlso Not ConfigLine.StartsWith("'") AndAlso Not ConfigLine.StartsWith("#") Then
                        '' sonst Kommentarzeile
                        Dim ConfigLineSplit() As String = ConfigLine.Replace(",", ";").Split(";"c)

                        If ConfigLineSplit.GetUpperBound(0) >= 0 Then
                            '' erster Eintrag OOCObjectID
                            Dim OOCConfigID As String = ConfigLineSplit(0).Trim
                            Dim OOCAttDef As String = ""

                            ' When the first field contains "(", two string helpers derive
                            ' OOCAttDef and the bare ID from it; otherwise OOCAttDef stays empty.
                            If Not OOCConfigID.IndexOf("(") < 0 Then
                                '' if config specifies Attdef
                                OOCAttDef = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(OOCConfigID, 0, "(", ")", False)
                                OOCConfigID = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(OOCConfigID, 0, "(")
                            End If

                            ' The ID must be a key of the object collection; otherwise the line is
                            ' reported with its index and Nothing is returned.
                            If OOCObjectColl.Contains(OOCConfigID) Then
                                getAssignMatchItem = New OOCAutoAssignMatch

                                getAssignMatchItem.pOOCObj = OOCObjectColl.Item(OOCConfigID)
                                getAssignMatchItem.pOOCAttDef = OOCAttDef

                                For i As Integer = 1 To ConfigLineSplit.GetUpperBound(0)
                                    '' weitere Einträge : Paare in 2 Elementen Array
                                    Dim ConfigString() As String = Split(ConfigLineSplit(i), ":=")
                                    If ConfigString.GetUpperBound(0) = 1 Then
                                        Select Case ConfigString(0).Trim.ToUpper
                                            Case "LayerName".ToUpper
                                                getAssignMatchItem.pAcLayerName = ConfigString(1).Trim.ToUpper
                                            Case "ObjectName".ToUpper
                                                ' The prefix is added and a doubled prefix
                                                ' collapsed, so "BlockReference" and
                                                ' "Autodesk.AutoCAD.DatabaseServices.BlockReference"
                                                ' both give
                                                ' "AUTODESK.AUTOCAD.DATABASESERVICES.BLOCKREFERENCE",
                                                ' the same form MatchingInfo builds from the object
                                                ' type.
                                                getAssignMatchItem.pAcObjectName = Replace(("Autodesk.AutoCAD.DatabaseServices." & ConfigString(1)).ToUpper, "Autodesk.AutoCAD.DatabaseServices.Autodesk.AutoCAD.DatabaseServices.".ToUpper, "Autodesk.AutoCAD.DatabaseServices.").Trim.ToUpper
                                            Case "BlockName".ToUpper
                                                getAssignMatchItem.pAcBlockName = ConfigString(1).Trim.ToUpper
                                            Case "TextString".ToUpper
                                                ' The text pattern keeps its case and spaces, and a
                                                ' later TextString or TextStringC entry overwrites
                                                ' both the pattern and the alignment.
                                                getAssignMatchItem.pTextString = ConfigString(1)
                                                getAssignMatchItem.pTextAlignmentCentered = False
                                            Case "TextStringC".ToUpper
                                                '' wenn das Masspickbild mittig geplottet werden soll
                                                getAssignMatchItem.pTextString = ConfigString(1)
                                                getAssignMatchItem.pTextAlignmentCentered = True
                                            Case "Att".ToUpper
                                                ' Att and Eed entries are added to lists, so one
                                                ' line may hold several of them, and all of them
                                                ' must match.
                                                getAssignMatchItem.pAcAttValues.Add(New OOCAutoAssignMatch.AttMatchValue(ConfigString(1).Trim))
                                            Case "Eed".ToUpper
                                                getAssignMatchItem.pAcEEDValues.Add(New OOCAutoAssignMatch.EEDMatchValue(ConfigString(1).Trim))
                                            Case "CreateAnno".ToUpper
                                                ' Any value starting with T in either case, such as
                                                ' "True" or "t", turns this on; any other value
                                                ' turns it off.
                                                getAssignMatchItem.pCreateAsAnnotation = ConfigString(1).ToUpper.StartsWith("T")
                                            Case Else
                                        End Select
                                    End If
                                Next
                            Else
                                TORTERIOMessaging.MessageAdd2("keine gültige OOCObjectID in ConfigFile in Zeile " & LineIndex.ToString, Nothing, TORTERIOMessaging.MsgTypes.Err Or TORTERIOMessaging.MsgTypes.Dialog Or TORTERIOMessaging.MsgTypes.File, False, Nothing)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An exception is reported as a syntax error at LineIndex; the function then
                    ' returns whatever it held, which may be a rule built before the failure.
                    TORTERIOMessaging.MessageAdd2("Syntaxfehler in ConfigFile in Zeile " & LineIndex.ToString, Nothing, TORTERIOMessaging.MsgTypes.Err Or TORTERIOMessaging.MsgTypes.Dialog Or TORTERIOMessaging.MsgTypes.File, False, Nothing)
                End Try
            End Function

            Partial Friend Class AttMatchValue
            End Class
        End Class

    End Class

End Namespace
