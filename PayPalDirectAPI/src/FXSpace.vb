Namespace FXSpace

    ''' <summary>
    ''' The program's machine value and key (V5FX.V5IP, compiled in from 003's V5FX.vb) under the
    ''' names this plug-in uses.
    ''' </summary>
    Public Class MyIP : Inherits V5FX.V5IP
        Public Function GetMotherBoardID() As String
            Return GetMB()
        End Function
    End Class

    ''' <summary>The program's V5FX.OFXIP cipher under this plug-in's name.</summary>
    Public Class OFXIP : Inherits V5FX.OFXIP
        Public Sub New(key As String)
            MyBase.New(key)
        End Sub
    End Class
End Namespace
