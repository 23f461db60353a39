Imports System.IO
Imports System.Reflection

''' <summary>
''' How the program joins its plug-ins: buttons made at start from the plugins folder, a click
''' that loads the chosen file, and a .qif file given at start.
''' </summary>
Public Class JoinTests

    ''' <summary>Runs <paramref name="act"/> while the fixture's own answerer closes message boxes and types <paramref name="file"/> into a file dialog.</summary>
    Private Shared Sub Answering(file As String, act As Action)
        GetType(TheProgram).GetField("answerFile", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, file)
        Dim answer = GetType(TheProgram).GetMethod("Answer", BindingFlags.NonPublic Or BindingFlags.Static)
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick, Sub(s, e) answer.Invoke(Nothing, {s, e})
            answerer.Start()
            act()
            For i = 1 To 20
                Application.DoEvents()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StartMakesPluginButtonAndClickLoadsChosenFile()
        Using form = TheProgram.Start()
            Dim button = form.ToolStrip2.Items.OfType(Of ToolStripButton).Single(Function(b) b.Text = "ABN Amro (NL)")
            Assert.Equal(AssemblyName.GetAssemblyName(Path.Combine(Application.StartupPath, "plugins", "ABNAmroNL.dll")).FullName, button.Tag)
            button.Visible = True
            Answering(TheProgram.Data("010/abn.tab"), AddressOf button.PerformClick)

            Dim rows = TheProgram.Rows(form)
            Assert.Equal(2, rows.Rows.Count)
            Assert.Equal(New Date(2023, 3, 15), CDate(rows.Rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows.Rows(0)("Amount")))
            Assert.Equal("DEBIT", rows.Rows(0)("TRNTYPE"))
            Assert.Equal(1000D, CDec(rows.Rows(1)("Amount")))
            Assert.Equal("ACME BV", rows.Rows(1)("Payee"))
            Dim account = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("123456789", account("Name"))
            Assert.Equal("EUR", account("Currency"))
            Assert.Equal(2222.06D, CDec(account("Balance")))
        End Using
    End Sub

    <Fact>
    Public Sub QifFileGivenAtStartIsLoaded()
        Using form = TheProgram.Start()
            ' What Form1_Load keeps from the command line and V5Worker loads once the licence or trial is good.
            form.autoloadQFXQIF = TheProgram.Data("005/test.qif")
            Answering(Nothing, Sub() form.OnloadQFXQIF())

            Dim rows = TheProgram.Rows(form)
            Assert.Equal(2, rows.Rows.Count)
            Assert.Equal(New Date(2023, 3, 15), CDate(rows.Rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows.Rows(0)("Amount")))
            Assert.Equal("TESCO STORES", rows.Rows(0)("Payee"))
            Assert.Equal(1000D, CDec(rows.Rows(1)("Amount")))
            Assert.Equal("1234567890", TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single()("Name"))
        End Using
    End Sub
End Class
