' Declares a contract whose two members each take a string-keyed dictionary of loosely typed
' arguments.
Imports System.Windows.Forms

Public Interface IBasicInterface
    ''' <summary>
    ''' The result is also a string-keyed dictionary, so callers and implementers must agree on its
    ''' keys.
    ''' </summary>
    Function LoadFile(ByVal args As Generic.Dictionary(Of String, Object)) As Generic.Dictionary(Of String, Object)
    Function GetButton(ByVal args As Generic.Dictionary(Of String, Object)) As ToolStripButton
End Interface
