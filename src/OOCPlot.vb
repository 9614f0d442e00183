' Turns sheet blocks in a BricsCAD drawing into raster plots and into paper-space layouts.
' OOCMblPlotInfo.getMblInfo reads a sheet block reference's attributes and scaled extents.
' PrintFile plots that extents window through the shared named plot configuration and writes a
' matching .tfw world file. createLayout builds a layout from a template, centres and outlines its
' viewports and fills OOCAUTO= attributes through createLayout_calcAttValue. PrintPrepare
' separately synchronises .pc3/.pmp printer description files between the host's printer
' configuration folder and a folder under the application settings path, and layers listed in a
' sheet's LayerNoPlot are made non-plottable only while a plot runs.
Option Explicit On
Option Strict Off

Imports System.Windows.Forms

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors

Imports Bricscad.ApplicationServices

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcLayout
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCAcad

Public Class OOCPlot

	''' <summary>
	''' Plot configuration held only while PrintFile runs: PrintFile fetches it or adds it under
	''' pPlotConfigName, and sets it back to Nothing before returning.
	''' </summary>
	Private Shared pPlotConfig As BricscadDb.AcadPlotConfiguration = Nothing
	''' <summary>
	''' Name of the plot configuration that PrintFile looks up in the document and adds when
	''' missing; every plot reuses and overwrites this one entry.
	''' </summary>
	Private Shared pPlotConfigName As String = "OOCPlot"

	''' <summary>
	''' Synchronises each .pc3 in the settings folder with the same-named .pc3 in the host's
	''' PrinterConfigPath, together with the .pmp of the same base name in its 'PMP Files'
	''' subfolder. Whichever .pc3 has the later LastWriteTime is copied over the other, along with
	''' its .pmp; equal times copy nothing. .pc3 files present only in the host folder are left
	''' untouched. Returns False and reports the error if any lookup or copy throws, and copies made
	''' before that point stay in place.
	''' </summary>
	Public Shared Function PrintPrepare(ByRef AcadDoc As Document) As Boolean
		Dim Success As Boolean = True
		Try
			Dim fncCOM As BricscadApp.AcadDocument = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
			Dim acadApp As BricscadApp.AcadApplication = fncCOM.Application
			Dim pc3FileSrc As String = acadApp.Preferences.Files.PrinterConfigPath
			Dim pmpFileSrc As String = acadApp.Preferences.Files.PrinterConfigPath & "\PMP Files"
			Dim pc3PmpFileDst As String = My.Settings.TORTERIOAcadAppsPath & "\TORTERIOOoC\PlotDescriptions"
			Dim pc3FilesSrc As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(pc3FileSrc, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.pc3")
			Dim pc3FilesDst As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(pc3PmpFileDst, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.pc3")
			For Each fileDst As String In pc3FilesDst
				Dim dateDst As DateTime = My.Computer.FileSystem.GetFileInfo(fileDst).LastWriteTime
				' Derives the .pmp name by replacing the last four characters ('.pc3'), e.g.
				' ...\PlotDescriptions\Raster.pc3 becomes ...\PlotDescriptions\Raster.pmp.
				Dim fileDstPmp As String = Left(fileDst, fileDst.Length - 4) & ".pmp"
				Dim procEd_FileDst As Boolean = False
				For Each fileSrc As String In pc3FilesSrc
					' Matches on file name only, ignoring case, by comparing the text after the
					' last backslash of both full paths.
					If fileSrc.ToUpper.Substring(fileSrc.LastIndexOf("\") + 1) = fileDst.ToUpper.Substring(fileDst.LastIndexOf("\") + 1) Then
						' The host-side .pmp path is built from the settings-side file name, so
						' both sides must use the same base name.
						Dim fileSrcPmp As String = pmpFileSrc & "\" & fileDstPmp.Substring(fileDstPmp.LastIndexOf("\") + 1)
						Dim dateSrc As DateTime = My.Computer.FileSystem.GetFileInfo(fileSrc).LastWriteTime
						' Only the .pc3 dates decide the direction. The .pmp files follow without
						' their own dates being compared, and CopyFile throws if the source .pmp
						' does not exist.
						If dateSrc > dateDst Then
							'Src ist neuer als Dst: kopiere Src nach Dst
							My.Computer.FileSystem.CopyFile(fileSrc, fileDst, True)
							My.Computer.FileSystem.CopyFile(fileSrcPmp, fileDstPmp, True)
						ElseIf dateSrc < dateDst Then
							'Dst ist neuer als Src: kopiere Dst nach Src
							My.Computer.FileSystem.CopyFile(fileDst, fileSrc, True)
							My.Computer.FileSystem.CopyFile(fileDstPmp, fileSrcPmp, True)
						Else
							'Beide sind bereits gleich, tue nichts
						End If
						' Marks this settings file as handled so it is not also treated as new
						' below.
						procEd_FileDst = True
						Exit For
					End If
				Next
				If procEd_FileDst = False Then
					'Noch nie kopiert: kopiere Dst nach Src
					Dim fileSrc As String = pc3FileSrc & "\" & fileDst.ToUpper.Substring(fileDst.LastIndexOf("\") + 1)
					Dim fileSrcPmp As String = pmpFileSrc & "\" & fileDstPmp.ToUpper.Substring(fileDstPmp.LastIndexOf("\") + 1)
					My.Computer.FileSystem.CopyFile(fileDst, fileSrc, True)
					My.Computer.FileSystem.CopyFile(fileDstPmp, fileSrcPmp, True)
				End If
			Next
		Catch ex As Exception
			MessageAdd2("Fehler bei Plotvorbereitung", ex, MsgTypes.Err, False, Nothing)
			Success = False
		End Try
		Return Success
	End Function

	''' <summary>
	''' Plots the model-space window MblInfo.ExtMin..ExtMax to PlotFileName through the shared plot
	''' configuration and, on success, writes PlotFileName &amp; '.tfw' via createTfwFile. Returns
	''' True only when PlotToFile succeeded. The viewport target, BACKGROUNDPLOT, QuietErrorMode,
	''' PlotHidden and the temporarily non-plottable layers are put back at the end. Side effect:
	''' MblInfo.ExtMin and ExtMax are trimmed to two elements.
	''' </summary>
	Public Shared Function PrintFile(ByRef AcadDoc As Document, ByVal PlotFileName As String, ByVal MblInfo As OOCMblPlotInfo) As Boolean
		Dim Success As Boolean = False

		Dim fncCOM As BricscadApp.AcadDocument = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)

		' setView keeps its default (0,0,0), so the active viewport target is moved to the origin
		' for the plot and restored from view afterwards.
		Dim setView(2) As Double
		Dim view(2) As Double
		'save the view
		view = fncCOM.ActiveViewport.Target
		'set the view
		fncCOM.ActiveViewport.Target = setView
		' Reassigning ActiveViewport to itself makes the changed Target take effect.
		fncCOM.ActiveViewport = fncCOM.ActiveViewport

		' Item throws when no configuration of that name exists, which is the cue to add one; the
		' True argument to Add makes it a model-space configuration.
		Try
			pPlotConfig = fncCOM.PlotConfigurations.Item(pPlotConfigName)
		Catch ex As Exception
			pPlotConfig = fncCOM.PlotConfigurations.Add(pPlotConfigName, True)
		End Try

		If pPlotConfig IsNot Nothing Then
			Dim strPaperName As String = ""
			Dim i As Integer = 0
			Dim saPaperSizes() As String = pPlotConfig.GetCanonicalMediaNames()
			Try
				pPlotConfig.RefreshPlotDeviceInfo()

				With pPlotConfig
					' Selects the output device by the PC3 file name read from the sheet block.
					.ConfigName = MblInfo.PC3FileName
					'Breite und Höhe des Mappenblattes - für Ausrichtung des Plotformates in X-Richtung wichtig!
					Dim dblLengthOfExtX As Double() = New Double(1) {}
					Dim dblLowerLeftCornerOfExt As Double() = New Double(1) {}
					dblLengthOfExtX(0) = MblInfo.ExtMax(0) - MblInfo.ExtMin(0)
					dblLengthOfExtX(1) = MblInfo.ExtMax(1) - MblInfo.ExtMin(1)

					dblLowerLeftCornerOfExt(0) = MblInfo.ExtMin(0)
					dblLowerLeftCornerOfExt(1) = MblInfo.ExtMin(1)

					' Drops the Z element that getMblInfo fills, so the window corners are
					' two-element arrays. Because MblInfo is a class instance, the caller's object
					' is changed too; ExtMin(0..1) and ExtMax(0..1) stay usable afterwards.
					ReDim Preserve MblInfo.ExtMin(1)
					ReDim Preserve MblInfo.ExtMax(1)

					' The plot window is exactly the sheet extents in model coordinates; with
					' acWindow here and acScaleToFit set later, this window fills the chosen
					' paper.
					pPlotConfig.SetWindowToPlot(MblInfo.ExtMin, MblInfo.ExtMax)

					pPlotConfig.PlotType = BricscadDb.AcPlotType.acWindow
					pPlotConfig.PlotRotation = BricscadDb.AcPlotRotation.ac0degrees


					'Suchen nach Papierformatname (z.B. "AO")
					strPaperName = "" 'Paper-Canonical-Name für plotcfg.CanonicalMediaName
					' Re-read after ConfigName was set, because the available media depend on the
					' chosen device; the list fetched before was for the previous device.
					saPaperSizes = pPlotConfig.GetCanonicalMediaNames()
					' Compares each canonical name's localized display name with PageFormatName,
					' ignoring case. Exit For leaves i at the index of the first match, and that i
					' is used again when the media is assigned.
					For i = saPaperSizes.GetLowerBound(0) To saPaperSizes.GetUpperBound(0)
						If UCase(pPlotConfig.GetLocaleMediaName(saPaperSizes(i))) = UCase(MblInfo.PageFormatName) Then
							strPaperName = saPaperSizes(i)
							Exit For
						End If
					Next
				End With
			Catch ex As Exception
				MessageAdd2("Fehler bei Plot-/Papierformatsdefinition", ex, MsgTypes.Err, False, Nothing)
			End Try

			' An empty strPaperName covers both a missing media match and an exception in the
			' configuration block above.
			If strPaperName.Length > 0 Then

				' BACKGROUNDPLOT is set to 0 so the plot runs in the foreground and the file is
				' complete before the world file is written; the saved value is restored in
				' Finally.
				Dim backgroundPlot As Integer = fncCOM.GetVariable("BACKGROUNDPLOT")
				'disable backgroundplot
				fncCOM.SetVariable("BACKGROUNDPLOT", 0)

				Dim blnOldPlotHidden As Boolean = pPlotConfig.PlotHidden
				Dim blnOldQuietErrors As Boolean = fncCOM.Plot.QuietErrorMode
				Dim objIDColl As ObjectIdCollection = Nothing
				Try
					' saPaperSizes(i) is the same entry that was stored in strPaperName, since the
					' search loop exited at that index.
					pPlotConfig.CanonicalMediaName = saPaperSizes(i)
					pPlotConfig.PlotHidden = False
					pPlotConfig.StandardScale = BricscadDb.AcPlotScale.acScaleToFit
					pPlotConfig.RefreshPlotDeviceInfo()

					' Only the part of CTBFileName that TORTERIO_StringPart returns for the last
					' '\'-separated segment is assigned. A failure to set it is reported, but the
					' plot still goes ahead.
					Dim sCtbDateiName As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(MblInfo.CTBFileName, -1, "\")
					If sCtbDateiName.Trim.Length > 0 Then
						Try
							pPlotConfig.StyleSheet = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(MblInfo.CTBFileName, -1, "\")
						Catch ex As Exception
							MessageAdd2("Fehler bei Plot-/Papierformatsdefinition, CTB-Datei ('" & sCtbDateiName & "') konnte nicht eingestellt werden, Plotergebnis ist moeglicherweise verfaelscht.", ex, MsgTypes.Err, False, Nothing)
						End Try 'Wenn vorhanden...
					End If

					' With QuietErrorMode on, plot errors do not raise dialogs, and a failure
					' shows up as False from PlotToFile.
					fncCOM.Plot.QuietErrorMode = True
					Dim celLayout As BricscadDb.AcadLayout = fncCOM.ModelSpace.Layout
					' Copies the prepared settings into the model-space layout, whose settings
					' PlotToFile then uses.
					celLayout.CopyFrom(pPlotConfig)
					' Must run after the settings are copied and before PlotToFile. The returned
					' IDs are exactly what the Finally block restores, and the collection is empty
					' when LayerNoPlot is empty.
					objIDColl = setLayerToNotPlotable(AcadDoc, MblInfo.LayerNoPlot)
					If fncCOM.Plot.PlotToFile(PlotFileName) Then

						'TIFF-Datei soll um tfw-Datei ergänzt werden
						Success = True

						Dim PaperWidth As Double
						Dim PaperHeight As Double
						' The paper size reported by the configuration becomes the image width and
						' height passed to createTfwFile.
						pPlotConfig.GetPaperSize(PaperWidth, PaperHeight)

						' When the setting is on, 3 is taken off both dimensions before the world
						' file is computed, e.g. 5000 x 4000 becomes 4997 x 3997.
						If My.Settings.OOCMBPlot_TiffErrCorrectionOn Then
							Dim TiffPaperSizeCorrection As Integer = 3
							PaperWidth = PaperWidth - TiffPaperSizeCorrection
							PaperHeight = PaperHeight - TiffPaperSizeCorrection
						End If

						If Success Then createTfwFile(MblInfo, PaperWidth, PaperHeight, PlotFileName)

					Else
						MessageAdd2("Fehler bei Plotausgabe, AutoCAD konnte PlotFile nicht erstellen", Nothing, MsgTypes.Err, False, Nothing)

					End If

				Catch ex As Exception
					MessageAdd2("Fehler bei Plotausgabe", ex, MsgTypes.Err, False, Nothing)
				Finally
					' Restores plottability only for layers this call switched off, then the saved
					' PlotHidden, QuietErrorMode and BACKGROUNDPLOT values, whether or not the
					' plot succeeded.
					If objIDColl IsNot Nothing Then
						setLayerToPlotable(AcadDoc, objIDColl)
					End If
					pPlotConfig.PlotHidden = blnOldPlotHidden
					fncCOM.Plot.QuietErrorMode = blnOldQuietErrors
					fncCOM.SetVariable("BACKGROUNDPLOT", backgroundPlot)
				End Try
			Else
				MessageAdd2("PapierFormatName '" & MblInfo.PageFormatName & "' nicht gefunden", Nothing, MsgTypes.Err, False, Nothing)
			End If
		Else
			MessageAdd2("Fehler bei Ploteinrichtung ('" & pPlotConfigName & "')", Nothing, MsgTypes.Err, False, Nothing)
		End If
		'restore the view
		fncCOM.ActiveViewport.Target = view
		fncCOM.ActiveViewport = fncCOM.ActiveViewport
		pPlotConfig = Nothing
		Return Success
	End Function

	''' <summary>
	''' Builds a layout named SourceLayoutName_MblNr from the sheet's template via
	''' createLayoutFromTemplate. Then, in one transaction, it centres the largest viewport on the
	''' sheet, optionally draws the sheet outline and a solid hatch inside the smallest viewport,
	''' fills OOCAUTO= attributes and commits. Returns False when the document, sheet info or sheet
	''' number is missing, when the template step fails, or when anything throws.
	''' RetRegenWillBeRequired is only passed through to createLayoutFromTemplate.
	''' </summary>
	Public Shared Function createLayout(ByRef KernelConnDoc As OOCKernelConnDoc, ByRef AcadDoc As Document, ByVal MblInfo As OOCMblPlotInfo, ByRef MBLAllColl As Microsoft.VisualBasic.Collection, ByVal OverwriteExisting As Boolean, ByVal UseLocalLayout As Boolean, ByRef RetRegenWillBeRequired As Boolean) As Boolean
		Dim Success As Boolean = False
		If AcadDoc IsNot Nothing AndAlso MblInfo IsNot Nothing AndAlso MblInfo.MblNr.Length > 0 Then

			Dim nLayoutName As String = MblInfo.SourceLayoutName & "_" & MblInfo.MblNr
			' Path and pipe characters become underscores, e.g. SourceLayoutName 'Plan' with
			' MblNrX '12/3' and MblNrY 'A' gives 'Plan_12_3A'.
			If nLayoutName.Contains("/") Then nLayoutName = nLayoutName.Replace("/", "_")
			If nLayoutName.Contains("\") Then nLayoutName = nLayoutName.Replace("\", "_")
			If nLayoutName.Contains("|") Then nLayoutName = nLayoutName.Replace("|", "_")
			If createLayoutFromTemplate(AcadDoc, MblInfo.SourceLayoutDwg, MblInfo.SourceLayoutName, nLayoutName, OverwriteExisting, UseLocalLayout, RetRegenWillBeRequired, False, False) Then

				Dim TrAct As Transaction = Nothing
				Try
					Success = True
					TrAct = AcadDoc.TransactionManager.StartTransaction

					'Jetzt entweder Neuanlage der Layouts oder Wiederverwendung von bestehenden Layouts:
					Dim fncDB As Database = AcadDoc.Database
					Dim fncLay As Layout = getLayout(TrAct, fncDB, nLayoutName, OpenMode.ForRead)
					' If the layout or its block record is not found, Success stays True and
					' nothing is committed.
					If fncLay IsNot Nothing Then
						Dim fncBTREcord As BlockTableRecord = TrAct.GetObject(fncLay.BlockTableRecordId, OpenMode.ForWrite)
						If fncBTREcord IsNot Nothing Then
							Dim tmp_VPBiggest As Viewport = Nothing
							Dim tmp_VPBiggestSize As Double = 0
							Dim tmp_VPSmallest As Viewport = Nothing
							' Start value larger than any expected viewport area, so the first
							' measured viewport becomes the smallest.
							Dim tmp_VPSmallestSize As Double = 99999999999.0
							For Each fncBTRenum As ObjectId In fncBTREcord
								If fncBTRenum.IsValid AndAlso Not fncBTRenum.IsErased Then
									Dim fncDBO As DBObject = TrAct.GetObject(fncBTRenum, OpenMode.ForRead)
									' Exact type comparison, so only objects whose type is
									' Viewport itself are counted.
									If fncDBO.[GetType].Equals(GetType(Viewport)) Then
										' The first viewport found only seeds tmp_VPBiggest. Its
										' area is not measured, so any later viewport with a
										' positive area replaces it, and it never becomes
										' tmp_VPSmallest.
										If tmp_VPBiggest Is Nothing Then
											tmp_VPBiggest = fncDBO
										Else
											Dim tmp_thisVP As Viewport = fncDBO
											Dim tmp_thisVPsize As Double = tmp_thisVP.Width * tmp_thisVP.Height
											If tmp_VPBiggestSize < tmp_thisVPsize Then
												tmp_VPBiggest = tmp_thisVP
												tmp_VPBiggestSize = tmp_thisVPsize
											End If
											If tmp_VPSmallestSize > tmp_thisVPsize Then
												tmp_VPSmallest = tmp_thisVP
												tmp_VPSmallestSize = tmp_thisVPsize
											End If
										End If
									End If
								End If
							Next
							If tmp_VPBiggest IsNot Nothing Then
								'Adjust BIGGEST ViewPort-Center to Plot-Center
								Dim tmp_Biggest As Viewport = TrAct.GetObject(tmp_VPBiggest.ObjectId, OpenMode.ForWrite)
								' Sets the centre to the middle of the sheet in model coordinates,
								' e.g. extents (1000,2000)-(1500,2400) give ViewCenter
								' (1250,2200).
								tmp_Biggest.ViewCenter = New Point2d(((MblInfo.ExtMin(0) + MblInfo.ExtMax(0)) / 2), ((MblInfo.ExtMin(1) + MblInfo.ExtMax(1)) / 2))
							End If

							If My.Settings.OOCMBPlot_DrawPlineInOverview OrElse My.Settings.OOCMBPlot_DrawHatchInOverview Then

								Dim tmp_puOutline As Polyline = Nothing
								Dim tmp_puHatch As Hatch = Nothing

								' The overview outline needs two distinct viewports, with the
								' smallest strictly smaller than the biggest.
								If tmp_VPSmallest IsNot Nothing AndAlso tmp_VPSmallestSize < tmp_VPBiggestSize Then
									Dim tmp_CenterPt As Point3d = tmp_VPSmallest.CenterPoint
									Dim tmp_ViewCent As Point2d = tmp_VPSmallest.ViewCenter
									Dim tmp_wScale As Double = tmp_VPSmallest.CustomScale
									' Width/height ratio of the biggest viewport. Multiplied by
									' its ViewHeight it gives the model width shown, so
									' tmp_ViewMin and tmp_ViewMax are the model-space corners
									' visible in that viewport.
									Dim tmp_ViewDim As Double = tmp_VPBiggest.Width / tmp_VPBiggest.Height
									Dim tmp_ViewMin As Point2d = New Point2d(tmp_VPBiggest.ViewCenter.X - tmp_VPBiggest.ViewHeight * tmp_ViewDim / 2, tmp_VPBiggest.ViewCenter.Y - tmp_VPBiggest.ViewHeight / 2)
									Dim tmp_ViewMax As Point2d = New Point2d(tmp_VPBiggest.ViewCenter.X + tmp_VPBiggest.ViewHeight * tmp_ViewDim / 2, tmp_VPBiggest.ViewCenter.Y + tmp_VPBiggest.ViewHeight / 2)
									Dim tmp_Min As Object = Nothing
									Dim tmp_Max As Object = Nothing
									' Paper-space bounding box of the smallest viewport, read
									' through its COM object; the outline corners are clamped into
									' it below.
									CType(tmp_VPSmallest.AcadObject, BricscadDb.AcadEntity).GetBoundingBox(tmp_Min, tmp_Max)
									Dim tmp_BlMin As Point2d = New Point2d(CType(tmp_Min, Double())(0), CType(tmp_Min, Double())(1))
									Dim tmp_BlMax As Point2d = New Point2d(CType(tmp_Max, Double())(0), CType(tmp_Max, Double())(1))

									tmp_puOutline = New Polyline

									' Maps model points into the smallest viewport's paper space
									' as (model - ViewCenter) * CustomScale + CenterPoint. E.g.
									' ViewCenter (1000,2000), CustomScale 0.01 and CenterPoint
									' (100,50) map model (900,1900) to (99,49). C1 to C4 run
									' lower-left, lower-right, upper-right, upper-left.
									Dim tmp_C1 As Point2d = New Point2d(((-tmp_ViewCent.X + tmp_ViewMin.X) * tmp_wScale) + tmp_CenterPt.X, ((-tmp_ViewCent.Y + tmp_ViewMin.Y) * tmp_wScale) + tmp_CenterPt.Y)
									Dim tmp_C2 As Point2d = New Point2d(((-tmp_ViewCent.X + tmp_ViewMax.X) * tmp_wScale) + tmp_CenterPt.X, ((-tmp_ViewCent.Y + tmp_ViewMin.Y) * tmp_wScale) + tmp_CenterPt.Y)
									Dim tmp_C3 As Point2d = New Point2d(((-tmp_ViewCent.X + tmp_ViewMax.X) * tmp_wScale) + tmp_CenterPt.X, ((-tmp_ViewCent.Y + tmp_ViewMax.Y) * tmp_wScale) + tmp_CenterPt.Y)
									Dim tmp_C4 As Point2d = New Point2d(((-tmp_ViewCent.X + tmp_ViewMin.X) * tmp_wScale) + tmp_CenterPt.X, ((-tmp_ViewCent.Y + tmp_ViewMax.Y) * tmp_wScale) + tmp_CenterPt.Y)

									' Clamps each corner into the smallest viewport's bounding box
									' so the outline never extends past that viewport's frame.
									If tmp_C1.X < tmp_BlMin.X Then tmp_C1 = New Point2d(tmp_BlMin.X, tmp_C1.Y)
									If tmp_C1.Y < tmp_BlMin.Y Then tmp_C1 = New Point2d(tmp_C1.X, tmp_BlMin.Y)
									If tmp_C1.X > tmp_BlMax.X Then tmp_C1 = New Point2d(tmp_BlMax.X, tmp_C1.Y)
									If tmp_C1.Y > tmp_BlMax.Y Then tmp_C1 = New Point2d(tmp_C1.X, tmp_BlMax.Y)
									If tmp_C2.X < tmp_BlMin.X Then tmp_C2 = New Point2d(tmp_BlMin.X, tmp_C2.Y)
									If tmp_C2.Y < tmp_BlMin.Y Then tmp_C2 = New Point2d(tmp_C2.X, tmp_BlMin.Y)
									If tmp_C2.X > tmp_BlMax.X Then tmp_C2 = New Point2d(tmp_BlMax.X, tmp_C2.Y)
									If tmp_C2.Y > tmp_BlMax.Y Then tmp_C2 = New Point2d(tmp_C2.X, tmp_BlMax.Y)
									If tmp_C3.X < tmp_BlMin.X Then tmp_C3 = New Point2d(tmp_BlMin.X, tmp_C3.Y)
									If tmp_C3.Y < tmp_BlMin.Y Then tmp_C3 = New Point2d(tmp_C3.X, tmp_BlMin.Y)
									If tmp_C3.X > tmp_BlMax.X Then tmp_C3 = New Point2d(tmp_BlMax.X, tmp_C3.Y)
									If tmp_C3.Y > tmp_BlMax.Y Then tmp_C3 = New Point2d(tmp_C3.X, tmp_BlMax.Y)
									If tmp_C4.X < tmp_BlMin.X Then tmp_C4 = New Point2d(tmp_BlMin.X, tmp_C4.Y)
									If tmp_C4.Y < tmp_BlMin.Y Then tmp_C4 = New Point2d(tmp_C4.X, tmp_BlMin.Y)
									If tmp_C4.X > tmp_BlMax.X Then tmp_C4 = New Point2d(tmp_BlMax.X, tmp_C4.Y)
									If tmp_C4.Y > tmp_BlMax.Y Then tmp_C4 = New Point2d(tmp_C4.X, tmp_BlMax.Y)

									'Rechteck ist doch kein Rechteck, wenn man kontrakorrigieren muss...


									tmp_puOutline.AddVertexAt(tmp_puOutline.NumberOfVertices, tmp_C1, 0, 0, 0)
									tmp_puOutline.AddVertexAt(tmp_puOutline.NumberOfVertices, tmp_C2, 0, 0, 0)
									tmp_puOutline.AddVertexAt(tmp_puOutline.NumberOfVertices, tmp_C3, 0, 0, 0)
									tmp_puOutline.AddVertexAt(tmp_puOutline.NumberOfVertices, tmp_C4, 0, 0, 0)
									tmp_puOutline.Closed = True

									'https://www.theswamp.org/index.php?topic=56934.0 - Simplest Hatch Solution
									If tmp_puOutline.Area > 0 Then
										' The polyline must be in the database before the hatch is
										' built, because AppendLoop takes its ObjectId as the
										' boundary.
										fncBTREcord.AppendEntity(tmp_puOutline)
										TrAct.AddNewlyCreatedDBObject(tmp_puOutline, True)

										'https://knowledge.autodesk.com/search-result/caas/CloudHelp/cloudhelp/2015/ENU/AutoCAD-SDS/files/GUID-D9A3C6E5-A2E6-4724-AD5E-41F46864BDDE-htm.html
										tmp_puHatch = New Hatch
										tmp_puHatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
										Dim tmp_puBounds As New ObjectIdCollection
										tmp_puBounds.Add(tmp_puOutline.ObjectId)
										tmp_puHatch.AppendLoop(HatchLoopTypes.[Default], tmp_puBounds)
										fncBTREcord.AppendEntity(tmp_puHatch)
										TrAct.AddNewlyCreatedDBObject(tmp_puHatch, True)
									Else
										tmp_puOutline.Dispose()
										tmp_puOutline = Nothing
										tmp_puHatch = Nothing
									End If
								End If

								' Both entities were created so the hatch had a boundary;
								' whichever one the settings do not ask for is erased again here.
								If tmp_puOutline IsNot Nothing Then

									If My.Settings.OOCMBPlot_DrawPlineInOverview Then
										fncDB = AcadDoc.Database
										' Puts the outline on the layer returned by createLayer
										' for the configured name, but only if that ID is valid
										' and not erased.
										Dim tmp_puLayer As ObjectId = createLayer(TrAct, fncDB, My.Settings.OOCMBPlot_DrawPlineLayerName, 7, -1, 0, "", True, True, 0)
										If tmp_puLayer.IsValid AndAlso Not tmp_puLayer.IsErased Then
											tmp_puOutline.LayerId = tmp_puLayer
										End If
									Else
										' Erase applies only when the outline was added to the
										' database in this transaction; it is then disposed and
										' cleared.
										If tmp_puOutline.IsTransactionResident Then
											tmp_puOutline.Erase()
										End If
										tmp_puOutline.Dispose()
										tmp_puOutline = Nothing
									End If
								End If

								If tmp_puHatch IsNot Nothing Then
									If My.Settings.OOCMBPlot_DrawHatchInOverview Then
										fncDB = AcadDoc.Database
										' Same layer handling for the hatch, using its own
										' configured layer name.
										Dim tmp_puLayer As ObjectId = createLayer(TrAct, fncDB, My.Settings.OOCMBPlot_DrawHatchLayerName, 7, -1, 0, "", True, True, 0)
										If tmp_puLayer.IsValid AndAlso Not tmp_puLayer.IsErased Then
											tmp_puHatch.LayerId = tmp_puLayer
										End If
									Else
										If tmp_puHatch.IsTransactionResident Then
											tmp_puHatch.Erase()
										End If
										tmp_puHatch.Dispose()
										tmp_puHatch = Nothing
									End If
								End If

							End If

							' Runs while this transaction is still open;
							' createLayout_FillAttributes starts its own nested transaction, which
							' is committed before this one.
							createLayout_FillAttributes(KernelConnDoc, AcadDoc, fncBTREcord, MblInfo, MBLAllColl)

							' Commits the viewport, outline, hatch and attribute changes together.
							' On an exception, Finally disposes the uncommitted transaction, which
							' discards them.
							TrAct.Commit()
						End If
					End If
				Catch ex As Exception
					MessageAdd2("Fehler bei Layouterstellung (postFunctions)", ex, MsgTypes.Err, False, Nothing)
					Success = False
				Finally
					If TrAct IsNot Nothing Then
						TrAct.Dispose()
						TrAct = Nothing
					End If
				End Try
			End If
		End If
		Return Success
	End Function

	''' <summary>
	''' Writes computed values into each attribute whose tag starts with OOCAUTO= (any case) on
	''' block references in LayoutBlDef. Uses its own transaction and commits it. Returns False and
	''' reports the error if anything throws, in which case no attribute change from this call is
	''' kept. Does nothing and returns True when any argument is Nothing.
	''' </summary>
	Private Shared Function createLayout_FillAttributes(ByRef KernelConnDoc As OOCKernelConnDoc, ByRef AcadDoc As Document, ByRef LayoutBlDef As BlockTableRecord, ByVal MblInfo As OOCMblPlotInfo, ByRef MblAllInfo As Microsoft.VisualBasic.Collection) As Boolean
		Dim Success As Boolean = True
		Dim trAct As Transaction = Nothing
		Try
			If AcadDoc IsNot Nothing AndAlso LayoutBlDef IsNot Nothing AndAlso MblInfo IsNot Nothing Then
				trAct = AcadDoc.TransactionManager.StartTransaction
				For Each objID As ObjectId In LayoutBlDef
					If objID.IsValid AndAlso Not objID.IsErased Then
						Dim tmpO As DBObject = trAct.GetObject(objID, OpenMode.ForRead)
						' Exact BlockReference type only; references without attributes are
						' skipped.
						If tmpO.[GetType].Equals(GetType(BlockReference)) AndAlso CType(tmpO, BlockReference).AttributeCollection IsNot Nothing AndAlso CType(tmpO, BlockReference).AttributeCollection.Count > 0 Then
							For Each tmpA As ObjectId In CType(tmpO, BlockReference).AttributeCollection
								If tmpA.IsValid AndAlso Not tmpA.IsErased Then
									Dim attr As AttributeReference = trAct.GetObject(tmpA, OpenMode.ForWrite)
									If attr.Tag.ToUpper.StartsWith("OOCAUTO=") Then
										' The computed text replaces the attribute's displayed
										' text, while the tag that holds the template stays
										' unchanged.
										attr.TextString = createLayout_calcAttValue(KernelConnDoc, attr, MblInfo, MblAllInfo)
									End If
								End If
							Next
						End If
					End If
				Next
				If trAct IsNot Nothing Then
					trAct.Commit()
				End If
			End If
		Catch ex As Exception
			Success = False
			MessageAdd2("Fehler beim Ausfüllen von mappenblattbezogenen Attributen im Layout", ex, MsgTypes.Err, False, Nothing)
		Finally
			If trAct IsNot Nothing Then
				trAct.Dispose()
				trAct = Nothing
			End If
		End Try
		Return Success
	End Function

	''' <summary>
	''' Expands the template held in the attribute tag after 'OOCAUTO='. Each
	''' &lt;&lt;command;format&gt;&gt; token is replaced by its value: OOCATTCORNERS:attr(theme)
	''' lists kernel attribute values of objects found on the sheet; BL_XL, BL_XR, BL_YU and
	''' BL_YL(attr) read an attribute of a neighbouring sheet; BL(attr) reads one of this sheet;
	''' XMIN, YMIN, XMAX and YMAX give the extents. Text outside tokens is kept. Returns an empty
	''' string when no token is closed by '&gt;&gt;'.
	''' </summary>
	Private Shared Function createLayout_calcAttValue(ByRef KernelConnDoc As OOCKernelConnDoc, ByRef AttRef As AttributeReference, ByVal MblInfo As OOCMblPlotInfo, ByRef MblAllInfo As Microsoft.VisualBasic.Collection) As String
		Dim RetVal As String = ""
		If AttRef.Tag.ToUpper.StartsWith("OOCAUTO=") Then
			' Mid is 1-based, so this keeps everything after the 8-character prefix, e.g. tag
			' 'OOCAUTO=X<<XMIN;0>>' gives 'X<<XMIN;0>>'.
			Dim tmp_AttValue As String = Mid(AttRef.Tag, "OOCAUTO=".Length + 1)
			' Splitting on '<<' leaves each token's content at the start of a piece, followed by
			' '>>' and any trailing literal text. Pieces without '>>', such as leading literal
			' text, are skipped.
			Dim tmp_OOCCmds() As String = Split(tmp_AttValue, "<<")
			For OOCCmdIdx As Integer = 0 To tmp_OOCCmds.GetUpperBound(0)
				If tmp_OOCCmds(OOCCmdIdx).IndexOf(">>") >= 0 Then
					Dim tmp_OOCCmd As String = Left(tmp_OOCCmds(OOCCmdIdx), tmp_OOCCmds(OOCCmdIdx).IndexOf(">>"))
					' The part before ';' chooses the value, and an optional second part is a
					' format string. The command is trimmed first, so XMIN, YMIN, XMAX and YMAX
					' must match exactly, with no spaces before ';'.
					Dim tmp_Parameter() As String = tmp_OOCCmd.Trim.Split(";"c)
					Dim tmp_OOCVal As String = ""
					If tmp_Parameter(0).Trim.ToUpper.StartsWith("OOCATTCORNERS:") Then
						' TORTERIO_StringPart2 reads the theme number between '(' and ')' and the
						' attribute name between ':' and '('. A number of 0 or less, or an empty
						' name, leaves the value empty.
						Dim tmpIDVal As Integer = CInt(Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(tmp_Parameter(0), 0, "(", ")", False)))
						Dim tmpIDAtt As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(tmp_Parameter(0), 0, ":", "(", False).Trim
						If tmpIDVal > 0 AndAlso tmpIDAtt.Length > 0 Then
							Dim tmpObjColl As Microsoft.VisualBasic.Collection = MblInfo.getOOCObjectsAtCorners(KernelConnDoc, tmpIDVal)
							If tmpObjColl IsNot Nothing AndAlso tmpObjColl.Count > 0 Then
								For Each tmpGeom As OOCGeomBase In tmpObjColl
									' Each object's attribute is evaluated through the kernel
									' formula '<<name>>' in quotes. A value is appended only if it
									' is not already in the ;-joined list, compared ignoring case.
									Dim tmpstr As String = KernelConnDoc.Kernel_FormulaEval("'<<" & tmpIDAtt & ">>'", tmpGeom.Attributes, Nothing, 0, Nothing).Trim
									If (";" & tmp_OOCVal.ToUpper & ";").IndexOf(";" & tmpstr.ToUpper & ";") < 0 Then
										tmp_OOCVal = tmp_OOCVal & ";" & tmpstr
									End If
								Next
							End If
							If tmp_OOCVal.StartsWith(";") Then tmp_OOCVal = Mid(tmp_OOCVal, 2)
							Dim tmp_OOCValParts() As String = tmp_OOCVal.Split(";"c)
							' SortedList orders the distinct values as strings, and the result is
							' joined with ', '. E.g. found values '12', '7', '12' become '12, 7';
							' blank values are dropped.
							Dim tmp_OOCValSortColl As New System.Collections.SortedList
							For Each tmp_OOCValPart As String In tmp_OOCValParts
								If tmp_OOCValPart.Trim.Length > 0 Then tmp_OOCValSortColl.Add(tmp_OOCValPart, tmp_OOCValPart)
							Next
							tmp_OOCVal = ""
							For Each tmp_OOCValPartSorted As String In tmp_OOCValSortColl.Values
								If tmp_OOCVal.Length > 0 Then tmp_OOCVal = tmp_OOCVal & ", "
								tmp_OOCVal = tmp_OOCVal & tmp_OOCValPartSorted
							Next
						End If
					ElseIf tmp_Parameter(0).Trim.ToUpper.StartsWith("BL_") Then
						Dim NeighbourDirection As String = ""
						' Only the first five characters choose the direction, and the attribute
						' name is read between the first '(' and ')'. E.g. 'BL_XR(NAME)' returns
						' NAME of the sheet whose left edge touches this sheet's right edge, or an
						' empty value when there is no such sheet.
						Select Case Left(tmp_Parameter(0), 5).ToUpper
							Case "BL_XL"
								NeighbourDirection = "XL"
							Case "BL_XR"
								NeighbourDirection = "XR"
							Case "BL_YU"
								NeighbourDirection = "YU"
							Case "BL_YL"
								NeighbourDirection = "YL"
						End Select
						If NeighbourDirection.Length > 0 Then
							Dim NeighbourBL As OOCMblPlotInfo = MblInfo.getNeighbour(MblAllInfo, NeighbourDirection)
							If NeighbourBL IsNot Nothing Then
								tmp_OOCVal = NeighbourBL.getAttValue(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(tmp_OOCCmd, 0, "(", ")", False))
							End If
						Else
							tmp_OOCVal = "unbekannter Ausdruck '" & tmp_OOCCmd & "'"
						End If
					ElseIf tmp_Parameter(0).Trim.ToUpper.StartsWith("BL(") Then
						' Same lookup on this sheet's own attribute values; a missing name yields
						' the 'Attribute not found' text from getAttValue.
						tmp_OOCVal = MblInfo.getAttValue(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(tmp_OOCCmd, 0, "(", ")", False))
					Else
						' Extents are converted with ToString, so the decimal separator follows
						' the current culture unless a format part is given.
						Select Case tmp_Parameter(0).ToUpper
							Case "XMIN"
								tmp_OOCVal = MblInfo.ExtMin(0).ToString
							Case "YMIN"
								tmp_OOCVal = MblInfo.ExtMin(1).ToString
							Case "XMAX"
								tmp_OOCVal = MblInfo.ExtMax(0).ToString
							Case "YMAX"
								tmp_OOCVal = MblInfo.ExtMax(1).ToString
							Case Else
								tmp_OOCVal = "unbekannter Ausdruck '" & tmp_OOCCmd & "'"
						End Select
					End If
					' With a format part, the value is parsed with Val after turning ',' into '.',
					' so '1234,5' with format '0.00' is formatted from 1234.5. Non-numeric text
					' parses as 0.
					If tmp_Parameter.GetUpperBound(0) > 0 AndAlso tmp_Parameter(1).Trim.Length > 0 Then
						Try
							tmp_OOCVal = Format(Val(tmp_OOCVal.Replace(",", ".")), tmp_Parameter(1).Trim)
						Catch ex As Exception
							MessageAdd2("Fehler bei Formatauswertung, Wert: '" & tmp_OOCCmd & "', Format: '" & tmp_Parameter(1).Trim & "'", ex, MsgTypes.Err, False, Nothing)
						End Try
					End If
					' Finds '<<command>>' ignoring case in the partly expanded text and splices in
					' the value. The token is the command length plus 4 characters long and Mid is
					' 1-based, so the remainder starts at position + length + 5. E.g. in
					' 'X<<XMIN>>Y', position 1 and length 4 keep 'X', insert the value and resume
					' at 'Y'.
					Dim tmp_OOCCmdPos As Integer = tmp_AttValue.ToUpper.IndexOf("<<" & tmp_OOCCmd.ToUpper & ">>")
					If tmp_OOCCmdPos >= 0 Then tmp_AttValue = Left(tmp_AttValue, tmp_OOCCmdPos) & tmp_OOCVal & Mid(tmp_AttValue, tmp_OOCCmdPos + tmp_OOCCmd.Length + 5)
					' RetVal follows every replacement, so tokens already expanded stay expanded
					' even when a later piece finds no match in the text.
					RetVal = tmp_AttValue
				End If
			Next
		End If
		Return RetVal
	End Function

	''' <summary>
	''' Writes a six-line world file for the image: pixel width, two zero rotation terms, negative
	''' pixel height, then X and Y of the centre of the upper-left pixel. The loop runs once with
	''' CorrSize 0, so only TiffFileNameOhneExtension &amp; '.tfw' is written, in ASCII, overwriting
	''' any existing file. E.g. extents (1000,2000)-(1500,2400) with a 501 x 401 image give pixel
	''' size 1 in X and Y, origin X 1000 + 0.5*500/501 ≈ 1000.499 and origin Y 2399.5.
	''' </summary>
	Friend Shared Sub createTfwFile(ByRef MblInfo As OOCMblPlotInfo, ByVal ImgSizeWidth As Double, ByVal ImgSizeHeight As Double, ByVal TiffFileNameOhneExtension As String)
		'Nochmal: TAB-KorrekturIteration
		'Warum: Ich bekomme im EG angeblich ausgedruckt 11 x 11 Pixel pro Quadratmeter, will aber in Tab 4x4. Ist die verwendete Tiff-Bibliothek berechnungsfehlerhaft oder steh ich neben den Latschen?
		'Kontrolle- und Korrekturberechnung
		For CorrSize As Integer = 0 To 0 'Korrektur fuer die ersten n Pixel: 0 bedeutet: Keine Korrektur, 1 bedeutet 1. Korrektur...
			' Divides the extents by the full pixel count; of these two, only ScaleX is used, for
			' the X origin.
			Dim ScaleX As Double = (MblInfo.ExtMax(0) - MblInfo.ExtMin(0)) / (ImgSizeWidth - CorrSize)
			Dim ScaleY As Double = (MblInfo.ExtMax(1) - MblInfo.ExtMin(1)) / (ImgSizeHeight - CorrSize)

			' Dividing by one pixel fewer treats the extents as running from the first pixel
			' centre to the last; these sizes supply the first and fourth entries and the Y
			' origin.
			Dim ScaleXCorr As Double = (MblInfo.ExtMax(0) - MblInfo.ExtMin(0)) / (ImgSizeWidth - CorrSize - 1)
			Dim ScaleYCorr As Double = (MblInfo.ExtMax(1) - MblInfo.ExtMin(1)) / (ImgSizeHeight - CorrSize - 1)

			Dim TfwContent As String = ""
			' Replacing ',' with '.' keeps the file readable when the current culture uses a comma
			' as decimal separator.
			TfwContent = TfwContent & (ScaleXCorr).ToString.Replace(",", ".") & vbCrLf
			TfwContent = TfwContent & "0" & vbCrLf
			TfwContent = TfwContent & "0" & vbCrLf
			' Negative because image rows run downward while Y increases upward.
			TfwContent = TfwContent & (-1 * ScaleYCorr).ToString.Replace(",", ".") & vbCrLf
			TfwContent = TfwContent & (MblInfo.ExtMin(0) + (ScaleX * 0.5)).ToString.Replace(",", ".") & vbCrLf
			TfwContent = TfwContent & (MblInfo.ExtMax(1) - (ScaleYCorr * 0.5)).ToString.Replace(",", ".") & vbCrLf
			Dim TfwFilename As String = TiffFileNameOhneExtension & ".tfw"
			If CorrSize > 0 Then TfwFilename = TiffFileNameOhneExtension & "_" & CorrSize.ToString & "x" & CorrSize.ToString & ".tfw"
			My.Computer.FileSystem.WriteAllText(TfwFilename, TfwContent, False, System.Text.Encoding.ASCII)
		Next
	End Sub

	''' <summary>
	''' Switches off plotting for the layers named in LayerOff, a ';'-separated list of names or
	''' Like patterns containing '*' or '?', e.g. 'HATCH*;TEXT'. Only layers that are currently not
	''' frozen and plottable are considered, so the returned IDs are exactly those this call changed
	''' and setLayerToPlotable can undo them. Returns an empty collection for an empty list; if
	''' anything throws, the transaction is not committed.
	''' </summary>
	Private Shared Function setLayerToNotPlotable(ByRef AcadDoc As Document, ByVal LayerOff As String) As ObjectIdCollection
		Dim tmp_ObjIDColl As New ObjectIdCollection
		If LayerOff IsNot Nothing AndAlso LayerOff.Length > 0 Then
			Dim tmp_TrAct As Transaction = Nothing
			Try
				tmp_TrAct = AcadDoc.Database.TransactionManager.StartTransaction
				Dim tmp_LayerTable As LayerTable = tmp_TrAct.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForRead)
				Dim tmp_LayerColl As New Microsoft.VisualBasic.Collection
				' Each layer is opened for write so the same record objects can be changed below
				' without reopening. Keys are upper-cased names, so lookups ignore case.
				For Each tmp_LayerID As ObjectId In tmp_LayerTable
					Dim tmp_LayerRec As LayerTableRecord = tmp_TrAct.GetObject(tmp_LayerID, OpenMode.ForWrite)
					If (Not tmp_LayerRec.IsFrozen) AndAlso tmp_LayerRec.IsPlottable Then
						tmp_LayerColl.Add(tmp_LayerRec, tmp_LayerRec.Name.ToUpper)
					End If
				Next
				Dim tmp_LayerOff() As String = LayerOff.Split(";"c)
				For Each tmp_LayerOffPart As String In tmp_LayerOff
					Dim tmp_LayerOffPartCorr As String = tmp_LayerOffPart.Trim.ToUpper
					' Pattern entries are tested against every candidate with VB Like on
					' upper-cased names; plain entries use a direct key lookup and are skipped
					' when absent.
					If tmp_LayerOffPartCorr.IndexOfAny({"*"c, "?"c}) >= 0 Then
						For Each tmp_Layerpart As LayerTableRecord In tmp_LayerColl
							If tmp_Layerpart.Name.ToUpper Like tmp_LayerOffPartCorr Then
								tmp_Layerpart.IsPlottable = False
								' Contains prevents duplicate IDs when several entries match the
								' same layer.
								If (Not tmp_ObjIDColl.Contains(tmp_Layerpart.ObjectId)) Then tmp_ObjIDColl.Add(tmp_Layerpart.ObjectId)
							End If
						Next
					Else
						If tmp_LayerColl.Contains(tmp_LayerOffPartCorr) Then
							Dim tmp_Layerpart As LayerTableRecord = tmp_LayerColl(tmp_LayerOffPartCorr)
							tmp_Layerpart.IsPlottable = False
							If (Not tmp_ObjIDColl.Contains(tmp_Layerpart.ObjectId)) Then tmp_ObjIDColl.Add(tmp_Layerpart.ObjectId)
						End If
					End If
				Next
				tmp_TrAct.Commit()
			Catch ex As Exception
				MessageAdd2("Fehler bei Zugriff auf Zeichnung für temporäre Layerschaltung", ex, MsgTypes.Err, False, Nothing)
			Finally
				If tmp_TrAct IsNot Nothing Then
					tmp_TrAct.Dispose()
					tmp_TrAct = Nothing
				End If
			End Try
		End If
		Return tmp_ObjIDColl
	End Function

	''' <summary>
	''' Sets IsPlottable back to True for each layer ID from setLayerToNotPlotable in one
	''' transaction. An empty or missing collection counts as success; any failure is reported,
	''' returns False and commits nothing.
	''' </summary>
	Private Shared Function setLayerToPlotable(ByRef AcadDoc As Document, ByRef ObjIDColl As ObjectIdCollection) As Boolean
		Dim tmp_Success As Boolean = False
		If ObjIDColl IsNot Nothing AndAlso ObjIDColl.Count > 0 Then
			Dim tmp_TrAct As Transaction = Nothing
			Try
				tmp_TrAct = AcadDoc.Database.TransactionManager.StartTransaction
				For Each tmp_LayerID As ObjectId In ObjIDColl
					Dim tmp_LayerRec As LayerTableRecord = tmp_TrAct.GetObject(tmp_LayerID, OpenMode.ForWrite)
					tmp_LayerRec.IsPlottable = True
				Next
				tmp_TrAct.Commit()
				tmp_Success = True
			Catch ex As Exception
				MessageAdd2("Fehler beim Rücksetzen der temporären Layerschaltung (plotbar/nichtplatbar)", ex, MsgTypes.Err, False, Nothing)
			Finally
				If tmp_TrAct IsNot Nothing Then
					tmp_TrAct.Dispose()
					tmp_TrAct = Nothing
				End If
			End Try
		Else
			tmp_Success = True
		End If
		Return tmp_Success
	End Function

	''' <summary>
	''' Returns the first installed GDI+ image encoder whose MIME type equals mimeType ignoring
	''' case, e.g. 'image/tiff', or Nothing when none matches.
	''' </summary>
	Private Shared Function GetEncoderInfo(ByVal mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
		Dim codec As System.Drawing.Imaging.ImageCodecInfo = Nothing
		Dim encoders As System.Drawing.Imaging.ImageCodecInfo()
		encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
		For Each codecElem As System.Drawing.Imaging.ImageCodecInfo In encoders
			If codecElem.MimeType.ToUpper = mimeType.ToUpper Then
				codec = codecElem
				Exit For
			End If
		Next
		Return codec
	End Function

	''' <summary>
	''' Values read from one sheet block reference: its identity, the attribute-driven plot and
	''' layout settings, the model-space extents and all attribute values. Instances come from
	''' getMblInfo and are read by the OOCPlot methods and createLayout_calcAttValue.
	''' </summary>
	Public Class OOCMblPlotInfo
		Public MblBlRefID As ObjectId = ObjectId.Null
		Public MblBlRefLayID As ObjectId = ObjectId.Null
		Public MblNrX As String = ""
		Public MblNrY As String = ""
		Public PC3FileName As String = ""
		Public CTBFileName As String = ""
		Public PageFormatName As String = ""
		Public LayerNoPlot As String = ""
		Public SourceLayoutDwg As String = ""
		Public SourceLayoutName As String = ""
		''' <summary>
		''' Empty until getMblInfo fills them with X, Y and 0; PrintFile later trims them to X and
		''' Y.
		''' </summary>
		Public ExtMin() As Double = {}
		Public ExtMax() As Double = {}
		''' <summary>
		''' Attribute text keyed by upper-cased tag; when tags repeat, the first attribute wins.
		''' </summary>
		Public AttValues As New Microsoft.VisualBasic.Collection
		''' <summary>
		''' Reads a sheet block reference into a new instance inside the caller's transaction;
		''' My.Settings names the attribute tags that supply each value. Returns Nothing, with a
		''' message where shown, when the reference has no attributes, no sheet number, no
		''' measurable block extents, or fails isValid.
		''' </summary>
		Public Shared Function getMblInfo(ByRef TrAct As Transaction, ByRef MblBlRef As BlockReference) As OOCMblPlotInfo
			Dim RetMblInfo As OOCMblPlotInfo = Nothing
			If TrAct IsNot Nothing AndAlso MblBlRef IsNot Nothing AndAlso MblBlRef.AttributeCollection IsNot Nothing AndAlso MblBlRef.AttributeCollection.Count > 0 Then

				Dim fncMblInfo As OOCMblPlotInfo = New OOCMblPlotInfo()
				With fncMblInfo
					.MblNrX = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_MappenblattnummerX).Trim
					.MblNrY = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_MappenblattnummerY).Trim
					If fncMblInfo.MblNr.Length > 0 Then
						.MblBlRefID = MblBlRef.ObjectId
						.MblBlRefLayID = MblBlRef.LayerId
						.PC3FileName = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_PC3).Trim
						.CTBFileName = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_CTB).Trim
						.PageFormatName = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_PaperFormatName).Trim
						.LayerNoPlot = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_LayerNoPlot).Trim
						.SourceLayoutDwg = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_LayoutTemplateDwg).Trim
						.SourceLayoutName = BlockRefGetAttValue(TrAct, MblBlRef.AttributeCollection, My.Settings.OOCMBPlotAtt_LayoutName).Trim

						'Get Boundaries of Block
						Dim tmpBlockSize() As Point3d = BlockDefExtents(MblBlRef.Database, MblBlRef.BlockTableRecord)
						' At least two points are needed; the first is used as minimum and the
						' second as maximum.
						If tmpBlockSize IsNot Nothing AndAlso tmpBlockSize.GetUpperBound(0) > 0 Then

							'Get Scale-Factor of BlockRefTurn
							Dim tmpSF As Scale3d = MblBlRef.ScaleFactors
							' Extents are the insertion point plus the block definition extents
							' times the scale factors, with no rotation applied. E.g. position
							' (1000,2000), definition extents (0,0)-(500,400) and scale 1 give
							' (1000,2000,0)-(1500,2400,0).
							.ExtMin = New Double() {MblBlRef.Position.X + (tmpBlockSize(0).X * tmpSF.X), MblBlRef.Position.Y + (tmpBlockSize(0).Y * tmpSF.Y), 0}
							.ExtMax = New Double() {MblBlRef.Position.X + (tmpBlockSize(1).X * tmpSF.X), MblBlRef.Position.Y + (tmpBlockSize(1).Y * tmpSF.Y), 0}

							For Each fncID As ObjectId In MblBlRef.AttributeCollection
								If fncID.IsValid AndAlso Not fncID.IsErased Then
									Dim fncAtt As AttributeReference = TrAct.GetObject(fncID, OpenMode.ForRead)
									If Not .AttValues.Contains(fncAtt.Tag.ToUpper) Then
										.AttValues.Add(fncAtt.TextString, fncAtt.Tag.ToUpper)
									End If
								End If
							Next

							If fncMblInfo.isValid Then
								RetMblInfo = fncMblInfo
							End If
						Else
							MessageAdd2("Mappenblatt-Blockgroesse konnte nicht ermittelt werden" & vbCrLf & "Dieser Fehler ist derzeit nur mit Map3D-2008 bekannt, es wird daran gearbeitet", Nothing, MsgTypes.Err, False, Nothing)
						End If
					Else
						MessageAdd2("Keine Mappenblattnummer in Block", Nothing, MsgTypes.Err, False, Nothing)
					End If
				End With
			End If
			Return RetMblInfo
		End Function
		''' <summary>
		''' Checked in order, each step only if the previous passed: a live block reference, a
		''' non-empty sheet number, usable for raster output or layout creation, at least X and Y in
		''' both extents, and strictly positive width and height.
		''' </summary>
		Private ReadOnly Property isValid As Boolean
			Get
				Dim RetVal As Boolean = True
				If RetVal Then RetVal = Me.MblBlRefID.IsValid AndAlso (Not Me.MblBlRefID.IsErased)
				If RetVal Then RetVal = Me.MblNr.Length > 0
				If RetVal Then RetVal = Me.isForRasterOut OrElse Me.isForLayoutCreate
				If RetVal Then RetVal = Not (Me.ExtMin Is Nothing OrElse Me.ExtMin.GetUpperBound(0) <= 0 OrElse Me.ExtMax Is Nothing OrElse Me.ExtMax.GetUpperBound(0) <= 0)
				If RetVal Then RetVal = Me.ExtMin(0) < Me.ExtMax(0) AndAlso Me.ExtMin(1) < Me.ExtMax(1)
				Return RetVal
			End Get
		End Property
		''' <summary>
		''' E.g. MblNrX '12' and MblNrY 'A' give '12A'; empty only when both parts are empty.
		''' </summary>
		Public ReadOnly Property MblNr() As String
			Get
				Return Me.MblNrX & Me.MblNrY
			End Get
		End Property
		''' <summary>
		''' Raster output needs a PC3 file, a CTB file and a paper format name.
		''' </summary>
		Public ReadOnly Property isForRasterOut() As Boolean
			Get
				Return PC3FileName.Length > 0 AndAlso CTBFileName.Length > 0 AndAlso PageFormatName.Length > 0
			End Get
		End Property
		''' <summary>
		''' Layout creation needs both the template drawing and the template layout name.
		''' </summary>
		Public ReadOnly Property isForLayoutCreate() As Boolean
			Get
				Return SourceLayoutDwg.Length > 0 AndAlso SourceLayoutName.Length > 0
			End Get
		End Property
		''' <summary>
		''' Finds the sheet in MblAllColl that shares an edge with this one, comparing coordinates
		''' within 0.001. XR matches a sheet whose left edge lies on this right edge at the same
		''' bottom Y, and XL the reverse; YU matches a sheet whose bottom lies on this top at the
		''' same left X, and YL the reverse. Returns the first match in collection order, or Nothing
		''' when none matches or Direction is none of these.
		''' </summary>
		Public Function getNeighbour(ByRef MblAllColl As Microsoft.VisualBasic.Collection, ByVal Direction As String) As OOCMblPlotInfo
			Dim RetMbl As OOCMblPlotInfo = Nothing
			For Each testme As OOCMblPlotInfo In MblAllColl
				Select Case Direction.ToUpper
					Case "XR"
						If Math.Abs(testme.ExtMin(0) - Me.ExtMax(0)) < 0.001 AndAlso Math.Abs(testme.ExtMin(1) - Me.ExtMin(1)) < 0.001 Then RetMbl = testme
					Case "XL"
						If Math.Abs(testme.ExtMax(0) - Me.ExtMin(0)) < 0.001 AndAlso Math.Abs(testme.ExtMin(1) - Me.ExtMin(1)) < 0.001 Then RetMbl = testme
					Case "YU"
						If Math.Abs(testme.ExtMin(1) - Me.ExtMax(1)) < 0.001 AndAlso Math.Abs(testme.ExtMin(0) - Me.ExtMin(0)) < 0.001 Then RetMbl = testme
					Case "YL"
						If Math.Abs(testme.ExtMax(1) - Me.ExtMin(1)) < 0.001 AndAlso Math.Abs(testme.ExtMin(0) - Me.ExtMin(0)) < 0.001 Then RetMbl = testme
				End Select
				If RetMbl IsNot Nothing Then Exit For
			Next
			Return RetMbl
		End Function
		''' <summary>
		''' Looks up an attribute value by tag ignoring case. A missing tag returns 'Attribute not
		''' found' with the name, and createLayout_calcAttValue then writes that text into the
		''' layout.
		''' </summary>
		Public Function getAttValue(ByVal AttName As String) As String
			Dim RetMbl As String = ""
			If Me.AttValues IsNot Nothing AndAlso Me.AttValues.Contains(AttName.ToUpper) Then
				RetMbl = Me.AttValues(AttName.ToUpper)
			Else
				RetMbl = "Attribute not found '" & AttName & "'"
			End If
			Return RetMbl
		End Function
		''' <summary>
		''' Collects kernel objects of theme ThemeID by sampling points. It steps along all four
		''' sheet edges every 1/100 of the width or height, then over an interior grid every 1/10,
		''' starting one edge step inside. A point counts only when Kernel_GetElementsByPoint
		''' returns exactly one element, and objects are keyed by ExternalID so each appears once.
		''' Errors are reported, and the objects found so far are returned.
		''' </summary>
		Public Function getOOCObjectsAtCorners(ByRef KernelConnDoc As OOCKernelConnDoc, ByVal ThemeID As Integer) As Microsoft.VisualBasic.Collection
			Dim CornerGeoms As New Microsoft.VisualBasic.Collection
			Dim CornerGeomsTMP As OOCKernel.TORTERIOArray = Nothing
			Try

				Dim GeomWidth As Double = Me.ExtMax(0) - Me.ExtMin(0)
				Dim GeomHeight As Double = Me.ExtMax(1) - Me.ExtMin(1)
				' E.g. a 500 x 400 sheet steps 5 and 4 along the edges and 50 and 40 across the
				' interior, giving 10 interior columns from ExtMin X + 5 to ExtMin X + 455 and 10
				' rows.
				Dim StepX As Double = GeomWidth / 100
				Dim StepY As Double = GeomHeight / 100
				Dim ShiftX As Double = GeomWidth / 10
				Dim ShiftY As Double = GeomHeight / 10

				Dim tmpX As Double = Me.ExtMin(0)
				Dim tmpY As Double = Me.ExtMax(1)
				' Top edge first, with tmpY fixed at ExtMax(1).
				For tmpX = Me.ExtMin(0) To Me.ExtMax(0) Step StepX
					CornerGeomsTMP = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCGeomBaseXYZR(tmpX, tmpY, 0))
					If CornerGeomsTMP IsNot Nothing AndAlso CornerGeomsTMP.Count = 1 AndAlso (Not CornerGeoms.Contains(CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)) Then
						CornerGeoms.Add(CornerGeomsTMP.Item(0), CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)
					End If
				Next
				' Bottom edge, followed by the left and right edges with tmpX fixed.
				tmpY = Me.ExtMin(1)
				For tmpX = Me.ExtMin(0) To Me.ExtMax(0) Step StepX
					CornerGeomsTMP = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCGeomBaseXYZR(tmpX, tmpY, 0))
					If CornerGeomsTMP IsNot Nothing AndAlso CornerGeomsTMP.Count = 1 AndAlso (Not CornerGeoms.Contains(CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)) Then
						CornerGeoms.Add(CornerGeomsTMP.Item(0), CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)
					End If
				Next

				tmpX = Me.ExtMin(0)
				For tmpY = Me.ExtMin(1) To Me.ExtMax(1) Step StepY
					CornerGeomsTMP = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCGeomBaseXYZR(tmpX, tmpY, 0))
					If CornerGeomsTMP IsNot Nothing AndAlso CornerGeomsTMP.Count = 1 AndAlso (Not CornerGeoms.Contains(CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)) Then
						CornerGeoms.Add(CornerGeomsTMP.Item(0), CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)
					End If
				Next
				tmpX = Me.ExtMax(0)
				For tmpY = Me.ExtMin(1) To Me.ExtMax(1) Step StepY
					CornerGeomsTMP = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCGeomBaseXYZR(tmpX, tmpY, 0))
					If CornerGeomsTMP IsNot Nothing AndAlso CornerGeomsTMP.Count = 1 AndAlso (Not CornerGeoms.Contains(CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)) Then
						CornerGeoms.Add(CornerGeomsTMP.Item(0), CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)
					End If
				Next

				' Interior grid, kept one edge step away from the border so it does not repeat the
				' edge samples.
				For tmpX = Me.ExtMin(0) + StepX To Me.ExtMax(0) - StepX Step ShiftX
					For tmpY = Me.ExtMin(1) + StepY To Me.ExtMax(1) - StepY Step ShiftY
						CornerGeomsTMP = KernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCGeomBaseXYZR(tmpX, tmpY, 0))
						If CornerGeomsTMP IsNot Nothing AndAlso CornerGeomsTMP.Count = 1 AndAlso (Not CornerGeoms.Contains(CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)) Then
							CornerGeoms.Add(CornerGeomsTMP.Item(0), CType(CornerGeomsTMP.Item(0), OOCGeomBase).ExternalID.ToString)
						End If
					Next
				Next

			Catch ex As Exception
				MessageAdd2("Fehler bei OOC-ObjektAbfrage von Mappenblatt-Punktpositionen", ex, MsgTypes.Err, False, Nothing)
			End Try
			Return CornerGeoms
		End Function
	End Class

End Class
