' Stand-in for the maker's messaging library (TORTERIO.TORTERIOTools.TORTERIOMessaging): the product's
' message log. Every message gets a rising ID and a type; callers remember the last ID before a step
' and ask afterwards whether an error was logged since then, or show the messages since then.
Namespace TORTERIO.TORTERIOTools

    Public Module TORTERIOMessaging

        ''' <summary>
        ''' Kind and destination of a message. A Flags enum: the callers combine the values with Or and +
        ''' and cast raw numbers (64, 160, 255). The bits Err and Critical mark an error.
        ''' </summary>
        <Flags>
        Public Enum MsgTypes As Integer
            ''' <summary>No type given: the message is logged with the default type (All).</summary>
            Undefined = 0
            Information = 1
            Warning = 2
            Exclamation = 4
            Critical = 8
            Kernel = 16
            File = 32
            Dialog = 64
            Err = 128
            ''' <summary>Every bit: shown everywhere; counts as an error.</summary>
            All = 255

            MsgTypeAll = All
            [Default] = All
            Standard = All
            [Error] = Err
            ErrorMsg = Err
            e_error = Err
            OOCError = Err
            TORTERIO_Error = Err
            ErrAcadNoLog = Err
            Err_Sys = Err Or Critical
            e_critical = Err Or Critical
            CriticalError = Err Or Critical
            Error_Critical = Err Or Critical
            Error_or_Failure = Err Or Critical
            Errors_and_Warnings = Err Or Warning
            TaskCancel = Err Or Exclamation
            Log_ShowAlert = Err Or File Or Dialog
            TORTERIO_Warning = Warning
            WarningLow = Warning
            WarnLog = Warning Or File
            kStat = Information Or Kernel
        End Enum

        ''' <summary>Origin of a message; a sum of its values cast to MsgTypes gives a message type.</summary>
        Public Enum An As Integer
            Core = MsgTypes.Kernel
            [Error] = MsgTypes.Err
        End Enum

        ''' <summary>The bits that make a message an error.</summary>
        Private Const ErrorBits As MsgTypes = MsgTypes.Err Or MsgTypes.Critical

        Private NotInheritable Class MessageItem
            Public ID As Long
            Public Text As String
            Public Source As String
            Public ErrText As String
            Public MsgType As MsgTypes
        End Class

        Private ReadOnly pMessages As New List(Of MessageItem)
        Private pLastID As Long = 0
        Private ReadOnly pLock As New Object

        ''' <summary>
        ''' The ID of the newest message whose type shares a bit with MsgType (All: of any message);
        ''' 0 if there is none.
        ''' </summary>
        Public Function MessagesLastID(Optional MsgType As MsgTypes = MsgTypes.All) As Long
            SyncLock pLock
                For i As Integer = pMessages.Count - 1 To 0 Step -1
                    If Matches(pMessages(i).MsgType, MsgType) Then Return pMessages(i).ID
                Next
                Return 0
            End SyncLock
        End Function

        ''' <summary>True if a message added after SinceID is an error (its type has the Err or Critical bit).</summary>
        Public Function MessagesErrOccured(SinceID As Long) As Boolean
            SyncLock pLock
                For i As Integer = pMessages.Count - 1 To 0 Step -1
                    Dim m As MessageItem = pMessages(i)
                    If m.ID <= SinceID Then Exit For
                    If (m.MsgType And ErrorBits) <> 0 Then Return True
                Next
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Shows the messages added after SinceID whose type shares a bit with MsgType (All: every
        ''' message). A modal dialog would block the host, which runs without a desktop, so they are
        ''' written to its command line (standard output when no drawing is open). The last four
        ''' arguments (owner window and three options of the dialog) have no effect here.
        ''' </summary>
        Public Sub MessagesShow(SinceID As Long, Optional MsgType As MsgTypes = MsgTypes.All, Optional Owner As Object = Nothing, Optional b1 As Boolean = False, Optional b2 As Boolean = False, Optional b3 As Boolean = False)
            Dim lines As New List(Of String)
            SyncLock pLock
                For Each m As MessageItem In pMessages
                    If m.ID <= SinceID OrElse Not Matches(m.MsgType, MsgType) Then Continue For
                    Dim s As String = If((m.MsgType And ErrorBits) <> 0, "Fehler", If((m.MsgType And (MsgTypes.Warning Or MsgTypes.Exclamation)) <> 0, "Warnung", "Hinweis"))
                    s &= " [" & m.ID.ToString & "]: " & m.Text
                    If Not String.IsNullOrEmpty(m.ErrText) Then s &= " (" & m.ErrText & ")"
                    If Not String.IsNullOrEmpty(m.Source) Then s &= " - " & m.Source
                    lines.Add(s)
                Next
            End SyncLock
            If lines.Count = 0 Then Return
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(String.Join(vbLf, lines) & vbLf)
        End Sub

        ''' <summary>
        ''' Adds a message to the log. ErrInfo is Nothing, an ErrObject (Err), an Exception or a text;
        ''' its error text is kept with the message. A message without type (Undefined) gets the default
        ''' type All.
        ''' </summary>
        Public Sub MessageAdd2(Msg As String, Optional ErrInfo As Object = Nothing, Optional Typ As MsgTypes = MsgTypes.All, Optional Forced As Boolean = False, Optional Extra As Object = Nothing)
            AddItem(Msg, Nothing, ErrInfoText(ErrInfo), Typ)
        End Sub

        ''' <summary>Adds a message with the name of the place (Source) where it arose.</summary>
        Public Sub MessageAdd(Msg As String, Source As String, Optional ex As Exception = Nothing, Optional Typ As MsgTypes = MsgTypes.All)
            AddItem(Msg, Source, ErrInfoText(ex), Typ)
        End Sub

        Private Sub AddItem(Msg As String, Source As String, ErrText As String, Typ As MsgTypes)
            If Typ = MsgTypes.Undefined Then Typ = MsgTypes.All
            SyncLock pLock
                pLastID += 1
                pMessages.Add(New MessageItem With {.ID = pLastID, .Text = If(Msg, ""), .Source = Source, .ErrText = ErrText, .MsgType = Typ})
            End SyncLock
        End Sub

        Private Function ErrInfoText(ErrInfo As Object) As String
            If ErrInfo Is Nothing Then Return Nothing
            If TypeOf ErrInfo Is Microsoft.VisualBasic.ErrObject Then
                Dim e As Microsoft.VisualBasic.ErrObject = DirectCast(ErrInfo, Microsoft.VisualBasic.ErrObject)
                If e.Number = 0 AndAlso String.IsNullOrEmpty(e.Description) Then Return Nothing
                Return "Fehler " & e.Number.ToString & ": " & e.Description
            End If
            If TypeOf ErrInfo Is Exception Then
                Dim ex As Exception = DirectCast(ErrInfo, Exception)
                Return ex.GetType().Name & ": " & ex.Message
            End If
            If TypeOf ErrInfo Is String Then Return DirectCast(ErrInfo, String)
            ' Other values (the callers pass False at one place) carry no error text.
            Return Nothing
        End Function

        Private Function Matches(Typ As MsgTypes, Filter As MsgTypes) As Boolean
            Return Filter = MsgTypes.All OrElse (Typ And Filter) <> 0
        End Function

    End Module

End Namespace
