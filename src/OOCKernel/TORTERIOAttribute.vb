Namespace OOCKernel

    ''' <summary>
    ''' A named attribute value of a kernel object. Attribute collections are
    ''' Microsoft.VisualBasic.Collection objects keyed by Key ("TORTERIOKey_" and the upper-case
    ''' name).
    ''' </summary>
    Public Class TORTERIOAttribute

        Private Const KeyPrefix As String = "TORTERIOKey_"

        Public Sub New(ByVal Name As String, ByVal Value As Object)
            Me.Name = Name
            Me.Value = Value
        End Sub

        Public Property Name As String

        Public Property Value As Object

        ''' <summary>
        ''' The key of the attribute in an attribute collection: "TORTERIOKey_" and the name in
        ''' upper case.
        ''' </summary>
        Public ReadOnly Property Key As String
            Get
                Return KeyPrefix & If(Name, "").ToUpper()
            End Get
        End Property

        ''' <summary>
        ''' Name and value joined by Separator, e.g. "STRASSE:Hauptweg" for ":".
        ''' </summary>
        Public Function PairString(ByVal Separator As String) As String
            Return Name & Separator & If(Value Is Nothing, "", Value.ToString())
        End Function

    End Class

End Namespace
