' Stand-in for the CAD host program: CadHost.exe <plugin.dll> [drawing]
' Opens a new drawing (or the one named), loads the plug-in as the host's NETLOAD does, then reads
' typed command lines (and the prompt answers) from standard input until QUIT or the end of input.
Module Program

    <STAThread>
    Function Main(args As String()) As Integer
        If args Is Nothing OrElse args.Length < 1 OrElse args.Length > 2 Then
            Console.Error.WriteLine("Usage: CadHost.exe <plugin.dll> [drawing]")
            Return 2
        End If
        Dim host As CadHost.Host
        If args.Length > 1 Then
            Try
                host = CadHost.Host.Create(args(1))
            Catch ex As Exception
                Console.WriteLine("Unable to open drawing " & args(1) & ": " & ex.Message)
                host = CadHost.Host.Create()
            End Try
        Else
            host = CadHost.Host.Create()
        End If
        host.LoadPlugin(args(0))
        host.Run(Console.In)
        host.Quit()
        Return 0
    End Function

End Module
