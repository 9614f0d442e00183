Namespace OOCKernel

    ''' <summary>
    ''' The context of one kernel operation. Every call into the kernel gets a new one, and the
    ''' kernel hands it on to the draw and delete callbacks it raises during that operation.
    ''' </summary>
    Public Class OOCKernelMessage

        Public Sub New()
        End Sub

    End Class

End Namespace
