' Defines a contract that pairs file loading, driven by string-keyed argument dictionaries, with
' supplying a toolbar button.
Imports System.Collections.Generic
Imports System.Windows.Forms
Public Interface IBasicInterface

	Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

	Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
