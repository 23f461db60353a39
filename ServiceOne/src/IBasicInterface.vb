' Declares the contract a file importer implements: load a file, supply a toolbar button.
Imports System.Windows.Forms
Public Interface IBasicInterface

    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
