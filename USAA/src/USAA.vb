' Imports a bank CSV export into the caller's transaction table and account table, and supplies
' the toolbar button that stands for it. LoadFile empties both tables, then lets the first record
' choose one of three layouts. Two headed layouts produce a single credit-card account row, and a
' headerless fixed-position layout produces one account row per account and currency pair. A row
' that fails to parse is tallied by its error message, and the import goes on. If rows were
' imported, LoadFile returns a dictionary with the date range, primary currency and account type;
' otherwise it shows up to five error messages, if there are any, and returns Nothing.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Public Class USAA
    Implements IBasicInterface

    ''' <summary>
    ''' Each key read below must be present in args, because the Dictionary indexer throws on a
    ''' missing key.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim dt As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim dateFormat As String = args("dateFormat")
        Dim accounts As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim dBalances As Dictionary(Of String, Double) = args("balances")
        Dim payeeTable As DataTable = args("payeeTable")

        ' Counts rows per day, keyed by yyyyMMdd, to build synthetic FITIDs.
        Dim iCounter As New Dictionary(Of String, Integer)
        Dim key As String = Nothing
        Dim line As String()
        Dim dic As New Dictionary(Of String, Integer) From {{"Date", 2}, {"Memo", 4}, {"Payee", 5}, {"Amount", 6}}
        Dim dicCounter As New Dictionary(Of Date, Integer)

        Dim rowLen As Integer = dic.Values.Max()
        Dim row As DataRow = Nothing
        Dim dtDate As Date = Nothing, strMemo As String = Nothing
        ' Maps each exception message to the number of rows that failed with it, so repeated
        ' failures collapse into one entry.
        Dim dicErrors As New Dictionary(Of String, Integer)()

        ' Both tables are cleared first, so each call replaces the previous import rather than
        ' appending to it.
        dt.Rows.Clear()
        accounts.Rows.Clear()
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
            MyReader.HasFieldsEnclosedInQuotes = True

            MyReader.Delimiters = New String() {","}
            ' The first record picks the layout. A header is never stored as a transaction.
            line = MyReader.ReadFields()

            ' Intersect returns distinct common names, so a count of 7 or 6 means every listed
            ' header is present with exactly this casing; extra columns don't matter.
            If line.Intersect({"DATE", "DESCRIPTION", "AMOUNT", "ID", "MEMO", "CURRENT BALANCE", "PRINCIPAL AMOUNT"}).Count = 7 OrElse line.Intersect({"Date", "Description", "Original Description", "Category", "Amount", "Status"}).Count = 6 Then

                ' -9999 marks a balance not yet set. The seven-column loop replaces it with the
                ' first dated row's balance, and the six-column path replaces it with the sum of
                ' amounts.
                Dim total As Double = -9999
                ' The en-US culture fixes the point as the decimal mark and the comma as the group
                ' separator, whatever the user's culture.
                Dim provider As CultureInfo = CultureInfo.GetCultureInfo("en-US")


                If line.Intersect({"Date", "Description", "Original Description", "Category", "Amount", "Status"}).Count = 6 Then
                    Do While Not MyReader.EndOfData
                        Try
                            line = MyReader.ReadFields()
                            ' A row whose first field isn't a date in the expected format is
                            ' skipped silently and isn't counted as an error.
                            If Date.TryParseExact(line(0).Trim(), If(dateFormat = "Default", {"yyyy-M-dd", "yyyy-M-d"}, dateFormat), Nothing, DateTimeStyles.None, dtDate) Then
                                key = dtDate.ToString("yyyyMMdd").Trim()
                                row = dt.NewRow()
                                row("Date") = dtDate
                                row("Amount") = Double.Parse(line(4).Trim(), provider)
                                ' Only a positive amount is a CREDIT, so a zero amount becomes
                                ' DEBIT.
                                row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")
                                If iCounter.ContainsKey(key) Then
                                    iCounter(key) = iCounter(key) + 1
                                Else
                                    iCounter.Add(key, 1)
                                End If
                                ' The third row on a day gets suffix 003. The key always has eight
                                ' digits, so IDs stay distinct even past 999 rows a day.
                                row("FITID") = $"FITID{key}{iCounter(key):D3}"
                                row("Memo") = $"{line(2).Trim()} {line(3).Trim()}".Trim()
                                row("Payee") = line(1).Trim()
                                ' If both detail columns are blank, the memo falls back to the
                                ' description.
                                If String.IsNullOrWhiteSpace($"{line(2).Trim()} {line(3).Trim()}".Trim()) Then
                                    row("Memo") = line(1).Trim()
                                End If
                                ' The status column is optional. cb is True for any status other
                                ' than "Posted".
                                If line.Count > 5 Then
                                    row("cb") = Not (CBool(line(5).Trim().Equals("Posted")))
                                End If
                                dt.Rows.Add(row)
                            End If
                        Catch ex As Exception
                            If dicErrors.ContainsKey(ex.Message) Then
                                dicErrors(ex.Message) += 1
                            Else
                                dicErrors.Add(ex.Message, 1)
                            End If
                        End Try
                    Loop
                    ' The account balance is the sum of all imported amounts. With no rows,
                    ' control jumps to on_error, past the next loop.
                    If dt.Rows.Count > 0 Then
                        total = (From x As DataRow In dt.Rows Select CDbl(x("Amount"))).Sum
                    Else
                        GoTo on_error
                    End If
                End If

                ' This loop runs for the seven-column header. After the six-column loop the reader
                ' is already at its end, so it adds nothing.
                Do While Not MyReader.EndOfData
                    Try
                        line = MyReader.ReadFields()

                        If Date.TryParseExact(line(0).Trim(), If(dateFormat = "Default", {"M/d/yyyy", "M/dd/yyyy"}, dateFormat), CultureInfo.InvariantCulture, DateTimeStyles.None, dtDate) Then

                            If total = -9999 Then
                                ' Only the first dated row's balance column sets the total.
                                ' NumberStyles.Currency lets values such as "$1,234.56" parse.
                                total = Double.Parse(line(5).Trim(), NumberStyles.Currency, provider)
                            End If

                            row = dt.NewRow()
                            row("Date") = dtDate
                            ' The sign is flipped, so "12.50" in the file becomes -12.50 and a
                            ' DEBIT.
                            row("Amount") = Double.Parse(line(2).Trim(), NumberStyles.Currency, provider) * -1
                            row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")
                            ' This layout uses the file's own ID as FITID instead of a synthetic
                            ' one.
                            row("FITID") = line(3).Trim()
                            row("Memo") = line(1).Trim()
                            row("Account") = defAccount
                            ' A description of 47 characters or fewer gives column 4 as payee. A
                            ' longer one gives the last comma-separated piece of its first 47
                            ' characters, if there is a comma. Failing that, a credit takes column
                            ' 4 and a debit takes the text after character 47: a 60-character
                            ' description gives its last 13 characters, trimmed.
                            row("Payee") = If(
                                line(1).Trim().Length > 47, If(
                                line(1).Substring(0, 47).Contains(","), line(1).Substring(0, 47).Split(","c).Last.Trim(),
                                If(CDbl(row("Amount")) > 0, line(4).Trim(), line(1).Trim().Substring(47).Trim)), line(4).Trim)
                            dt.Rows.Add(row)
                        End If
                    Catch ex As Exception
                        If dicErrors.ContainsKey(ex.Message) Then
                            dicErrors(ex.Message) += 1
                        Else
                            dicErrors.Add(ex.Message, 1)
                        End If
                    End Try

                Loop

' Both headed layouts land here, including the jump made when the six-column file produced no
' rows.
on_error:
                Dim acRow As DataRow
                If dt.Rows.Count > 0 Then
                    acRow = accounts.NewRow()
                    ' When rows exist, total has already replaced -9999, because each row is added
                    ' only after the balance was set.
                    acRow.ItemArray = {defAccount, defAccount, "Credit Card", currency, total, 1}
                    accounts.Rows.Add(acRow)

                    Dim query As List(Of Date) = (From x As DataRow In dt.Rows Where Not IsDBNull(x("Date")) Select CDate(x("Date"))).OrderBy(Function(q) q).ToList()

                    ' If every row carries the same currency and it differs from the one passed
                    ' in, it becomes primary. For example, all rows in EUR with USD passed gives
                    ' priCur EUR, and multiCurrency is False.
                    Dim l As List(Of String) = (From x As DataRow In dt.Rows Where Not IsDBNull(x("Currency")) Select CStr(x("Currency"))).ToArray().Distinct().ToList()

                    If l.Count = 1 AndAlso Not l.First.Equals(currency) Then
                        currency = l.First
                    End If

                    GC.WaitForPendingFinalizers()
                    GC.Collect()

                    ' Headed layouts report account type "CC". Rates and account number are left
                    ' as Nothing.
                    Return New Dictionary(Of String, Object) From {{"startDate", query.First}, {"endDate", query.Last}, {"rates", Nothing}, {"acType", "CC"}, {"priCur", currency},
                        {"multiCurrency", l.Union({currency}).Distinct.Count > 1}, {"accountNumber", Nothing}}
                End If

                'ERRORS
                If (dicErrors.Keys.Count > 0) Then
                    Try
                        ' Only the first five distinct messages are shown, without counts. A
                        ' failure to show the box is swallowed, so the method still returns
                        ' Nothing.
                        MessageBox.Show($"The following errors occured:{vbNewLine}{vbNewLine}{String.Join(vbNewLine, dicErrors.Keys.ToArray().Take(5))}{vbNewLine}", "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Catch ex As Exception

                    End Try
                    Return Nothing
                End If
            Else
                ' Any other first record selects a fixed-position layout and is read as a row,
                ' since such files may have no header.
                Dim memo As String
                'Loop through all fields in the file. 
                'If any lines are corrupt, report an error and continue parsing. 
                Do While line IsNot Nothing OrElse Not MyReader.EndOfData
                    Try
                        If line Is Nothing Then line = MyReader.ReadFields()
                        ' The date is taken from the third field, with M/d/yyyy as the default
                        ' format.
                        If Date.TryParseExact(line(2).Trim(), If(dateFormat = "Default", "M/d/yyyy", dateFormat), CultureInfo.InvariantCulture, DateTimeStyles.None, dtDate) Then
                            key = dtDate.ToString("yyyyMMdd").Trim()
                            row = dt.NewRow()
                            row("Date") = dtDate
                            ' Leading "--" is removed, so "--12.50" becomes 12.50 (CREDIT).
                            ' Parsing uses the invariant culture, so the point is the decimal mark
                            ' whatever the user's culture.
                            row("Amount") = Decimal.Parse(line(6).Replace("--", String.Empty).Trim(), CultureInfo.InvariantCulture)
                            row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")
                            If iCounter.ContainsKey(key) Then
                                iCounter(key) = iCounter(key) + 1
                            Else
                                iCounter.Add(key, 1)
                            End If
                            ' Same per-day FITID scheme as the six-column layout.
                            row("FITID") = $"FITID{key}{iCounter(key):D3}"

                            ' The fifth field serves as both memo and payee.
                            memo = line(4).Trim()
                            row("Memo") = memo
                            row("Payee") = memo
                            dt.Rows.Add(row)
                        End If
                    Catch ex As Exception
                        If dicErrors.ContainsKey(ex.Message) Then
                            dicErrors(ex.Message) += 1
                        Else
                            dicErrors.Add(ex.Message, 1)
                        End If
                    End Try
                    ' The reset also runs after an exception, so a bad record isn't retried
                    ' forever.
                    line = Nothing
                Loop
                If dt.Rows.Count > 0 Then
                    Dim newRow As DataRow = Nothing
                    progress.Text = "Ready ... "
                    ' Only the default view is sorted, by date then FITID; the table rows keep
                    ' their insertion order.
                    dt.DefaultView.Sort = "Date, FITID ASC"

                    ' Rows with a null Account are left out of the account summary.
                    For Each s As String In (From x As DataRow In dt.Rows Where Not IsDBNull(x("Account")) Select CStr(x("Account"))).ToArray().Distinct().ToArray()
                        For Each c As String In (From x As DataRow In dt.Rows Where x("Account").Equals(s)).Select(Function(x) CStr(x("Currency"))).ToArray().Distinct.ToArray()
                            ' Each account and currency pair gets its own balance. Account A with
                            ' USD rows 10 and -4 and a EUR row 3 yields A/USD 6 and A/EUR 3.
                            Dim total As Decimal = (From w As DataRow In dt.Rows Where CStr(w("Account")).Equals(s) AndAlso CStr(w("Currency")).Equals(c)).Select(Function(x) CDec(x("Amount"))).Sum()

                            newRow = accounts.NewRow()
                            ' Rows from this layout are typed "Current Account" and carry five
                            ' values, one fewer than the credit-card row.
                            newRow.ItemArray = {s, s, "Current Account", c, total}
                            accounts.Rows.Add(newRow)
                        Next

                    Next

                    Dim query As List(Of Date) = (From x As DataRow In dt.Rows Where Not IsDBNull(x("Date")) Select CDate(x("Date"))).OrderBy(Function(q) q).ToList()

                    Dim l As List(Of String) = (From x As DataRow In dt.Rows Where Not IsDBNull(x("Currency")) Select CStr(x("Currency"))).ToArray().Distinct().ToList()

                    If (l.Count = 1 AndAlso Not l.First.Equals(currency)) Then
                        currency = l.First
                    End If

                    GC.WaitForPendingFinalizers()
                    GC.Collect()

                    ' The fixed-position layout reports account type "CR".
                    Return New Dictionary(Of String, Object) From {{"startDate", query.First}, {"endDate", query.Last}, {"rates", Nothing}, {"acType", "CR"}, {"priCur", currency},
                        {"multiCurrency", l.Union({currency}).Distinct.Count > 1}, {"accountNumber", Nothing}}
                End If
                'If any lines were error parsed, report it to the user
                If dicErrors.Keys.Count > 0 Then
                    Try
                        MessageBox.Show($"The following errors occured:{vbNewLine}{vbNewLine}{String.Join(vbNewLine, dicErrors.Keys.ToArray().Take(5))}{vbNewLine}", "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Using
        ' Reached whenever no rows were imported.
        Return Nothing
    End Function

    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' Tag carries args("version") as a string. AutoSize is off, so the button keeps its fixed
        ' 140×35 size and shows text only.
        Return New ToolStripButton With {.Text = "USAA (US)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function

End Class
