''' <summary>
''' Contract for statement importers: build a toolbar button and load a file.
''' </summary>
Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As System.Windows.Forms.ToolStripButton
End Interface
