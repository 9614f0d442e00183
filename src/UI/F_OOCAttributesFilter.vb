Namespace OOCAcad

''' <summary>
''' Asks for conditions on the attribute values of OOC objects; the objects whose attributes meet
''' them are then selected.
''' </summary>
Public Class F_OOCAttributesFilter

    Private pButtonPressed_OK As Boolean = False

    ''' <summary>The object types offered (OOCObject keyed by the object ID string), when several occur.</summary>
    Public Property OOCObjects As Microsoft.VisualBasic.Collection

    ''' <summary>The one object type whose attributes are filtered.</summary>
    Public Property OOCObject As Global.TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject

    ''' <summary>True when the dialog was closed with OK.</summary>
    Public ReadOnly Property ButtonPressed_OK As Boolean
        Get
            Return pButtonPressed_OK
        End Get
    End Property

    ''' <summary>True when the attributes (of one object) meet the conditions entered.</summary>
    Public Function compareAsFilter(ByVal OOCAttributes As Microsoft.VisualBasic.Collection) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Shows the attributes of OOCObject (or of the types in OOCObjects) as condition rows.</summary>
    Private Sub F_OOCAttributesFilter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Throw New NotImplementedException()
    End Sub

    ''' <summary>Takes the conditions entered and closes the dialog.</summary>
    Private Sub CMD_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        Throw New NotImplementedException()
    End Sub

End Class

End Namespace
