' Declares a contract for plug-in style components that load a file and supply a toolbar button.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Interface IBasicInterface

#Region "Public Functions"

    ''' <summary>
    ''' Inputs and results are string-keyed object maps, so callers and implementers must agree on
    ''' the key names.
    ''' </summary>
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton

#End Region

End Interface
