''' <summary>
''' Contract for implementers that take string-keyed argument dictionaries and return either a
''' result dictionary or a Windows Forms ToolStripButton.
''' </summary>
Public Interface IBasicInterface

    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
