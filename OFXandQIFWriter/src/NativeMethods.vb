Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Friend NotInheritable Class NativeMethods
    ''' <summary>
    ''' shcore.dll exists from Windows 8.1 on; elsewhere the call throws and the callers ignore it.
    ''' </summary>
    <DllImport("shcore.dll")>
    Friend Shared Function SetProcessDpiAwareness(ByVal value As Form1.Process_DPI_Awareness) As Integer
    End Function
End Class

Friend Module ControlExtensions
    ''' <summary>
    ''' Sets the protected DoubleBuffered property of a grid.
    ''' </summary>
    <Extension()>
    Friend Sub DoubleBuffered(ByVal dgv As DataGridView, ByVal setting As Boolean)
        GetType(DataGridView).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(dgv, setting, Nothing)
    End Sub
End Module
