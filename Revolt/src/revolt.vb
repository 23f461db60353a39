' Imports bank statement CSV exports into a caller-supplied transaction table and account table,
' and supplies a toolbar button for the importer. LoadFile picks a delimiter with DetectDelimiter
' and reads the first line as a header. It matches that header against three known column sets, or
' falls back to a layout chosen by field count. Each layout reads the rest of the file into rows
' with a per-day FITID, a signed amount and a TRNTYPE. Every amount passes through ParseAmount,
' which caches a guessed culture in the searchCulture field on first use. The latest balance is
' written to the caller's balances dictionary, and exceptions are tallied by message and shown
' once before a summary dictionary is returned.
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The culture fields and the cached searchCulture are shared by every ParseAmount call on one
''' instance. searchCulture is never reset, so a culture guessed from one file is reused for later
''' files loaded through the same object.
''' </summary>
Public Class Revolt
    Implements IBasicInterface

    ''' <summary>
    ''' Fallback cultures that ParseAmount tries in a fixed order. UIXCulture is the UI culture
    ''' captured when the instance is created, not re-read on each call.
    ''' </summary>
    Private ReadOnly GBCulture = New CultureInfo("en-GB"),
            FRCulture = New CultureInfo("fr-FR"),
            nbCulture = New CultureInfo("nb-NO"),
            nnCulture = New CultureInfo("nn-NO"),
            INCulture = CultureInfo.InvariantCulture,
            UIXCulture = CultureInfo.CurrentUICulture

    ''' <summary>
    ''' Filled by ParseAmount from the first value longer than seven characters, through GetCulture.
    ''' It stays Nothing when no culture matches or the lookup throws, and then a later long value
    ''' triggers another search.
    ''' </summary>
    Private searchCulture As CultureInfo = Nothing

    ''' <summary>
    ''' The Tag carries the caller's "version" argument as a string, and reading that key throws if
    ''' it is absent. AutoSize is off, so the 140 by 35 size stays fixed.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton() _
                With { _
                    .Text = "Revolut",
                    .DisplayStyle = ToolStripItemDisplayStyle.Text,
                    .Tag = CStr(args("version")),
                    .Size = New Size(140, 35),
                    .AutoSize = False,
                    .ForeColor = Color.Transparent,
                    .AutoToolTip = False _
                }
    End Function

    ''' <summary>
    ''' Clears the caller's transaction and account tables, then fills them from args("filePath"),
    ''' and writes closing balances into the caller's balances dictionary. Returns Nothing when no
    ''' row was loaded; otherwise it returns the earliest and latest row dates, whether several
    ''' currencies appear, and the primary currency.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        ' dateFormat is optional and becomes an empty string when the key is missing. Only Nothing
        ' or "Default" selects the built-in pattern list later; any other value is used as the
        ' single accepted format.
        Dim dt As DataTable = args("table"),
            filePath As String = args("filePath"),
            currency As String = args("currency"),
            acTable As DataTable = args("accounts"),
            defAccount As String = args("defAccount"),
            dateFormatX As String = If(args.ContainsKey("dateFormat"), CStr(args("dateFormat")), String.Empty),
            progress As ToolStripStatusLabel = args("progress")

        ' Counts rows per calendar day, or per exact parsed value in the fallback layouts, so that
        ' rows sharing a date get FITID suffixes 001, 002 and so on. The counter runs across the
        ' whole file, fee rows included.
        Dim seq As New Dictionary(Of Date, Integer)
        Dim payeeTable As DataTable = args("payeeTable")
        Dim endBalances As Dictionary(Of String, Double) = args("balances")
        dt.Rows.Clear()
        acTable.Rows.Clear()
        Dim parse As String() = Nothing, nr As DataRow = Nothing, parsedDate As Date = Nothing

        ' lastBalanceDate starts as Date.MinValue, so the first row with any real date passes the
        ' later-date test used for balances.
        Dim errorOccured As New Dictionary(Of String, Integer),
            balance As Decimal = -9999999999D, dataColumn As Boolean = False, amountS As String = Nothing,
            lastBalanceDate As Date = Nothing, searchBack As String() = Nothing,
            amountv As Decimal = Nothing, pRegex = New Regex("\(.*\)")

        Dim dF As New List(Of String)

        ' Candidate patterns for the Balance-header layout when no explicit date format is given.
        ' They are the general, long and short date patterns of both the current and the current
        ' UI culture, plus day, month-name and year forms such as "5 Mar 2023".
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(x) dF.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(x).ToList()))
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(x) dF.AddRange(CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns(x).ToList()))

        Dim normDateFormat = dF.Union({
                    "dd MMM yyyy",
                    "d MMM yyyy"
            }).Distinct().ToArray()

        Dim GBCulture As New CultureInfo("en-US"),
            FRCulture As New CultureInfo("fr-FR")

        ' Header signatures for the three known layouts. Rows are then read by fixed position, so
        ' the indices used below follow the order listed here.
        Dim statementDataColumns As String() =
            {
            "Date started", "Time started", "Transaction started timezone", "Date completed",
            "Time completed", "Transaction completed timezone", "State", "Type", "Description",
            "Reference", "Payer", "Card name", "Card number", "Orig currency", "Orig amount",
            "Payment currency", "Amount", "Fee", "Balance", "Account", "Beneficiary account number",
            "Beneficiary sort code or routing number", "Beneficiary IBAN", "Beneficiary BIC"
            },
            statementHeaderColumns As String() =
            {
            "Completed Date", "Description", "Paid Out (GBP)", "Paid In (GBP)", "Exchange Out",
            "Exchange In", "Balance (GBP)", "Category", "Notes"
            },
            rowHeapColumns = {"Type", "Product", "Started Date", "Completed Date", "Description", "Amount", "Fee", "Currency", "State", "Balance"}
        ' Collects the trimmed header fields. Every branch reads on to the end of the file, so
        ' only the first line is ever treated as a header.
        Dim recordSets As List(Of String) = New List(Of String)

        ' DetectDelimiter reads the whole file once before this parser opens it again. Quoted
        ' fields may contain the delimiter without being split.
        Using tp As New FileIO.TextFieldParser(filePath, System.Text.Encoding.UTF8) With {
            .HasFieldsEnclosedInQuotes = True,
            .Delimiters = {DetectDelimiter(filePath)}
            }
            While Not tp.EndOfData
                parse = tp.ReadFields()
                Array.ForEach(parse, Sub(x) recordSets.Add(x.Trim()))
                parse = recordSets.ToArray()
                ' Intersect yields distinct names, so the test holds when every expected name is
                ' present, whatever their order and whatever extra columns exist.
                If parse.Intersect(rowHeapColumns).Count() = rowHeapColumns.Count() Then
                    ' Positions for this layout: 0 type, 2 started, 3 completed, 4 description, 5
                    ' amount, 6 fee, 7 currency, 8 state and 9 balance. Rows whose start time does
                    ' not parse are skipped without being counted as errors.
                    While Not tp.EndOfData
                        parse = tp.ReadFields
                        ' The pattern accepts one- or two-digit month and day, for example
                        ' "2023-3-5 14:02:11". The row's Date is the start time.
                        If Date.TryParseExact($"{parse(2).Trim()}", "yyyy-M-d HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                            Try
                                nr = dt.NewRow
                                ' CDate of the short date string drops the time of day through a
                                ' round trip in the current culture, so all rows of one day share
                                ' a key. For example, the third row on 5 March 2023 gets
                                ' FITID20230305003.
                                If seq.ContainsKey(CDate(parsedDate.ToShortDateString())) Then
                                    seq(CDate(parsedDate.ToShortDateString())) += 1
                                Else
                                    seq.Add(CDate(parsedDate.ToShortDateString()), 1)
                                End If
                                nr("FITID") = $"FITID{Format(parsedDate, "yyyyMMdd")}{seq(CDate(parsedDate.ToShortDateString())):D3}"
                                ' cb is True for every state text other than exactly "COMPLETED".
                                nr("cb") = Not parse(8).Trim().Equals("COMPLETED")
                                nr("Date") = parsedDate
                                ' When the completion time parses, it overwrites parsedDate, and
                                ' the balance test and the fee row below use that time. Otherwise
                                ' they keep the start time.
                                If Date.TryParseExact($"{parse(3).Trim()}", "yyyy-M-d HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                                    nr("valueDate") = parsedDate
                                End If
                                nr("Currency") = parse(7).Trim
                                nr("Amount") = ParseAmount(parse(5).Trim)
                                nr("Memo") = parse(4).Trim
                                ' The listed type codes map to fixed TRNTYPE values. Any other
                                ' code falls back to CREDIT or DEBIT by the sign of the amount,
                                ' and zero counts as DEBIT.
                                Select Case parse(0).Trim()
                                    Case "ATM", "FEE"
                                        nr("TRNTYPE") = parse(0).Trim()
                                    Case "CARD_PAYMENT", "CARD_REFUND"
                                        nr("TRNTYPE") = "POS"
                                    Case "TRANSFER"
                                        nr("TRNTYPE") = "XFER"
                                    Case "TOPUP"
                                        nr("TRNTYPE") = "DEP"
                                    Case Else
                                        nr("TRNTYPE") = If(CDec(nr("Amount")) > 0, "CREDIT", "DEBIT")
                                End Select
                                dt.Rows.Add(nr)
                                ' One lastBalanceDate is shared by all currencies. A row therefore
                                ' updates its currency's closing balance only when it is later
                                ' than every row accepted so far, and that row's Balance field is
                                ' stored.
                                If IsNothing(lastBalanceDate) OrElse parsedDate.ToOADate > lastBalanceDate.ToOADate Then
                                    balance = ParseAmount(parse(9).Trim)
                                    lastBalanceDate = parsedDate
                                    If Not endBalances.ContainsKey(parse(7).Trim) Then
                                        endBalances.Add(parse(7).Trim, CDec(balance))
                                    Else
                                        endBalances(parse(7).Trim) = CDec(balance)
                                    End If
                                End If
                                ' The Double fee converts to Boolean, so any nonzero fee, such as
                                ' 1.5, adds a separate FEE row of -1.5. A fee of zero adds
                                ' nothing.
                                If ParseAmount(parse(6).Trim) Then
                                    Try
                                        nr = dt.NewRow
                                        ' The fee row is dated at completion. ParseExact throws
                                        ' when the completion field is empty or malformed, and
                                        ' that error is tallied without undoing the main row
                                        ' already added.
                                        nr("Date") = Date.ParseExact($"{parse(3).Trim()}", "yyyy-M-d HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None)
                                        nr("valueDate") = parsedDate
                                        nr("Currency") = parse(7).Trim
                                        nr("Amount") = ParseAmount(parse(6).Trim) * -1
                                        nr("Memo") = $"{parse(4).Trim()} - FEE"
                                        nr("TRNTYPE") = "FEE"
                                        If seq.ContainsKey(CDate(CDate(nr("Date")).ToShortDateString())) Then
                                            seq(CDate(CDate(nr("Date")).ToShortDateString)) += 1
                                        Else
                                            seq.Add(CDate(CDate(nr("Date")).ToShortDateString), 1)
                                        End If
                                        nr("FITID") = $"FITID{Format(CDate(nr("Date")), "yyyyMMdd")}{seq(CDate(CDate(nr("Date")).ToShortDateString)):D3}"
                                        nr("cb") = Not parse(8).Trim().Equals("COMPLETED")
                                        dt.Rows.Add(nr)
                                    Catch ex As Exception
                                        If errorOccured.ContainsKey(ex.Message) Then
                                            errorOccured(ex.Message) += 1
                                        Else
                                            errorOccured.Add(ex.Message, 1)
                                        End If
                                    End Try
                                End If
                            Catch ex As Exception
                                If errorOccured.ContainsKey(ex.Message) Then
                                    errorOccured(ex.Message) += 1
                                Else
                                    errorOccured.Add(ex.Message, 1)
                                End If
                            End Try
                        End If
                    End While
                    Try
                        ' When every loaded row shares one currency, that currency becomes the
                        ' primary currency. Any failure here is ignored silently.
                        Dim normCuries = (From x As DataRow In dt.Rows
                                          Select CStr(x("Currency"))).ToArray().Distinct().ToList()

                        If normCuries.Count = 1 Then
                            currency = normCuries.First
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf parse.Intersect(statementDataColumns).Count() = statementDataColumns.Count Then
                    ' Positions for this layout: 3 and 4 completion date and time, 6 state, 7
                    ' type, 8 description, 9 reference, 10 payer, 15 currency, 16 amount, 18
                    ' balance and 19 account. Rows whose completion date and time do not parse in
                    ' day/month/year form are skipped.
                    While Not tp.EndOfData
                        parse = tp.ReadFields
                        If Date.TryParseExact($"{parse(3).Trim()} {parse(4).Trim()}",
                                    "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None,
                                    parsedDate) Then

                            Try
                                ' The counter is bumped before the row is built, so a row that
                                ' later fails still uses up a FITID suffix.
                                If seq.ContainsKey(CDate(parsedDate.ToShortDateString())) Then
                                    seq(CDate(parsedDate.ToShortDateString())) += 1
                                Else
                                    seq.Add(CDate(parsedDate.ToShortDateString()), 1)
                                End If

                                nr = dt.NewRow
                                nr("cb") = Not parse(6).Trim().Equals("COMPLETED")
                                nr("Date") = parsedDate
                                nr("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & seq(CDate(parsedDate.ToShortDateString())).ToString("D3")
                                nr("Amount") = ParseAmount(parse(16).Trim)
                                ' The sign-based TRNTYPE is only a default. The Select below
                                ' replaces it for the listed type codes and leaves it in place for
                                ' any others.
                                nr("TRNTYPE") = If(nr("Amount") > 0, "CREDIT", "DEBIT")
                                ' Short account values are left-padded with asterisks to nine
                                ' characters, so "1234" becomes "*****1234". Longer values are
                                ' kept whole.
                                nr("Account") = parse(19).Trim.PadLeft(9, "*")
                                nr("Currency") = parse(15).Trim
                                nr("Memo") = parse(8).Trim
                                nr("Payee") = parse(10).Trim
                                nr("Reference") = parse(9).Trim

                                Select Case parse(7).Trim()
                                    Case "ATM", "FEE"
                                        nr("TRNTYPE") = parse(7).Trim()
                                    Case "CARD_PAYMENT", "CARD_REFUND"
                                        nr("TRNTYPE") = "POS"
                                    Case "TRANSFER"
                                        nr("TRNTYPE") = "XFER"
                                    Case "TOPUP"
                                        nr("TRNTYPE") = "DEP"
                                End Select

                                ' A rejected row is only tallied, and the balance update below
                                ' still runs for it.
                                Try
                                    dt.Rows.Add(nr)
                                Catch ex As Exception
                                    If errorOccured.ContainsKey(ex.Message) Then
                                        errorOccured(ex.Message) += 1
                                    Else
                                        errorOccured.Add(ex.Message, 1)
                                    End If
                                End Try

                                If IsNothing(lastBalanceDate) OrElse parsedDate.ToOADate > lastBalanceDate.ToOADate Then
                                    balance = ParseAmount(parse(18).Trim)
                                    lastBalanceDate = parsedDate
                                    If Not endBalances.ContainsKey(parse(15).Trim) Then
                                        endBalances.Add(parse(15).Trim, CDec(balance))
                                    Else
                                        endBalances(parse(15).Trim) = CDec(balance)
                                    End If
                                End If
                            Catch ex As Exception
                                If errorOccured.ContainsKey(ex.Message) Then
                                    errorOccured(ex.Message) += 1
                                Else
                                    errorOccured.Add(ex.Message, 1)
                                End If
                            End Try
                        End If
                    End While
                    ' The first row's account and currency become the defaults. With no rows both
                    ' end up Nothing, and the empty-table check after the loop then returns.
                    defAccount = CStr((From x As DataRow In dt.Rows Select x("Account")).FirstOrDefault())
                    currency = CStr((From x As DataRow In dt.Rows Select x("Currency")).FirstOrDefault())
                ElseIf parse.Intersect(statementHeaderColumns).Count() = statementHeaderColumns.Count() Then
                    ' The currency code is the first bracketed text of the first header field
                    ' starting with "Balance", so "Balance (GBP)" gives GBP. If no such field
                    ' exists, the last header field is used when it ends with a bracket.
                    Dim normData As String = (From x In parse Where x.StartsWith("Balance") Select x).FirstOrDefault()
                    If IsNothing(normData) Then
                        If parse.Last().Trim().EndsWith(")") Then
                            currency = Regex.Match(parse.Last().Trim(),
                                          "\(.*?\)",
                                          RegexOptions.Multiline).Value.Replace("(", String.Empty).Replace(")", String.Empty)
                        End If
                    Else
                        currency = Regex.Match(normData.Trim(),
                            "\(.*?\)",
                            RegexOptions.Multiline).Value.Replace("(", String.Empty).Replace(")", String.Empty)
                    End If

                    While Not tp.EndOfData
                        ' ReadFields sits inside the Try here, so a malformed line is tallied and
                        ' the loop moves on to the next line.
                        Try
                            parse = tp.ReadFields
                            ' The combined pattern list is tried unless an explicit format was
                            ' passed. The Nothing provider means the current culture's formatting
                            ' rules apply.
                            If Date.TryParseExact(parse(0).Trim(),
                                    If(Not IsNothing(dateFormatX) AndAlso Not dateFormatX.Equals("Default"), {dateFormatX}, normDateFormat),
                                    Nothing, DateTimeStyles.None, parsedDate) Then
                                If seq.ContainsKey(CDate(parsedDate.ToShortDateString())) Then
                                    seq(CDate(parsedDate.ToShortDateString())) += 1
                                Else
                                    seq.Add(CDate(parsedDate.ToShortDateString()), 1)
                                End If
                                nr = dt.NewRow
                                nr("Date") = parsedDate
                                nr("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & seq(CDate(parsedDate.ToShortDateString())).ToString("D3")
                                ' When index 2 is filled, its value is negated; otherwise index 3
                                ' is used unchanged. So "12.50" at index 2 gives -12.5, and an
                                ' empty index 2 with "40.00" at index 3 gives 40.
                                nr("Amount") = ParseAmount(parse(If(String.IsNullOrEmpty(parse(2).Trim), 3, 2)).Trim) * If(String.IsNullOrEmpty(parse(2).Trim), 1, -1)
                                nr("TRNTYPE") = If(nr("Amount") > 0, "CREDIT", "DEBIT")
                                nr("Currency") = currency
                                nr("Memo") = parse(1).Trim
                                nr("Reference") = parse(7).Trim
                                ' Unlike the other layouts, the balance is recorded before the row
                                ' is added, so it is kept even if Rows.Add fails.
                                If IsNothing(lastBalanceDate) OrElse parsedDate.ToOADate > lastBalanceDate.ToOADate Then
                                    balance = ParseAmount(parse(6).Trim)
                                    lastBalanceDate = parsedDate
                                    If Not endBalances.ContainsKey(currency) Then
                                        endBalances.Add(currency, CDec(balance))
                                    Else
                                        endBalances(currency) = CDec(balance)
                                    End If
                                End If
                                Try
                                    dt.Rows.Add(nr)
                                Catch ex As Exception
                                    If errorOccured.ContainsKey(ex.Message) Then
                                        errorOccured(ex.Message) += 1
                                    Else
                                        errorOccured.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        Catch ex As Exception
                            If errorOccured.ContainsKey(ex.Message) Then
                                errorOccured(ex.Message) += 1
                            Else
                                errorOccured.Add(ex.Message, 1)
                            End If
                        End Try
                    End While
                Else
                    ' For an unrecognised header, the currency is read from the header the same
                    ' way as above. A failure there is tallied rather than stopping the load.
                    Try
                        Dim normData As String = (From x In parse Where x.StartsWith("Balance") Select x).FirstOrDefault()
                        If IsNothing(normData) Then
                            If parse.Last().Trim().EndsWith(")") Then
                                currency = Regex.Match(parse.Last().Trim(),
                                              "\(.*?\)",
                                              RegexOptions.Multiline).Value.Replace("(", String.Empty).Replace(")", String.Empty)
                            End If
                        Else
                            currency = Regex.Match(normData.Trim(),
                                "\(.*?\)",
                                RegexOptions.Multiline).Value.Replace("(", String.Empty).Replace(")", String.Empty)
                        End If
                    Catch ex As Exception
                        If errorOccured.ContainsKey(ex.Message) Then
                            errorOccured(ex.Message) += 1
                        Else
                            errorOccured.Add(ex.Message, 1)
                        End If
                    End Try

                    ' Seven- or eight-field headers use the simpler mapping, and any other width
                    ' goes to the layout that also builds exchange memos. Both read by position: 0
                    ' date, 1 description, 2 paid out, 3 paid in, 4 and 5 exchange text, and 6
                    ' balance.
                    If {7, 8}.Contains(parse.Count()) Then
                        While Not tp.EndOfData
                            parse = tp.ReadFields
                            ' Date.TryParse uses the current culture, and rows whose first field
                            ' is not a date are skipped silently.
                            If Date.TryParse(parse(0).Trim, parsedDate) Then
                                Try
                                    ' The counter key is the full parsed value. A date-only field
                                    ' parses to midnight, so this still counts per day, but rows
                                    ' with different times get separate counters.
                                    If seq.ContainsKey(parsedDate) Then
                                        seq(parsedDate) += 1
                                    Else
                                        seq.Add(parsedDate, 1)
                                    End If
                                    dataColumn = String.IsNullOrEmpty(parse(2).Trim)
                                    nr = dt.NewRow

                                    nr("Date") = parsedDate
                                    nr("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & seq(parsedDate).ToString("D3")
                                    ' An empty paid-out field marks a credit. The amount then
                                    ' comes from index 3 unchanged; otherwise it is index 2
                                    ' negated.
                                    nr("TRNTYPE") = If(String.IsNullOrEmpty(parse(2).Trim), "CREDIT", "DEBIT")
                                    nr("Amount") = ParseAmount(parse(If(dataColumn, 3, 2))) * If(dataColumn, 1, -1)
                                    nr("Currency") = currency
                                    ' Trimming spaces and hyphens removes the dangling separator
                                    ' when neither exchange field is filled, so "Coffee" stays
                                    ' "Coffee" rather than "Coffee -". It also strips hyphens at
                                    ' either end of the description.
                                    nr("Memo") = $"{parse(1).Trim()} - {If(Not String.IsNullOrEmpty(parse(4).Trim), parse(4), If(Not String.IsNullOrEmpty(parse(5).Trim), parse(5), Nothing))}".Trim(" "c, "-"c)
                                    ' In this layout, only debits get a payee.
                                    If Not dataColumn Then nr("Payee") = parse(1).Trim()
                                    If parse.Count() = 8 AndAlso Not String.IsNullOrEmpty(parse(7).Trim) Then
                                        nr("Reference") = parse(7).Trim
                                    End If
                                    ' Every row gets the caller's default account, since no field
                                    ' is read for it.
                                    nr("Account") = defAccount
                                    dt.Rows.Add(nr)

                                    If IsNothing(lastBalanceDate) OrElse parsedDate.ToOADate > lastBalanceDate.ToOADate Then
                                        balance = ParseAmount(parse(6).Trim)
                                        lastBalanceDate = parsedDate
                                        If Not endBalances.ContainsKey(currency) Then
                                            endBalances.Add(currency, CDec(balance))
                                        Else
                                            endBalances(currency) = CDec(balance)
                                        End If
                                    End If
                                Catch ex As Exception
                                    If errorOccured.ContainsKey(ex.Message) Then
                                        errorOccured(ex.Message) += 1
                                    Else
                                        errorOccured.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        End While
                    Else
                        ' In this wider layout, index 7 is read as a rate for the memo, and index
                        ' 8 becomes the reference when present.
                        While Not tp.EndOfData
                            Try
                                parse = tp.ReadFields
                                If Date.TryParse(parse(0).Trim, parsedDate) Then
                                    If seq.ContainsKey(parsedDate) Then
                                        seq(parsedDate) += 1
                                    Else
                                        seq.Add(parsedDate, 1)
                                    End If
                                    dataColumn = String.IsNullOrEmpty(parse(2).Trim)
                                    nr = dt.NewRow
                                    nr("Date") = parsedDate
                                    nr("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & seq(parsedDate).ToString("D3")
                                    nr("TRNTYPE") = If(String.IsNullOrEmpty(parse(2).Trim), "CREDIT", "DEBIT")
                                    nr("Memo") = parse(1).Trim
                                    nr("Amount") = ParseAmount(parse(If(dataColumn, 3, 2))) * If(dataColumn, 1, -1)
                                    nr("Currency") = currency
                                    ' Without exchange text, only debits get a payee and a memo
                                    ' that appends the currency and amount, for example "Shop -
                                    ' GBP: -12.5". Credits keep the bare description.
                                    If String.IsNullOrEmpty(parse(4).Trim) AndAlso String.IsNullOrEmpty(parse(5).Trim) Then
                                        If CDec(nr("Amount")) < 0 Then
                                            nr("Payee") = parse(1).Trim
                                            nr("Memo") = $"{parse(1).Trim()} - {CStr(nr("Currency"))}: {nr("Amount")}"
                                        End If
                                    Else
                                        ' With exchange text, every row first gets a placeholder
                                        ' payee of currency and amount, and debits then overwrite
                                        ' it.
                                        nr("Payee") = $"{currency}: {nr("Amount")}"

                                        If CDec(nr("Amount")) < 0 Then
                                            ' The exchange field (index 4, or else 5) is split on
                                            ' spaces, and its first token is removed to leave the
                                            ' foreign amount. For example, "EUR 10.00" yields
                                            ' token EUR and amount 10, and the memo ends "EUR: -10
                                            ' @" followed by index 7 when present.
                                            searchBack = parse(If(String.IsNullOrEmpty(parse(4).Trim), 5, 4)).Trim().Trim().Split(" "c)
                                            amountS = parse(If(String.IsNullOrEmpty(parse(4).Trim), 5, 4))
                                            amountv = ParseAmount(amountS.Replace(searchBack.First.Trim(), String.Empty).Trim())
                                            ' The payee is the text before "FX Rate", or the name after a leading "To".
                                            nr("Payee") = If(parse(1).Contains("FX Rate"), parse(1).Substring(0, parse(1).IndexOf("FX Rate")).Trim,
                                                If(parse(1).Trim().StartsWith("To "), parse(1).Trim().Substring(2).Trim, parse(1).Trim))
                                            nr("Memo") = $"{parse(1).Trim()} - {searchBack.First.Trim()}: {amountv * If(dataColumn, 1, -1)} @ {If(parse.Count > 7, parse(7).Trim(), Nothing)}"
                                        End If
                                    End If
                                    ' A ninth field, when filled, becomes the reference.
                                    If parse.Count > 8 AndAlso Not String.IsNullOrEmpty(parse(8).Trim) Then
                                        nr("Reference") = parse(8).Trim
                                    End If
                                    nr("Account") = defAccount
                                    dt.Rows.Add(nr)

                                    If IsNothing(lastBalanceDate) OrElse parsedDate.ToOADate > lastBalanceDate.ToOADate Then
                                        balance = ParseAmount(parse(6).Trim)
                                        lastBalanceDate = parsedDate
                                        If Not endBalances.ContainsKey(currency) Then
                                            endBalances.Add(currency, CDec(balance))
                                        Else
                                            endBalances(currency) = CDec(balance)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                If errorOccured.ContainsKey(ex.Message) Then
                                    errorOccured(ex.Message) += 1
                                Else
                                    errorOccured.Add(ex.Message, 1)
                                End If
                            End Try
                        End While
                    End If

                End If
            End While
        End Using

        ' Returns before the account table is filled, so the caller's tables stay cleared.
        If dt.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        Try
            ' One account row is made per distinct non-null Account value. Every account gets the
            ' primary currency and that currency's closing balance, or "0.00" when none was
            ' recorded.
            Dim acccountNames = (From x As DataRow In dt.Rows Where Not IsDBNull(x("Account"))
                                 Select CStr(x("Account"))).Distinct().ToArray()

            Dim anR As DataRow
            For Each accountName In acccountNames
                Try
                    anR = acTable.NewRow()
                    anR.ItemArray = {accountName, accountName, "Current / Checking", currency,
                            If(endBalances.ContainsKey(currency), endBalances(currency), "0.00"), 1}
                    acTable.Rows.Add(anR)
                Catch ex As Exception
                    If errorOccured.ContainsKey(ex.Message) Then
                        errorOccured(ex.Message) += 1
                    Else
                        errorOccured.Add(ex.Message, 1)
                    End If
                End Try
            Next
        Catch ex As Exception
            If errorOccured.ContainsKey(ex.Message) Then
                errorOccured(ex.Message) += 1
            Else
                errorOccured.Add(ex.Message, 1)
            End If
        End Try

        ' Only the default view is sorted, and the rows themselves stay in file order. FITID
        ' orders rows that share the same date.
        dt.DefaultView.Sort = $"Date, FITID ASC"
        progress.Text = "Ready ..."

        ' Errors are reported once per load, one line per distinct exception message with its
        ' count, for example "message (3)".
        If errorOccured.Count > 0 Then
            Dim publishErrors As StringBuilder = New StringBuilder()
            Array.ForEach(errorOccured.Keys.ToArray(),
                Sub(x)
                    publishErrors.Append(x & " (" & errorOccured(x) & ")" & vbNewLine)
                End Sub)
            MessageBox.Show(publishErrors.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            publishErrors.Length = 0
        End If

        ' Start and end dates come from the table's second column, read by position and sorted.
        ' The earlier empty-table check ensures First and Last find a value.
        Dim minLength = (From x In dt.Rows Select CDate(CType(x, DataRow).Item(1))).OrderBy(Function(q) q).ToList()

        ' multiCurrency is True when more than one distinct non-null currency appears.
        Dim normCurrencies = (From x In dt.Rows Where Not IsDBNull(CType(x, DataRow).Item("Currency")) Select CStr(CType(x, DataRow).Item("Currency"))).ToList().Distinct().ToArray()

        ' acType is always "CR" and accountNumber is always Nothing. priCur is the currency
        ' settled during the load.
        Return New Dictionary(Of String, Object) From {
            {"startDate", minLength.First},
            {"endDate", minLength.Last},
            {"acType", "CR"},
            {"multiCurrency", normCurrencies.Count > 1},
            {"priCur", currency},
            {"accountNumber", Nothing}
        }
    End Function

    ''' <summary>
    ''' Picks a culture by where its decimal separator falls: the first culture, in the order UI,
    ''' searched, en-GB, fr-FR, invariant, nb-NO, nn-NO, whose separator is last found three
    ''' characters from the end. With an en-GB UI and no searched culture, "12,50" skips the UI
    ''' culture and en-GB, then parses under fr-FR as 12.5. A value with no separator, such as
    ''' "100", uses the current culture.
    ''' </summary>
    Private Function ParseAmount(value As String) As Double
        ' The search runs only while no culture has been cached, and only for values longer than
        ' seven characters, such as "1.234,56".
        If IsNothing(searchCulture) AndAlso value.Length > 7 Then
            searchCulture = GetCulture(value)
        End If

        Dim amount As Double
        Try
            If value.Trim.LastIndexOf(UIXCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                amount = Double.Parse(value.Trim, UIXCulture)

            ElseIf Not IsNothing(searchCulture) AndAlso value.Trim.LastIndexOf(searchCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                amount = Double.Parse(value.Trim, searchCulture)
            ElseIf value.Trim.LastIndexOf(GBCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                amount = Double.Parse(value.Trim, GBCulture)
            ElseIf value.Trim.LastIndexOf(FRCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                amount = Double.Parse(value.Trim, FRCulture)
            ElseIf value.Trim.LastIndexOf(INCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                amount = Double.Parse(value.Trim, INCulture)
            ElseIf value.Trim.LastIndexOf(nbCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                amount = Double.Parse(value.Trim, nbCulture)
            ElseIf value.Trim.LastIndexOf(nnCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                amount = Double.Parse(value.Trim, nnCulture)
            Else
                amount = Double.Parse(value.Trim)
            End If
        Catch ex As Exception
            amount = 0
        End Try

        Return amount
    End Function

    ''' <summary>
    ''' Returns the first of all known cultures whose decimal separator compares equal to the
    ''' third-from-last character and whose group separator occurs in the value. Returns Nothing
    ''' when none matches or the lookup throws.
    ''' </summary>
    Private Function GetCulture(value As String) As CultureInfo
        Try
            Return (From x In CultureInfo.GetCultures(CultureTypes.AllCultures)
                    Where x.NumberFormat.NumberDecimalSeparator.Equals(value.ToCharArray()(value.Length - 3)) AndAlso value.LastIndexOf(x.NumberFormat.NumberGroupSeparator) >= 0
                    Select x).FirstOrDefault
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scores each candidate by the total number of pieces every line splits into, summed over the
    ''' whole file, and returns the separator with the highest total. Quotes are not treated
    ''' specially here, so delimiters inside quoted fields also count.
    ''' </summary>
    Private Shared Function DetectDelimiter(filepath As String) As String
        Dim delimiters As New Dictionary(Of String, Integer) From {
            {"cm", 0},
            {"tb", 0},
            {"sc", 0}
        }, line As String = Nothing
        Using tr As StreamReader = New StreamReader(filepath)
            While Not tr.EndOfStream
                Try
                    line = tr.ReadLine
                    ' A line without the character still adds 1, so a file containing none of the
                    ' three scores equally on all of them.
                    delimiters("cm") += line.Split(",").Count
                    delimiters("tb") += line.Split(vbTab).Count
                    delimiters("sc") += line.Split(";").Count
                Catch ex As Exception
                End Try
            End While
        End Using

        ' The comparison keeps the right-hand entry unless the left is strictly greater, so ties
        ' go to the later entry. For this freshly built dictionary, equal scores pick semicolon
        ' over tab, and tab over comma.
        Dim detected As String = delimiters.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
        Return If(detected.Equals("sc"), ";", If(detected.Equals("tb"), vbTab, ","))
    End Function

End Class
