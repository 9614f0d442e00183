Namespace OOCAcad

    ''' <summary>
    ''' Steps that depend on the process architecture of the host (x86 or x64).
    ''' </summary>
    Public Class AcadProcArchSpecific

        ''' <summary>
        ''' Hands the loaded configuration (OOC_UiMain.OOCConfigData) to the spatial database tab.
        ''' </summary>
        Public Shared Sub setConfigData()
            OOC_UiMain.pOOCOracle.OOCConfigData = OOC_UiMain.OOCConfigData
        End Sub

    End Class

End Namespace
