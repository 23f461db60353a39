Imports System.IO

Public Class Licence

    ''' <summary>
    ''' The code is stored encrypted the way V5Worker reads it, and V5Worker then decides; a code
    ''' that does not verify leaves the importer toolbar disabled.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If String.IsNullOrEmpty(CodeBox.Text.Trim) OrElse Form1.V5Worker.IsBusy Then Exit Sub
        Dim PKGen As New V5FX.V5IP
        File.WriteAllText(Path.Combine(Application.StartupPath, "V5License.dat"), New V5FX.OFXIP(PKGen.PKFunction(My.Application.Info.AssemblyName, PKGen.GetMB)).EncryptData(CodeBox.Text.Trim))
        Form1.V5Worker.RunWorkerAsync()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Close()
    End Sub

End Class
