''' <summary>
''' Contract whose implementers take string-keyed argument dictionaries, returning another
''' dictionary from LoadFile and a ToolStripButton from GetButton.
''' </summary>
Public Interface IBasicInterface
    Function LoadFile(args As System.Collections.Generic.Dictionary(Of String, Object)) As System.Collections.Generic.Dictionary(Of String, Object)
    Function GetButton(ByVal args As System.Collections.Generic.Dictionary(Of String, Object)) As ToolStripButton
End Interface
