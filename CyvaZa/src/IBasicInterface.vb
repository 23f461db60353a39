''' <summary>
''' Pairs a dictionary-in, dictionary-out file load with a ToolStripButton built from string-keyed
''' arguments.
''' </summary>
Public Interface IBasicInterface
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
