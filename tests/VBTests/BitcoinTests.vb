' Each test loads the Bitcoin plug-in through the program's own FinalLoad, with the plug-in's
' ApiBase pointed at a given URL. A timer answers modal windows while FinalLoad blocks. On its
' first tick that finds the SelectAccounts dialog, it hands that dialog and its grid to the test's
' drive callback. Every other modal window has its text kept in Messages and is closed. The first
' test starts a local address API process on a free port, and the other two tests use an
' unreachable port and assert on the grid and on messages.
Imports System.IO
Imports System.Reflection

''' <summary>
''' Bitcoin through the program's FinalLoad: the plug-in opens its own SelectAccounts dialog,
''' which the test fills and answers; the address API is the stand-in in stubs/BitcoinApi.
''' </summary>
Public Class BitcoinTests

    ''' <summary>
    ''' Each xUnit test runs on a new class instance, so this list starts empty in every test.
    ''' </summary>
    Private ReadOnly Messages As New List(Of String)

    ''' <summary>
    ''' Loads through FinalLoad as the Bitcoin button does, with the plug-in's ApiBase set to apiBase;
    ''' drive fills and answers the dialog, message boxes are closed and their text kept. Mono's grid
    ''' loses rows added to its bound table while it shows the new row, so drive switches that off first.
    ''' </summary>
    Private Sub Run(form As Form1, apiBase As String, drive As Action(Of Form, DataGridView))
        ' The button's Tag holds the loaded assembly's full name, which is how the next line finds
        ' that assembly.
        Dim button As ToolStripButton = Form1.LoadPlugins(Path.Combine(Application.StartupPath, "plugins", "Bitcoin.dll"))
        Dim plugin As Assembly = AppDomain.CurrentDomain.GetAssemblies.First(Function(a) a.FullName = CStr(button.Tag))
        ' Setting Default.ApiBase by reflection before FinalLoad runs makes the plug-in call the
        ' given URL instead of its configured one.
        Dim settings As Object = plugin.GetType("Bitcoin.My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings.GetType.GetProperty("ApiBase").SetValue(settings, apiBase)
        Dim driven As Boolean = False
        ' FinalLoad is invoked synchronously on the UI thread, so these ticks are only processed
        ' by the message loops of the modal windows it opens.
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick,
                Sub()
                    ' The list is snapshotted with ToList because closing a dialog changes
                    ' OpenForms during the loop.
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
                        If dialog.Name <> "SelectAccounts" Then
                            ' The private msgbox_text field is read if the window has one;
                            ' otherwise the null-conditional call makes the entry Nothing.
                            Messages.Add(CStr(dialog.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(dialog)))
                            dialog.Close()
                        ElseIf Not driven Then
                            driven = True
                            ' Driven outside this tick, so that the next ticks can answer the dialog's message boxes.
                            dialog.BeginInvoke(Sub() drive(dialog, CType(dialog.Controls.Find("DataGridView1", True)(0), DataGridView)))
                        End If
                    Next
                End Sub
            answerer.Start()
            ' The timer is disposed only after FinalLoad returns, so it keeps answering until the
            ' load is over.
            GetType(Form1).GetMethod("FinalLoad", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {button, plugin.GetType("Bitcoin.Bitcoin"), Nothing})
        End Using
    End Sub

    Private Shared Sub Click(dialog As Form, name As String)
        ' This throws if no control of that name exists, because it indexes the first match.
        CType(dialog.Controls.Find(name, True)(0), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' The stand-in's data (stubs/BitcoinApi/BitcoinApi.txt): 1 USD = 0.0002 BTC = 0.9 EUR, so
    ''' 1 BTC = 4500 EUR = 5000 USD; the unconfirmed transaction is ticked and not in the balance.
    ''' </summary>
    <Fact>
    Public Sub TwoAddressesLoadAtTheStandInRate()
        ' Port 0 makes the OS pick a free port, which is read back and released for the API
        ' process to bind.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim standIn As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "BitcoinApi", "bin", "Debug", "BitcoinApi.exe"))
        Dim api As Process = Process.Start(New ProcessStartInfo("mono", """" & standIn & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' The first line the process writes is taken as its ready signal, and the test waits
            ' up to 20 seconds for it.
            Assert.True(api.StandardOutput.ReadLineAsync().Wait(20000), "stand-in did not start")
            Using form As Form1 = TheProgram.Start()
                Run(form, "http://127.0.0.1:" & port & "/api/v1/",
                    Sub(dialog, grid)
                        grid.AllowUserToAddRows = False
                        Dim table As DataTable = CType(grid.DataSource, DataTable)
                        table.Rows.Add("Savings", "1BvBMSEYstWetqTFn5Au4m4GFg7xJaNVN2")
                        table.Rows.Add("Vault", "3J98t1WpEZ73CNmQviecrnyiWrnqRhWNLy")
                        ' Column 2 is the currency for each address: EUR for Savings and USD for
                        ' Vault.
                        grid(2, 0).Value = "EUR" : grid(2, 1).Value = "USD"
                        Click(dialog, "OK_Button")
                    End Sub)
                ' ToDictionary also fails the test if two rows share a FITID.
                Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("FITID")))
                Assert.Equal(4, rows.Count)
                Dim first As DataRow = rows("FITID20240301091500001")
                Assert.Equal(New Date(2024, 3, 1, 9, 15, 0), CDate(first("Date")))
                ' At 1 BTC = 4500 EUR, 2250 EUR is 0.5 BTC.
                Assert.Equal(2250D, CDec(first("Amount")))
                Assert.Equal("CREDIT", CStr(first("TRNTYPE")))
                Assert.Equal("EUR", CStr(first("Currency")))
                Assert.Equal("Savings", CStr(first("Account")))
                Assert.Equal("4a5e1e4baab89f3a32518a88c31bc87f618f76673e2cc77ab2127b7afdeda33b", CStr(first("Memo")))
                Assert.Equal(-900D, CDec(rows("FITID20240304174010001")("Amount")))
                Assert.Equal("DEBIT", CStr(rows("FITID20240304174010001")("TRNTYPE")))
                Assert.True(CBool(rows("FITID20240309120000001")("cb")))
                ' In USD, 1.25 BTC is 6250.
                Assert.Equal(6250D, CDec(rows("FITID20240302080000001")("Amount")))
                Assert.Equal("Vault", CStr(rows("FITID20240302080000001")("Account")))
                Dim accounts = TheProgram.Accounts(form).Rows.Cast(Of DataRow).ToDictionary(Function(a) CStr(a("Name")))
                ' 2250 − 900 = 1350, so the ticked unconfirmed row is not counted.
                Assert.Equal(1350D, CDec(accounts("Savings")("Balance")))
                Assert.Equal("EUR", CStr(accounts("Savings")("Currency")))
                Assert.Equal(6250D, CDec(accounts("Vault")("Balance")))
                Assert.Equal("USD", CStr(accounts("Vault")("Currency")))
            End Using
        Finally
            ' The process is killed in Finally so that it does not outlive a failed assertion.
            api.Kill()
        End Try
    End Sub

    ''' <summary>An address whose checksum fails stays in the editor, marked red, and nothing loads.</summary>
    <Fact>
    Public Sub InvalidAddressIsRefusedByTheGrid()
        Using form As Form1 = TheProgram.Start()
            Dim refused As Boolean = False
            Run(form, "http://127.0.0.1:9/api/v1/",
                Sub(dialog, grid)
                    grid.AllowUserToAddRows = False
                    CType(grid.DataSource, DataTable).Rows.Add("Savings", "1BvBMSEYstWetqTFn5Au4m4GFg7xJaNVN2")
                    grid.CurrentCell = grid(1, 0)
                    grid.BeginEdit(True)
                    ' The edited address differs from the valid one only in its last character.
                    grid.EditingControl.Text = "1BvBMSEYstWetqTFn5Au4m4GFg7xJaNVN3"
                    ' Refusal needs all three: EndEdit returns False, the cell is red, and the old
                    ' value is kept.
                    refused = Not grid.EndEdit() AndAlso grid(1, 0).Style.ForeColor = Drawing.Color.Red AndAlso CStr(grid(1, 0).Value) = "1BvBMSEYstWetqTFn5Au4m4GFg7xJaNVN2"
                    ' The edit is cancelled so that the Cancel button can close the dialog.
                    grid.CancelEdit()
                    Click(dialog, "Cancel_Button")
                End Sub)
            Assert.True(refused)
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OkWithNoAddressAsksForOne()
        Using form As Form1 = TheProgram.Start()
            Run(form, "http://127.0.0.1:9/api/v1/",
                Sub(dialog, grid)
                    ' OK with no rows opens a modal message box, and PerformClick returns once a
                    ' later tick closes it, which is why drive runs through BeginInvoke.
                    Click(dialog, "OK_Button")
                    Click(dialog, "Cancel_Button")
                End Sub)
            Assert.Contains(Messages, Function(m) m.Contains("Please add at least one Bitcoin address."))
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
        End Using
    End Sub

End Class
