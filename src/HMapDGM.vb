' Wraps terrain model (DGM) operations for BricsCAD behind shared methods that first check the
' host version. Each working lookup calls isDgmFunctionalityAvailable. When that returns True, the
' lookup forwards its arguments to the same-named HMapDGM class reached through the Global prefix.
' Otherwise it posts an error through the shared messaging helper and returns a default value. The
' grading, boundary-creation and finalize entry points never forward and only post the error. No
' state is shared between calls, so no set-up order is required.
Imports Cad = Bricscad.ApplicationServices
Imports CadDb = Teigha.DatabaseServices
Imports CadGeo = Teigha.Geometry
Imports BcadEd = Bricscad.EditorInput


Friend Module HMap
    Friend Class HMapDGMGradingObj
        ''' <summary>
        ''' The values are 0, 1 and 2, because a member without an initializer takes the previous
        ''' value plus one; code that stores this type as an integer depends on that order.
        ''' </summary>
        Public Enum DestHeightType
            Absolut = 0
            RelToTopPoint
            RelToBottomPoint
        End Enum
        ''' <summary>
        ''' Ignores every argument: it posts an error message and returns Nothing, so a caller must
        ''' check for Nothing before using the collection.
        ''' </summary>
        Public Shared Function createDtmGradeObj(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                                 ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                                 ByRef DtmObjID As Teigha.DatabaseServices.ObjectId, _
                                                 ByRef DtmCutCurve As Teigha.DatabaseServices.Curve, _
                                                 ByVal DestDgmName As String, _
                                                 ByVal Neigung As Double, _
                                                 ByVal DestHeight As Double, _
                                                 ByVal DestHeightType As DestHeightType, _
                                                 ByVal ExplodeToFaces As Boolean) As Teigha.DatabaseServices.DBObjectCollection

            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'createDtmGradeObj' currently not supported in BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Each lookup first checks terrain support, then forwards to the matching
    ''' TORTERIO.HMap.HMapDGM member. Otherwise it logs an error and returns an empty default.
    ''' </summary>
    Friend Class HMapDGM
        ''' <summary>
        ''' Only posts an error message; it releases nothing and changes no state.
        ''' </summary>
        Public Shared Sub myFinalize()
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'myFinalize' currently not supported in this version of BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
        End Sub
        ''' <summary>
        ''' Returns False in every case without touching the COM application object.
        ''' </summary>
        Public Shared Function Init(ByRef AcadAppCOM As BricscadApp.AcadApplication) As Boolean
            Return False
        End Function
        ''' <summary>
        ''' Treats a host major version of 20 or higher as supporting terrain models: for example,
        ''' 19 gives False and 21 gives True. Any exception while reading the version also gives
        ''' False, so the wrappers fall back to posting an error instead of throwing.
        ''' </summary>
        Public Shared Function isDgmFunctionalityAvailable() As Boolean
            Dim functionality As Boolean = False
            Try
                If Cad.Application.Version.Major >= 20 Then functionality = True
            Catch ex As Exception
                functionality = False
            End Try
            Return functionality
        End Function
        Public Shared Function getDgmFirstInModelspace(ByRef TrAct As CadDb.Transaction, _
                                                ByRef AcadDoc As Cad.Document) As Teigha.DatabaseServices.ObjectId
            ' Stays Null when the version check fails, and that is what the caller receives after
            ' the error is logged.
            Dim TargetDtmID As CadDb.ObjectId = CadDb.ObjectId.Null
            If isDgmFunctionalityAvailable() Then
                ' The Global prefix starts name lookup at the root namespace. The call therefore
                ' binds to TORTERIO.HMap.HMapDGM and not to this same-named class inside
                ' TORTERIO.OOC, which would call itself.
                TargetDtmID = Global.TORTERIO.HMap.HMapDGM.getDgmFirstInModelspace(TrAct, AcadDoc)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'getDgmFirstInModelspace' currently not supported in this version of BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            End If
            Return TargetDtmID
        End Function
        ''' <summary>
        ''' Unlike the other wrappers, this one passes the document's Database rather than the
        ''' document to the inner lookup. It keeps the result only when IsValid holds, so an unknown
        ''' name yields ObjectId.Null.
        ''' </summary>
        Public Shared Function getDgmIDByName(ByRef TrAct As CadDb.Transaction, ByRef AcadDoc As Cad.Document, ByRef DgmName As String) As Teigha.DatabaseServices.ObjectId
            Dim TargetDgmID As CadDb.ObjectId = CadDb.ObjectId.Null
            If isDgmFunctionalityAvailable() Then
                Dim DgmID As CadDb.ObjectId = Global.TORTERIO.HMap.HMapDGM.getDgmByName(TrAct, AcadDoc.Database, DgmName)
                If DgmID.IsValid Then
                    TargetDgmID = DgmID
                End If
            Else
                ' This message names civil functions in general rather than this method, unlike
                ' the other wrappers' messages.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Civil functions are not available in this version/type of BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            End If
            Return TargetDgmID
        End Function
        Public Shared Function DGMCreateFromBoundaries(ByRef TrAct As CadDb.Transaction, _
                                                       ByRef AcadDoc As Cad.Document, _
                                                       ByRef SourceDgm As Object, _
                                                       ByVal DestDgmName As String, _
                                                       ByRef DestDgmOutlines As CadDb.DBObjectCollection, _
                                                       ByRef DestDgmIslands As CadDb.DBObjectCollection, _
                                                       ByVal BorderName As String, _
                                                       ByVal ExplodeToFaces As Boolean, _
                                                       ByVal addToModelSpace As Boolean, _
                                                       ByVal RaiseValue As Double) As CadDb.DBObjectCollection
            ' Posts the error and returns Nothing for any input, even when the version check would
            ' pass.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'DGMCreateFromBoundaries' currently not supported in this version of BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            Return Nothing
        End Function
        Public Shared Function getDGMPointFromXY(ByRef TrAct As CadDb.Transaction, ByRef AcadDoc As Cad.Document, ByVal DgmObjID As CadDb.ObjectId, ByVal X As Double, ByVal Y As Double) As CadGeo.Point3d
            ' A new Point3d is the origin (0,0,0), so that point is returned when the version
            ' check fails.
            Dim TargetPoint As New CadGeo.Point3d
            If isDgmFunctionalityAvailable() Then
                TargetPoint = Global.TORTERIO.HMap.HMapDGM.getDGMPointFromXY(TrAct, AcadDoc, DgmObjID, X, Y)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'getDGMPointFromXY' currently not supported in this version of BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            End If
            Return TargetPoint
        End Function
        Public Shared Function DGMCopyAndSplit(ByRef TrAct As CadDb.Transaction, _
                                               ByRef AcadDoc As Cad.Document, _
                                               ByRef SourceDgm As Object, _
                                               ByVal DestDgmName As String, _
                                               ByRef DestDgmOutlines As CadDb.DBObjectCollection, _
                                               ByRef DestDgmIslands As CadDb.DBObjectCollection, _
                                               ByVal BorderName As String, _
                                               ByVal ExplodeToFaces As Boolean, _
                                               ByVal addToModelSpace As Boolean, _
                                               ByVal RaiseValue As Double, _
                                               ByVal ExtentsCheck As Boolean) As CadDb.DBObjectCollection
            ' Stays Nothing when the version check fails, so a caller must test the result before
            ' iterating it.
            Dim TargetObjects As CadDb.DBObjectCollection = Nothing
            If isDgmFunctionalityAvailable() Then
                ' All eleven arguments pass straight through, including the ByRef outline and
                ' island collections, so any change the inner method makes to them is visible to
                ' the caller.
                TargetObjects = Global.TORTERIO.HMap.HMapDGM.DGMCopyAndSplit(TrAct, AcadDoc, SourceDgm, DestDgmName, DestDgmOutlines, DestDgmIslands, BorderName, ExplodeToFaces, addToModelSpace, RaiseValue, ExtentsCheck)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'DGMCopyAndSplit' currently not supported in this version of BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            End If
            Return TargetObjects
        End Function
        Public Shared Function getDGMPointsFromCurve(ByRef TrAct As CadDb.Transaction, ByRef AcadDoc As Cad.Document, ByVal DgmObjID As CadDb.ObjectId, ByRef CurveEnt As CadDb.Curve, Optional ByVal ArcSegmentSize As Double = 0) As CadGeo.Point3dCollection
            ' Stays Nothing when the version check fails; the caller sees only the logged error.
            Dim Points As CadGeo.Point3dCollection = Nothing
            If isDgmFunctionalityAvailable() Then
                ' The inner call takes the transaction, terrain ID and curve, plus the global
                ' tolerance and True as its last two arguments.
                Points = Global.TORTERIO.HMap.HMapDGM.getDGMPointsFromCurve(TrAct, DgmObjID, CurveEnt, Global.TORTERIO.TORTERIOGisGlobals.Tolerance(), True)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'getDGMPointsFromCurve' currently not supported in this version of BricsCAD.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            End If
            Return Points
        End Function
    End Class
End Module
