''' <summary>
''' The Visual Basic importers 018 (Banco do Brasil CC), 020 (CaltaTia, Excel only) and 026
''' (Barclays) loaded through the program's own plug-in path.
''' </summary>
Public Class Importers018to026

    ''' <summary>
    ''' The header line is skipped; a dollar item (empty R$ column) takes its amount from the US$
    ''' column and the next record ("COTACAO") as its memo, and is a DEBIT like the R$ charge.
    ''' </summary>
    <Fact>
    Public Sub CyvaZaLoadsRealAndDollarCharges()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "CyvaZa.dll", TheProgram.Data("018/bb.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim brl As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(brl("Date")))
            Assert.Equal(-12.5D, CDec(brl("Amount")))
            Assert.Equal("DEBIT", CStr(brl("TRNTYPE")))
            Assert.Equal("BRL", CStr(brl("Currency")))
            Assert.Equal("LOJA EXEMPLO", CStr(brl("Payee")))
            Assert.Equal("SAO PAULO", CStr(brl("Memo")))
            Dim usd As DataRow = rows("FITID20230316001")
            Assert.Equal(-10D, CDec(usd("Amount")))
            Assert.Equal("DEBIT", CStr(usd("TRNTYPE")))
            Assert.Equal("USD", CStr(usd("Currency")))
            Assert.Equal("AMAZON WEB SERVICES SEATTLE", CStr(usd("Payee")))
            Assert.Equal("COTACAO USD 5,20", CStr(usd("Memo")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal("1234567890", CStr(account("Name")))
            Assert.Equal("Credit Card", CStr(account("AcType")))
            Assert.Equal("BRL", CStr(account("Currency")))
            Assert.Equal(0D, CDec(account("Balance")))
        End Using
    End Sub

    ''' <summary>
    ''' A text statement: a one-field description shorter than 24 characters is loaded with that
    ''' text as payee and memo, beside one of 24 or more whose payee is its first 24 characters.
    ''' </summary>
    <Fact>
    Public Sub CyvaZaLoadsShortTextDescription()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "CyvaZa.dll", TheProgram.Data("018/bbtexto.txt"))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).OrderBy(Function(r) CDate(r("Date"))).ToList
            Assert.Equal(2, rows.Count)
            Assert.Equal(15, CDate(rows(0)("Date")).Day)
            Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
            Assert.Equal("BRL", CStr(rows(0)("Currency")))
            Assert.Equal("PADARIA CENTRAL", CStr(rows(0)("Payee")))
            Assert.Equal("PADARIA CENTRAL", CStr(rows(0)("Memo")))
            Assert.Equal(-50D, CDec(rows(1)("Amount")))
            Assert.Equal("SUPERMERCADO EXEMPLO LTD", CStr(rows(1)("Payee")))
            Assert.Equal("1234.XXXX.XXXX.5678", CStr(TheProgram.Account(form)("Name")))
            Assert.Equal(62.5D, CDec(TheProgram.Account(form)("Balance")))
        End Using
    End Sub

    ''' <summary>A dollar item on the file's last line, with no next line for its memo, loads too.</summary>
    <Theory>
    <InlineData("018/bbtexto_usd.txt", 3)>
    <InlineData("018/bb_eof.csv", 2)>
    Public Sub CyvaZaLoadsDollarItemAtEndOfFile(file As String, count As Integer)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "CyvaZa.dll", TheProgram.Data(file))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow).ToList
            Assert.Equal(count, rows.Count)
            Assert.Equal(-10D, CDec(rows.Single(Function(r) CStr(r("Currency")) = "USD")("Amount")))
        End Using
    End Sub

    ''' <summary>Without the ACE/Jet OLE DB provider the Excel-only importer reports its driver message and loads nothing.</summary>
    <Fact>
    Public Sub CaltaTiaReportsTheMissingExcelDriver()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "CaltaTia.dll", TheProgram.Data("026/barclays.csv"))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Cannot load Excel file"))
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
        End Using
    End Sub

    ''' <summary>The GnuCash layout: PAYMENT passes through, the payee is the text before "REF ". Loaded after another bank, only its own account is left.</summary>
    <Fact>
    Public Sub BarclaysLoadsGnuCashLayout()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "CyvaZa.dll", TheProgram.Data("018/bb.csv"))
            TheProgram.Load(form, "Barclays.dll", TheProgram.Data("026/barclays.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim payment As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(payment("Date")))
            Assert.Equal(-12.5D, CDec(payment("Amount")))
            Assert.Equal("PAYMENT", CStr(payment("TRNTYPE")))
            Assert.Equal("TESCO STORES", CStr(payment("Payee")))
            Assert.Equal("TESCO STORES  REF 1234", CStr(payment("Memo")))
            Dim salary As DataRow = rows("FITID20230316001")
            Assert.Equal(1000D, CDec(salary("Amount")))
            Assert.Equal("CREDIT", CStr(salary("TRNTYPE")))
            Assert.Equal("ACME PAYROLL", CStr(salary("Payee")))
            Dim account As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal("20-32-06 12345678", CStr(account("Name")))
            Assert.Equal("Credit Card", CStr(account("AcType")))
        End Using
    End Sub

End Class
