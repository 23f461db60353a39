Imports System.Windows.Forms

''' <summary>
''' Plug-in contract: LoadFile exchanges string-keyed arguments; GetButton supplies a toolbar
''' button.
''' </summary>
Public Interface IBasicInterface
    'The interface definition for loading the control.
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
