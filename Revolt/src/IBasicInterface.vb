''' <summary>
''' Implementers take string-keyed argument dictionaries, returning loaded-file results or a
''' ToolStripButton.
''' </summary>
Public Interface IBasicInterface

    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
