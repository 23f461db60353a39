''' <summary>
''' Contract each bank importer implements: load a file and supply its toolbar button.
''' </summary>
Public Interface IBasicInterface

    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
