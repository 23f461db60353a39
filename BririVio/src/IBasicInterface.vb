' Declares a contract whose implementers load from a string-keyed argument dictionary and supply a
' toolbar button.
Imports System.Windows.Forms

Public Interface IBasicInterface
    'Methods
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
