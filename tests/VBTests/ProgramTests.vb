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
End Class
