''' <summary>
''' The Visual Basic importers 101 to 111 (SumUp, UOB (SG), USAA, Virgin Money) load their samples
''' through their buttons in the program.
''' </summary>
Public Class Importers101to111

    ''' <summary>The failed sale TX002 and the "Card:" line give no rows; the sale's fee is a row of its own; the sale's memo is its payment type. The short "Card:,1234" line that comes first gives the rows' account, without an error.</summary>
    <Fact>
    Public Sub SumUpLoadsSuccessfulSaleAndItsFee()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "SumUp.dll", TheProgram.Data("101/101.csv"))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToList
            Assert.Equal({"TX001", "TX001_FEE"}, rows.Select(Function(r) CStr(r("FITID"))).ToArray)
            Assert.Equal(New Date(2024, 3, 5, 14, 30, 0), CDate(rows(0)("Date")))
            Assert.Equal(12.5D, CDec(rows(0)("Amount")))
            Assert.Equal("CREDIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("POS", CStr(rows(0)("Memo")))
            Assert.Equal(-0.24D, CDec(rows(1)("Amount")))
            Assert.Equal("FEE", CStr(rows(1)("TRNTYPE")))
            Assert.Equal({"XXXXX1234", "XXXXX1234"}, rows.Select(Function(r) CStr(r("Account"))).ToArray)
            Assert.DoesNotContain(TheProgram.Dialogs, Function(d) d.StartsWith("Errors loading file."))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("Current / Checking", CStr(account("AcType")))
            Assert.Equal(12.26D, CDec(account("Balance")))
        End Using
    End Sub

    ''' <summary>Times are 12-hour ("02:30:00 PM") or 24-hour with a marker ("14:30:00 PM"); both rows load.</summary>
    <Fact>
    Public Sub UobLoadsBothTimeForms()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "UOBSG.dll", TheProgram.Data("106/106a.csv"))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToList
            Assert.Equal(2, rows.Count)
            Assert.Equal(New Date(2024, 3, 5, 14, 30, 0), CDate(rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("SHOP A", CStr(rows(0)("Payee")))
            Assert.Equal("YREF1", CStr(rows(0)("Reference")))
            Assert.Equal(New Date(2024, 3, 6, 14, 30, 0), CDate(rows(1)("Date")))
            Assert.Equal(1000D, CDec(rows(1)("Amount")))
            Assert.Equal("DIRECTDEP", CStr(rows(1)("TRNTYPE")))
            Assert.Equal("EMPLOYER", CStr(rows(1)("Payee")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("1234567890", CStr(account("Name")))
            Assert.Equal("SGD", CStr(account("Currency")))
            Assert.Equal(1987.5D, CDec(account("Balance")))
        End Using
    End Sub

    ''' <summary>Both amount cells filled, one of them "0.00": a withdrawal stays money out and a deposit money in.</summary>
    <Fact>
    Public Sub UobTakesTheNonZeroAmountCell()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "UOBSG.dll", TheProgram.Data("106/106c.csv"))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToList
            Assert.Equal({-12.5D, 1000D}, rows.Select(Function(r) CDec(r("Amount"))).ToArray)
            Assert.Equal({"DEBIT", "DIRECTDEP"}, rows.Select(Function(r) CStr(r("TRNTYPE"))).ToArray)
        End Using
    End Sub

    ''' <summary>A marker-layout row whose text does not parse (stray quote) and a row missing its balance cell are reported as errors; neither drops silently nor repeats the row before.</summary>
    <Fact>
    Public Sub UobReportsMarkerRowsItCannotRead()
        Using form As Form1 = TheProgram.Start()
            Dim rows = TheProgram.LoadRows(form, "UOBSG.dll", "106/106d.csv")
            Assert.Equal({"NETS Debit-Consumer", "Funds Transfer"}, rows.Select(Function(r) CStr(r("Memo"))).ToArray)
            Assert.Contains(TheProgram.Dialogs, Function(d) d.StartsWith("Errors loading file.") AndAlso d.Contains("cannot be parsed") AndAlso d.Contains("Index was outside"))
        End Using
    End Sub

    ''' <summary>In the account-number layout a row with no typed description is typed by its sign, so a deposit is a CREDIT.</summary>
    <Fact>
    Public Sub UobTypesPlainRowsBySign()
        Using form As Form1 = TheProgram.Start()
            Dim rows = TheProgram.LoadRows(form, "UOBSG.dll", "106/106e.csv")
            Assert.Equal({"DEBIT", "CREDIT"}, rows.Select(Function(r) CStr(r("TRNTYPE"))).ToArray)
        End Using
    End Sub

    ''' <summary>One importer object loads the marker file twice: the second load finds the column headers again and gives the same rows.</summary>
    <Fact>
    Public Sub UobLoadsTwiceWithOneImporter()
        Using form As Form1 = TheProgram.Start()
            Dim button = TheProgram.Load(form, "UOBSG.dll", TheProgram.Data("106/106a.csv"))
            Dim type As Type = AppDomain.CurrentDomain.GetAssemblies.First(Function(a) a.FullName = CStr(button.Tag)).GetTypes.First(Function(t) t.Name = "UOB_SG")
            Dim importer As Object = Activator.CreateInstance(type)
            Dim table As DataTable = TheProgram.Rows(form).Clone, payees As New DataTable
            payees.Columns.Add("NAME")
            ' Its own file dialog is answered with the sample.
            For pass = 1 To 2
                TheProgram.Answering(TheProgram.Data("106/106a.csv"), Sub() type.GetMethod("LoadFile").Invoke(importer, {New Dictionary(Of String, Object) From {
                    {"table", table}, {"filePath", Nothing}, {"currency", "SGD"}, {"accounts", TheProgram.Accounts(form).Clone}, {"payeeTable", payees},
                    {"defAccount", "1"}, {"progress", New ToolStripStatusLabel}, {"balances", New Dictionary(Of String, Double)}}}))
                Assert.Equal({-12.5D, 1000D}, table.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))).ToArray)
            Next
        End Using
    End Sub

    ''' <summary>The header is no row; amounts are inverted ("($100.00)" is a payment in); the first line's balance is the account's.</summary>
    <Fact>
    Public Sub UsaaLoadsCardStatement()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "USAA.dll", TheProgram.Data("107/107a.csv"))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToList
            Assert.Equal({"TX0001", "TX0002"}, rows.Select(Function(r) CStr(r("FITID"))).ToArray)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(-4.5D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("Coffee", CStr(rows(0)("Payee")))
            Assert.Equal(100D, CDec(rows(1)("Amount")))
            Assert.Equal("CREDIT", CStr(rows(1)("TRNTYPE")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("Credit Card", CStr(account("AcType")))
            Assert.Equal(1234.56D, CDec(account("Balance")))
        End Using
    End Sub

    ''' <summary>A file without a header is read by position from its first line; "--" marks money in. Its "." amounts are read as such under a "," culture too.</summary>
    <Theory>
    <InlineData("en-GB")>
    <InlineData("de-DE")>
    Public Sub UsaaLoadsHeaderlessFileFromItsFirstLine(culture As String)
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Using form As Form1 = TheProgram.Start()
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
            Dim rows As List(Of DataRow)
            Try
                rows = TheProgram.LoadRows(form, "USAA.dll", "107/107c.csv")
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = before
            End Try
            Assert.Equal({"FITID20240305001", "FITID20240306001"}, rows.Select(Function(r) CStr(r("FITID"))).ToArray)
            Assert.Equal(-4.5D, CDec(rows(0)("Amount")))
            Assert.Equal("COFFEE SHOP", CStr(rows(0)("Payee")))
            Assert.Equal(1000D, CDec(rows(1)("Amount")))
            Assert.Equal(995.5D, CDec(TheProgram.Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>Only the "Pending" row is excluded; "Posted" and "Authorised" rows stay in; the memo ends with the bracketed reference.</summary>
    <Fact>
    Public Sub VirginMoneyExcludesOnlyPendingRows()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "VirginMoney.dll", TheProgram.Data("111/111b.csv"))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToList
            Assert.Equal({False, False, True}, rows.Select(Function(r) CBool(r("cb"))).ToArray)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(New Date(2024, 3, 6), CDate(rows(0)("valueDate")))
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("TESCO STORES", CStr(rows(0)("Payee")))
            Assert.Equal("TESCO STORES (REF123)", CStr(rows(0)("Memo")))
            Assert.Equal(100D, CDec(rows(1)("Amount")))
            Assert.Equal("CREDIT", CStr(rows(1)("TRNTYPE")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("*****1234", CStr(account("Name")))
            Assert.Equal(82.5D, CDec(account("Balance")))
        End Using
    End Sub
End Class
