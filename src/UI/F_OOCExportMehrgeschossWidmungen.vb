Namespace OOCAcad

''' <summary>
''' Asks for the template drawing and layout, the sheet block and the destination of the layout
''' drawings built from multi-storey dedications (UC_OOCDevEnv reads the text boxes after OK).
''' </summary>
Public Class F_OOCExportMehrgeschossWidmungen

End Class

End Namespace
