' Contract for loading a file and supplying a toolbar button via string-keyed dictionaries.
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
