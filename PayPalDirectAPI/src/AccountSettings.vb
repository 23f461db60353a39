''' <summary>
''' Adds a PayPal account to My.Settings.pdsettings as "Name^Username^Password^Signature", the
''' three API credentials kept through StringSafe. A name already listed is replaced.
''' </summary>
Public Class AccountSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Load reads this combo's Items, so it must be set before the form is shown, or Load throws on
    ''' Nothing.
    ''' </summary>
    Public PayPalDirectCombo As ComboBox
    Friend WithEvents ComboBox1 As New ComboBox With {.Name = "ComboBox1", .Bounds = New Rectangle(110, 12, 230, 21)}
    Friend WithEvents TextBox1 As New TextBox With {.Name = "TextBox1", .Bounds = New Rectangle(110, 42, 230, 21)}
    Friend WithEvents TextBox2 As New TextBox With {.Name = "TextBox2", .Bounds = New Rectangle(110, 72, 230, 21), .UseSystemPasswordChar = True}
    Friend WithEvents TextBox3 As New TextBox With {.Name = "TextBox3", .Bounds = New Rectangle(110, 102, 230, 21)}
    Friend WithEvents OK_Button As New Button With {.Name = "OK_Button", .Text = "OK", .Bounds = New Rectangle(180, 140, 75, 25)}
    ''' <summary>
    ''' Clicking this button closes the dialog with Cancel through its DialogResult, without any
    ''' Click handler.
    ''' </summary>
    Friend WithEvents Cancel_Button As New Button With {.Name = "Cancel_Button", .Text = "Cancel", .Bounds = New Rectangle(265, 140, 75, 25), .DialogResult = DialogResult.Cancel}
    Friend WithEvents ErrorProvider1 As New ErrorProvider

    Public Sub New()
        Text = "Add PayPal Account" : Name = "AccountSettings"
        ClientSize = New Size(360, 180) : FormBorderStyle = FormBorderStyle.FixedDialog : StartPosition = FormStartPosition.CenterParent
        AcceptButton = OK_Button : CancelButton = Cancel_Button : ErrorProvider1.ContainerControl = Me
        ' The labels start at 15 and step by 30, so each sits beside its field at 12, 42, 72 and
        ' 102.
        Dim y As Integer = 15
        For Each caption As String In {"Account name", "API Username", "API Password", "API Signature"}
            Controls.Add(New Label With {.Text = caption, .Bounds = New Rectangle(10, y, 95, 20)}) : y += 30
        Next
        Controls.AddRange({ComboBox1, TextBox1, TextBox2, TextBox3, OK_Button, Cancel_Button})
    End Sub

    Private Sub AccountSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The names already in the PayPal dialog's list can be picked to replace their credentials.
        For Each item As Object In PayPalDirectCombo.Items
            ' These two list entries are not account names, so they are never offered for
            ' replacement.
            If Not {"Add New Account", "Sandbox"}.Contains(CStr(item)) Then ComboBox1.Items.Add(item)
        Next
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        For Each box As Control In {ComboBox1, TextBox1, TextBox2, TextBox3}
            ' A valid field gets Nothing, which clears any error left from an earlier click. The
            ' caret is barred because it separates the fields of the saved line.
            ErrorProvider1.SetError(box, If(box.Text.Trim.Length = 0 OrElse box.Text.Contains("^"), "Required, without ""^"".", Nothing))
        Next
        If {ComboBox1, TextBox1, TextBox2, TextBox3}.Any(Function(c) ErrorProvider1.GetError(c).Length > 0) Then Exit Sub
        Dim name As String = ComboBox1.Text.Trim
        ' ToList copies the lines first, so removing from pdsettings does not disturb the loop.
        ' Every line whose trimmed first field equals the name, case included, is removed.
        For Each line As String In My.Settings.pdsettings.Cast(Of String).ToList
            If line.Split("^"c).First.Trim = name Then My.Settings.pdsettings.Remove(line)
        Next
        Using safe As New StringSafe
            ' The name stays plain so later clicks can match on it.
            My.Settings.pdsettings.Add(String.Join("^", name, safe.EncryptString(TextBox1.Text.Trim), safe.EncryptString(TextBox2.Text.Trim), safe.EncryptString(TextBox3.Text.Trim)))
        End Using
        My.Settings.Save()
        ' Setting DialogResult closes the dialog with OK.
        DialogResult = DialogResult.OK
    End Sub
End Class
