' Two interactive commands write attributes on polygon areas of a target theme according to the
' base-theme area that contains an interior point of each target area. Each command prompts for
' themes through getThemeFromInput and collects drawing objects by extended-data application name.
' For each qualifying target area, it asks the kernel for a point inside the polygon and then for
' the base-theme elements at that point. Changed areas are gathered and handed to
' OOCGeomInfo.AttChangedMultiple in one call after the loop. The document's AcadEventsActive flag
' is switched off for the whole run and restored in Finally; getActiveScales separately gathers
' the distinct draw scales of active display representations.
Option Explicit On

Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.Runtime
Imports Teigha.Bim

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Partial Public Class OOCDocCommands


    ''' <summary>
    ''' Walks the drawing's display-representation collection and keeps each DrawScale whose entry
    ''' has Active = 1, skipping duplicates. For example, active scales 500, 1000 and 500 give [500,
    ''' 1000]. With no active entries, the result is an empty list, never Nothing.
    ''' </summary>
    Private Shared Function getActiveScales(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc) As List(Of Double)

        Dim activeScales As New List(Of Double)

        For Each item1 As OOCAcad.LstItemDispRep In KernelConnDoc.OOCDrawingInfo.OOCDispRepColl
            If item1.Active = 1 AndAlso Not activeScales.Contains(item1.DrawScale) Then
                activeScales.Add(item1.DrawScale)
            End If
        Next

        Return activeScales

    End Function

    ''' <summary>
    ''' Copies the value of attribute fromKey from the single base-theme area under each target area
    ''' into attribute toKey of that target area. It runs prompts in a fixed order (base theme, base
    ''' key, target theme, target key), and the first failed step skips all later ones through isOK.
    ''' </summary>
    Public Shared Sub CopyAttBetweenThemes()

        Dim AcadDoc As Document = Nothing
        Dim acDocLock As DocumentLock = Nothing
        Dim AcadTRA As Transaction = Nothing
        Dim isAcadEventsActive As Boolean

        Try
            ' The current flag is saved before it is switched off, so Finally restores whatever
            ' state the caller had rather than forcing events back on.
            isAcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            AcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

            Dim pFromTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
            Dim pToTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
            Dim fromKey As String = ""
            Dim toKey As String = ""

            Dim isOK As Boolean = True

            If isOK Then
                ' Only polygon themes are accepted, because the point-in-polygon lookup below
                ' needs areas on both sides.
                pFromTheme = getThemeFromInput(AcadDoc, KernelConnDoc, "ThemeID des Basisthemas (z.B.: ThemeID des KG-Flaechenthemas): ")
                If pFromTheme Is Nothing Then
                    TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    isOK = False
                ElseIf pFromTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Polygon Then
                    TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    isOK = False
                End If
            End If

            If isOK Then
                Dim pRes1 As PromptResult = AcadDoc.Editor.GetString("Attributsbezeichnung des Basisthemes (KGNummer): ")
                ' Blank or cancelled input leaves fromKey empty, which stops the command without a
                ' message.
                If pRes1.Status = PromptStatus.OK AndAlso pRes1.StringResult.Trim.Length > 0 Then
                    fromKey = pRes1.StringResult.Trim
                End If
                If fromKey.Length = 0 Then
                    isOK = False
                End If
            End If

            If isOK Then
                pToTheme = getThemeFromInput(AcadDoc, KernelConnDoc, "OOCThemeID des Zielthemas (z.B.: ThemeID von Flwi): ")
                If pToTheme Is Nothing Then
                    TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    isOK = False
                ElseIf pToTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Polygon Then
                    TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    isOK = False
                End If
            End If

            If isOK Then
                Dim pRes2 As PromptResult = AcadDoc.Editor.GetString("Attributsbezeichnung des Zielthemas (KGNummer): ")
                If pRes2.Status = PromptStatus.OK AndAlso pRes2.StringResult.Trim.Length > 0 Then
                    toKey = pRes2.StringResult.Trim
                End If
                If toKey.Length = 0 Then
                    isOK = False
                End If
            End If

            If isOK Then

                Dim fromAreaColl As New Collection
                Dim toAreaColl As New Collection
                Dim pGeomInfo As OOCGeomInfo
                Dim pAObjectID As ObjectId

                Dim pEd As Editor = AcadDoc.Editor
                ' Object IDs are gathered with the "ISHXOOC_GIS*" pattern as the application-name
                ' filter. An empty or Nothing result goes to the "no objects" message at the end.
                Dim objIDs As ObjectIdCollection = getSelectionObjIDs_ByEEDAppName(pEd, "ISHXOOC_GIS*")

                If objIDs IsNot Nothing AndAlso objIDs.Count > 0 Then
                    For Each pAObjectID In objIDs
                        ' Invalid or erased IDs are skipped before any geometry lookup is
                        ' attempted.
                        If pAObjectID.IsValid AndAlso Not pAObjectID.IsErased Then
                            Try
                                ' AcadTRA is passed as it stands, and any exception for a single
                                ' object is swallowed so that the remaining objects are still
                                ' sorted into the two collections.
                                pGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, pAObjectID, AcadTRA)
                                If pGeomInfo IsNot Nothing AndAlso pGeomInfo.IsGisGeom Then
                                    ' The base theme is tested first. If the same theme is given
                                    ' for both, every area lands in fromAreaColl, toAreaColl stays
                                    ' empty, and the command reports that no target objects were
                                    ' found.
                                    If pGeomInfo.OOCThemeID = pFromTheme.ID Then
                                        fromAreaColl.Add(pGeomInfo)
                                    ElseIf pGeomInfo.OOCThemeID = pToTheme.ID Then
                                        toAreaColl.Add(pGeomInfo)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next

                    ' Copying needs at least one area on each side. If either collection is empty,
                    ' only a message is sent.
                    If fromAreaColl.Count > 0 AndAlso toAreaColl.Count > 0 Then

                        Dim changedColl As New Collection

                        Dim toGeomInfo As OOCGeomInfo
                        For Each toGeomInfo In toAreaColl
                            ' Attribute keys are stored with the "TORTERIOKey_" prefix. Target
                            ' areas without the toKey attribute are left untouched.
                            If toGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & toKey) Then
                                ' At least three vertices are needed to form an area. A two-vertex
                                ' target is only reported to the debug output and left unchanged.
                                If toGeomInfo.KernelPointColl.Count > 2 Then

                                    ' The interior point is taken from the target's own vertices,
                                    ' and the base theme is then queried at that point. The base
                                    ' areas therefore do not need to be in the selection, because
                                    ' the kernel is asked directly.
                                    Dim pOOCGeomBaseXYZR As OOCGeomBaseXYZR = KernelConnDoc.OOCKernel.GetPointInPolygon(toGeomInfo.KernelPointColl)
                                    Dim hitAreas As TORTERIOArray = KernelConnDoc.OOCKernel.GetElementsByPoint(pFromTheme.ID, pOOCGeomBaseXYZR)

                                    ' The value is copied only when exactly one base area is hit.
                                    ' With no hit, or with overlapping base areas, the target
                                    ' keeps its current value and is not reported as changed.
                                    If hitAreas IsNot Nothing AndAlso hitAreas.Count = 1 Then
                                        Dim pOOCGeomPoly As OOCGeomPoly = hitAreas.Item(0)
                                        If pOOCGeomPoly.Attributes.Contains("TORTERIOKey_" & fromKey) Then
                                            ' The whole attribute value is assigned unchanged from
                                            ' base to target. An exception here is caught only by
                                            ' the outer handler, which stops the rest of the loop.
                                            CType(toGeomInfo.OOCAttributes("TORTERIOKey_" & toKey), TORTERIOAttribute).Value = CType(pOOCGeomPoly.Attributes("TORTERIOKey_" & fromKey), TORTERIOAttribute).Value
                                            changedColl.Add(toGeomInfo)
                                        End If
                                    End If

                                Else
                                    Debug.Print("zu wenige vertizes fuer Polylinie")
                                End If

                            End If
                        Next

                        If changedColl.Count > 0 Then
                            ' Every changed area is passed in a single call once the loop has
                            ' finished, rather than one call per area.
                            OOCGeomInfo.AttChangedMultiple(changedColl, True)
                        End If

                    Else
                        ' This branch is reached only when at least one collection is empty. The
                        ' base theme is checked first, so if both are empty only the base-theme
                        ' message appears.
                        If fromAreaColl.Count = 0 Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine OOC-Objekte in Basisthema gefunden", True, False)
                        ElseIf toAreaColl.Count = 0 Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine OOC-Objekte in Zielthema gefunden", True, False)
                        End If
                    End If

                Else
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine OOC-Objekte gefunden", True, False)
                End If
            End If

        Catch ex As Exception
            ' Any unexpected failure outside the per-object handlers ends the command with this
            ' message. Finally still runs in that case.
            TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei AttributsFuellung", ex)

        Finally

            ' The transaction and document lock are disposed only if they were set, and each is
            ' then cleared.
            If AcadTRA IsNot Nothing Then
                AcadTRA.Dispose()
                AcadTRA = Nothing
            End If

            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If

            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = isAcadEventsActive

        End Try

    End Sub

    ''' <summary>
    ''' Sets "NutzungsUeberschreibung" on every selected target-theme area to "Ja" when the base
    ''' area under it is a regular object. Otherwise the attribute is cleared to an empty string.
    ''' </summary>
    Public Shared Sub CopyAttBetweenThemes2()

        Dim AcadDoc As Document = Nothing
        Dim acDocLock As DocumentLock = Nothing
        Dim AcadTRA As Transaction = Nothing
        Dim isAcadEventsActive As Boolean

        Try
            isAcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            AcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive

            Dim pFromTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
            ' This stays -1 unless the base theme passes every check, and then it holds the
            ' theme's default object VID used for the comparison below.
            Dim fromObjVID As Integer = -1
            Dim pToTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
            ' The attribute written on the target areas.
            Dim toKey As String = "NutzungsUeberschreibung"
            Dim NewValue As String = "Ja"


            Dim isOK As Boolean = True

            If isOK Then
                pFromTheme = getThemeFromInput(AcadDoc, KernelConnDoc, "ThemeID des Basisthemas angeben (z.B.: Nutzung)")
                If pFromTheme Is Nothing Then
                    TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    isOK = False
                ElseIf pFromTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Polygon Then
                    TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    isOK = False
                ElseIf pFromTheme.DefaultObjectVID <= 0 Then
                    TORTERIOMessaging.MessageAdd2("Thema hat keine 'Insel/Entwidmet'-Definition")
                    isOK = False
                Else
                    fromObjVID = pFromTheme.DefaultObjectVID
                End If
            End If

            If isOK Then
                pToTheme = getThemeFromInput(AcadDoc, KernelConnDoc, "ThemeID des Zielthemas angeben (z.B.: Flwi-Widmung)")
                If pToTheme Is Nothing Then
                    TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    isOK = False
                ElseIf pToTheme.DefThemeTypeVID <> TORTERIOTypeDescVIDBase.DefThemeType.Polygon Then
                    TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    isOK = False
                End If
            End If


            If isOK Then
                Dim pEd As Editor = AcadDoc.Editor
                Dim objIDs As ObjectIdCollection = getSelectionObjIDs_ByEEDAppName(pEd, "ISHXOOC_GIS*")

                If objIDs IsNot Nothing AndAlso objIDs.Count > 0 Then
                    Dim changedColl As New Collection
                    Dim pAObjectID As ObjectId
                    For Each pAObjectID In objIDs
                        If pAObjectID.IsValid AndAlso Not pAObjectID.IsErased Then
                            Try
                                Dim pGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, pAObjectID, AcadTRA)
                                ' Only areas of the target theme are processed. Base-theme areas
                                ' in the selection are ignored here because the base theme is
                                ' looked up at each interior point instead.
                                If pGeomInfo IsNot Nothing AndAlso pGeomInfo.IsGisGeom = True AndAlso pGeomInfo.OOCThemeID = pToTheme.ID Then
                                    Dim pOOCGeomBaseXYZR As OOCGeomBaseXYZR = KernelConnDoc.OOCKernel.GetPointInPolygon(pGeomInfo.KernelPointColl)
                                    If pOOCGeomBaseXYZR IsNot Nothing Then
                                        ' The empty string is the default result, so a target with
                                        ' no base area under it, or with several, has its value
                                        ' cleared.
                                        Dim NewStringValue As String = ""        'lösche Wert
                                        Dim hitAreas As TORTERIOArray = KernelConnDoc.OOCKernel.GetElementsByPoint(pFromTheme.ID, pOOCGeomBaseXYZR)
                                        If hitAreas IsNot Nothing AndAlso hitAreas.Count = 1 Then
                                            Dim pOOCGeomPoly As OOCGeomPoly = hitAreas.Item(0)
                                            ' For example, with DefaultObjectVID 5, a hit whose
                                            ' OOCObjectID is 7 gives "Ja", while a hit with 5
                                            ' leaves "". The hit must carry
                                            ' "TORTERIOKey_OOCObjectID"; any exception skips only
                                            ' this target through the surrounding Catch.
                                            If CInt(CType(pOOCGeomPoly.Attributes("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value) <> fromObjVID Then
                                                NewStringValue = NewValue
                                            End If
                                        Else
                                            ' Overlapping base areas are reported with the point
                                            ' rounded to two decimals, for example "Mehrere
                                            ' Objekte in SourceTheme bei Punkt 12.35/7.10". The
                                            ' target is still cleared.
                                            If hitAreas IsNot Nothing AndAlso hitAreas.Count > 1 Then
                                                TORTERIOMessaging.MessageAdd2("Mehrere Objekte in SourceTheme bei Punkt " & Format(pOOCGeomBaseXYZR.X, "0.00") & "/" & Format(pOOCGeomBaseXYZR.Y, "0.00"))
                                            End If
                                        End If
                                        ' A target is added to changedColl only when its value
                                        ' actually differs. Running the command again with the
                                        ' same data therefore produces no changes.
                                        If CType(pGeomInfo.OOCAttributes("TORTERIOKey_" & toKey), TORTERIOAttribute).Value.ToString <> NewStringValue Then
                                            CType(pGeomInfo.OOCAttributes("TORTERIOKey_" & toKey), TORTERIOAttribute).Value = NewStringValue
                                            changedColl.Add(pGeomInfo)
                                        End If
                                    Else
                                        ' When the kernel finds no interior point, the target
                                        ' keeps its current value and the only output is a debug
                                        ' line.
                                        Debug.Print("VertexFehler, Polygon-Innenpunkt nicht auffindbar")
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    ' As in the first command, all changes are committed through one call after
                    ' the loop.
                    If changedColl.Count > 0 Then
                        OOCGeomInfo.AttChangedMultiple(changedColl, True)
                    End If
                End If
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei AttributsFuellung", ex)
        Finally

            If AcadTRA IsNot Nothing Then
                AcadTRA.Dispose()
                AcadTRA = Nothing
            End If

            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If

            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = isAcadEventsActive

        End Try

    End Sub
    ''' <summary>
    ''' Prompts for a theme ID and returns the matching theme, or Nothing. Nothing is returned on
    ''' cancel, on input not starting with a positive number, on an unknown key, and on any
    ''' exception.
    ''' </summary>
    Private Shared Function getThemeFromInput(ByRef AcadDoc As Document, ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByVal MsgTxt As String) As OOCConfig.OOCConfigData.OOCTheme
        Dim foundTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
        Try
            Dim pRes As PromptResult = AcadDoc.Editor.GetString(MsgTxt)
            ' Val turns the text into a number first, so "12" passes this test while "abc", "0"
            ' and "-3" fail. The collection is then searched by the raw entered text as its key,
            ' not by the number.
            If pRes.Status = PromptStatus.OK AndAlso Val(pRes.StringResult) > 0 _
                    AndAlso KernelConnDoc.pOOCConfigData.OOCThemeColl.Contains(pRes.StringResult) Then
                Dim theme As OOCConfig.OOCConfigData.OOCTheme = CType(KernelConnDoc.pOOCConfigData.OOCThemeColl.Item(pRes.StringResult), OOCConfig.OOCConfigData.OOCTheme)
                ' A stored Nothing entry is treated the same as a missing key, so callers only
                ' need to check the return value for Nothing.
                If theme IsNot Nothing Then
                    foundTheme = theme
                End If
            End If
        Catch ex As Exception

        End Try
        Return foundTheme
    End Function

End Class
