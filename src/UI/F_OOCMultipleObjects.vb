Namespace OOCAcad

''' <summary>
''' Asks for the sub-objects (and their attribute values) of an OOC object that holds sub-objects,
''' before it is assigned.
''' </summary>
Public Class F_OOCMultipleObjects

    Private pButtonPressed_OK As Boolean = False

    ''' <summary>The object with sub-objects; it holds the chosen sub-objects and values after OK.</summary>
    Public Property OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject

    ''' <summary>True when the dialog was closed with OK.</summary>
    Public ReadOnly Property ButtonPressed_OK As Boolean
        Get
            Return pButtonPressed_OK
        End Get
    End Property

    ''' <summary>Shows the sub-objects of OOCObject and waits for the user (modal, owned by Owner).</summary>
    Public Sub myShowAsDialog(ByVal Owner As System.Windows.Forms.IWin32Window)
        Throw New NotImplementedException()
    End Sub

End Class

End Namespace
