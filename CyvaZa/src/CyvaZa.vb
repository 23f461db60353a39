' Imports a bank's credit-card statement, either a semicolon CSV export or a fixed-column text
' statement, into a transaction DataTable supplied by the caller, and adds one card account row.
' LoadFile asks the user for the file and turns each transaction line into a row with date, payee,
' memo, signed amount, currency, type and FITID. It then fills in the account, gives dollar rows a
' BRL rate (cached in My.Settings.FX or downloaded) and returns the statement's date range. A
' per-date counter shared by both parsers numbers rows so FITIDs differ within one import.
' GetButton builds the toolbar entry, and DetectDelimiter with CountCharacter tallies separator
' characters in a stream.
Imports System.IO
Imports System.Globalization
Imports System.Net
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml
Imports System.Runtime.Serialization.Json

''' <summary>
''' Implements IBasicInterface so the host can fetch a toolbar button through GetButton and run the
''' import through LoadFile, passing and receiving values by string key.
''' </summary>
Public Class CyvaZa
    Implements IBasicInterface

    Public ownDialog As Boolean = True

    ' 1.0.0.1 - [New] EOF transactions
    ' 1.0.0.2 - [NEW] preparing for internet rates appliance
    Public Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile

        ' Every key is read with Item, which throws when the key is absent, so the caller must
        ' supply all of these entries, even filePath, which is later overwritten by the dialog's
        ' choice; table must already have the Date, Payee, Memo, Amount, Currency, cb, TRNTYPE,
        ' FITID, Reference and Rate columns.
        Dim table As DataTable = CType(args.Item("table"), DataTable)
        Dim filePath As String = CType(args.Item("filePath"), String)
        Dim currency As String = CType(args.Item("currency"), String)
        Dim priCur = CType(args.Item("priCur"), DataGridViewComboBoxCell)
        Dim dateFormat As String = CType(args.Item("dateFormat"), String)
        Dim accounts As DataTable = CType(args.Item("accounts"), DataTable)
        Dim defAccount As String = CType(args.Item("defAccount"), String)
        Dim progress As ToolStripStatusLabel = CType(args.Item("progress"), ToolStripStatusLabel)
        Dim balances As Dictionary(Of String, Double) = CType(args.Item("balances"), Dictionary(Of String, Double))
        Dim payees = (From x As DataRow In CType(args.Item("payeeTable"), DataTable).Rows Select CType(x("NAME"), String))

        Dim row, rowAc As DataRow
        row = Nothing : rowAc = Nothing

        Dim billingDate As Date
        Dim cardNumber As String
        ' Counts rows per date across the whole import, and its current value becomes the
        ' three-digit FITID suffix, so the third row on one day ends in 003.
        Dim countOccur As Dictionary(Of Date, Integer)
        Dim ref As String
        Dim total As Decimal

        billingDate = Nothing
        countOccur = New Dictionary(Of Date, Integer)
        cardNumber = Nothing : total = Nothing : ref = Nothing

        Dim ofd = New OpenFileDialog With {
                .Title = "Select Banco do Brasil CC file",
                .Filter = "TXT / CSV Files (*.csv, *.txt, *.pdf)|*.csv;*.txt;*.pdf;"
                }

        Using ofd
            If ofd.ShowDialog() = DialogResult.OK Then

                ' Cleared only after the user confirms, so a cancelled dialog leaves the caller's
                ' tables untouched and the method returns Nothing.
                accounts.Clear() : table.Rows.Clear()
                filePath = ofd.FileName

                'Reset variables
                Dim currentLine As String()
                Dim billingEnd As Date
                billingDate = Nothing
                Dim amount As Decimal
                amount = Nothing

                ' The extension check is case-insensitive; any other extension, such as .txt or
                ' .pdf, goes to the fixed-column text parser below.
                If filePath.ToLower.EndsWith(".csv") Then

                    DetectDelimiter(New StreamReader(filePath))

                    ' Code page 1252 is used to read the text, and fields are split on semicolons
                    ' with quoted fields kept whole.
                    Using parser = New TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = {";"}}
                        Do Until parser.EndOfData
                            currentLine = parser.ReadFields()
                            ' Only records whose first field is a day/month/four-digit-year date
                            ' become rows; headers, totals and blank records fail the parse and
                            ' are skipped.
                            If Date.TryParseExact(currentLine(0).Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, billingDate) Then
                                Try
                                    row = table.NewRow()

                                    ' The count is bumped before the row is built, so a record
                                    ' that later throws still uses up a number for its date.
                                    If countOccur.ContainsKey(billingDate) Then
                                        countOccur.Item(billingDate) += 1
                                    Else
                                        countOccur.Add(billingDate, 1)
                                    End If

                                    row.Item("Date") = billingDate

                                    ' Runs of two or more spaces separate payee from memo inside
                                    ' the description, so they become '~' markers; "STORE   TOWN"
                                    ' gives two parts, payee STORE and memo TOWN.
                                    ref = Regex.Replace(currentLine(1).Trim(), "\s{2,}", "~")

                                    If ref.Split("~").Count = 2 Then
                                        row.Item("Payee") = ref.Split("~").First.Trim()
                                        row.Item("Memo") = ref.Split("~").Last.Trim()
                                    ElseIf ref.Split("~").Count > 2 Then
                                        row.Item("Memo") = ref.Split("~").Last.Trim()
                                        ' With three or more parts the memo is the last part and
                                        ' the payee is the original field with that text removed,
                                        ' keeping its inner spacing.
                                        row.Item("Payee") = currentLine(1).Replace(ref.Split("~").Last, String.Empty).Trim()
                                    ElseIf ref.Contains("PARC") Then
                                        row.Item("Payee") = ref.Split("P").First()
                                        row.Item("Memo") = "PARC " & ref.Split("P").Last()
                                    Else
                                        row.Item("Memo") = ref
                                    End If

                                    ' Parsed with pt-BR rules, so "1.234,56" becomes 1234.56; a
                                    ' failed parse sets amount to 0, which sends the record to the
                                    ' dollar branch.
                                    Decimal.TryParse(currentLine(3).Trim(), Globalization.NumberStyles.Any, New CultureInfo("pt-BR"), amount)

                                    ' An empty or zero value in column 3 means the amount sits in
                                    ' column 4 and is treated as a dollar item; values are negated
                                    ' so a charge of "10,00" becomes -10.00 and DEBIT.
                                    If String.IsNullOrEmpty(currentLine(3).Trim()) OrElse amount = 0 Then
                                        row.Item("Amount") = Decimal.Parse(currentLine(4), Globalization.NumberStyles.Any, New CultureInfo("pt-BR")) * -1
                                        row.Item("Currency") = "USD"
                                        row.Item("cb") = True
                                        row.Item("TRNTYPE") = If(CDec(row.Item("Amount")) > 0, "CREDIT", "DEBIT")
                                        row("FITID") = "FITID" & Format(billingDate, "yyyyMMdd") & countOccur.Item(billingDate).ToString("D3")

                                        ' A dollar item on the file's last record has no next
                                        ' record, and its memo is then left empty.
                                        currentLine = If(parser.ReadFields(), New String() {})

                                        ' Before the memo is replaced by the next record's text, a
                                        ' numeric memo is kept as Reference; any other memo is
                                        ' folded into the payee so it is not lost.
                                        If Not IsDBNull(row.Item("Memo")) AndAlso IsNumeric(row.Item("Memo")) Then
                                            row.Item("Reference") = row.Item("Memo")
                                        Else
                                            row.Item("Payee") = row.Item("Payee") & " " & row.Item("Memo")
                                        End If
                                        ' The consumed record's non-empty fields, joined by
                                        ' spaces, become the memo; that record is never parsed as
                                        ' a transaction of its own.
                                        row.Item("Memo") = String.Join(" ", currentLine.Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) x).ToArray())
                                    Else
                                        ' Real items keep the sign flip, so positive statement
                                        ' values become debits and negative ones credits.
                                        row.Item("Amount") = amount * -1
                                        row.Item("Currency") = "BRL"
                                        row.Item("TRNTYPE") = If(amount * -1 > 0, "CREDIT", "DEBIT")
                                        row("FITID") = "FITID" & Format(billingDate, "yyyyMMdd") & countOccur.Item(billingDate).ToString("D3")
                                    End If

                                    ' When only a payee was found it is moved into Memo, so a row
                                    ' with description text has it in Memo.
                                    If IsDBNull(row.Item("Memo")) AndAlso Not IsDBNull(row.Item("Payee")) Then
                                        row.Item("Memo") = row.Item("Payee")
                                        row.Item("Payee") = String.Empty
                                    End If
                                    ' Adding the row last means any exception above leaves it out;
                                    ' the empty Catch drops malformed records without notice.
                                    table.Rows.Add(row)
                                Catch ex As Exception
                                End Try
                            End If
                        Loop
                    End Using

                Else

                    Dim codes As New List(Of Integer)
                    Dim amountIndex As Integer = 0
                    Dim valuesBRL As New List(Of Integer)
                    Dim valuesUSD As New List(Of Integer)
                    Dim line As String = Nothing
                    Dim isStamp As Boolean = False
                    Dim totalCoins As String()
                    totalCoins = Nothing

                    ' Only ReadLine is called, which returns raw whole lines, so the delimiter
                    ' setting has no effect here; columns come from header positions instead.
                    Using parser = New TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = {"    "}}
                        Do Until parser.EndOfData
                            line = parser.ReadLine

                            ' The leading date of an Auto-Atendimento line, in slash or dot form,
                            ' sets the billing end; once such a line is seen, Vencimento lines no
                            ' longer change it.
                            If line.Contains("Auto-Atendimento") Then
                                Date.TryParseExact(line.Split(" ")(0).Trim, If(line.Split(" ")(0).Contains("/"), "d/M/yyyy", "d.M.yyyy"), CultureInfo.InvariantCulture, DateTimeStyles.None, billingEnd)
                                isStamp = True
                            ElseIf Not isStamp AndAlso line.Contains("Vencimento") Then
                                Date.TryParseExact(line.Split(":").Last.Trim, If(line.Split(":").Last.Contains("/"), "d/M/yyyy", "d.M.yyyy"), CultureInfo.InvariantCulture, DateTimeStyles.None, billingEnd)
                            End If

                            If line.StartsWith("Nr.Cartão") Then cardNumber = line.Split(":").Last.Trim
                            ' Decimal.Parse sits outside any Try, so an unparsable total ends
                            ' LoadFile with an exception.
                            If line.StartsWith("Total da fatura") Then total = Decimal.Parse(line.Split(":").Last.Trim, Globalization.NumberStyles.Any, New CultureInfo("pt-BR"))

                            ' The column-header line fixes character offsets used to cut every
                            ' following transaction line.
                            If line.Contains("Data") AndAlso line.Contains("Transações") Then

                                ' The date must lie in the text before the transaction column,
                                ' which starts one character after amountIndex.
                                amountIndex = line.IndexOf("Transações") - 1

                                ' Holds the start and width of the transaction text column, from
                                ' Transações up to País; with offsets 12 and 52 each line is cut
                                ' as Substring(12, 40).
                                codes.AddRange(New Integer() {line.IndexOf("Transações"),
                                                              line.IndexOf("País") - line.IndexOf("Transações")})

                                valuesBRL.AddRange(New Integer() {line.IndexOf("Valor R$"),
                                                           line.IndexOf("Valor US$") - line.IndexOf("Valor R$")})

                                valuesUSD.AddRange(New Integer() {line.IndexOf("Valor US$"),
                                                           line.Length - line.IndexOf("Valor US$")})

                                ' Reads the rest of the file, so only the first header starts a
                                ' table; later header lines simply fail the date parse.
                                Do
                                    line = parser.ReadLine

                                    ' The length check guards the Substring; the "d/M" format has
                                    ' no year, so the parsed date lands in the current year.
                                    If line.Length > amountIndex AndAlso Date.TryParseExact(line.Substring(0, amountIndex).Trim(), "d/M", CultureInfo.InvariantCulture, DateTimeStyles.None, billingDate) Then

                                        Try

                                            ' A date after the billing end belongs to the previous
                                            ' year: a December item on a statement due in January
                                            ' first parses after the due date and is moved back
                                            ' one year.
                                            If billingDate.ToOADate > billingEnd.ToOADate Then
                                                billingDate = billingDate.AddYears(-1)
                                            End If

                                            row = table.NewRow()

                                            If countOccur.ContainsKey(billingDate) Then
                                                countOccur.Item(billingDate) += 1
                                            Else
                                                countOccur.Add(billingDate, 1)
                                            End If

                                            row.Item("Date") = billingDate

                                            ' Splitting on wide gaps leaves the US$ value as the
                                            ' last piece and the R$ value as the one before it.
                                            Dim memos = Regex.Split(line, "\s{2,}")

                                            If Decimal.TryParse(memos.Last.Trim(), Globalization.NumberStyles.Any, New CultureInfo("pt-BR"), amount) AndAlso amount <> 0 Then

                                                ' Substring throws when the line is shorter than the
                                                ' column end, which drops the row through the Catch.
                                                totalCoins = Regex.Split(line.Substring(codes.First, codes.Last), "\s{2,}").Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) x).ToArray()

                                                row.Item("Amount") = amount * -1
                                                row.Item("Currency") = "USD"
                                                row.Item("cb") = True

                                                ' A dollar item's next line is consumed and appended
                                                ' to its memo; on the file's last line there is none.
                                                row.Item("Memo") = (totalCoins.Last.Trim() & " " & Regex.Replace(If(parser.ReadLine(), String.Empty), "\s{2,}", " ").Trim()).Trim()
                                                ' With two pieces or fewer the payee is the first;
                                                ' otherwise it joins every piece whose first
                                                ' occurrence is not the final position, which drops
                                                ' the last piece when it is unique.
                                                row.Item("Payee") = If(totalCoins.Count <= 2, totalCoins.First, String.Join(" ", totalCoins.Where(Function(q) Array.IndexOf(totalCoins, q) <> totalCoins.Count - 1).Select(Function(q) q).ToArray())).Trim
                                            ElseIf Decimal.TryParse(memos(memos.Count - 2).Trim, Globalization.NumberStyles.Any, New CultureInfo("pt-BR"), amount) AndAlso amount <> 0 Then
                                                totalCoins = Regex.Split(line.Substring(codes.First, codes.Last), "\s{2,}").Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) x).ToArray()
                                                row.Item("Amount") = amount * -1
                                                row.Item("Currency") = "BRL"
                                                ' Several pieces give the first as payee; a single
                                                ' piece gives its first 24 characters, except IOF
                                                ' entries of 24 or more characters, which get an
                                                ' empty payee.
                                                row.Item("Payee") = If(totalCoins.Count > 1, totalCoins.First.Trim, If(totalCoins.First.StartsWith("IOF") AndAlso totalCoins.First.Length >= 24, String.Empty, Left(totalCoins.First, 24).Trim))
                                                ' A single piece becomes the whole memo; otherwise
                                                ' the memo is the column text with the payee text
                                                ' removed.
                                                row.Item("Memo") = If(totalCoins.Count = 1, totalCoins.First.Trim, If(IsDBNull(row.Item("Payee")), line.Substring(codes.First + 23, codes.Last - 24), line.Substring(codes.First, codes.Last).Replace(CType(row("Payee"), String), String.Empty))).Trim
                                            Else
                                                ' Continue Do jumps to the Loop Until check,
                                                ' skipping lines without a non-zero amount after
                                                ' their date was already counted.
                                                Continue Do
                                            End If

                                            row.Item("TRNTYPE") = If(CDec(row.Item("Amount")) > 0, "CREDIT", "DEBIT")

                                            row("FITID") = "FITID" & Format(billingDate, "yyyyMMdd") & countOccur.Item(billingDate).ToString("D3")

                                            ' A payee such as "ABC*STORE" is split at the
                                            ' asterisks: "ABC" is prefixed to the memo and "STORE"
                                            ' becomes the payee.
                                            If Not IsDBNull(row.Item("Payee")) AndAlso CType(row.Item("Payee"), String).Contains("*") Then
                                                row.Item("Memo") = CType(row.Item("Payee"), String).Split("*").First.Trim + " " + row.Item("Memo")
                                                row.Item("Payee") = CType(row.Item("Payee"), String).Split("*").Last.Trim
                                            End If

                                            ' A memo under three characters is replaced by the
                                            ' payee's last word, and every occurrence of that word
                                            ' is removed from the payee.
                                            If Not IsDBNull(row.Item("Memo")) AndAlso CType(row.Item("Memo"), String).Length < 3 AndAlso Not IsDBNull(row.Item("Payee")) Then
                                                row.Item("Memo") = CType(row.Item("Payee"), String).Split(" ").Last().Trim
                                                row.Item("Payee") = CType(row.Item("Payee"), String).Replace(CType(row.Item("Memo"), String), String.Empty).Trim
                                            End If

                                            table.Rows.Add(row)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Loop Until parser.EndOfData

                            End If

                        Loop
                    End Using
                End If

                ' The account row, primary currency and result are produced only when at least one
                ' row was parsed; otherwise Nothing is returned.
                If table.Rows.Count > 0 Then

                    priCur.Value = "BRL"

                    ' When no card-number line was found, a fixed number is used so the account
                    ' row still has an identifier.
                    cardNumber = If(String.IsNullOrEmpty(cardNumber), "1234567890", cardNumber)

                    rowAc = accounts.NewRow()
                    ' ItemArray is positional and must match the accounts table's column order;
                    ' the total is formatted with two decimals in the current culture and is 0
                    ' when no total line was read.
                    rowAc.ItemArray = {cardNumber, cardNumber, "Credit Card", "BRL", total.ToString("N2"), 1}
                    accounts.Rows.Add(rowAc)

                    Try
                        ' The FX setting holds "timestamp:rate", with the timestamp as an OLE
                        ' Automation date.
                        If String.IsNullOrEmpty(My.Settings.FX) Then My.Settings.Upgrade()
                    Catch ex As Exception
                    End Try

                    Dim usdRows = (From q As DataRow In table.Rows() Where q.Item("Currency") = "USD").ToList()

                    If usdRows.Count > 0 Then

                        ' A download is tried only when dollar rows exist and the cache is empty
                        ' or more than one day old as DateDiff counts days.
                        If String.IsNullOrEmpty(My.Settings.FX) OrElse DateDiff(DateInterval.Day, Date.FromOADate(CDbl(My.Settings.FX.Split(":").First)), System.DateTime.Now) > 1 Then

                            Try
                                Using net = New WebClient()
                                    Using branch = New StreamReader(net.OpenRead("http://btc.blockr.io/api/v1/exchangerate/current"))
                                        ' The JSON reply is read as an XML tree through
                                        ' JsonReaderWriterFactory, where each element under
                                        ' "rates" is named by a currency code and holds that rate.
                                        Dim e = XElement.Load(JsonReaderWriterFactory.CreateJsonReader(System.Text.Encoding.Unicode.GetBytes(branch.ReadToEnd()), New XmlDictionaryReaderQuotas())).Descendants.Where(Function(x) x.Parent.Name.LocalName = "rates").Select(Function(x) x).ToList()
                                        For Each ii In e
                                            If ii.Name.LocalName.Trim = "BRL" Then
                                                ' The first BRL element is cached with the current
                                                ' time; any network or parse failure is swallowed,
                                                ' leaving the old cache in place.
                                                My.Settings.FX = String.Join(":", New String(1) {System.DateTime.Now.ToOADate(), ii.Value})
                                                My.Settings.Save() : Exit For
                                            End If
                                        Next

                                    End Using
                                End Using
                            Catch ex As Exception
                            End Try

                        End If

                    End If

                    If Not String.IsNullOrEmpty(My.Settings.FX) Then

                        Try
                            ' The rate is parsed with en-US rules, so it expects a dot as decimal
                            ' separator; each dollar row gets the rate and its first column set to
                            ' False.
                            Dim internetRate As Double = Double.Parse(My.Settings.FX.Split(":").Last.Trim, System.Globalization.NumberStyles.Any, New System.Globalization.CultureInfo("en-US"))
                            For Each x As DataRow In usdRows
                                x.BeginEdit()
                                x.Item(0) = False : x("Rate") = internetRate
                                x.EndEdit()
                            Next
                        Catch ex As Exception
                        End Try

                    End If

                    ' Only the view is sorted, by date and then FITID; the rows themselves keep
                    ' insertion order.
                    table.DefaultView.Sort = "Date, FITID ASC"

                    ' multiCurrency is True only when both BRL and USD rows are present.
                    Dim availableCurrencies = (From x As DataRow In table.Rows() Where Not IsDBNull(x.Item("Currency"))).Select(Function(x) CType(x.Item("Currency"), String)).ToList().Distinct()
                    ' Column index 1 is read as the date, and the sorted list gives the first and
                    ' last statement dates.
                    Dim dates = (From x As DataRow In table.Rows() Select CType(x.Item(1), Date)).OrderBy(Function(q) q).ToList()

                    progress.Text = "Ready ..."

                    Return New Dictionary(Of String, Object) From _
                           {
                            {"startDate", dates.First},
                            {"endDate", dates.Last},
                            {"acType", "CC"},
                            {"multiCurrency", availableCurrencies.Count() > 1},
                            {"accountNumber", Nothing}
                           }
                End If
            End If
        End Using

        ' Reached when the dialog is cancelled or no transaction rows were parsed.
        Return Nothing

    End Function

    ''' <summary>
    ''' The "version" key must be present and ends up in Tag; AutoSize is off so the fixed 140 by 35
    ''' size holds.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of System.String, System.Object)) As System.Windows.Forms.ToolStripButton Implements IBasicInterface.GetButton

        Return New ToolStripButton With {
                .Text = "Banco do Brasil CC",
                .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
                .ImageScaling = ToolStripItemImageScaling.SizeToFit,
                .Tag = CType(args.Item("version"), String),
                .Size = New Size(140, 35),
                .AutoSize = False,
                .ForeColor = Color.Transparent,
                .AutoToolTip = False
                }

    End Function

    ''' <summary>
    ''' Counts commas, semicolons and tabs over the whole stream and returns the most frequent one,
    ''' then rewinds the base stream.
    ''' </summary>
    Public Function DetectDelimiter(ByVal fStream As StreamReader) As String

        Dim result As New Dictionary(Of String, Integer) From {{"cm", 0},
                                                               {"tb", 0},
                                                               {"sc", 0}}
        Dim str As String = Nothing

        Do Until fStream.EndOfStream
            str = fStream.ReadLine()
            result.Item("cm") += Me.CountCharacter(str, ",")
            result.Item("sc") += Me.CountCharacter(str, ";")
            result.Item("tb") += Me.CountCharacter(str, vbTab)
        Loop

        ' Seeking the base stream back to its start lets the caller read the same stream again.
        fStream.BaseStream.Seek(0, SeekOrigin.Begin)

        ' Aggregate keeps the larger count and, on a tie, the right-hand entry; the Case Else
        ' returns ";" for the sc entry.
        Select Case result.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
            Case "cm"
                Return ","
            Case "tb"
                Return vbTab
            Case Else
                Return ";"
        End Select

    End Function

    ''' <summary>
    ''' Counts matching characters one by one, so "a;b;c" with ";" gives 2.
    ''' </summary>
    Private Function CountCharacter(ByVal value As String, ByVal ch As Char) As Integer
        Return value.Count(Function(c As Char) c = ch)
    End Function

End Class
