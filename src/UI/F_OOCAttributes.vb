''' <summary>
''' Asks for the attribute values of an OOC object before it is assigned, or for the values of the
''' manually entered attributes of an export.
''' </summary>
Public Class F_OOCAttributes

    ''' <summary>How the attributes are offered.</summary>
    Public Enum ShowAsFilterEnum
        None = 0
    End Enum

    Private pButtonPressed_OK As Boolean = False
    Private pCMDVisible_getDataFromExistingObject As Boolean = False

    ''' <summary>The object whose attribute values are asked for; it holds the values after OK.</summary>
    Public Property OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject

    ''' <summary>The definitions of the manually entered attributes; they hold the values after OK.</summary>
    Public Property ManualAttributes As Global.TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc

    ''' <summary>How the attributes are offered (None: as values to enter).</summary>
    Public Property ShowAsFilter As ShowAsFilterEnum = ShowAsFilterEnum.None

    ''' <summary>Whether the button that takes the values from an object of the drawing is shown.</summary>
    Public Property CMDVisible_getDataFromExistingObject As Boolean
        Get
            Return pCMDVisible_getDataFromExistingObject
        End Get
        Set(ByVal value As Boolean)
            pCMDVisible_getDataFromExistingObject = value
            Me.CMD_getDataFromExistingObject.Visible = value
        End Set
    End Property

    ''' <summary>True when the dialog was closed with OK.</summary>
    Public ReadOnly Property ButtonPressed_OK As Boolean
        Get
            Return pButtonPressed_OK
        End Get
    End Property

    ''' <summary>Gives the dialog the stored size.</summary>
    Public Sub setSize(ByVal FormSize As System.Drawing.Size)
        Me.Size = FormSize
    End Sub

    ''' <summary>Shows the attributes of OOCObject (or ManualAttributes) for input.</summary>
    Private Sub F_OOCAttributes_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Takes the values entered into the object and closes the dialog.</summary>
    Private Sub CMD_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        Throw New NotImplementedException()
    End Sub

End Class
