' Declares the contract DALTAZA_FR implements: loading a file through keyed argument dictionaries,
' and building its toolbar button.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
