' Contract each importer plug-in meets: load a statement, and supply its toolbar button.
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
