' Stand-in helper of the maker's libraries: writes text to the CAD host's command line.
Namespace TORTERIO.TORTERIOAcadConn

    Friend Module HostCommandLine

        ''' <summary>
        ''' Writes the text to the command line of the active document (the host's command line); without
        ''' an open document to standard output.
        ''' </summary>
        Friend Sub WriteText(Text As String)
            Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then
                doc.Editor.WriteMessage("{0}", Text)
            Else
                Console.Out.Write(Text)
                Console.Out.Flush()
            End If
        End Sub

    End Module

End Namespace
