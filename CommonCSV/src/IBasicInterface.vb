Imports System.Windows.Forms

''' <summary>
''' Contract every CSV import plug-in implements; inputs and results travel in string-keyed
''' dictionaries, so keys must match.
''' </summary>
Public Interface IBasicInterface
    'IN LoadFile: args("File"); args("Path")
    'OUT LoadFile: args("Data")[][](this is already the rawData from the CSV file)
    Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

    'IN GetButton: args("Lang")[string]: the language in which the Button has to be provided
    'OUT GetButton: args("Button")[ToolStripButton]
    Function GetButton(ByVal args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
