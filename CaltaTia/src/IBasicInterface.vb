''' <summary>
''' Contract taking string-keyed argument dictionaries, returning a result dictionary or a
''' ToolStripButton.
''' </summary>
Public Interface IBasicInterface
Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
Function GetButton (Byval args As Dictionary(Of String, Object)) As System.Windows.Forms.ToolStripButton	   
End Interface
