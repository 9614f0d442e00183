Namespace OOCAcad

    ''' <summary>
    ''' The settings of one connected drawing (tolerance, segmentation, display representations
    ''' with their active flags and scales, terrain, ...), kept in the drawing. The default Item
    ''' gives a setting by its key.
    ''' </summary>
    Public Class OOCDrawingInfo

        Private pKernelConnDoc As OOCKernelConnDoc

        ''' <summary>
        ''' Reads the settings of the drawing of KernelConnDoc; failures are logged as messages.
        ''' </summary>
        Public Sub New(ByVal KernelConnDoc As OOCKernelConnDoc)
            pKernelConnDoc = KernelConnDoc
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' The setting stored under Key.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' The drawing's display representations (LstItemDispRep) with their active flags and
        ''' scales.
        ''' </summary>
        Public ReadOnly Property OOCDispRepColl As Microsoft.VisualBasic.Collection
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' The drawing's entry for the display representation with the given ID.
        ''' </summary>
        Public Function getDispRepInfo(ByVal DispRepID As String) As LstItemDispRep
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Releases the reference to the drawing's connection.
        ''' </summary>
        Public Sub myFinalize()
            pKernelConnDoc = Nothing
        End Sub

    End Class

End Namespace
