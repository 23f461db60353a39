''' <summary>
''' Stripe (001) through the program: its own file dialog, CSV and IIF files, payouts matched to
''' the charges they settle, and its 30-day trial.
''' </summary>
Public Class StripeTests

    <Fact>
    Public Sub CsvLoadsPayoutWithGrossAndFee()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "Stripe.dll", TheProgram.Data("001/stripe.csv"))
            ' ByFitid keys the rows by FITID, so a repeated FITID would make this call throw.
            Dim rows = ByFitid(form)
            ' One payout line gives three rows: the payout as XFER at its net amount, a _gross
            ' credit and a _fee row; -96.80 is -(100.00 - 3.20).
            Assert.Equal(3, rows.Count)
            Assert.Equal(New Date(2023, 3, 15, 9, 30, 0), CDate(rows("po_123")("Date")))
            Assert.Equal(-96.8D, CDec(rows("po_123")("Amount")))
            Assert.Equal("XFER", CStr(rows("po_123")("TRNTYPE")))
            Assert.Equal(100D, CDec(rows("po_123_gross")("Amount")))
            Assert.Equal("CREDIT", CStr(rows("po_123_gross")("TRNTYPE")))
            Assert.Equal(-3.2D, CDec(rows("po_123_fee")("Amount")))
            Assert.Equal("FEE", CStr(rows("po_123_fee")("TRNTYPE")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows(0)
            Assert.Equal("USD", CStr(account("Currency")))
            ' The account takes the file's currency with an opening balance of zero.
            Assert.Equal(0D, CDec(account("Balance")))
        End Using
    End Sub

    ''' <summary>A balance export's columns, fewer than the known header's and in another order, are found by the file's own header line.</summary>
    <Fact>
    Public Sub CsvBalanceExportReadsColumnsByItsOwnHeader()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "Stripe.dll", TheProgram.Data("001/balance.csv"))
            Dim rows = ByFitid(form)
            ' The charge gives a credit with payee and memo, plus a fee row whose FITID ends in
            ' _FEE.
            Assert.Equal(2, rows.Count)
            Assert.Equal(New Date(2023, 3, 16, 10, 45, 0), CDate(rows("ch_789")("Date")))
            Assert.Equal(50D, CDec(rows("ch_789")("Amount")))
            Assert.Equal("CREDIT", CStr(rows("ch_789")("TRNTYPE")))
            Assert.Equal("John Smith", CStr(rows("ch_789")("Payee")))
            Assert.Equal("Order 42", CStr(rows("ch_789")("Memo")))
            Assert.Equal(-1.75D, CDec(rows("ch_789_FEE")("Amount")))
            Assert.Equal("FEE", CStr(rows("ch_789_FEE")("TRNTYPE")))
        End Using
    End Sub

    ''' <summary>The file's !SPL header orders its columns unlike !TRNS: TRNS lines are read by the TRNS header.</summary>
    <Fact>
    Public Sub IifLoadsGeneralJournalWithItsFee()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "Stripe.dll", TheProgram.Data("001/stripe.iif"))
            Dim rows = ByFitid(form)
            ' The IIF journal gives five rows in all. The charge and its fee are checked here.
            Assert.Equal(5, rows.Count)
            Assert.Equal(New Date(2023, 3, 15), CDate(rows("ch_123")("Date")))
            Assert.Equal(100D, CDec(rows("ch_123")("Amount")))
            Assert.Equal("CREDIT", CStr(rows("ch_123")("TRNTYPE")))
            Assert.Equal("Jane Doe", CStr(rows("ch_123")("Payee")))
            Assert.Equal(-3.2D, CDec(rows("ch_123_fee")("Amount")))
            Assert.Equal("FEE", CStr(rows("ch_123_fee")("TRNTYPE")))
        End Using
    End Sub

    ''' <summary>Of the four rows of 15 March only Jane Doe's charge and fee (100.00 - 3.20) make the 96.80 payout of 22 March.</summary>
    <Fact>
    Public Sub PayoutIsMatchedToTheChargesItSettles()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "Stripe.dll", TheProgram.Data("001/stripe.iif"))
            Dim rows = ByFitid(form)
            ' The expected text is built with the current culture's short date, so it follows the
            ' machine's locale.
            Dim transfer As String = "Transfer: " & New Date(2023, 3, 22).ToShortDateString
            Assert.Equal(transfer, CStr(rows("ch_123")("Reference")))
            Assert.Equal(transfer, CStr(rows("ch_123_fee")("Reference")))
            ' ToString rather than CStr, since the empty Reference may be DBNull and CStr of
            ' DBNull throws.
            Assert.Equal("", rows("ch_456")("Reference").ToString)
            Assert.Equal("Matched 1", CStr(rows("po_123")("Reference")))
            ' The payout's memo names the matched charge's payee and its date.
            Assert.Equal("Transfer matched to: Jane Doe " & New Date(2023, 3, 15).ToShortDateString, CStr(rows("po_123")("Memo")))
        End Using
    End Sub

    <Fact>
    Public Sub DayCheckMoreThan30DaysBackRefusesTheLoad()
        Using form As Form1 = TheProgram.Start()
            ' The test has no reference to Stripe.dll, so the plug-in's settings are reached
            ' through reflection.
            Dim stripe = Reflection.Assembly.LoadFile(IO.Path.Combine(Application.StartupPath, "plugins", "Stripe.dll"))
            Dim settings As Object = stripe.GetType("Stripe.My.MySettings").GetProperty("Default").GetValue(Nothing)
            Dim dayCheck = settings.GetType.GetProperty("DayCheck")
            Dim kept As Object = dayCheck.GetValue(settings)
            Try
                ' The trial start is stored as OLE Automation date text. Thirty-one days back lies
                ' beyond the 30-day trial.
                dayCheck.SetValue(settings, CStr(Date.Today.AddDays(-31).ToOADate))
                ' The check runs once a day: clear the day it last ran.
                settings.GetType.GetProperty("excelfiles").SetValue(settings, "")
                TheProgram.Load(form, "Stripe.dll", TheProgram.Data("001/stripe.csv"))
                ' The refusal comes as a message box, which Load's answerer records, and no rows
                ' are loaded.
                Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Trial period for the Stripe script has expired."))
                Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
            Finally
                ' The stored trial date is put back and saved, so later Stripe tests are not
                ' refused.
                dayCheck.SetValue(settings, kept)
                settings.GetType.GetMethod("Save").Invoke(settings, Nothing)
            End Try
        End Using
    End Sub
End Class
