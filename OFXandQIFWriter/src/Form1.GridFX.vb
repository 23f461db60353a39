Imports System.IO.Ports
Imports System.Management
Imports System.Management.Instrumentation
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports OFX_and_QIF_Writer.Form1.Process_DPI_Awareness

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Values equal the Windows PROCESS_DPI_AWARENESS constants, so keep each number unchanged.
    ''' </summary>
    Public Enum Process_DPI_Awareness
        Process_DPI_Unaware = 0
        Process_System_DPI_Aware = 1
        Process_Per_Monitor_DPI_Aware = 2
    End Enum

    ''' <summary>
    ''' Shows the transactions grid's column while the FX button still reads "Show FX" (its text
    ''' flips after this), and hides it otherwise.
    ''' </summary>
    Private Sub UpdateGridFX(sender As Object, columnName As String)
        DataGridView1.Columns(columnName).Visible = DirectCast(sender, ToolStripButton).Text = "Show FX"
    End Sub

End Class
