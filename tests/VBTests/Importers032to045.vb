''' <summary>
''' The Visual Basic importers 032 to 045 load their samples through their buttons in the program.
''' </summary>
Public Class Importers032to045

    ''' <summary>Bankinter reads .xls only: another file is refused by its own message; an .xls ends in the program's load-error box (no OLE DB provider here).</summary>
    <Theory>
    <InlineData("032/statement.csv", "Unsupported file extension")>
    <InlineData("032/statement.xls", "Bankinter (ES) Script Error")>
    Public Sub ElneRexRefusesWhatItCannotRead(file As String, report As String)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "ElneRex.dll", TheProgram.Data(file))
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains(report))
        End Using
    End Sub

    ''' <summary>The period comes from the bank line; the closing balance from the "Solde" line, or the sum of the rows when that line follows the header.</summary>
    <Theory>
    <InlineData("036/036a.csv", 2, "CHECK", 1234.56)>
    <InlineData("036/036b.csv", 1, "DEBIT", -12.5)>
    Public Sub NormeRioLoadsStatement(file As String, count As Integer, type As String, balance As Double)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "NormeRio.dll", TheProgram.Data(file))
            Dim rows = TheProgram.Rows(form).Rows
            Assert.Equal(count, rows.Count)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal(type, CStr(rows(0)("TRNTYPE")))
            Assert.Equal("EUR", CStr(rows(0)("Currency")))
            Assert.Equal("12345678901", CStr(Account(form)("Name")))
            Assert.Equal("12345678901", CStr(rows(0)("Account")))
            Assert.Equal(CDec(balance), CDec(Account(form)("Balance")))
            Assert.Equal(New Date(2024, 3, 1), CDate(form.DataGridView2(1, 0).Value))
            Assert.Equal(New Date(2024, 3, 31), CDate(form.DataGridView2(1, 1).Value))
        End Using
    End Sub

    ''' <summary>The savings layout keeps the first balance of its account; the card layout sums its debits.</summary>
    <Theory>
    <InlineData("038/038a.csv", -20.0, "CARD PAYMENT - TESCO", "*12345678", 980.0)>
    <InlineData("038/038b.csv", -12.5, "TESCO STORES", "1234567890", -26.5)>
    Public Sub BririVioLoadsStatement(file As String, amount As Double, memo As String, acct As String, balance As Double)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "BririVio.dll", TheProgram.Data(file))
            Dim rows = TheProgram.Rows(form).Rows
            Assert.Equal(2, rows.Count)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(CDec(amount), CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal(memo, CStr(rows(0)("Memo")))
            Assert.Equal(acct, CStr(Account(form)("Name")))
            Assert.Equal(CDec(balance), CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>The card layout (Card, Transaction Date, Post Date, ...): with no Memo the memo is Description - Category - Type, and a Fee type is a FEE.</summary>
    <Fact>
    Public Sub ChaseLoadsCardLayout()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "Chase.dll", TheProgram.Data("040/040b.csv"))
            Dim rows = TheProgram.Rows(form).Rows
            Assert.Equal(2, rows.Count)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal("STARBUCKS STORE 123 - Food & Drink - Sale", CStr(rows(0)("Memo")))
            Assert.Equal("STARBUCKS STORE 123", CStr(rows(0)("Payee")))
            Assert.Equal("ANNUAL FEE - Fees - Fee", CStr(rows(1)("Memo")))
            Assert.Equal("FEE", CStr(rows(1)("TRNTYPE")))
            Assert.Equal("******1234", CStr(Account(form)("Name")))
        End Using
    End Sub

    ''' <summary>The activity layout (dated by Post Date) takes its card number from the file name; the checking layout keeps the balance of its latest date; both take the payee from Description.</summary>
    <Theory>
    <InlineData("040/Chase1234_Activity.CSV", "STARBUCKS STORE 123", "FEE", -39.0, "******1234", -43.5)>
    <InlineData("040/040c.csv", "STARBUCKS 123", "CHECK", -50.0, "1234567890", 1000.0)>
    Public Sub ChaseLoadsActivityAndChecking(file As String, payee As String, lastType As String, lastAmount As Double, acct As String, balance As Double)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "Chase.dll", TheProgram.Data(file))
            Dim rows = TheProgram.Rows(form).Rows
            Assert.Equal(2, rows.Count)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(-4.5D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal(payee, CStr(rows(0)("Payee")))
            Assert.Equal(CDec(lastAmount), CDec(rows(1)("Amount")))
            Assert.Equal(lastType, CStr(rows(1)("TRNTYPE")))
            Assert.Equal(acct, CStr(Account(form)("Name")))
            Assert.Equal(CDec(balance), CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>Payee before "*", a small check number is a CHECK, a Pending line is excluded; rows are in the program's currency.</summary>
    <Fact>
    Public Sub CommercialBankLoadsStatement()
        Using form As Form1 = TheProgram.Start()
            Dim currency As String = CStr(form.DataGridView2(1, 2).Value)
            TheProgram.Load(form, "CommercialBankUS.dll", TheProgram.Data("044/044.csv"))
            Dim rows = TheProgram.Rows(form).Rows
            Assert.Equal(3, rows.Count)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(-45D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("SHELL OIL", CStr(rows(0)("Payee")))
            Assert.Equal("1234 ANYTOWN", CStr(rows(0)("Memo")))
            Assert.Equal("CHECK", CStr(rows(1)("TRNTYPE")))
            Assert.Equal("1001", CStr(rows(1)("Reference")))
            Assert.Equal(2000D, CDec(rows(2)("Amount")))
            Assert.True(CBool(rows(2)("cb")))
            Assert.Equal(currency, CStr(rows(0)("Currency")))
            Assert.Equal(currency, CStr(Account(form)("Currency")))
            Assert.Equal("123456789", CStr(Account(form)("Name")))
        End Using
    End Sub

    ''' <summary>A title line above the header is skipped like the header; the row under it loads.</summary>
    <Fact>
    Public Sub CommercialBankSkipsTitleLine()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "CommercialBankUS.dll", TheProgram.Data("044/044title.csv"))
            Dim row As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single
            Assert.Equal(-45D, CDec(row("Amount")))
            Assert.Equal("SHELL OIL", CStr(row("Payee")))
            Assert.DoesNotContain(TheProgram.Dialogs, Function(d) d.Contains("Error"))
        End Using
    End Sub

    ''' <summary>The "Common CSV" button uses the program's built-in map: Details is the payee, MEMO the memo, Amount (Single) the signed amount.</summary>
    <Fact>
    Public Sub CommonCsvLoadsWithBuiltInMap()
        Using form As Form1 = TheProgram.Start()
            Dim button = TheProgram.Load(form, "CommonCSV.dll", TheProgram.Data("045/045.csv"))
            Assert.Equal("Common CSV", button.Text)
            Dim rows = TheProgram.Rows(form).Rows
            Assert.Equal(2, rows.Count)
            Assert.Equal(New Date(2024, 3, 5), CDate(rows(0)("Date")))
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal("DEBIT", CStr(rows(0)("TRNTYPE")))
            Assert.Equal("TESCO STORES", CStr(rows(0)("Payee")))
            Assert.Equal("Groceries", CStr(rows(0)("Memo")))
            Assert.Equal(1500D, CDec(rows(1)("Amount")))
            Assert.Equal("CREDIT", CStr(rows(1)("TRNTYPE")))
            Assert.Equal("0123456789", CStr(Account(form)("Name")))
            Assert.Equal(1487.5D, CDec(Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>A header of supported names replaces the map; with no Payee column, Description is the payee.</summary>
    <Fact>
    Public Sub CommonCsvTakesDescriptionAsPayee()
        Using form As Form1 = TheProgram.Start()
            Dim row As DataRow = LoadRows(form, "CommonCSV.dll", "045/045b.csv").Single
            Assert.Equal(-12.5D, CDec(row("Amount")))
            Assert.Equal("TESCO STORES", CStr(row("Payee")))
        End Using
    End Sub

    ''' <summary>A date that does not parse loads nothing and the date error is reported.</summary>
    <Fact>
    Public Sub CommonCsvReportsBadDate()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "CommonCSV.dll", TheProgram.Data("045/045d.csv"))
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Date parse error(s)"))
        End Using
    End Sub

End Class
