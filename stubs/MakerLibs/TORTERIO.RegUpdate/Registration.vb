' Stand-in for the maker's registration service (TORTERIO.RegUpdate.Registration), which can't be
' had here. It stands for a licence server that is not reachable, so every check is refused.
Namespace TORTERIO.RegUpdate.Registration

    Public Class Registration

        ''' <summary>
        ''' Asks the registration service whether the product is licensed on this machine. The service
        ''' is not available, so the answer is always False.
        ''' </summary>
        Public Shared Function TORTERIO_isregistered(AppName As String, RegisterNr As String, MainVersion As String, CompileDate As String, Optional b5 As Boolean = False, Optional b6 As Boolean = True, Optional ProductName As String = "", Optional b8 As Boolean = False) As Boolean
            Return False
        End Function

    End Class

End Namespace
