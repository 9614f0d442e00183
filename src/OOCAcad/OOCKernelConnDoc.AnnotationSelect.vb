' Inserts annotation block references tied to GIS geometry, lets the user select annotation blocks
' filtered by display scale, and handles the 'Insel/entwidmen' command on polygon themes by
' repeated point picks. Point picks reach the kernel through Kernel_GetElementsByPoint. Each hit
' carries an ExternalID, which is the CAD handle used to find the drawing object again.
' OOCGisIsland depends on OOCSelectTheme_byPoint to choose one geometry and theme when several
' themes overlap. The two OOCSelectGeom_byTheme overloads chain: the pick overload converts to WCS
' and calls the point overload. Database access goes through the shared pAcadDocDB and through
' transactions opened by AcadDocDB_TransActionAdd and closed by AcadDocDB_TransActionStop.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports BricscadApp
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports TORTERIOAcConnTools = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIOAcConnConn = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCDeclarations

Imports TORTERIOTools = TORTERIO.TORTERIOTools


Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "OOC-Annotations"


#Region "OOC-Annotations (via Blöcke)"

#End Region

#Region "OOC-Annotations (via BlockDefs)"

#End Region


  ''' <summary>
  ''' Inserts the annotation block on the theme's layer, then clones the geometry info of the GIS
  ''' object whose handle is GisGeomExternalID and turns the clone into an annotation record. The
  ''' clone is returned only if setOOCGeomInfo_OOCInfoAll persists it. On a failed insert, a failed
  ''' save or any exception the result is Nothing, and the exception message only goes to Debug
  ''' output.
  ''' </summary>
  Public Function OOCAnnotation_BlockCreate(ByRef TrAct As Transaction, ByRef ModelSpace As BlockTableRecord, ByVal GisGeomExternalID As Long, ByVal Pnt As Point3d, ByVal Rot As Double, ByRef OOCTheme As OOCConfig.OOCConfigData.OOCTheme, Optional ByVal OffsetVec As Vector3d = Nothing, Optional ByVal DisplayScaleFilter As String = "notDefined", Optional ByVal ScaleFactor As Double = -1) As OOCGeomInfo
    OOCAnnotation_BlockCreate = Nothing
    Dim LayerName As String
    Dim ObjID As ObjectId


    LayerName = OOCTheme.OOCLayerName

    'Block einfügen
    ObjID = TORTERIOAcConnTools.createLayer(TrAct, pAcadDocDB, LayerName)

    ' The base block scale is multiplied only for a positive factor, so the default of -1 leaves
    ' it unchanged and 2 doubles every axis.
    Dim BlockScale As Scale3d = OOCAnnotation_BlockScale
    If ScaleFactor > 0 Then BlockScale = BlockScale * ScaleFactor

    ' ObjID first holds the layer id, which is passed in as the layer argument, and is then reused
    ' for the id of the inserted block reference.
    ObjID = TORTERIOAcConnTools.BlockRefInsert(TrAct, AcadDoc, ModelSpace, TORTERIOAcConnTools.BlockNameToFullName(TrAct, pAcadDocDB, OOCAnnotation_BlockName, OOCConfig_BlockPaths, BlInsert_SearchAllDirectories), Pnt, ObjID, BlockScale, Rot)

    If ObjID.IsValid Then
      Try
        'Kopplung HB5 - gis
        '
        'HB5
        Dim dbObj = TORTERIOAcConnTools.getObjectByHandle(TrAct, pAcadDocDB, GisGeomExternalID)
        Dim TheEnt = CType(TrAct.GetObject(ObjID, OpenMode.ForWrite), Entity)
        Dim KernelGeom = OOCGeomInfo.getOOCGeomInfo(Me, dbObj.ObjectId, TrAct)
        Dim KernelGeomAnno = KernelGeom.Clone
        KernelGeomAnno.AcadEnt = TheEnt
        ' The annotation's handle is stored as a hex string, so a handle value of 255 becomes
        ' "FF".
        KernelGeomAnno.GisAnnoHandle = Hex(TheEnt.Handle.Value)
        KernelGeomAnno.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Annotation
        ' Vector3d is a structure, so an omitted OffsetVec is the zero vector and both move values
        ' become 0.
        KernelGeomAnno.AnnoMoveX = OffsetVec.X
        KernelGeomAnno.AnnoMoveY = OffsetVec.Y

        ' "notDefined" is a sentinel meaning no filter was passed; in that case the default from
        ' the application settings is used.
        If DisplayScaleFilter <> "notDefined" Then
          KernelGeomAnno.ScalesToShow = DisplayScaleFilter
        Else
          KernelGeomAnno.ScalesToShow = My.Settings.OOCScalesToShowDefault
        End If


        If KernelGeomAnno IsNot Nothing Then
          If KernelGeomAnno.setOOCGeomInfo_OOCInfoAll(TrAct) Then
            OOCAnnotation_BlockCreate = KernelGeomAnno
          End If
        End If

      Catch ex As Exception
        Debug.Print(ex.Message)
      End Try

    End If
  End Function
  ''' <summary>
  ''' Lets the user pick annotation blocks and choose a scale filter. The matching ids become the
  ''' editor's implied selection and are passed to pNEW_SelectionChanged. Errors are reported
  ''' through the messaging tool, and the Finally block always disposes any transaction and restores
  ''' the command prompt.
  ''' </summary>
  Public Sub OOCAnnotation_Select()
    Dim pAcTrans As Transaction = Nothing
    Try
      Dim ConnDoc As OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc
      Dim SelSet As SelectionSet
      SelSet = TORTERIOAcConnTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, OOCAnnotation_BlockName, "*", True, False, "Annotations selektieren: ")
      If SelSet IsNot Nothing Then
        If SelSet.GetObjectIds.Length > 0 Then
          Dim strScaleFilter As String = ""
          Dim intScaleFilterNum As Integer = -1
          TORTERIOAcConnConn.AcSetFocus()
          Dim PRes = AcadDoc.Editor.GetKeywords("Keine Maßstabsfilterung, Ohne Maßstabszuweisung, Numerisch (alle Elemente, die in numerisch angegebenem Maßstab aktiv sind, z.B. 5000)", {"Keine", "Ohne", "Numerisch"})
          If PRes.Status = PromptStatus.OK OrElse PRes.Status = PromptStatus.Keyword Then
            ' Only the first letter of the keyword decides: K gives 0, O gives -99, and N asks for
            ' an integer.
            Select Case Left(PRes.StringResult.ToUpper, 1)
              Case "K"
                intScaleFilterNum = 0
              Case "O"
                intScaleFilterNum = -99
              Case "N"
                Dim Pint As PromptIntegerResult
                Pint = AcadDoc.Editor.GetInteger("Maßstab: ")
                ' If the integer prompt or the keyword prompt is cancelled, the value stays -1.
                ' That matches no filter branch, so every picked id is kept.
                If Pint.Status = PromptStatus.OK Then
                  intScaleFilterNum = Pint.Value
                End If
            End Select
          End If
          ' Starts as an empty array with upper bound -1 and grows by one slot for each match.
          Dim IDsFiltered(-1) As ObjectId
          If strScaleFilter.Trim.Length > 0 Then
            'Trans
            pAcTrans = AcadDocDB_TransActionAdd(False)

          End If
          For Each ID As ObjectId In SelSet.GetObjectIds
            Dim bFilterMatch As Boolean = True
            If strScaleFilter.Length > 0 Then
              bFilterMatch = False
              Dim curGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ID, pAcTrans)
              If curGeomInfo IsNot Nothing Then
                If curGeomInfo.ScalesToShow = strScaleFilter Then bFilterMatch = True
              End If
            ElseIf intScaleFilterNum > 0 Then
              bFilterMatch = False
              Dim curGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ID, pAcTrans)
              If curGeomInfo IsNot Nothing AndAlso curGeomInfo.getShowByScale(intScaleFilterNum) Then bFilterMatch = True
            ElseIf intScaleFilterNum = -99 Then
              bFilterMatch = False
              Dim curGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ID, pAcTrans)
              If curGeomInfo IsNot Nothing AndAlso curGeomInfo.getShowByScale(intScaleFilterNum) Then bFilterMatch = True
            End If
            If bFilterMatch Then
              ReDim Preserve IDsFiltered(IDsFiltered.GetUpperBound(0) + 1)
              IDsFiltered(IDsFiltered.GetUpperBound(0)) = ID
            End If
          Next
          If pAcTrans IsNot Nothing Then
            Me.AcadDocDB_TransActionStop(pAcTrans, False, False)
          End If

          'SelectionSet erzeugen
          If IDsFiltered.GetUpperBound(0) >= 0 Then
            AcadDoc.Editor.SetImpliedSelection(IDsFiltered)
            pNEW_SelectionChanged(IDsFiltered)
          End If
        End If
      End If
    Catch exc As Exception
      TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Beschriftungen/Annotations selektieren", exc, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
    Finally
      If pAcTrans IsNot Nothing Then
        pAcTrans.Dispose()
        pAcTrans = Nothing
      End If
      TORTERIOAcConnConn.AcSendCommandPrompt()
    End Try
  End Sub

#End Region


#Region "GIS-Insel/entwidmen"


  ''' <summary>
  ''' Loops over point picks until a pick fails, such as on cancel. Each hit on a polygon theme with
  ''' a DefaultObject is either assigned to that object (createIsland) or re-sent to the kernel with
  ''' it. On Error Resume Next means a failing statement is skipped and the loop continues.
  ''' </summary>
  Public Sub OOCGisIsland(ByVal createIsland As Boolean)
    On Error Resume Next

    Dim entCount As Integer = 0
    Dim bAbort As Boolean = False
    While Not bAbort
      Dim PntWcs As Point3d
      Dim bPicked As Boolean = False
      Dim pnt3d As Point3d
      TORTERIOAcadConn.TORTERIOAcTools.getPoint(AcadDocED, "Element für 'Insel/entwidmen' zeigen: ", pnt3d, bPicked, 588, False)
      If bPicked Then
        PntWcs = TORTERIOAcadConn.TORTERIOAcTools.getWcsPoint(AcadDoc, pnt3d)
        Dim nOOCKernelGeom As OOCKernel.OOCGeom.OOCGeomBase = Nothing
        Dim oSelectedTheme As LstItemTheme = Nothing
        If Me.OOCSelectTheme_byPoint(PntWcs, "Kein Objekt für 'Insel/entwidmen' an angegebener Position vorhanden", nOOCKernelGeom, oSelectedTheme) Then


          ' Only themes loaded into pOOCConfigData.OOCThemeColl, keyed by theme ID, are processed.
          ' Other hits are ignored without a message.
          If pOOCConfigData.OOCThemeColl.Contains(oSelectedTheme.ID) Then
            Dim nOOCConfTheme As OOCConfig.OOCConfigData.OOCTheme = CType(pOOCConfigData.OOCThemeColl(oSelectedTheme.ID), OOCConfig.OOCConfigData.OOCTheme)
            If nOOCConfTheme IsNot Nothing Then
              If nOOCConfTheme.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Polygon Then 'OOC-Fläche
                If nOOCConfTheme.DefaultObject IsNot Nothing Then
                  If createIsland Then
                    Me.OOCModify_Assign(nOOCConfTheme.DefaultObject, OOCActionType.AssignCAD, 0, 0)
                  Else
                    ' The kernel geometry's ExternalID is turned back into a hex handle to find
                    ' the CAD object.
                    Me.OOCGeomToKernel_SingleGeomObject(TORTERIOAcConnTools.getObjectIDByHandle(pAcadDocDB, Hex(nOOCKernelGeom.ExternalID)), False, nOOCConfTheme.DefaultObject, False)
                  End If
                Else
                  TORTERIOTools.TORTERIOMessaging.MessageAdd2("Für den gezeigten Typ ('" & oSelectedTheme.Name & "') gibt es keine Inseldefinition")

                End If
              Else
                If nOOCConfTheme IsNot Nothing Then
                  TORTERIOTools.TORTERIOMessaging.MessageAdd2("gezeigtes Element ist keine OOC-Fläche")
                End If
              End If
            Else
              'Thema ist bekannt, aber nicht als gepuffertes OOC-Thema geladen
            End If
          Else

          End If
        End If
        ' Cleared after every pick so the next iteration cannot reuse the previous geometry or
        ' theme.
        oSelectedTheme = Nothing
        nOOCKernelGeom = Nothing
      Else
        bAbort = True
      End If
    End While

    On Error GoTo 0
  End Sub

