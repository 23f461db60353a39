''' <summary>
''' Contract the host calls for an importer's toolbar button and file loading.
''' </summary>
Public Interface IBasicInterface

    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
