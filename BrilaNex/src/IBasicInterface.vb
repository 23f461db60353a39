' Declares a contract for loading a file through string-keyed dictionaries and supplying a toolbar
' button.
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
