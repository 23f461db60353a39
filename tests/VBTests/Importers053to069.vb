''' <summary>
''' The Visual Basic importers 053 to 069 load their samples through their buttons in the program.
''' </summary>
Public Class Importers053to069

    ''' <summary>The header line is skipped; a purchase's payee is its all-caps words; a deposit has none.</summary>
    <Fact>
    Public Sub DralavelLoadsPurchaseAndDeposit()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "Dralavel.dll", TheProgram.Data("053/053.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim buy As DataRow = rows("FITID20240305001")
            Assert.Equal(New Date(2024, 3, 5), CDate(buy("Date")))
            Assert.Equal(-125.5D, CDec(buy("Amount")))
            Assert.Equal("DEBIT", CStr(buy("TRNTYPE")))
            Assert.Equal("KIWI BERGEN", CStr(buy("Payee")))
            Assert.Equal("REF123", CStr(buy("Reference")))
            Dim deposit As DataRow = rows("FITID20240306001")
            Assert.Equal(500D, CDec(deposit("Amount")))
            Assert.Equal("CREDIT", CStr(deposit("TRNTYPE")))
            Assert.True(IsDBNull(deposit("Payee")))
            Assert.Equal("Innskudd 1234", CStr(deposit("Memo")))
            Assert.Equal("NOK", CStr(Account(form)("Currency")))
            Assert.Equal(10734.5D, CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>Two card lines on one day at different times both load; a fee gets its own row. The file's "." amounts are read as such under a "," culture too.</summary>
    <Theory>
    <InlineData("en-GB")>
    <InlineData("de-DE")>
    Public Sub FairFXLoadsTwoLinesOnOneDay(culture As String)
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Using form As Form1 = TheProgram.Start()
            ' The payee list is kept between runs, so an earlier run's entry is taken out first.
            form.payeeTable.Rows.Cast(Of DataRow).Where(Function(p) CStr(p("NAME")) = "CAFE DE PARIS").ToList.ForEach(Sub(p) form.payeeTable.Rows.Remove(p))
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
            Try
                TheProgram.Load(form, "FairFX.dll", TheProgram.Data("057/057.csv"))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = before
            End Try
            Dim rows = ByFitid(form)
            Assert.Equal(3, rows.Count)
            Dim cafe As DataRow = rows("FITID20240305001")
            Assert.Equal(New Date(2024, 3, 5, 14, 22, 0), CDate(cafe("Date")))
            Assert.Equal(-4.5D, CDec(cafe("Amount")))
            Assert.Equal("DEBIT", CStr(cafe("TRNTYPE")))
            Assert.Equal("CAFE DE PARIS", CStr(cafe("Payee")))
            Assert.Equal(-0.1D, CDec(rows("FITID20240305001_FEE")("Amount")))
            Assert.Equal("FEE", CStr(rows("FITID20240305001_FEE")("TRNTYPE")))
            Dim topUp As DataRow = rows("FITID20240305002")
            Assert.Equal(100D, CDec(topUp("Amount")))
            Assert.Equal("CREDIT", CStr(topUp("TRNTYPE")))
            Assert.Equal("My Euro Card", CStr(Account(form)("Name")))
            Assert.Equal("EUR", CStr(Account(form)("Currency")))
            Assert.Equal(95.4D, CDec(Account(form)("Balance")))
            Assert.Contains(form.payeeTable.Rows.Cast(Of DataRow), Function(p) CStr(p("NAME")) = "CAFE DE PARIS")
        End Using
    End Sub

    ''' <summary>An expense is negated and named by its transaction; a "DD:" line is a direct debit.</summary>
    <Fact>
    Public Sub TalvaViaLoadsExpenseAndDirectDebit()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "TalvaVia.dll", TheProgram.Data("059/stmt[4321].csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim shop As DataRow = rows("FITID20240305001")
            Assert.Equal(New Date(2024, 3, 5), CDate(shop("Date")))
            Assert.Equal(-45.67D, CDec(shop("Amount")))
            Assert.Equal("DEBIT", CStr(shop("TRNTYPE")))
            Assert.Equal("WALMART SUPERCENTER", CStr(shop("Payee")))
            Assert.Equal("Shopping", CStr(shop("Memo")))
            Dim dd As DataRow = rows("FITID20240306001")
            Assert.Equal(1500D, CDec(dd("Amount")))
            Assert.Equal("DIRECTDEBIT", CStr(dd("TRNTYPE")))
            Assert.Equal("DD: ACME PAYROLL", CStr(dd("Payee")))
            Assert.Equal("SALARY", CStr(dd("Memo")))
            Assert.Equal("GoBank Checking", CStr(Account(form)("Name")))
        End Using
    End Sub

    ''' <summary>A debit takes its amount from the Debit column; the account details come from the lines above the header.</summary>
    <Fact>
    Public Sub DALLALINLoadsCreditAndDebit()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "DALLALIN.dll", TheProgram.Data("061/061.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim xfer As DataRow = rows("FITID20240315001")
            Assert.Equal(New Date(2024, 3, 15), CDate(xfer("Date")))
            Assert.Equal(100D, CDec(xfer("Amount")))
            Assert.Equal("XFER", CStr(xfer("TRNTYPE")))
            Assert.Equal("JOHN DOE", CStr(xfer("Payee")))
            Dim bill As DataRow = rows("FITID20240316001")
            Assert.Equal(-50D, CDec(bill("Amount")))
            Assert.Equal("DEBIT", CStr(bill("TRNTYPE")))
            Assert.Equal("BILL", CStr(bill("Memo")))
            Assert.Equal("HYDRO ONE", CStr(bill("Payee")))
            Assert.Equal("987654", CStr(bill("Reference")))
            Assert.Equal("123456789", CStr(Account(form)("Name")))
            Assert.Equal("CAD", CStr(Account(form)("Currency")))
            Assert.Equal(1100D, CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>Comma decimals, which en-CA would also read (as thousands), load as fr-CA amounts.</summary>
    <Fact>
    Public Sub DALLALINLoadsCommaDecimals()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "DALLALIN.dll", TheProgram.Data("061/061fr.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Assert.Equal(New Date(2024, 3, 15), CDate(rows("FITID20240315001")("Date")))
            Assert.Equal(100.5D, CDec(rows("FITID20240315001")("Amount")))
            Assert.Equal(-50.25D, CDec(rows("FITID20240316001")("Amount")))
            Assert.Equal("HYDRO ONE", CStr(rows("FITID20240316001")("Payee")))
            Assert.Equal(1100.5D, CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>An undated line continues the memo; the last entry, closed by no later line, is loaded too. The file's day-first dates are read as such under a month-first culture too.</summary>
    <Theory>
    <InlineData("en-GB")>
    <InlineData("en-US")>
    Public Sub DALTAZAFRLoadsEveryEntry(culture As String)
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Using form As Form1 = TheProgram.Start()
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
            Try
                TheProgram.Load(form, "DALTAZAFR.dll", TheProgram.Data("062/062.txt"))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = before
            End Try
            Dim rows = ByFitid(form)
            Assert.Equal(3, rows.Count)
            Dim card As DataRow = rows("FITID20240305001")
            Assert.Equal(New Date(2024, 3, 5), CDate(card("Date")))
            Assert.Equal(-12.5D, CDec(card("Amount")))
            Assert.Equal("CB CARREFOUR", CStr(card("Payee")))
            Assert.Equal("PARIS 15", CStr(card("Memo")))
            Assert.Equal("CHECK", CStr(rows("FITID20240306001")("TRNTYPE")))
            Assert.Equal("0001234", CStr(rows("FITID20240306001")("Reference")))
            Dim salary As DataRow = rows("FITID20240307001")
            Assert.Equal(1500D, CDec(salary("Amount")))
            Assert.Equal("CREDIT", CStr(salary("TRNTYPE")))
            Assert.Equal("VIR SALAIRE", CStr(salary("Payee")))
            Assert.Equal(0D, CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>An entry whose amount cannot be read is reported and left out, with its memo line; the next entry loads.</summary>
    <Fact>
    Public Sub DALTAZAFRLeavesOutAnEntryWithABadAmount()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "DALTAZAFR.dll", TheProgram.Data("062/062bad.txt"))
            Dim cheque As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal("FITID20240306001", CStr(cheque("FITID")))
            Assert.Equal(-80D, CDec(cheque("Amount")))
            Assert.True(IsDBNull(cheque("Memo")))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.StartsWith("Errors loading file."))
        End Using
    End Sub

    ''' <summary>
    ''' A US date fails the en-GB default formats and is reported; with the format chosen in the
    ''' program's date box the TRNS line loads, its TRNSID becoming the FITID.
    ''' </summary>
    <Fact>
    Public Sub IIFFileLoadsTrnsWithItsId()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "IIFFile.dll", TheProgram.Data("064/064id.iif"))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Could not parse dates in 1 transactions"))
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
            Dim dateBox = DirectCast(DirectCast(form.Controls.Find("ToolStrip1", True).Single(), ToolStrip).Items("ToolStripComboBox1"), ToolStripComboBox)
            dateBox.Text = "M/d/yyyy"
            TheProgram.Load(form, "IIFFile.dll", TheProgram.Data("064/064id.iif"))
            Dim check As DataRow = ByFitid(form).Values.Single()
            Assert.Equal("123", CStr(check("FITID")))
            Assert.Equal(New Date(2024, 3, 5), CDate(check("Date")))
            Assert.Equal(-50D, CDec(check("Amount")))
            Assert.Equal("CHECK", CStr(check("TRNTYPE")))
            Assert.Equal("Check 1042", CStr(check("Payee")))
            Assert.Equal("1042", CStr(check("Reference")))
            Assert.Equal("Office supplies", CStr(check("Memo")))
            Assert.Equal("Checking", CStr(Account(form)("Name")))
        End Using
    End Sub

    ''' <summary>
    ''' Fields are split on tabs only, so a comma stays in its name and memo; the "." amount is read
    ''' as such under a "," culture too; a TRNS with a blank amount is reported beside the one loaded.
    ''' </summary>
    <Theory>
    <InlineData("en-GB")>
    <InlineData("de-DE")>
    Public Sub IIFFileKeepsCommasAndReportsBlankAmount(culture As String)
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Using form As Form1 = TheProgram.Start()
            Dim dateBox = DirectCast(DirectCast(form.Controls.Find("ToolStrip1", True).Single(), ToolStrip).Items("ToolStripComboBox1"), ToolStripComboBox)
            dateBox.Text = "M/d/yyyy"
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
            Try
                TheProgram.Load(form, "IIFFile.dll", TheProgram.Data("064/064comma.iif"))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = before
            End Try
            Dim rent As DataRow = ByFitid(form).Values.Single()
            Assert.Equal(New Date(2024, 3, 6), CDate(rent("Date")))
            Assert.Equal(-75.25D, CDec(rent("Amount")))
            Assert.Equal("Smith, John", CStr(rent("Payee")))
            Assert.Equal("Rent, March", CStr(rent("Memo")))
            Assert.Single(TheProgram.Dialogs, Function(d) d.StartsWith("Errors loading file.") AndAlso d.Contains("(1)"))
        End Using
    End Sub

    ''' <summary>The card layout (one account per card; "." or "," decimals) and the current-account layout (balance from the last line).</summary>
    <Theory>
    <InlineData("068/068cc.csv", 2, "*****4321", -45.6, "COUNTDOWN AUCKLAND", "Credit Card", 54.4)>
    <InlineData("068/068ccfr.csv", 2, "*****4321", -45.6, "COUNTDOWN AUCKLAND", "Credit Card", 54.4)>
    <InlineData("068/068cur.csv", 1, "38-9000-0123456-00", -120.0, "POWER BILL", "Checking", 1880.0)>
    Public Sub KiwiBankLoadsBothLayouts(file As String, count As Integer, acct As String, amount As Double, memo As String, acType As String, balance As Double)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "KiwiBank.dll", TheProgram.Data(file))
            Dim rows = ByFitid(form)
            Assert.Equal(count, rows.Count)
            Dim first As DataRow = rows("FITID20240305001")
            Assert.Equal(New Date(2024, 3, 5), CDate(first("Date")))
            Assert.Equal(CDec(amount), CDec(first("Amount")))
            Assert.Equal("DEBIT", CStr(first("TRNTYPE")))
            Assert.Equal(memo, CStr(first("Memo")))
            Assert.Equal(acct, CStr(first("Account")))
            Assert.Equal(acct, CStr(Account(form)("Name")))
            Assert.Equal(acType, CStr(Account(form)("AcType")))
            Assert.Equal(CDec(balance), CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>The header-row layout, through the importer's own file dialog.</summary>
    <Fact>
    Public Sub LloydsMerchantLoadsHeaderLayout()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "LloydsMerchant.dll", TheProgram.Data("069/069a.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim payment As DataRow = rows("FITID20240305001")
            Assert.Equal(New Date(2024, 3, 5), CDate(payment("Date")))
            Assert.Equal(-250D, CDec(payment("Amount")))
            Assert.Equal("PAYMENT", CStr(payment("TRNTYPE")))
            Assert.Equal("ACME SUPPLIES LTD INV 42", CStr(payment("Payee")))
            Assert.Equal("REF123", CStr(payment("Reference")))
            Assert.Equal("SRVCHG", CStr(rows("FITID20240306001")("TRNTYPE")))
            Assert.Equal(-255D, CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>The statement layout: the closing ledger balance gives the account and an excluded balance row.</summary>
    <Fact>
    Public Sub LloydsMerchantLoadsStatementWithClosingBalance()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "LloydsMerchant.dll", TheProgram.Data("069/069b.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(3, rows.Count)
            Dim dd As DataRow = rows("FITID20240305001")
            Assert.Equal(New Date(2024, 3, 5), CDate(dd("Date")))
            Assert.Equal(-45D, CDec(dd("Amount")))
            Assert.Equal("DIRECTDEBIT", CStr(dd("TRNTYPE")))
            Assert.Equal("BRITISH GAS", CStr(dd("Payee")))
            Assert.Equal("DIRECTDEP", CStr(rows("FITID20240306001")("TRNTYPE")))
            Dim closing As DataRow = rows("ClosingLedgerBalance12345678 (GBP)")
            Assert.Equal(New Date(2024, 3, 6), CDate(closing("Date")))
            Assert.Equal(1955D, CDec(closing("Amount")))
            Assert.True(CBool(closing("cb")))
            Assert.Equal("12345678 (GBP)", CStr(Account(form)("Name")))
            Assert.Equal("GBP", CStr(Account(form)("Currency")))
            Assert.Equal(1955D, CDec(Account(form)("Balance")))
        End Using
    End Sub

End Class
