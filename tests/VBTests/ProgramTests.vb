''' <summary>
''' Three tests start the main window through TheProgram.Start and check what it shows. The first
''' reads the first-column labels of the summary grid, the currency list and the toolbar combo box.
''' The second puts unreadable text into the stored accounts setting and checks that the program
''' still starts with an empty account set. It clears the shared static dictionary before and after,
''' and its Finally block restores the setting. The third renames one account in the accounts grid
''' and checks the Account value of every transaction.
''' </summary>
Public Class ProgramTests
    <Fact>
    Public Sub StartsToItsMainWindow()
        Using form = TheProgram.Start()
            Assert.Equal({"Start Date", "End Date", "Primary Currency", "Closing Balance"}, form.DataGridView2.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)))
            Assert.Contains("GBP", form.CurrencyList)
            Assert.Contains("BTC", form.CurrencyList)
            Assert.True(form.ToolStripComboBox1.Items.Count > 1)
        End Using
    End Sub

    ''' <summary>A stored account set that cannot be read gives way to an empty one, and the program starts.</summary>
    <Fact>
    Public Sub StartsWhenTheStoredAccountsAreUnreadable()
        ' This private shared field holds the dictionary once it has been read. Clearing it before
        ' the start keeps an already loaded dictionary from hiding the planted text. Clearing it
        ' in Finally keeps later tests from inheriting the empty one.
        Dim field As Reflection.FieldInfo = GetType(SerializedSettings).GetField("_accountsDictionary", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        Dim stored As String = OFX_and_QIF_Writer.My.MySettings.Default.SerializedAcs
        Try
            ' The text is JSON cut off after its first key, so it cannot be parsed.
            OFX_and_QIF_Writer.My.MySettings.Default.SerializedAcs = "{""Shop"":"
            field.SetValue(Nothing, Nothing)
            Using form = TheProgram.Start()
                Assert.Empty(SerializedSettings.AccountsDictionary)
            End Using
        Finally
            OFX_and_QIF_Writer.My.MySettings.Default.SerializedAcs = stored
            field.SetValue(Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>Renaming one account in the accounts grid renames only that account's transactions.</summary>
    <Fact>
    Public Sub RenamingAnAccountRenamesOnlyItsTransactions()
        Using form = TheProgram.Start()
            TheProgram.Load(form, "OFXFile.dll", TheProgram.Data("007/two_accounts.ofx"))
            Dim card = form.DataGridView3.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("Name").Value) = "22222222")
            form.DataGridView3.CurrentCell = card.Cells("Name")
            form.DataGridView3.BeginEdit(True)
            form.DataGridView3.EditingControl.Text = "Card"
            form.DataGridView3.EndEdit()
            ' Ordering by FITID gives a fixed order. The two transactions of 11111111 keep that
            ' name, and only the card's transaction takes "Card".
            Assert.Equal({"11111111", "11111111", "Card"}, TheProgram.Rows(form).Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("FITID"))).Select(Function(r) CStr(r("Account"))))
        End Using
    End Sub
End Class