#End Region

#Region "GIS-Connect-Tools"


  ''' <summary>
  ''' Finds kernel geometries under the point. With one hit it is returned directly; with several,
  ''' the user chooses a theme from a popup. It returns True only when both a theme and a geometry
  ''' are set, and otherwise shows MsgFailed if that text is not empty.
  ''' </summary>
  Private Function OOCSelectTheme_byPoint(Pnt As Point3d, MsgFailed As String, ByRef KernelGisGeom As OOCKernel.OOCGeom.OOCGeomBase, ByRef ThemeItem As LstItemTheme) As Boolean
    On Error Resume Next
    Dim bSuccess As Boolean = False
    Dim KernelGeoms As OOCKernel.TORTERIOArray
    KernelGeoms = Kernel_GetElementsByPoint(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, 0, 0))
    If KernelGeoms IsNot Nothing AndAlso KernelGeoms.Count > 0 Then
      Dim ThemeColl As Collection
      ' Themes are deduplicated by ID before the popup, so three hits from two themes show two
      ' entries.
      If KernelGeoms.Count > 1 Then
        ThemeColl = New Collection
        For Each geom As OOCKernel.OOCGeom.OOCGeomBase In KernelGeoms
          Dim curTheme As LstItemTheme = New LstItemTheme(geom.Theme.ID.ToString, geom.Theme.Name, geom.Theme.Description)

          If Not ThemeColl.Contains(curTheme.ID) Then
            ThemeColl.Add(curTheme, curTheme.ID)
          Else
            'Objekt nicht auswählen
          End If
        Next

        ' The popup opens at the current screen mouse position, not at the picked drawing point.
        Dim pPnt As System.Drawing.Point = System.Windows.Forms.Control.MousePosition

        Dim ThemePopup As New F_ThemePopup
        ThemePopup.myShow(ThemeColl, pPnt.X, pPnt.Y)
        ThemeItem = ThemePopup.ThemeSelected
        ThemePopup.Dispose()
        ThemePopup = Nothing
        If ThemeItem IsNot Nothing Then

          For Each Geom As OOCKernel.OOCGeom.OOCGeomBase In KernelGeoms
            ' The geometry is matched by theme name, and the first hit with that name wins.
            If ThemeItem.Name = Geom.Theme.Name Then
              KernelGisGeom = Geom
              Exit For
            End If
          Next

        End If
        If ThemeItem IsNot Nothing AndAlso KernelGisGeom IsNot Nothing Then
          bSuccess = True

        End If
      ElseIf KernelGeoms.Count = 1 Then
        ' Clearing Err here means the later Err.Number check reflects only the cast and the
        ' LstItemTheme construction below.
        Err.Clear()
        KernelGisGeom = CType(KernelGeoms(0), OOCKernel.OOCGeom.OOCGeomBase)
        ThemeItem = New LstItemTheme(KernelGisGeom.Theme.ID.ToString, KernelGisGeom.Theme.Name, KernelGisGeom.Theme.Description)

        If Err.Number = 0 Then

          bSuccess = True

        End If
      End If


    End If

    If bSuccess = False Then
      If MsgFailed.Length > 0 Then TORTERIOAcConnConn.AcSendMessage(MsgFailed)
    End If
    OOCSelectTheme_byPoint = bSuccess
    On Error GoTo 0
  End Function

  ''' <summary>
  ''' Asks for a point using the given snap mode, converts it to WCS and delegates to the point
  ''' overload. Without a pick, the result stays the default ObjectId.
  ''' </summary>
  Private Function OOCSelectGeom_byTheme(ByRef Editor As Editor, ByVal OOCTheme As OOCConfig.OOCConfigData.OOCTheme, ByVal MsgText As String, ByVal HighLight As Boolean, Optional ByVal SnapMode As Integer = 0) As ObjectId
    On Error Resume Next
    Dim Pnt As Point3d
    Dim bPicked As Boolean = False
    TORTERIOAcConnTools.getPoint(Editor, MsgText, Pnt, bPicked, SnapMode)
    If bPicked Then OOCSelectGeom_byTheme = OOCSelectGeom_byTheme(Editor, OOCTheme, MsgText, HighLight, TORTERIOAcadConn.TORTERIOAcTools.getWcsPoint(AcadDoc, Pnt))
    On Error GoTo 0
  End Function

  ''' <summary>
  ''' Queries the kernel only within the given theme and returns the ObjectId of the first hit's
  ''' ExternalID. If nothing is hit, it sends "Kein Objekt selektiert" and the result stays the
  ''' default ObjectId.
  ''' </summary>
  Private Function OOCSelectGeom_byTheme(ByRef Editor As Editor, ByVal OOCTheme As OOCConfig.OOCConfigData.OOCTheme, ByVal MsgText As String, ByVal HighLight As Boolean, ByVal Pnt As Point3d) As ObjectId
    On Error Resume Next

    Dim KernelPnt As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z)
    Dim Geoms As OOCKernel.TORTERIOArray = Kernel_GetElementsByPoint(OOCTheme.ID, KernelPnt)
    If Geoms IsNot Nothing AndAlso Geoms.Count > 0 Then
      OOCSelectGeom_byTheme = TORTERIOAcConnTools.getObjectIDByHandle(pAcadDocDB, CType(Geoms(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID)
      ' Highlighting uses its own transaction, which is opened and stopped around the entity
      ' lookup.
      Dim pAcTransAlt = AcadDocDB_TransActionAdd(True)
      Dim ent As Entity = TORTERIOAcConnTools.getObjectByHandle(pAcTransAlt, pAcadDocDB, CType(Geoms(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID)
      If HighLight Then TORTERIOAcConnTools.setObjectHighlight(ent)
      AcadDocDB_TransActionStop(pAcTransAlt, False, False)

    Else
      TORTERIOAcConnConn.AcSendMessage("Kein Objekt selektiert")
    End If


    On Error GoTo 0
  End Function

#End Region

End Class
End Namespace
