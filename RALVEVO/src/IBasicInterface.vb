' Defines a contract whose two members both take string-keyed argument dictionaries, so
' implementers and callers must agree on key names and value types without compiler checks.
Imports System.Windows.Forms.VisualStyles

''' <summary>
''' LoadFile's returned dictionary is equally untyped, so its keys form part of the contract too.
''' </summary>
Public Interface IBasicInterface

    '================ Init Button ================
    '==============================================
    'Get datas from windows
    '==============================================
    'Return        : System.Windows.Forms.ToolStripButton 
    Function GetButton(args As Dictionary(Of String, Object)) As System.Windows.Forms.ToolStripButton
    '================ Load Data ================


    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

End Interface
