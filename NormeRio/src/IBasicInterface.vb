' Declares a contract for components that take named, untyped arguments and return a result
' dictionary or a toolbar button.
Imports System
Imports System.Windows.Forms

Public Interface IBasicInterface
    ' Loads data, returns dictionary
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    ''' <summary>
    ''' Argument values arrive as Object, so each implementer must cast every entry it reads.
    ''' </summary>
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
