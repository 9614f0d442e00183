Namespace OOCAcad

    ''' <summary>
    ''' The settings of one connected drawing (tolerance, segmentation, display representations
    ''' with their active flags and scales, terrain, ...), kept in the drawing. The default Item
    ''' gives a setting by its key.
    ''' </summary>
    Public Class OOCDrawingInfo

        ''' <summary>
        ''' The entry of the drawing's named objects dictionary that keeps the settings: an Xrecord of
        ''' pairs, the key (text) followed by its value. A display representation is kept under the key
        ''' DispRepKeyPrefix &amp; ID with the value "Active;M2".
        ''' </summary>
        Public Const DictEntryName As String = "TORTERIO_OOCDrawingInfo"
        Public Const DispRepKeyPrefix As String = "OOCDispRep_"

        Private pKernelConnDoc As OOCKernelConnDoc
        Private ReadOnly pValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly pOOCDispRepColl As New Microsoft.VisualBasic.Collection

        ''' <summary>
        ''' Reads the settings of the drawing of KernelConnDoc; failures are logged as messages.
        ''' A setting the drawing does not keep has the configuration's default (OOCConfigData:
        ''' OOCDrawingInfoDefaults, and the display representations with their scales).
        ''' </summary>
        Public Sub New(ByVal KernelConnDoc As OOCKernelConnDoc)
            pKernelConnDoc = KernelConnDoc
            Try
                Dim ConfigData As OOCConfig.OOCConfigData = OOC_UiMain.OOCConfigData
                For Each Setting As KeyValuePair(Of String, Object) In ConfigData.OOCDrawingInfoDefaults
                    pValues(Setting.Key) = Setting.Value
                Next
                For Each DispRep As OOCConfig.OOCConfigData.OOCDispRep In ConfigData.OOCDispRepColl
                    Dim DispScale As String = ""
                    If ConfigData.OOCDispScaleColl.Contains(DispRep.DispScaleVID.ToString) Then DispScale = CType(ConfigData.OOCDispScaleColl(DispRep.DispScaleVID.ToString), OOCConfig.OOCConfigData.OOCDispScale)("DispScale").ToString
                    pOOCDispRepColl.Add(New LstItemDispRep(DispRep.ID.ToString, DispRep.Name, DispRep.Description, DispScale, DispRep.DispScaleVID, DispRep.Active, DispRep.IsForExchange), DispRep.ID.ToString)
                Next

                Dim Db As Teigha.DatabaseServices.Database = pKernelConnDoc.AcadDocDB
                Using Tr As Teigha.DatabaseServices.Transaction = Db.TransactionManager.StartTransaction()
                    Dim Nod As Teigha.DatabaseServices.DBDictionary = CType(Tr.GetObject(Db.NamedObjectsDictionaryId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)
                    If Nod.Contains(DictEntryName) Then
                        Dim XRec As Teigha.DatabaseServices.Xrecord = CType(Tr.GetObject(Nod.GetAt(DictEntryName), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Xrecord)
                        Dim Data() As Teigha.DatabaseServices.TypedValue = If(XRec.Data Is Nothing, New Teigha.DatabaseServices.TypedValue() {}, XRec.Data.AsArray())
                        For i As Integer = 0 To Data.Length - 2 Step 2
                            Dim Key As String = CStr(Data(i).Value)
                            If Key.StartsWith(DispRepKeyPrefix) Then
                                Dim DispRepID As String = Key.Substring(DispRepKeyPrefix.Length)
                                If pOOCDispRepColl.Contains(DispRepID) Then
                                    Dim ActiveM2() As String = CStr(Data(i + 1).Value).Split(";"c)
                                    CType(pOOCDispRepColl(DispRepID), LstItemDispRep).Active = CInt(ActiveM2(0))
                                    CType(pOOCDispRepColl(DispRepID), LstItemDispRep).M2 = CInt(ActiveM2(1))
                                End If
                            Else
                                pValues(Key) = Data(i + 1).Value
                            End If
                        Next
                    End If
                    Tr.Commit()
                End Using
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Lesen der Zeichnungseinstellungen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
            End Try
        End Sub

        ''' <summary>
        ''' The setting stored under Key (Nothing for a key neither the drawing nor the configuration
        ''' has). Setting it keeps the new value in the drawing.
        ''' </summary>
        Default Public Property Item(ByVal Key As String) As Object
            Get
                Dim Value As Object = Nothing
                pValues.TryGetValue(Key, Value)
                Return Value
            End Get
            Set(ByVal value As Object)
                pValues(Key) = value
                Save()
            End Set
        End Property

        ''' <summary>
        ''' The drawing's display representations (LstItemDispRep) with their active flags and
        ''' scales, keyed by ID. After changing one, Save keeps it in the drawing.
        ''' </summary>
        Public ReadOnly Property OOCDispRepColl As Microsoft.VisualBasic.Collection
            Get
                Return pOOCDispRepColl
            End Get
        End Property

        ''' <summary>
        ''' The drawing's entry for the display representation with the given ID (Nothing if unknown).
        ''' </summary>
        Public Function getDispRepInfo(ByVal DispRepID As String) As LstItemDispRep
            If Not pOOCDispRepColl.Contains(DispRepID) Then Return Nothing
            Return CType(pOOCDispRepColl(DispRepID), LstItemDispRep)
        End Function

        ''' <summary>
        ''' Keeps all settings and the display representations' active flags and scales in the
        ''' drawing's named objects dictionary.
        ''' </summary>
        Public Sub Save()
            Dim Data As New List(Of Teigha.DatabaseServices.TypedValue)
            For Each Setting As KeyValuePair(Of String, Object) In pValues
                Data.Add(New Teigha.DatabaseServices.TypedValue(1, Setting.Key))
                Select Case True
                    Case TypeOf Setting.Value Is Boolean
                        Data.Add(New Teigha.DatabaseServices.TypedValue(290, Setting.Value))
                    Case TypeOf Setting.Value Is Integer, TypeOf Setting.Value Is Short, TypeOf Setting.Value Is Long
                        Data.Add(New Teigha.DatabaseServices.TypedValue(90, CInt(Setting.Value)))
                    Case TypeOf Setting.Value Is Double, TypeOf Setting.Value Is Single
                        Data.Add(New Teigha.DatabaseServices.TypedValue(40, CDbl(Setting.Value)))
                    Case Else
                        Data.Add(New Teigha.DatabaseServices.TypedValue(1, If(Setting.Value Is Nothing, "", Setting.Value.ToString)))
                End Select
            Next
            For Each DispRep As LstItemDispRep In pOOCDispRepColl
                Data.Add(New Teigha.DatabaseServices.TypedValue(1, DispRepKeyPrefix & DispRep.ID))
                Data.Add(New Teigha.DatabaseServices.TypedValue(1, DispRep.Active.ToString & ";" & DispRep.M2.ToString))
            Next
            Try
                Dim Db As Teigha.DatabaseServices.Database = pKernelConnDoc.AcadDocDB
                Using DocLock As Bricscad.ApplicationServices.DocumentLock = pKernelConnDoc.AcadDoc.LockDocument()
                    Using Tr As Teigha.DatabaseServices.Transaction = Db.TransactionManager.StartTransaction()
                        Dim Nod As Teigha.DatabaseServices.DBDictionary = CType(Tr.GetObject(Db.NamedObjectsDictionaryId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.DBDictionary)
                        Dim XRec As Teigha.DatabaseServices.Xrecord
                        If Nod.Contains(DictEntryName) Then
                            XRec = CType(Tr.GetObject(Nod.GetAt(DictEntryName), Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Xrecord)
                        Else
                            XRec = New Teigha.DatabaseServices.Xrecord
                            Nod.SetAt(DictEntryName, XRec)
                            Tr.AddNewlyCreatedDBObject(XRec, True)
                        End If
                        XRec.Data = New Teigha.DatabaseServices.ResultBuffer(Data.ToArray())
                        Tr.Commit()
                    End Using
                End Using
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Speichern der Zeichnungseinstellungen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
            End Try
        End Sub

        ''' <summary>
        ''' Releases the reference to the drawing's connection.
        ''' </summary>
        Public Sub myFinalize()
            pKernelConnDoc = Nothing
        End Sub

    End Class

End Namespace
