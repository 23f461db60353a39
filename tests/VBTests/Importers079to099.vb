''' <summary>
''' The Visual Basic importers 079 to 099 (Nationwide, NatWest, PayPlug, Quicken, Revolut, FENSANOR,
''' StarMoney; the Excel-only SabadellEN and ServiceOne) load through their buttons in the program.
''' </summary>
Public Class Importers079to099

    ''' <summary>The account lines above the header give account and balance, not rows; "£" amounts load.</summary>
    <Fact>
    Public Sub NationwideLoadsStatement()
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, "Nationwide.dll", "079/079.csv")
            Assert.Equal({"20240305001", "20240306001", "20240307001"}, rows.Select(Function(r) CStr(r("FITID"))).ToArray)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal("POS", CStr(rows(0)("TRNTYPE")))
            Assert.Equal(-40D, CDec(rows(1)("Amount")))
            Assert.Equal("DIRECTDEBIT", CStr(rows(1)("TRNTYPE")))
            Assert.Equal(1000D, CDec(rows(2)("Amount")))
            Assert.Equal("DIRECTDEP", CStr(rows(2)("TRNTYPE")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("****12345", CStr(account("Name")))
            Assert.Equal(1234.56D, CDec(account("Balance")))
        End Using
    End Sub

    ''' <summary>The account number comes from the rows; the header line gives no row. The file's "." amounts are read as such under a "," culture too.</summary>
    <Theory>
    <InlineData("en-GB")>
    <InlineData("de-DE")>
    Public Sub NatWestLoadsStatement(culture As String)
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Using form As Form1 = TheProgram.Start()
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
            Dim rows As List(Of DataRow)
            Try
                rows = LoadRows(form, "NatWest.dll", "080/080.csv")
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = before
            End Try
            Assert.Equal(3, rows.Count)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("R1", CStr(rows(0)("Reference")))
            Assert.Equal(1000D, CDec(rows(1)("Amount")))
            Assert.Equal("CREDIT", CStr(rows(1)("TRNTYPE")))
            Assert.Equal(-40D, CDec(rows(2)("Amount")))
            Assert.Equal("DIRECTDEBIT", CStr(rows(2)("TRNTYPE")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("12345678", CStr(account("Name")))
            Assert.Equal(947.5D, CDec(account("Balance")))
        End Using
    End Sub

    ''' <summary>Amounts are inverted, less refunds; a failed payment is excluded; a file without a Time column loads too.</summary>
    <Fact>
    Public Sub PayPlugLoadsWithAndWithoutTime()
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, "PayPlug.dll", "084/084.csv")
            Assert.Equal({"pay_001", "pay_002", "pay_003"}, rows.Select(Function(r) CStr(r("FITID"))).ToArray)
            Assert.Equal(New Date(2024, 3, 5, 14, 30, 0), CDate(rows(0)("Date")))
            Assert.Equal(-20D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("Jean Dupont", CStr(rows(0)("Payee")))
            Assert.Equal("Order 42", CStr(rows(0)("Memo")))
            Assert.Equal({False, True, False}, rows.Select(Function(r) CBool(r("cb"))).ToArray)
            Assert.Equal(-25D, CDec(rows(2)("Amount")))
            Assert.Equal(-60D, CDec(TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single()("Balance")))

            Dim row As DataRow = LoadRows(form, "PayPlug.dll", "084/084b.csv").Single
            Assert.Equal(New Date(2024, 3, 5), CDate(row("Date")))
            Assert.Equal(-20D, CDec(row("Amount")))
            Assert.Equal("Jean Dupont", CStr(row("Payee")))
        End Using
    End Sub

    ''' <summary>Amounts with a decimal comma ("12,50") in a file full of text columns are read as fr-FR under the en-GB test culture, refunds too.</summary>
    <Fact>
    Public Sub PayPlugReadsDecimalCommaAmounts()
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, "PayPlug.dll", "084/084c.csv")
            Assert.Equal({"pay_001", "pay_002"}, rows.Select(Function(r) CStr(r("FITID"))).ToArray)
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal(-24.5D, CDec(rows(1)("Amount")))
        End Using
    End Sub

    ''' <summary>The test answers "Yes" to the split question: split rows keep the parent's payee, memo, type and reference;
    ''' debit splits are negative; a split after a split is kept; the line after a split group at the end loads;
    ''' a split group that ends the file loads, each split with the parent's payee.</summary>
    <Fact>
    Public Sub QuickenLoadsSplitTransactions()
        Using form As Form1 = TheProgram.Start(), yes As New Timer With {.Interval = 1}
            AddHandler yes.Tick, Sub()
                                     For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso f.Text = "Split transactions").ToList
                                         box.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                     Next
                                 End Sub
            yes.Start()
            Dim rows = LoadRows(form, "Quicken.dll", "088/088b.txt")
            yes.Stop()
            Dim gas As DataRow = rows.Single(Function(r) CStr(r("FITID")) = "FITID20240308001")
            Assert.Equal(-5D, CDec(gas("Amount")))
            Assert.Equal("PAYMENT", CStr(gas("TRNTYPE")))
            Dim food As DataRow = rows.Single(Function(r) CStr(r("FITID")) = "FITID20240307002")
            Assert.Equal(-20D, CDec(food("Amount")))
            Assert.Equal(New Date(2024, 3, 7), CDate(food("Date")))
            Assert.Equal("SHOP", CStr(food("Payee")))
            Assert.Equal("DIRECTDEBIT", CStr(food("TRNTYPE")))
            Assert.StartsWith("parent", CStr(food("Memo")))
            Assert.EndsWith("[Food]", CStr(food("Memo")))
            Assert.EndsWith("[Home]", CStr(rows.Single(Function(r) CStr(r("FITID")) = "FITID20240307003")("Memo")))
            Dim misc As DataRow = rows.Single(Function(r) CStr(r("FITID")) = "FITID20240309002")
            Assert.Equal("CHEQUE PAYEE", CStr(misc("Payee")))
            Assert.Equal("CHECK", CStr(misc("TRNTYPE")))
            Assert.Equal("102", CStr(misc("Reference")))
            Assert.DoesNotContain(rows, Function(r) CStr(r("FITID")) = "FITID20240307001")
            Assert.Equal(1000D, CDec(rows.Single(Function(r) CStr(r("FITID")) = "FITID20240310001")("Amount")))

            yes.Start()
            rows = LoadRows(form, "Quicken.dll", "088/088.txt")
            yes.Stop()
            Assert.Equal({"FITID20240305001", "FITID20240306001", "FITID20240307002", "FITID20240307003", "FITID20240308001"}, rows.Select(Function(r) CStr(r("FITID"))).OrderBy(Function(f) f).ToArray)
            Assert.Equal({-12.5D, 1000D, -20D, -10D, -5D}, rows.OrderBy(Function(r) CStr(r("FITID"))).Select(Function(r) CDec(r("Amount"))).ToArray)

            yes.Start()
            rows = LoadRows(form, "Quicken.dll", "088/088c.txt")
            yes.Stop()
            Assert.Equal({-20D, -10D}, rows.OrderBy(Function(r) CStr(r("FITID"))).Select(Function(r) CDec(r("Amount"))).ToArray)
            Assert.All(rows, Sub(r) Assert.Equal("SHOP", CStr(r("Payee"))))
        End Using
    End Sub

    ''' <summary>Layout A: an ATM row is typed ATM and its fee is a row of its own, money out; layout B: the account is the
    ''' Account column, Payee the Payer; layout D: the Memo is the description, the rows in the header's currency.</summary>
    <Fact>
    Public Sub RevolutLoadsBothLayouts()
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, "Revolt.dll", "091/091a.csv")
            Assert.Equal({"POS", "ATM", "FEE", "DEP"}, rows.Select(Function(r) CStr(r("TRNTYPE"))).ToArray)
            Assert.Equal(New Date(2024, 3, 5, 10, 15, 0), CDate(rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal(-50D, CDec(rows(1)("Amount")))
            Assert.Equal("Cash at ATM", CStr(rows(1)("Memo")))
            Assert.Equal(-1D, CDec(rows(2)("Amount")))
            Assert.True(CBool(rows(3)("cb")))

            Dim row As DataRow = LoadRows(form, "Revolt.dll", "091/091b.csv").Single
            Assert.Equal(New Date(2024, 3, 5, 10, 16, 0), CDate(row("Date")))
            Assert.Equal(-12.5D, CDec(row("Amount")))
            Assert.Equal("GB00REVO12345678", CStr(row("Account")))
            Assert.Equal("John Smith", CStr(row("Payee")))
            Assert.Equal("REF1", CStr(row("Reference")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("GB00REVO12345678", CStr(account("Name")))
            Assert.Equal(987.5D, CDec(account("Balance")))

            rows = LoadRows(form, "Revolt.dll", "091/091d.csv")
            Assert.Equal({"To John", "Salary"}, rows.Select(Function(r) CStr(r("Memo"))).ToArray)
            Assert.Equal({"EUR", "EUR"}, rows.Select(Function(r) CStr(r("Currency"))).ToArray)
            Assert.Equal("EUR", CStr(TheProgram.Account(form)("Currency")))
        End Using
    End Sub

    ''' <summary>The nine-column layout in EUR (a header other than layout C's GBP one): the rows take the header's currency, as does an outgoing row's memo.</summary>
    <Fact>
    Public Sub RevolutWideLayoutRowsTakeHeaderCurrency()
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, "Revolt.dll", "091/091e.csv")
            Assert.Equal({"EUR", "EUR"}, rows.Select(Function(r) CStr(r("Currency"))).ToArray)
            Assert.Equal("Tesco - EUR: -12.5", CStr(rows(0)("Memo")))
            Assert.Equal("EUR", CStr(TheProgram.Account(form)("Currency")))
        End Using
    End Sub

    ''' <summary>Outgoing exchange rows: "To Tom Taylor" pays Tom Taylor, "Tokyo Sushi" keeps its name, and a payee before "FX Rate" keeps its capital F.</summary>
    <Fact>
    Public Sub RevolutExchangeRowsKeepWholePayee()
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, "Revolt.dll", "091/091f.csv")
            Assert.Equal({"Tom Taylor", "Tokyo Sushi", "Fiverr"}, rows.Select(Function(r) CStr(r("Payee"))).ToArray)
        End Using
    End Sub

    ''' <summary>The account line gives the account; debits, credits, cheques and interest are typed; the newest balance closes; payees join the payee list.</summary>
    <Fact>
    Public Sub FensanorLoadsStatement()
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, "FENSANOR.dll", "095/095.csv")
            Assert.Equal({"XFER", "CHECK", "INT"}, rows.Select(Function(r) CStr(r("TRNTYPE"))).ToArray)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(1000D, CDec(rows(0)("Amount")))
            Assert.Equal(-500D, CDec(rows(1)("Amount")))
            Assert.Equal("000123", CStr(rows(1)("Reference")))
            Assert.Equal(12D, CDec(rows(2)("Amount")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single
            Assert.Equal("12345678901", CStr(account("Name")))
            Assert.Equal(4512D, CDec(account("Balance")))
            Assert.Contains(form.payeeTable.Rows.Cast(Of DataRow), Function(p) CStr(p("NAME")) = "JOHN SMITH")
        End Using
    End Sub

    ''' <summary>German amounts, as StarMoney writes them, whatever the user's culture; both line forms load.</summary>
    <Theory>
    <InlineData("de-DE")>
    <InlineData("en-GB")>
    Public Sub StarMoneyLoadsBothLineForms(name As String)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Using form As Form1 = TheProgram.Start()
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
            Try
                Dim rows = LoadRows(form, "StarMoney.dll", "099/099.csv")
                Assert.Equal(3, rows.Count)
                Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
                Assert.Equal(-23.45D, CDec(rows(0)("Amount")))
                Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
                Assert.Equal("REWE Markt", CStr(rows(0)("Payee")))
                Assert.Equal("Einkauf", CStr(rows(0)("Memo")))
                Assert.Equal(1500D, CDec(rows(1)("Amount")))
                Assert.Equal("CREDIT", CStr(rows(1)("TRNTYPE")))
                Assert.Equal("TX0001", CStr(rows(2)("FITID")))
                Assert.Equal(New Date(2024, 3, 7), CDate(rows(2)("Date")))
                Assert.Equal(-10D, CDec(rows(2)("Amount")))
                Assert.Equal("DE12345678901234567890", CStr(rows(2)("Account")))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Using
    End Sub

    ''' <summary>Excel-only importers: without the ACE/Jet driver the importer says so and nothing loads.</summary>
    <Theory>
    <InlineData("SabadellEN.dll")>
    <InlineData("ServiceOne.dll")>
    Public Sub ExcelOnlyImporterReportsMissingDriver(dll As String)
        Using form As Form1 = TheProgram.Start()
            Dim rows = LoadRows(form, dll, "statement.xlsx")
            Assert.Empty(rows)
            Assert.Contains(TheProgram.Dialogs, Function(d) d.StartsWith("Excel Error"))
        End Using
    End Sub
End Class
