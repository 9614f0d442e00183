''' <summary>
''' The start: the host loads the plug-in as its NETLOAD does. The licence stand-in always refuses,
''' so Initialize ends in the plug-in's own licence message and exception, no palette is built, and
''' the host goes on running commands.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub LoadingThePlugInEndsInTheLicenceRefusal()
        ' as in a process that has not loaded the plug-in yet: the first OOCLoad shows its messages
        GetType(OOC_UiMain).GetField("firstLoadActive", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, True)
        Dim host = CadHost.Host.Create()
        host.Output = New IO.StringWriter()
        ' a start before this one (another test) used up the plug-in's first load, which shows the messages
        GetType(OOC_UiMain).GetField("firstLoadActive", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, True)

        Try
            Dim printed = host.LoadPlugin(GetType(OOC_UiMain).Assembly.Location)

            Assert.Contains("Fehler bei Registrierung der OoC-Lizenz", printed)
            Assert.Equal("Fehler beim Registrieren von OoC", host.LastException.Message)
            Assert.Null(OOC_UiMain.OOCMainUI)
            Assert.Null(OOC_UiMain.OOCDrawingProperties)
            Assert.Contains("OOCLOAD", host.CommandNames.Select(Function(n) n.ToUpperInvariant()))

            Dim answer = host.RunCommand("OOCLoad")

            Assert.Contains("Fehler bei Registrierung der OoC-Lizenz", answer)
            Assert.Null(OOC_UiMain.OOCMainUI)
            host.Quit()
        Finally
            ' the refusal stays recorded in the plug-in; the other tests start behind the check
            GetType(OOC_UiMain).GetField("isRegistered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, True)
        End Try
    End Sub

End Class
