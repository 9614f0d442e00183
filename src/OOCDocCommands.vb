' Links the CAD host to a geometry kernel: UI code queues a named function through the command
' line, and a shared dispatcher then invokes that function by name on a lazily created instance.
' The start path stores the function name in shared state and sends a fixed command string. The
' before-start check lets dispatch run only while that command is active, disables the main UI and
' records the latest message ID. The after-end step shows any messages added since then and
' re-enables the UI. The geometry commands save and switch off the kernel connection's event flag,
' lock the document, work in one transaction and release everything in Finally, reporting failures
' through the messaging helper rather than throwing.
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCAcad.OOC_UiMain
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Message ID captured at dispatch start; the end step compares against it to decide whether
    ''' this command produced new messages.
    ''' </summary>
    Private Shared pLastErrID As Long
    Public Shared OOCLastDropped_OOCObject As OOCConfig.OOCConfigData.OOCObject
    Public Shared OOCLastDroppedX As Integer
    Public Shared OOCLastDroppedY As Integer
    ''' <summary>
    ''' Method name to run by name; set by the internal start, read by the dispatcher, and cleared
    ''' after each dispatch attempt.
    ''' </summary>
    Private Shared pOOCLastCommand As String = ""
    ''' <summary>
    ''' Backing field for the lazily created instance that receives the name-based calls.
    ''' </summary>
    Private Shared pMyInstance As OOCDocCommands = Nothing
    ''' <summary>
    ''' Shared theme and object ID slots, each initialized to -1.
    ''' </summary>
    Public Shared OOCDispRepRegen_ThemeID As Integer = -1
    Public Shared OOCDispRepRegen_ObjectID As Integer = -1
    Public Shared OOCDispRepDelete_ThemeID As Integer = -1
    Public Shared OOCDispRepDelete_ObjectID As Integer = -1
    Public Shared OOCGeom_Highlight_OOCThemeID As Integer = -1
    Public Shared OOCGeom_Highlight_OOCObjectID As Integer = -1
    Public Shared OOCGeom_Grip_OOCThemeID As Integer = -1
    Public Shared OOCGeom_Grip_OOCObjectID As Integer = -1
    Public Shared OOCGeom_Dissolve_ThemeID As Integer = -1
    Public Shared OOCGeom_FindIslands_ThemeID As Integer = -1


    ''' <summary>
    ''' Current document from the CAD connection; it can be Nothing, which the start paths check
    ''' before touching the editor.
    ''' </summary>
    Public Shared ReadOnly Property AcadDoc() As Bricscad.ApplicationServices.Document
        Get
            Return TORTERIOAcConn.AcadDocument_Current
        End Get
    End Property


    ''' <summary>
    ''' Created on first access and then reused, so every dispatched function runs on the same
    ''' instance; the value is returned by assigning to the property name.
    ''' </summary>
    Public Shared ReadOnly Property MyInstance As OOCDocCommands
        Get
            If pMyInstance Is Nothing Then
                pMyInstance = New OOCDocCommands()
            End If
            MyInstance = pMyInstance
        End Get
    End Property


    ''' <summary>
    ''' Does not run the function itself: it refuses while the document is missing or the editor is
    ''' busy, stores the name and queues the fixed command text ending in a carriage return so the
    ''' host executes it, and the named function runs later from the command side. An empty or
    ''' Nothing name only posts a message.
    ''' </summary>
    Public Shared Function OOCCommandStartFromInternal(OOCFunctionName As String) As Boolean
        Dim c As Boolean = False
        Dim tDoc As Bricscad.ApplicationServices.Document

        tDoc = OOCDocCommands.AcadDoc
        If tDoc Is Nothing Then
            MsgBox("AutoCAD Handler nicht initialisiert (AcadDoc)")
        ElseIf tDoc.Editor.IsQuiescent = False Then
            MsgBox("AutoCAD-Befehl ist aktiv")
        Else
            If Not OOCFunctionName Is Nothing AndAlso OOCFunctionName.Length > 0 Then
                pOOCLastCommand = OOCFunctionName
                ' Arguments: activate the document, wrap up if it is inactive, and do not echo the
                ' command text.
                tDoc.SendStringToExecute("OOCCommand" & vbCr, True, True, False)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein gültiger Befehl '" & OOCFunctionName & "'")
            End If
        End If
        Return c
    End Function


    '20190924: Neue Funktion da aus OOCCommand.vb Aufruf zu de facto Abbruch führt d.h.
    '          Befehlsinbetriebnahmen etc. kommen beim Aufrufer nicht an
    Public Shared Function OOCCommandStartFromCommandLine() As Boolean
        ' Runs the stored name via late binding on the shared instance, bracketed by the start
        ' check and the end step. The end step sits in Finally, so the UI is re-enabled even when
        ' the call throws. The name is cleared afterwards whether or not it ran, so a later
        ' dispatch cannot repeat it.
        Dim c As Boolean = True
        Dim tLastErrID As Long = MessagesLastID()

        If OOCCommandBeforeStart() Then
            Try
                ' CallByName resolves the method from its string at run time; an unknown name
                ' raises an exception that is reported here instead of escaping.
                CallByName(MyInstance, pOOCLastCommand, CallType.Method)
            Catch ex As Exception
                MessageAdd2("Befehlsaufruf fehlgeschlagen", ex)
            Finally
                OOCCommandAfterEnd()
            End Try
        End If
        pOOCLastCommand = ""
        Return c
    End Function


    ''' <summary>
    ''' Each check runs only if the previous one passed: a document must exist, a name must be
    ''' stored, and the command in progress must be the fixed command, compared case-insensitively,
    ''' so a direct call outside that command is refused.
    ''' </summary>
    Private Shared Function OOCCommandBeforeStart() As Boolean
        Dim c As Boolean = True

        Try
            If c Then If AcadDoc Is Nothing Then c = False
            If c Then If pOOCLastCommand Is Nothing OrElse pOOCLastCommand.Length = 0 Then c = False
            ' Quiescent True means no command is running at all, which cannot hold inside the
            ' queued command, so it also fails the check.
            If c Then If AcadDoc.Editor.IsQuiescent = True OrElse
                         AcadDoc.CommandInProgress.ToUpper <> "OOCCommand".ToUpper Then c = False
            ' The UI is disabled only when dispatch will proceed; focus and the message baseline
            ' below are set either way.
            If c Then OOCMainUI.Enabled = False
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            ' Baseline for the end step: messages with a higher ID were produced by the dispatched
            ' function.
            pLastErrID = MessagesLastID()
        Catch ex As Exception
            MessageAdd2("Fehler von Command-Start", ex)
            ' Re-enabled here because a False result makes the dispatcher skip the end step that
            ' would otherwise do it.
            OOCMainUI.Enabled = True
            c = False
        End Try
        Return c
    End Function


    ''' <summary>
    ''' Shows messages only when the last ID passed the start baseline; with baseline 12 and last ID
    ''' 15 the display is called with 12, with last ID 12 nothing is shown. The outer Finally
    ''' re-enables the UI even if showing fails.
    ''' </summary>
    Private Shared Function OOCCommandAfterEnd() As Boolean
        Dim c As Boolean = True

        Try
            Try
                If MessagesLastID() > pLastErrID Then MessagesShow(pLastErrID)
            Catch ex As Exception
                MessageAdd2("Fehler von Command-End", ex)
                c = False
            End Try
        Finally
            OOCMainUI.Enabled = True
        End Try
        Return c
    End Function


    ''' <summary>
    ''' Delegates to the main UI's kernel connection and returns silently when none exists.
    ''' </summary>
    Public Shared Sub OOCAnnotation_Create()
        Try
            Dim tOOCKernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

            If tOOCKernelConnDoc Is Nothing Then Exit Sub
            tOOCKernelConnDoc.OOCAnnotation_Create()
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Beschriftung erstellen", ex)
        End Try
    End Sub


    '20240614: GIS-Insel, Flächen-Umrechnung RK 40/83 Inf. 2024:7b
    Public Shared Sub OOCGisIsland()
        ' Calls the kernel connection's island function with True; the next command makes the same
        ' call with False.
        Try
            Dim tOOCKernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

            If tOOCKernelConnDoc Is Nothing Then Exit Sub
            tOOCKernelConnDoc.OOCGisIsland(True)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Funktion 'Insel erstellen'", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Same kernel call as the island command, with False as the mode flag.
    ''' </summary>
    Public Shared Sub OOCGisEntwidmen()
        Try
            Dim tOOCKernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc

            If tOOCKernelConnDoc Is Nothing Then Exit Sub
            tOOCKernelConnDoc.OOCGisIsland(False)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Funktion 'Entwidmen'", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Makes a temporary layer active and then starts a boundary-polygon command. The layer is
    ''' created or fetched inside a transaction and activated through the COM document; transaction
    ''' and lock are committed and released before the command is queued, so the queued command runs
    ''' without this code holding the document. With an invalid layer ID nothing is committed and no
    ''' command is sent.
    ''' </summary>
    Public Shared Sub OOCTempGeomGPoly()
        Dim tDoc As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim tDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim tTransaction As Teigha.DatabaseServices.Transaction = Nothing

        Dim tEvts As Boolean

        Try
            ' The previous flag is saved so Finally can restore it; it stays off while this code
            ' edits the drawing.
            tEvts = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            tDocLock = tDoc.LockDocument()
            tTransaction = tDoc.Database.TransactionManager.StartTransaction
            Dim tLayerID As Teigha.DatabaseServices.ObjectId = TORTERIOAcTools.createLayer(tTransaction, tDoc.Database,
                                                                        My.Settings.TempLayer_Name,
                                                                        My.Settings.TempLayer_Color, -1, 0.0)
            If tLayerID.IsValid Then
                Dim tAcadDoc As BricscadApp.IAcadDocument = AcadVersionSpecific.getAcadDocCOM(tDoc)
                ' The COM call looks the layer up by name, so it relies on the layer existing,
                ' which the ID check above establishes.
                tAcadDoc.ActiveLayer = tAcadDoc.Layers.Item(My.Settings.TempLayer_Name)
                tTransaction.Commit()
                tTransaction.Dispose()
                tTransaction = Nothing
                tDocLock.Dispose()
                tDocLock = Nothing

                ' Defines a Lisp wrapper that runs the boundary command with island detection off,
                ' then sends a call to it; the wrapper is redefined on every run.
                TORTERIOAcadLisp.LispEval(tAcadDoc.Application, "(defun OOCTemp() (command ""_bpoly"" ""_advanced"" ""_island"" ""_no"" ""_exit""))")
                TORTERIOAcConn.AcSendCommand("(OOCTemp)" & vbCr)
            End If

        Catch ex As Exception
            MessageAdd2("Fehler bei Erstellen/Aktivsetzen des Hilfslayers", ex)
        Finally
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tEvts
            ' Only non-Nothing on an error path, since the success path disposes and clears both;
            ' disposing an uncommitted transaction discards its changes.
            If tTransaction IsNot Nothing Then
                tTransaction.Dispose()
                tTransaction = Nothing
            End If
            If tDocLock IsNot Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Only posts a message that this function is not supported on the current platform.
    ''' </summary>
    Public Shared Sub OOCTempGeomClosedPoly()
        Dim tDoc As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc

        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Bereinungsaufruf, Funktion in OoC basierend auf BricsCAD (noch) nicht unterstützt.")

    End Sub


    ''' <summary>
    ''' Runs the follow-line helper with the kernel tolerance while the event flag is off; the flag
    ''' is restored in Finally.
    ''' </summary>
    Public Shared Sub OOCTempGeomFollowLine()
        Dim tDoc As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim tEvts As Boolean

        Try
            tEvts = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            Dim tFollowPoly As Teigha.DatabaseServices.DBObject =
                TORTERIOAcadFollowLine.FollowLine(tDoc, True, OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.Tolerance)
        Catch ex As System.Exception
            MessageAdd2("Fehler bei Folgelinie", ex)
        Finally
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tEvts
        End Try
    End Sub


    ''' <summary>
    ''' Builds a center line for a closed polyline: the user picks it and a start point on its
    ''' boundary, the kernel computes the line from the polyline's points, and the result goes onto
    ''' the temporary layer. Everything runs in one transaction committed only after the new
    ''' polyline is added, so any earlier exit also discards the layer creation.
    ''' </summary>
    Public Shared Sub OOCTempGeomCenterLine()
        Dim tDoc As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim tEvts As Boolean
        Dim tDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim tTransaction As Teigha.DatabaseServices.Transaction = Nothing

        Try
            tEvts = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            tDocLock = tDoc.LockDocument()
            tTransaction = tDoc.Database.TransactionManager.StartTransaction()

            ' Selection is filtered by a geometry-name pattern matching any name that contains
            ' PolyLine.
            Dim tPolyID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName_asID(tTransaction, tDoc,
                                                                     "geschlossene Polylinie wählen: ", "*PolyLine*")
            Dim tPoly As Teigha.DatabaseServices.DBObject = tTransaction.GetObject(tPolyID, Teigha.DatabaseServices.OpenMode.ForRead)

            If tPoly IsNot Nothing Then
                Dim tLayerID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(tTransaction, tDoc.Database,
                                                                        My.Settings.TempLayer_Name, My.Settings.TempLayer_Color,
                                                                        -1, 0.0)
                If tLayerID.IsValid Then
                    Dim tpArr As OOCKernel.TORTERIOArray = OOCDrawFunc.getPointsFromEntity(tPoly,
                        OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.Tolerance)
                    ' At least three points are needed to enclose an area; a triangle gives Count
                    ' 3 and passes, a two-point line does not.
                    If tpArr IsNot Nothing AndAlso tpArr.Count > 2 Then
                        Dim bContinue As Boolean = False
                        Dim tStartPoint As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d()
                        Dim tStartPointWcs As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d()
                        Dim tOOCStartPoint As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d()

                        'StartPoint holen
                        TORTERIOAcadConn.TORTERIOAcTools.getPoint(AcadDoc.Editor, "Startpunkt Flächenmittellinie (Punkt an Flächengrenze): ",
                                                         tStartPoint, bContinue)
                        If bContinue = True Then
                            ' The picked point comes in the current UCS and is converted to WCS
                            ' before it is handed to the kernel.
                            tStartPointWcs = TORTERIOAcadConn.TORTERIOAcTools.getWcsPoint(tDoc, tStartPoint)
                            tOOCStartPoint = tStartPointWcs
                        End If
                        If bContinue = True Then
                            ' The same WCS point is passed for both point arguments.
                            Dim tOOCPointsArr As OOCKernel.TORTERIOArray =
                                OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.Kernel_GetCenterLine(tpArr,
                                            New OOCKernel.OOCGeom.OOCGeomBaseXYZR(tStartPointWcs.X, tStartPointWcs.Y, tStartPointWcs.Z),
                                            New OOCKernel.OOCGeom.OOCGeomBaseXYZR(tOOCStartPoint.X, tOOCStartPoint.Y, tOOCStartPoint.Z))
                            ' A usable result needs at least two points to form a line.
                            If tOOCPointsArr IsNot Nothing AndAlso tOOCPointsArr.Count > 1 Then
                                Dim tPolyLine As Teigha.DatabaseServices.Polyline =
                                    OOC.OOCDrawFunc.createPLineFromVertArr(tOOCPointsArr, OOCAcad.OOC_UiMain.OOCMainUI.
                                                            OOCKernelConnDoc.Tolerance)
                                If tPolyLine IsNot Nothing Then
                                    tPolyLine.LayerId = tLayerID
                                    Dim tModelSpace As Teigha.DatabaseServices.BlockTableRecord =
                                        TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tTransaction, tDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                                    tModelSpace.AppendEntity(tPolyLine)
                                    tTransaction.AddNewlyCreatedDBObject(tPolyLine, True)
                                    ' The only commit; every other branch leaves the transaction
                                    ' to be disposed in Finally, discarding the layer and any
                                    ' other changes.
                                    tTransaction.Commit()
                                End If
                            Else
                                MessageAdd2("Mittellinie konnte im OOCKernel nicht gebildet werden")
                            End If
                        End If
                    Else
                        MessageAdd2("Polylinie konnte nicht auf OOCKernel-Vertizes umgerechnet werden")
                    End If
                Else
                    MessageAdd2("Fehler bei LayerErstellung")
                End If
            Else
            End If

        Catch ex As Exception
            MessageAdd2("Fehler bei Erstellung CenterLine", ex)
        Finally
            If tTransaction IsNot Nothing Then
                tTransaction.Dispose()
                tTransaction = Nothing
            End If
            If tDocLock IsNot Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tEvts
        End Try
    End Sub


    ''' <summary>
    ''' Creates a buffer outline at a user-entered distance around a chosen curve, on the temporary
    ''' layer. Unlike the other geometry commands this is an instance method, reached through the
    ''' shared instance. The tDoTrans flag decides at the end whether the transaction is committed
    ''' and the distance saved as the next default.
    ''' </summary>
    Public Sub OOCTempGeomBufferCreate()
        Dim tDoc As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim tEvts As Boolean
        Dim tDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim tTransaction As Teigha.DatabaseServices.Transaction = Nothing
        Dim tDoTrans As Boolean

        Try
            tEvts = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            tDocLock = tDoc.LockDocument()
            tTransaction = tDoc.Database.TransactionManager.StartTransaction()
            tDoTrans = True

            Dim tPolyID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName_asID(tTransaction, tDoc,
                                                                     "Polylinie wählen: ", "*PolyLine*")
            Dim tPoly As Teigha.DatabaseServices.DBObject = tTransaction.GetObject(tPolyID, Teigha.DatabaseServices.OpenMode.ForRead)

            ' Offsetting needs a Curve; any other selected object ends the command without a
            ' commit.
            If tPoly IsNot Nothing AndAlso TypeOf tPoly Is Teigha.DatabaseServices.Curve Then
                Dim tCurve As Teigha.DatabaseServices.Curve = tPoly

                'Von mir wg. des "weissen Bildschirms" ermittelter Defaultwert
                Dim tDist As Double = My.Settings.GeomBufferDist
                Dim tLastDist As Double

                ' A stored distance of zero or less falls back to 8.0.
                If tDist <= 0 Then tDist = 8.0
                tLastDist = tDist
                ' Prompts with the default; if the prompt is not confirmed the command ends
                ' without changes.
                If TORTERIOAcadConn.TORTERIOAcTools.getDouble(AcadDoc.Editor, "Abstand für Buffer (m): ", tLastDist, , , tDist) Then
                    Dim tLayerID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(tTransaction, tDoc.Database,
                                                                    My.Settings.TempLayer_Name, My.Settings.TempLayer_Color,
                                                                    -1, 0.0)
                    If tLayerID.IsValid Then
                        Dim tOffsetsL As Teigha.DatabaseServices.DBObjectCollection
                        Dim tOffsetsR As Teigha.DatabaseServices.DBObjectCollection
                        ' Offsets at +d and -d give one parallel result per side; for an open line
                        ' from (0,0) to (10,0) with d 8 the two results lie 8 units away on
                        ' opposite sides.
                        tOffsetsL = tCurve.GetOffsetCurves(tLastDist)
                        tOffsetsR = tCurve.GetOffsetCurves(-1 * tLastDist)

                        If (tOffsetsL IsNot Nothing AndAlso tOffsetsL.Count > 0) OrElse
                           (tOffsetsR IsNot Nothing AndAlso tOffsetsR.Count > 0) Then
                            Dim tBtrModelSpace As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.
                                                    getModelSpace(tTransaction, tDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                            ' For a closed curve all offset results from both sides are added
                            ' unchanged, without joining.
                            If tCurve.Closed = True Then
                                'geschlossene Polylinie (fachlich "Umrandung")
                                If tOffsetsL IsNot Nothing AndAlso tOffsetsL.Count > 0 Then
                                    For Each tEnt As Teigha.DatabaseServices.Entity In tOffsetsL
                                        tEnt.LayerId = tLayerID
                                        tBtrModelSpace.AppendEntity(tEnt)
                                        tTransaction.AddNewlyCreatedDBObject(tEnt, True)
                                    Next
                                End If
                                If tOffsetsR IsNot Nothing AndAlso tOffsetsR.Count > 0 Then
                                    For Each tEnt As Teigha.DatabaseServices.Entity In tOffsetsR
                                        tEnt.LayerId = tLayerID
                                        tBtrModelSpace.AppendEntity(tEnt)
                                        tTransaction.AddNewlyCreatedDBObject(tEnt, True)
                                    Next
                                End If
                            Else
                                'offene Polylinie (fachlich "Bearbeitungsbereich")
                                If tOffsetsL IsNot Nothing AndAlso tOffsetsL.Count = 1 _
                                   AndAlso tOffsetsR IsNot Nothing AndAlso tOffsetsR.Count = 1 Then
                                    ' An open curve needs exactly one offset per side so they can
                                    ' be closed into one outline. For the line above the result is
                                    ' a 10 by 16 outline; any other count aborts without a commit.
                                    Dim tNewCurve As Teigha.DatabaseServices.Curve = tOffsetsL.Item(0)
                                    Dim tRightCurve As Teigha.DatabaseServices.Curve = tOffsetsR.Item(0)
                                    ' Upper bound 2 gives three slots: start connector, right
                                    ' offset, end connector, in the order they are handed to
                                    ' JoinEntities on the left offset.
                                    Dim tJoinCurves(2) As Teigha.DatabaseServices.Curve
                                    tJoinCurves(0) = New Teigha.DatabaseServices.Line(tNewCurve.StartPoint, tRightCurve.StartPoint)
                                    tJoinCurves(1) = tRightCurve
                                    tJoinCurves(2) = New Teigha.DatabaseServices.Line(tNewCurve.EndPoint, tRightCurve.EndPoint)
                                    tNewCurve.JoinEntities(tJoinCurves)
                                    tNewCurve.LayerId = tLayerID
                                    tBtrModelSpace.AppendEntity(tNewCurve)
                                    tTransaction.AddNewlyCreatedDBObject(tNewCurve, True)
                                Else
                                    MessageAdd2("Versatz nach links oder rechts (oder beide Seiten) konnte nicht durchgeführt werden, Funktion abgebrochen.")
                                    tDoTrans = False
                                End If
                            End If
                        Else
                            MessageAdd2("Versatz konnte nicht durchgeführt werden, Funktion abgebrochen.")
                            tDoTrans = False
                        End If
                    Else
                        MessageAdd2("Fehler bei LayerErstellung")
                        tDoTrans = False
                    End If
                Else
                    tDoTrans = False
                End If
                ' The entered distance becomes the new default only when the buffer was actually
                ' committed.
                If tDoTrans = True Then
                    My.Settings.GeomBufferDist = tLastDist
                    My.Settings.Save()
                    tTransaction.Commit()
                End If
            Else
            End If
        Catch ex As Exception
            MessageAdd2("Fehler bei Erstellung der Versatz-Polylinie(n).", ex)
        Finally
            If tTransaction IsNot Nothing Then
                tTransaction.Dispose()
                tTransaction = Nothing
            End If
            If tDocLock IsNot Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tEvts
        End Try
    End Sub


    ''' <summary>
    ''' Adds vertices to a GIS polyline and syncs the kernel. The pedit helper edits the chosen
    ''' curve and returns the new shape as a separate polyline plus start and end points. The chosen
    ''' polyline's vertices are replaced with that shape, the change is committed, and the kernel is
    ''' then told about the new geometry. Picks that are not GIS geometry only get a command-line
    ''' message.
    ''' </summary>
    Public Shared Sub OOCGeomPedit_VertexAdd()
        Dim tDoc As Bricscad.ApplicationServices.Document = OOCDocCommands.AcadDoc
        Dim tOOCKernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc
        Dim tEvts As Boolean
        Dim tDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim tTransaction As Teigha.DatabaseServices.Transaction = Nothing
        Dim tPolyline As Teigha.DatabaseServices.Polyline = Nothing

        Try
            tEvts = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            tDocLock = tDoc.LockDocument()
            tTransaction = tDoc.Database.TransactionManager.StartTransaction()

            Dim tPolylineID As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.selectSingleCurve_asID(tTransaction, tDoc, "Polylinie wählen: ")

            ' An invalid or erased ID, as from a cancelled pick, skips everything.
            If tPolylineID.IsValid = True AndAlso tPolylineID.IsErased = False Then
                Dim tPolyCurve As Teigha.DatabaseServices.Curve = tTransaction.GetObject(tPolylineID, Teigha.DatabaseServices.OpenMode.ForRead)
                Dim tOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tOOCKernelConnDoc, tPolyCurve.ObjectId, tTransaction)
                If tOOCGeomInfo IsNot Nothing AndAlso tOOCGeomInfo.IsGisGeom Then
                    Dim tPointStart As Teigha.Geometry.Point3d
                    Dim tPointEnd As Teigha.Geometry.Point3d
                    Dim bRet As Boolean

                    tPointStart = New Teigha.Geometry.Point3d()
                    tPointEnd = New Teigha.Geometry.Point3d()
                    ' tPolyline starts as Nothing and is filled by the helper; it is only read for
                    ' its vertices and is disposed in Finally.
                    bRet = TORTERIOAcadPedit.VertexAdd(tTransaction, tDoc, tPolyCurve, tPolyline, tPointStart, tPointEnd)
                    If bRet = True Then
                        Dim tPolyLineUpd As Teigha.DatabaseServices.Polyline = tTransaction.GetObject(tPolyCurve.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite)
                        ' Closure is cleared here and set again below from the theme type.
                        tPolyLineUpd.Closed = False
                        ' One vertex is kept as a placeholder so the polyline is never empty while
                        ' the new ones are inserted after it; with 5 old vertices 1 remains, 6 new
                        ' ones go to indices 1 to 6, and removing index 0 leaves exactly the 6 new
                        ' ones.
                        While tPolyLineUpd.NumberOfVertices > 1
                            tPolyLineUpd.RemoveVertexAt(0)
                        End While
                        Dim iAddVertNo As Integer = 1
                        Dim tArr As OOCKernel.TORTERIOArray = OOCDrawFunc.getPointsFromEntity(tPolyline, tOOCKernelConnDoc.Tolerance)
                        For i As Integer = 0 To tArr.Count - 1
                            Dim tOOCGeomBaseXYZR As OOCKernel.OOCGeom.OOCGeomBaseXYZR = tArr(i)
                            ' Nothing entries are skipped without advancing the insert index, so
                            ' the inserted vertices stay contiguous.
                            If tOOCGeomBaseXYZR IsNot Nothing Then
                                ' Each vertex keeps its bulge so arc segments survive the copy;
                                ' start and end widths are set to zero.
                                tPolyLineUpd.AddVertexAt(iAddVertNo, New Teigha.Geometry.Point2d(tOOCGeomBaseXYZR.X, tOOCGeomBaseXYZR.Y), tOOCGeomBaseXYZR.Buldge, 0.0, 0.0)
                                iAddVertNo += 1
                                tOOCGeomBaseXYZR = Nothing
                            End If
                        Next
                        tPolyLineUpd.RemoveVertexAt(0)
                        ' Closed comes from the theme geometry type rather than the old flag.
                        ' Polygon themes are closed and all other types stay open.
                        If tOOCGeomInfo.OOCThemeGeomType = OOCKernel.OOCConst.cOOCThemeGeomPoly Then
                            tPolyLineUpd.Closed = True
                        End If
                        tTransaction.Commit()

                        ' Kernel update collections with one entry each, in parallel order: theme,
                        ' external ID, kernel points and attributes.
                        Dim tColTheme As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
                        Dim tColExID As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
                        Dim tColObj As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
                        Dim tColAttrib As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray

                        tColTheme.Add(tOOCGeomInfo.OOCThemeID)
                        tColExID.Add(tOOCGeomInfo.ExternalID)
                        tColObj.Add(tOOCGeomInfo.KernelPointColl)
                        tColAttrib.Add(tOOCGeomInfo.OOCAttributes)

                        If tColTheme.Count > 0 Then
                            ' Polygon themes also get the vertex addition reported, using the
                            ' start point returned by the pedit helper.
                            If tOOCGeomInfo.OOCThemeGeomType = OOCKernel.OOCConst.cOOCThemeGeomPoly Then
                                'Polygon-Änderung, Bemaßung etc. verändern
                                tOOCKernelConnDoc.Kernel_GeomModified_AddVertexToPoly(tOOCGeomInfo.OOCThemeID, tOOCGeomInfo.ExternalID,
                                               New OOCKernel.OOCGeom.OOCGeomBaseXYZR(tPointStart.X, tPointStart.Y, tPointStart.Z))
                            End If
                            'OOC Punkt/Linienelement aktualisieren, muss vor der Polygonberechnung kommen
                            tOOCKernelConnDoc.Kernel_GeomModified(tColTheme, tColExID, tColObj, tColAttrib, True)

                        End If
                    End If
                Else
                    ' This message goes to the command line, not to the message list shown at
                    ' command end.
                    TORTERIOAcConn.AcSendMessage("gezeigtes Element ist kein OOC-(Basis-)Element")
                End If
            End If

        Catch ex As Exception
            MessageAdd2("Fehler bei Polylinienbearbeitung", ex)
        Finally
            ' The helper polyline is disposed first, then the transaction, then the lock, and the
            ' event flag is restored last.
            If tPolyline IsNot Nothing Then
                tPolyline.Dispose()
                tPolyline = Nothing
            End If
            If tTransaction IsNot Nothing Then
                tTransaction.Dispose()
                tTransaction = Nothing
            End If
            If tDocLock IsNot Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tEvts
        End Try
    End Sub

End Class
