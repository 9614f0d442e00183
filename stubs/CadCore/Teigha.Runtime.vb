' Stand-in for the CAD host's Teigha.Runtime namespace: the command attribute, its flags, the
' load hook that the host calls on a plug-in, the runtime class of a database object and the host's
' exception with its error status.
Namespace Teigha.Runtime

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPerspective = 8
        NoMultiple = 16
        NoTileMode = 32
        NoPaperSpace = 64
        NoOem = 256
        Undefined = 512
        InProgress = 1024
        Defun = 2048
        NoNewStack = 65536
        NoInternalLock = 131072
        DocReadLock = 524288
        DocExclusiveLock = 1048576
        Session = 2097152
        Interruptible = 4194304
        NoHistory = 8388608
        NoUndoMarker = 16777216
        NoBlockEditor = 33554432
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags

        Public Sub New(globalName As String)
            Me.New(globalName, CommandFlags.Modal)
        End Sub

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>The runtime class of a database object: its class name and its DXF name.</summary>
    Public NotInheritable Class RXClass
        Private ReadOnly _name As String
        Private ReadOnly _dxfName As String

        Friend Sub New(name As String, dxfName As String)
            _name = name
            _dxfName = dxfName
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property DxfName As String
            Get
                Return _dxfName
            End Get
        End Property
    End Class

    ''' <summary>The host's error codes; an Exception's message is the code's name with an "e" in front.</summary>
    Public Enum ErrorStatus
        OK = 0
        NullObjectId
        InvalidInput
        KeyNotFound
        WasErased
        NotOpenForWrite
        UnknownHandle
        NotInDatabase
        AlreadyInDb
        WrongDatabase
        InvalidIndex
        NoActiveTransactions
        RegappIdNotFound
        NotTopTransaction
        NullObjectPointer
        DuplicateRecordName
        NotApplicable
        CannotScaleNonUniformly
        InvalidExtents
        FileNotFound
    End Enum

    ''' <summary>The exception the host throws for a failed database or geometry operation.</summary>
    Public Class Exception
        Inherits System.Exception

        Private ReadOnly _status As ErrorStatus

        Public Sub New(status As ErrorStatus)
            Me.New(status, "e" & status.ToString())
        End Sub

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            _status = status
        End Sub

        Public ReadOnly Property ErrorStatus As ErrorStatus
            Get
                Return _status
            End Get
        End Property
    End Class

End Namespace
