' Declares the contract for an import plugin: load a file into tables and supply a toolbar button.
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
