' Contract for an importer: parse a file from named arguments and supply its toolbar button.
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
