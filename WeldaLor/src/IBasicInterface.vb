' Contract whose members take string-keyed argument dictionaries and return either a result
' dictionary or a toolbar button.
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
