''' <summary>
''' Contract for loading a file through keyword-style dictionaries and supplying a toolbar button.
''' </summary>
Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
