''' <summary>
''' Loads the QIF date choice and the header and number flags from My.Settings into the dialog. On
''' OK it writes them back, saves them, shows Form1's ToolStripButton1 and closes. A stored QIFDate
''' that is not numeric or lies outside 1 to the item count selects the first entry.
''' </summary>
Public Class QIF_Settings

    ''' <summary>
    ''' The list index + 1 is the QIFDate value the QIF writer reads ("1" is the short date).
    ''' </summary>
    Private Sub QIF_Settings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DateBox.SelectedIndex = If(IsNumeric(My.Settings.QIFDate) AndAlso CInt(My.Settings.QIFDate) >= 1 AndAlso CInt(My.Settings.QIFDate) <= DateBox.Items.Count, CInt(My.Settings.QIFDate) - 1, 0)
        HeadBox.Checked = My.Settings.QIFHead
        NumBox.Checked = My.Settings.QIFNum
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        My.Settings.QIFDate = CStr(DateBox.SelectedIndex + 1)
        My.Settings.QIFHead = HeadBox.Checked
        My.Settings.QIFNum = NumBox.Checked
        My.Settings.Save()
        Form1.ToolStripButton1.Visible = True
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
