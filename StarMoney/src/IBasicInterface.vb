' Defines a contract with one dictionary-in, dictionary-out call and one call returning a toolbar
' button.
Imports System.Collections.Generic
Imports System.Windows.Forms
Public Interface IBasicInterface
    ''' <summary>
    ''' Inputs and results are untyped values keyed by string, so implementers and callers must
    ''' agree on the keys.
    ''' </summary>
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
