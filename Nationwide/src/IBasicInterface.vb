''' <summary>
''' Implementers receive named arguments as string-keyed dictionaries and return either a dictionary
''' or a ToolStripButton.
''' </summary>
Public Interface IBasicInterface

    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
