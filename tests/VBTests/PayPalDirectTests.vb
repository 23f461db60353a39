Imports System.IO
Imports System.Reflection

''' <summary>
''' PayPalDirectAPI through the program's FinalLoad: the plug-in opens its PayPalDirect form,
''' which the test drives (an account added through AccountSettings, dates, Connect); the SOAP API
''' is the stand-in in stubs/PayPalApi, whose data file PayPalApi.txt gives the expected values.
''' </summary>
Public Class PayPalDirectTests

    Private ReadOnly Messages As New List(Of String)

    ''' <summary>
    ''' Loads through FinalLoad as the PayPal Direct button does, on a first run: user.config holds none
    ''' of the plug-in's settings, so ApiUrl is its default, the stand-in's address. Adds the account
    ''' "Shop" with the given password, then drive fills and answers the form. Gives the plug-in's settings.
    ''' </summary>
    Private Function Run(form As Form1, password As String, drive As Action(Of Form)) As Configuration.ApplicationSettingsBase
        Dim button As ToolStripButton = Form1.LoadPlugins(Path.Combine(Application.StartupPath, "plugins", "PayPalDirectAPI.dll"))
        Dim plugin As Assembly = AppDomain.CurrentDomain.GetAssemblies.First(Function(a) a.FullName = CStr(button.Tag))
        Dim settings = CType(plugin.GetType("PayPalDirectAPI.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        TheProgram.FirstRun(settings)
        Dim stepDone As Integer = 0, until As Date = Date.Now.AddSeconds(90)
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick,
                Sub()
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
                        Dim find As Func(Of String, Control) = Function(n) dialog.Controls.Find(n, True)(0)
                        If Date.Now > until Then
                            dialog.DialogResult = DialogResult.Cancel
                        ElseIf dialog.Name = "AccountSettings" AndAlso stepDone = 1 Then
                            stepDone = 2
                            find("ComboBox1").Text = "Shop" : find("TextBox1").Text = "shop_api1.example.com" : find("TextBox2").Text = password
                            find("TextBox3").Text = "AFcWxV21C7fd0v3bYYYRCpSSRl31A.2pX9sV0eK5yZtPq8Rm3Jc1Hd"
                            CType(find("OK_Button"), Button).PerformClick()
                        ElseIf dialog.Name = "PayPalDirect" AndAlso stepDone = 0 Then
                            stepDone = 1
                            dialog.BeginInvoke(Sub() CType(find("ComboBox1"), ComboBox).SelectedItem = "Add New Account")
                        ElseIf dialog.Name = "PayPalDirect" AndAlso stepDone = 2 AndAlso dialog.Enabled Then
                            stepDone = 3
                            drive(dialog)
                        ElseIf Not {"PayPalDirect", "AccountSettings"}.Contains(dialog.Name) Then
                            Messages.Add(CStr(dialog.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(dialog)))
                            dialog.Close()
                        End If
                    Next
                End Sub
            answerer.Start()
            GetType(Form1).GetMethod("FinalLoad", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {button, plugin.GetType("PayPalDirectAPI.PayPalDirectAPI"), Nothing})
        End Using
        Return settings
    End Function

    ''' <summary>Sets the dates and the "Fee" choice and presses Connect.</summary>
    Private Shared Sub Connect(dialog As Form, first As Date, last As Date)
        CType(dialog.Controls.Find("RadioButton1", True)(0), RadioButton).Checked = True
        CType(dialog.Controls.Find("calStartDate", True)(0), DateTimePicker).Value = first
        CType(dialog.Controls.Find("calEndDate", True)(0), DateTimePicker).Value = last
        CType(dialog.Controls.Find("Button1", True)(0), Button).PerformClick()
    End Sub

    ''' <summary>Starts the stand-in on the port of ApiUrl's default.</summary>
    Private Function StartStandIn() As Process
        Dim standIn As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "PayPalApi", "bin", "Debug", "PayPalApi.exe"))
        Dim api As Process = Process.Start(New ProcessStartInfo("mono", """" & standIn & """ 18443") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.True(api.StandardOutput.ReadLineAsync().Wait(20000), "stand-in did not start")
        Return api
    End Function

    ''' <summary>
    ''' March 2024 of "shop_api1.example.com": four payments (January's, February's and April's are left out),
    ''' three with a fee row, one from a payer without a display name; the pending one is ticked; the
    ''' balance is 100.00 opening plus every payment's gross and fee = 250.81.
    ''' </summary>
    <Fact>
    Public Sub ConnectLoadsTheChosenDatesWithPayeesFeesAndBalance()
        Dim api As Process = StartStandIn()
        Try
            Using form As Form1 = TheProgram.Start()
                Dim settings = Run(form, "QW7ZK2PL9XBN4DR5", Sub(dialog) Connect(dialog, New Date(2024, 3, 1), New Date(2024, 3, 31, 23, 59, 59)))
                Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("FITID")))
                Assert.Equal({"2JX90417VE3386912", "5QN38264RC1150773", "5QN38264RC1150773_fee", "6MB77311PZ0415286", "6MB77311PZ0415286_fee", "8KD24511BX6617400", "8KD24511BX6617400_fee"}, rows.Keys.OrderBy(Function(k) k).ToArray)
                Dim ann As DataRow = rows("8KD24511BX6617400")
                Assert.Equal(Date.Parse("2024-03-02T10:30:00Z"), CDate(ann("Date")))
                Assert.Equal(25D, CDec(ann("Amount")))
                Assert.Equal("CREDIT", CStr(ann("TRNTYPE")))
                Assert.Equal("Ann Smith", CStr(ann("Payee")))
                Assert.Equal("Payment from: Ann Smith", CStr(ann("Memo")))
                Assert.Equal("INV-1001", CStr(ann("Reference")))
                Assert.Equal("Shop", CStr(ann("Account")))
                Assert.Equal(-1.05D, CDec(rows("8KD24511BX6617400_fee")("Amount")))
                Assert.Equal("FEE", CStr(rows("8KD24511BX6617400_fee")("TRNTYPE")))
                Assert.Equal(-12.5D, CDec(rows("2JX90417VE3386912")("Amount")))
                Assert.Equal("Paper Supplies Ltd", CStr(rows("2JX90417VE3386912")("Payee")))
                Assert.True(CBool(rows("6MB77311PZ0415286")("cb")))
                Assert.False(CBool(ann("cb")))
                Assert.Contains(form.payeeTable.Rows.Cast(Of DataRow), Function(p) CStr(p("NAME")) = "Ann Smith")
                ' Bob Jones's payment has no country: his row takes the region of the user.
                Assert.Contains(form.payeeTable.Rows.Cast(Of DataRow), Function(p) CStr(p("NAME")) = "Bob Jones" AndAlso CStr(p("COUNTRY")) = "GBR")
                Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
                Assert.Equal("Shop", CStr(account("Name")))
                Assert.Equal("GBP", CStr(account("Currency")))
                Assert.Equal(250.81D, CDec(account("Balance")))
                Assert.Empty(Messages)
                ' Started again, the program reads the same address and account from user.config.
                settings.Reload()
                Assert.Equal("http://127.0.0.1:18443/2.0/", CStr(settings("ApiUrl")))
                Assert.Contains(CType(settings("pdsettings"), Specialized.StringCollection).Cast(Of String), Function(a) a.StartsWith("Shop^"))
            End Using
        Finally
            api.Kill()
        End Try
    End Sub

    ''' <summary>January 2024: a refund without an invoice ID or custom value takes its parent payment's ID as reference.</summary>
    <Fact>
    Public Sub RefundWithoutInvoiceTakesItsParentAsReference()
        Dim api As Process = StartStandIn()
        Try
            Using form As Form1 = TheProgram.Start()
                Run(form, "QW7ZK2PL9XBN4DR5", Sub(dialog) Connect(dialog, New Date(2024, 1, 1), New Date(2024, 1, 31, 23, 59, 59)))
                Dim rows = TheProgram.ByFitid(form)
                Assert.Equal("3HP11624KM7750128", CStr(rows("7WR40958JD2281645")("Reference")))
                Assert.Equal("INV-0999", CStr(rows("3HP11624KM7750128")("Reference")))
            End Using
        Finally
            api.Kill()
        End Try
    End Sub

    ''' <summary>The stand-in refuses a wrong API password; the form shows its message and nothing loads.</summary>
    <Fact>
    Public Sub WrongCredentialsShowTheApiError()
        Dim shown As String = Nothing
        Dim api As Process = StartStandIn()
        Try
            Using form As Form1 = TheProgram.Start()
                Run(form, "WRONG",
                    Sub(dialog)
                        Connect(dialog, New Date(2024, 3, 1), New Date(2024, 3, 31))
                        Dim label As Control = dialog.Controls.Find("Label5", True)(0), until As Date = Date.Now.AddSeconds(30)
                        Do While label.Text = "" AndAlso Date.Now < until
                            Application.DoEvents()
                        Loop
                        shown = label.Text
                        CType(dialog.Controls.Find("Button2", True)(0), Button).PerformClick()
                    End Sub)
                Assert.Equal("You do not have permissions to make this API call", shown)
                Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
            End Using
        Finally
            api.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub EndDateBeforeStartDateIsRefused()
        Dim refusal As String = Nothing
        Using form As Form1 = TheProgram.Start()
            Run(form, "QW7ZK2PL9XBN4DR5",
                Sub(dialog)
                    Connect(dialog, New Date(2024, 3, 31), New Date(2024, 3, 1))
                    Dim errors As ErrorProvider = CType(dialog.GetType.GetField("_ErrorProvider1", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog), ErrorProvider)
                    refusal = errors.GetError(dialog.Controls.Find("calEndDate", True)(0))
                    CType(dialog.Controls.Find("Button2", True)(0), Button).PerformClick()
                End Sub)
            Assert.Equal("End date should be AFTER start date.", refusal)
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
        End Using
    End Sub

End Class
