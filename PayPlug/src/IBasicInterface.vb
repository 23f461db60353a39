' Declares a contract that loads a file and builds a toolbar button, both driven by string-keyed
' object dictionaries.
Imports System.Windows.Forms

Public Interface IBasicInterface
	Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
	Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
