''' <summary>
''' Plug-in contract: load a statement file into tables and supply a toolbar button.
''' </summary>
Public Interface IBasicInterface

    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
