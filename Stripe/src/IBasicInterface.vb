''' <summary>
''' Contract the program calls on every import plug-in; arguments and results travel in
''' string-keyed dictionaries.
''' </summary>
Public Interface IBasicInterface
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
