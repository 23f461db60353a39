' Contract for loading a file and supplying a toolbar button, each driven by string-keyed argument
' dictionaries.
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
