' Defines a contract whose implementers exchange string-keyed argument dictionaries and supply a
' ToolStripButton built from given arguments.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Collections.Generic
Imports System.Windows.Forms

Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
