Imports Bricscad.ApplicationServices
Imports Bricscad.Colors
Imports Bricscad.DatabaseServices
Imports Bricscad.EditorInput
Imports Bricscad.Interop
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Imports ISM = TORTERIOConnectionModule

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "Ribbon actions (splitting, joining, autoassigning)..."

    ''' <summary>
    ''' Values sit in blocks of 16 per action family, with variants numbered up from each block's
    ''' base, so a new variant must stay below the next block.
    ''' </summary>
    Public Enum OOCActionType As Byte
        AssignCAD = 16
        AssignCADmultipleByLayer = 17
        AssignCADmultipleBySelect = 18

        AssignOOC = 32
        AssignOOCFromConfig = 33

        Split = 48
        SplitMultipleByLayer = 49
        SplitMultipleBySelect = 50

        Join = 64 'Sammenslåing, støtter sammenføyning av valgte objekter der mer enn ett kan være utpekt som sluttobjekt.

        AssignFDOmultipleBySelect = 80
    End Enum

    Partial Private Class OOCAutoAssignMatch

#Region "Private objects"

        ' Logisk blokk for å søke etter Attributt-tagg og verdi i geometrien til cad-objektet.
        ' Hvis begge verdier samsvarer anses objektet som et kriterium-objekt.
        Partial Friend Class AttMatchValue
            Friend pAttTagString As String = "*"
            Friend pAttTextString As String = "*"
            Sub New(ConfigLinePart As String)
                ' Config part reads "TAG|TEXT"; both are trimmed and upper-cased, so " Name | Pump
                ' " gives NAME and PUMP.
                pAttTagString = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 0, "|").Trim().ToUpper()
                pAttTextString = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 1, "|").Trim().ToUpper()
            End Sub
        End Class

        ' Sammenligning av objektenes EED-verdier er et alternativ for sammenligning av 2 objekters properties.
        Friend Class EEDMatchValue
            Friend pEEDAppName As String = "*"
            Friend pEEDValIndex As Integer
            Friend pEEDValue As String = "*"
            Sub New(ConfigLinePart As String)
                pEEDAppName = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 0, "|").Trim().ToUpper()
                ' Val reads only leading digits, so a non-numeric index becomes 0 and "2.6" rounds
                ' to 3.
                pEEDValIndex = CInt(Val(TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 1, "|").Trim()))
                ' The value is kept as written, neither trimmed nor upper-cased like the app name.
                pEEDValue = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ConfigLinePart, 2, "|")
            End Sub
        End Class

#End Region 'Private objects

    End Class

#End Region 'Ribbon actions (splitting, joining, autoassigning)..."

End Class
End Namespace
