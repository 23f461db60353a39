Imports System.IO
Imports System.Reflection

''' <summary>
''' The Visual Basic importers 002, 005, 006, 007, 009, 010, 015 and 016 loaded through the
''' program's own plug-in path, and the UserId helper of 008.
''' </summary>
Public Class Importers002to016

    Private Shared Function Account(form As Form1, name As String) As DataRow
        Return TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single(Function(a) CStr(a("Name")) = name)
    End Function

    ''' <summary>Its own dialog; the D/C flag gives the sign, the line with too few fields is skipped.</summary>
    <Fact>
    Public Sub WeldaLorLoadsCardStatement()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "WeldaLor.dll", TheProgram.Data("002/weldalor.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim tesco As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(tesco("Date")))
            Assert.Equal(New Date(2023, 3, 16), CDate(tesco("valueDate")))
            Assert.Equal(-12.5D, CDec(tesco("Amount")))
            Assert.Equal("DEBIT", CStr(tesco("TRNTYPE")))
            Assert.Equal("TESCO STORES", CStr(tesco("Payee")))
            Assert.Equal("TESCO STORES - GROCERY STORES,SUPERMARKETS", CStr(tesco("Memo")))
            Assert.Equal(100D, CDec(rows("FITID20230317001")("Amount")))
            Dim card As DataRow = TheProgram.Accounts(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal("Credit Card", CStr(card("AcType")))
            Assert.Equal(87.5D, CDec(card("Balance")))
        End Using
    End Sub

    ''' <summary>A record whose date cannot be read is reported and left out.</summary>
    <Fact>
    Public Sub QIFFileLoadsBankSection()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/test.qif"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim tesco As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(tesco("Date")))
            Assert.Equal(-12.5D, CDec(tesco("Amount")))
            Assert.Equal("CHECK", CStr(tesco("TRNTYPE")))
            Assert.Equal("1234", CStr(tesco("Reference")))
            Assert.Equal("TESCO STORES", CStr(tesco("Payee")))
            Assert.Equal("Groceries", CStr(tesco("Memo")))
            Assert.Equal(1000D, CDec(rows("FITID20230316001")("Amount")))
            Assert.Equal("CREDIT", CStr(rows("FITID20230316001")("TRNTYPE")))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Found 1 transactions but unable to parse dates"))
        End Using
    End Sub

    ''' <summary>Each opening balance makes its own account; later records belong to the last one.</summary>
    <Fact>
    Public Sub QIFFileKeepsASecondOpeningBalance()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/openings.qif"))
            Assert.Equal("Savings", CStr(TheProgram.Rows(form).Rows.Cast(Of DataRow).Single()("Account")))
            Assert.Equal(2, TheProgram.Accounts(form).Rows.Count)
            Assert.Equal(100D, CDec(Account(form, "Current")("Balance")))
            Assert.Equal(37.5D, CDec(Account(form, "Savings")("Balance")))
        End Using
    End Sub

    ''' <summary>A file that ends inside an account block with no closing caret still loads the records before it.</summary>
    <Fact>
    Public Sub QIFFileEndsInsideAnAccountBlock()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/unclosed.qif"))
            Dim tesco As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal(-12.5D, CDec(tesco("Amount")))
            Assert.Equal("TESCO STORES", CStr(tesco("Payee")))
        End Using
    End Sub

    ''' <summary>The section after a category list loads and uses its descriptions; a list ending in an N line at the end of file is no error.</summary>
    <Fact>
    Public Sub QIFFileLoadsTheSectionAfterACategoryList()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/categories.qif"))
            Dim tesco As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal(-12.5D, CDec(tesco("Amount")))
            Assert.Equal("Groceries", CStr(tesco("Memo")))
            Assert.DoesNotContain(TheProgram.Dialogs, Function(d) d.Contains("Script Error"))
        End Using
    End Sub

    ''' <summary>A split line without its amount line is reported, and the next record loads as it stands.</summary>
    <Fact>
    Public Sub QIFFileReportsSplitWithoutAmountAndLoadsTheNextRecord()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/splits.qif"))
            Dim acme As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Payee")) = "ACME PAYROLL")
            Assert.Equal(New Date(2023, 3, 16), CDate(acme("Date")))
            Assert.Equal(1000D, CDec(acme("Amount")))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Unable to load the following split transactions"))
        End Using
    End Sub

    ''' <summary>Answering "Yes" to the flip question flips split rows and the opening balance too; the balance counts a split once.</summary>
    <Fact>
    Public Sub QIFFileFlipsSplitsAndOpeningBalance()
        Using form As Form1 = TheProgram.Start(), yes As New Timer With {.Interval = 1}
            AddHandler yes.Tick, Sub()
                                     For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso f.Text = "Credit Card QIF Values").ToList
                                         box.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                     Next
                                 End Sub
            yes.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/flip.qif"))
            yes.Stop()
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow)
            Assert.Equal(-30D, CDec(rows.Single(Function(r) CStr(r("Payee")) = "SHOP")("Amount")))
            Assert.Equal(-20D, CDec(rows.Single(Function(r) CStr(r("Payee")) = "Food")("Amount")))
            Assert.Equal(-10D, CDec(rows.Single(Function(r) CStr(r("Payee")) = "Home")("Amount")))
            Assert.Equal(-130D, CDec(Account(form, "Visa")("Balance")))
        End Using
    End Sub

    ''' <summary>A category list repeating a name, and type lines ending in spaces, still load; the padded unsupported type is only warned of.</summary>
    <Fact>
    Public Sub QIFFileLoadsRepeatedCategoryAndPaddedTypeLines()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/padded.qif"))
            Dim tesco As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal("Groceries", CStr(tesco("Memo")))
            Assert.Equal("Savings / Deposit", CStr(TheProgram.Account(form)("AcType")))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Investment account"))
        End Using
    End Sub

    ''' <summary>Each account block gives its own account, of its own type, to the records after it.</summary>
    <Fact>
    Public Sub QIFFileKeepsEachAccountBlock()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "QIFFile.dll", TheProgram.Data("005/accounts.qif"))
            Dim rows = TheProgram.Rows(form).Rows.Cast(Of DataRow)
            Assert.Equal("Checking", CStr(rows.Single(Function(r) CStr(r("Payee")) = "TESCO STORES")("Account")))
            Assert.Equal("Visa", CStr(rows.Single(Function(r) CStr(r("Payee")) = "SHOP")("Account")))
            Assert.Equal("Current / Checking", CStr(Account(form, "Checking")("AcType")))
            Assert.Equal("Credit Card", CStr(Account(form, "Visa")("AcType")))
        End Using
    End Sub

    ''' <summary>The account comes from the file name; the Type code gives TRNTYPE; an undated line is reported.</summary>
    <Fact>
    Public Sub DaltazaUKLoadsTypedLayout()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "DALTAZAUK.dll", TheProgram.Data("006/stmt_12345678.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim tesco As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(tesco("Date")))
            Assert.Equal(-12.5D, CDec(tesco("Amount")))
            Assert.Equal("DIRECTDEBIT", CStr(tesco("TRNTYPE")))
            Assert.Equal("TESCO STORES", CStr(tesco("Payee")))
            Assert.Equal("TESCO STORES LONDON", CStr(tesco("Memo")))
            Assert.Equal("12345678", CStr(tesco("Account")))
            Assert.Equal(1000D, CDec(rows("FITID20230316001")("Amount")))
            Assert.Equal("CREDIT", CStr(rows("FITID20230316001")("TRNTYPE")))
            Assert.Equal(1234.56D, CDec(Account(form, "12345678")("Balance")))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Unable to parse date (1)"))
        End Using
    End Sub

    ''' <summary>DTAVAIL becomes the value date; a zero amount is reported and left out.</summary>
    <Fact>
    Public Sub OFXFileLoadsStatementWithValueDate()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "OFXFile.dll", TheProgram.Data("007/test_dtavail.ofx"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim tesco As DataRow = rows("T0001")
            Assert.Equal(New Date(2023, 3, 15), CDate(tesco("Date")))
            Assert.Equal(New Date(2023, 3, 16), CDate(tesco("valueDate")))
            Assert.Equal(-12.5D, CDec(tesco("Amount")))
            Assert.Equal("DEBIT", CStr(tesco("TRNTYPE")))
            Assert.Equal("TESCO STORES", CStr(tesco("Payee")))
            Assert.Equal("Groceries", CStr(tesco("Memo")))
            Assert.Equal(1000D, CDec(rows("T0002")("Amount")))
            Assert.True(IsDBNull(rows("T0002")("valueDate")))
            Assert.Equal(1234.56D, CDec(Account(form, "12345678")("Balance")))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Zero Values not loaded: 1"))
        End Using
    End Sub

    ''' <summary>Without WMI every query falls back to its placeholder, so the id is the hash of those.</summary>
    <Fact>
    Public Sub UserIdHashesTheMachineValues()
        Dim helper As Object = Assembly.LoadFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plugins", "PayPalCSVSpace.dll")).
            CreateInstance("PayPalCSVSpace.PayPalCSVSpace.UserId")
        Assert.Equal(("Un-Known PID" & "Un-Known BID" & "Un-Known MAddr" & "Un-Known VolSer").GetHashCode.ToString, CStr(helper.GetUserId()))
    End Sub

    ''' <summary>The Dutch layout signs by "Af Bij", with or without a byte order mark; the Belgian one has signed amounts and no such column.</summary>
    <Theory>
    <InlineData("009/ing.csv", "NL00INGB0001234567", "ACME BV", 1234.56)>
    <InlineData("009/ing_bom.csv", "NL00INGB0001234567", "ACME BV", 1234.56)>
    <InlineData("009/ing_be.csv", "1234567890", "STORTING", 987.5)>
    Public Sub RalvevoLoadsBothLayouts(file As String, accountName As String, salaryPayee As String, balance As Double)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "RALVEVO.dll", TheProgram.Data(file))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim shop As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(shop("Date")))
            Assert.Equal(-12.5D, CDec(shop("Amount")))
            Assert.Equal("DEBIT", CStr(shop("TRNTYPE")))
            Dim salary As DataRow = rows("FITID20230316001")
            Assert.Equal(1000D, CDec(salary("Amount")))
            Assert.Equal("CREDIT", CStr(salary("TRNTYPE")))
            Assert.Equal(salaryPayee, CStr(salary("Payee")))
            Assert.Equal(accountName, CStr(salary("Account")))
            Assert.Equal(CDec(balance), CDec(Account(form, accountName)("Balance")))
        End Using
    End Sub

    ''' <summary>Its own dialog; the .tab layout's closing balance is the last line's new balance.</summary>
    <Fact>
    Public Sub AbnAmroLoadsTabFile()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "ABNAmroNL.dll", TheProgram.Data("010/abn.tab"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim shop As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(shop("Date")))
            Assert.Equal(-12.5D, CDec(shop("Amount")))
            Assert.Equal("DEBIT", CStr(shop("TRNTYPE")))
            Assert.Equal("ALBERT HEIJN 1234", CStr(shop("Payee")))
            Assert.Equal("ABC123", CStr(shop("Reference")))
            Dim salary As DataRow = rows("FITID20230316001")
            Assert.Equal(1000D, CDec(salary("Amount")))
            Assert.Equal("ACME BV", CStr(salary("Payee")))
            Assert.Equal("Salaris", CStr(salary("Reference")))
            Dim acct As DataRow = Account(form, "123456789")
            Assert.Equal("EUR", CStr(acct("Currency")))
            Assert.Equal(2222.06D, CDec(acct("Balance")))
        End Using
    End Sub

    ''' <summary>The opening balance line is no row but counts in the closing balance; a number is a cheque.</summary>
    <Fact>
    Public Sub AmexFSBLoadsBankLayout()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "AmexFSB.dll", TheProgram.Data("015/amexfsb.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim rent As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(rent("Date")))
            Assert.Equal(-50D, CDec(rent("Amount")))
            Assert.Equal("CHECK", CStr(rent("TRNTYPE")))
            Assert.Equal("1234", CStr(rent("Reference")))
            Assert.Equal("ACME CORP", CStr(rent("Payee")))
            Assert.Equal("CHECK - Rent", CStr(rent("Memo")))
            Dim pay As DataRow = rows("FITID20230316001")
            Assert.Equal(500D, CDec(pay("Amount")))
            Assert.Equal("DIRECTDEP", CStr(pay("TRNTYPE")))
            Assert.Equal(1450D, CDec(Account(form, "1234567890")("Balance")))
        End Using
    End Sub

    ''' <summary>The account number stored for the button names the rows and the account.</summary>
    <Fact>
    Public Sub AmexFSBTakesTheStoredAccountNumber()
        Dim stored As Dictionary(Of String, String) = Nothing
        SerializedSettings.AccountsDictionary.TryGetValue("Amex FSB (US)", stored)
        SerializedSettings.AccountsDictionary("Amex FSB (US)") = New Dictionary(Of String, String) From {{"Number", "55512345"}, {"Currency", "GBP"}}
        Try
            Using form As Form1 = TheProgram.Start()
                TheProgram.Load(form, "AmexFSB.dll", TheProgram.Data("015/amexfsb.csv"))
                Assert.Equal({"55512345", "55512345"}, TheProgram.Rows(form).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Account"))))
                Assert.Equal(1450D, CDec(Account(form, "55512345")("Balance")))
            End Using
        Finally
            SerializedSettings.AccountsDictionary.Remove("Amex FSB (US)")
            If stored IsNot Nothing Then SerializedSettings.AccountsDictionary.Add("Amex FSB (US)", stored)
        End Try
    End Sub

    ''' <summary>Charges in the Date/Description/Amount layout are positive in the file and become debits.</summary>
    <Fact>
    Public Sub BrilaNexLoadsCsv()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "BrilaNex.dll", TheProgram.Data("016/brilanex.csv"))
            Dim rows = ByFitid(form)
            Assert.Equal(2, rows.Count)
            Dim amazon As DataRow = rows("FITID20230315001")
            Assert.Equal(New Date(2023, 3, 15), CDate(amazon("Date")))
            Assert.Equal(-12.5D, CDec(amazon("Amount")))
            Assert.Equal("DEBIT", CStr(amazon("TRNTYPE")))
            Assert.Equal("AMAZON UK", CStr(amazon("Payee")))
            Assert.Equal("AMAZON UK*AB12CD LONDON", CStr(amazon("Memo")))
            Assert.Equal(100D, CDec(rows("FITID20230316001")("Amount")))
            Assert.Equal("CREDIT", CStr(rows("FITID20230316001")("TRNTYPE")))
        End Using
    End Sub

    ''' <summary>A "-$" amount, whose symbol the culture does not take, keeps its minus: a refund, as "-100.00" is.</summary>
    <Fact>
    Public Sub BrilaNexKeepsSignOfForeignSymbolAmount()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Using form As Form1 = TheProgram.Start()
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            Try
                TheProgram.Load(form, "BrilaNex.dll", TheProgram.Data("016/brilanex_usd.csv"))
                Dim refund As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single()
                Assert.Equal(5D, CDec(refund("Amount")))
                Assert.Equal("CREDIT", CStr(refund("TRNTYPE")))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Using
    End Sub

    ''' <summary>A line that cannot be read is reported beside the lines loaded before and after it.</summary>
    <Theory>
    <InlineData("ABNAmroNL.dll", "010/abn_bad.tab")>
    <InlineData("BrilaNex.dll", "016/brilanex_bad.csv")>
    Public Sub ReportsUnreadableLine(dll As String, file As String)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, dll, TheProgram.Data(file))
            Assert.Equal(2, TheProgram.Rows(form).Rows.Count)
            Assert.Single(TheProgram.Dialogs, Function(d) d.StartsWith("Errors loading file.") AndAlso d.Contains("(1)"))
        End Using
    End Sub

    ''' <summary>Without the OLE DB provider an Excel file ends in the program's load-error box.</summary>
    <Theory>
    <InlineData("AmexFSB.dll")>
    <InlineData("BrilaNex.dll")>
    Public Sub ExcelPathReportsTheMissingProvider(dll As String)
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, dll, TheProgram.Data("none.xls"))
            Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("errors were encountered while loading the file"))
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count)
        End Using
    End Sub
End Class
