' Imports a bank's CSV statement export into transaction, account and payee tables handed over by
' a host through the IBasicInterface contract, and supplies the toolbar button for it. LoadFile
' asks the user for a CSV file and reads it with a TextFieldParser in one of two layouts. One
' layout tags rows H1, H2, D1 or D2, and a D1 row names the columns of the D2 transaction rows
' after it. The other has an account-number header block followed by rows that start with a date.
' Each transaction becomes a row with a per-day FITID, signed amount, type, memo, payee and
' reference, and the currency's balance and the payee list are updated as it goes. The class
' fields actionDictionary and line hold the current column map and record for ChkHeader, and
' failures are tallied by message and shown once at the end.
Imports System.Text
Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton

End Interface
Public Class UOB_SG
    Implements IBasicInterface
    Public ownDialog As Boolean = True
    ''' <summary>
    ''' Maps each header name from a D1 row to its column index. It is filled by LoadFile and read
    ''' by ChkHeader, so it must hold the current file's headers while D2 rows are processed.
    ''' </summary>
    Dim actionDictionary As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' The fields of the record being processed. It is a field rather than a local so that
    ''' ChkHeader tests the same record that LoadFile is reading.
    ''' </summary>
    Dim line As String() = Nothing
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' Tag carries the caller's "version" value as a string. A missing key throws before any
        ' button is built.
        Return New ToolStripButton() With {
                .Text = "UOB (SG)",
                .DisplayStyle = ToolStripItemDisplayStyle.Text,
                .Tag = CStr(args("version")),
                .Size = New Size(140, 35),
                .AutoSize = False,
                .ForeColor = Color.Transparent,
                .AutoToolTip = False
            }
    End Function
    ''' <summary>
    ''' Every args entry is read before the dialog opens, so a missing key or a wrong type throws
    ''' before a file is chosen. The filePath argument is replaced by the chosen file. Nothing is
    ''' returned on cancel or when no transaction row was added.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim table = CType(args("table"), DataTable)
        Dim filePath = CStr(args("filePath"))
        Dim ccy = CStr(args("currency"))
        Dim accountTable = CType(args("accounts"), DataTable)
        Dim payeeTable = CType(args("payeeTable"), DataTable)
        Dim acctNumber = CStr(args("defAccount"))
        Dim status = CType(args("progress"), ToolStripStatusLabel)
        Dim balances = CType(args("balances"), Dictionary(Of String, Double))
        ' Per-day counter for FITIDs in the date-first layout, keyed by Date.
        Dim dateCounter As New Dictionary(Of Date, Integer)
        ' Per-day counter for FITIDs in the tagged layout, keyed by the yyyyMMdd string.
        Dim FITIDDictionary As New Dictionary(Of String, Integer)
        Dim row As DataRow = Nothing
        Dim dt_ As Date = Date.MinValue
        Dim errors As New Dictionary(Of String, Integer)
        Dim accountType = "Current / Checking"
        Dim payees As New List(Of String)
        Dim ofDialog As New OpenFileDialog With {
            .Title = "Select UOB (SG) file",
            .Filter = "UOB (SG) CSV Files (*.csv)|*.csv;"
            }
        Using ofDialog
            If ofDialog.ShowDialog = DialogResult.OK Then
                filePath = ofDialog.FileName
                ' Holds the en-GB culture, used only for Decimal.Parse with NumberStyles.Any, so
                ' "1,234.50" parses as 1234.50.
                Dim enUSCulture = New System.Globalization.CultureInfo("en-GB")
                ' Clearing happens only after OK, so cancelling leaves the host's tables as they
                ' were.
                table.Rows.Clear()
                accountTable.Rows.Clear()
                actionDictionary.Clear()
                Dim dates As New List(Of Date)
                Dim headers As New List(Of String)
                Using MyReader As New FileIO.TextFieldParser(filePath)
                    MyReader.HasFieldsEnclosedInQuotes = True
                    MyReader.Delimiters = New String() {","}
                    While Not MyReader.EndOfData
                        Try
                            line = MyReader.ReadFields()
                            If String.IsNullOrEmpty(line(0).Trim) Then Continue While
                            ' Once the first tagged row is met, the Do loop below reads the rest
                            ' of the file itself, so the date-first checks further down never run
                            ' again for this file.
                            If {"H1", "H2", "D1", "D2"}.Contains(line(0).Trim) Then
                                ' The name hour stands as is: it holds the position of Description
                                ' in headers and is used as a column index into D2 lines. It
                                ' equals the real column only when no blank or repeated cell comes
                                ' before Description in the D1 row. Before any D1 row it is 0, and
                                ' if Description is absent it is -1, so indexing throws and the
                                ' row is counted in errors.
                                Dim hour = 0
                                Dim date_ As String = Nothing
                                Dim dte As String = Nothing
                                Do
                                    Try
                                        Select Case line(0).Trim
                                            Case "D1"
                                                For Each item In line
                                                    ' actionDictionary is a class field that LoadFile
                                                    ' clears once a file is chosen, so it starts empty
                                                    ' for every load. A header name already present keeps
                                                    ' its first column index, and Array.IndexOf gives
                                                    ' the first match when a name repeats in the row.
                                                    If Not String.IsNullOrEmpty(item.Trim) AndAlso Not actionDictionary.ContainsKey(item.Trim) Then
                                                        headers.Add(item.Trim)
                                                        actionDictionary.Add(item.Trim, Array.IndexOf(line, item))
                                                    End If
                                                Next
                                                hour = Array.IndexOf(headers.ToArray, "Description")
                                            Case "H2"
                                                ' Needs at least four fields: column 1 is the
                                                ' account number, column 2 the type and column 3 the
                                                ' currency. Only the exact text "Current Account"
                                                ' maps to Current / Checking; anything else maps to
                                                ' Savings / Deposit.
                                                If line.Count > 3 Then
                                                    acctNumber = line(1).Trim
                                                    ccy = line(3).Trim
                                                    accountType = If(line(2).Trim.Equals("Current Account"), "Current / Checking", "Savings / Deposit")
                                                End If
                                            Case "D2"
                                                If line.Count > 4 Then
                                                    If actionDictionary.ContainsKey("Value Date") Then
                                                        ' Value Date is preferred over Date, and either is
                                                        ' joined with the Time column. A missing Time header
                                                        ' throws KeyNotFoundException, which the outer Catch
                                                        ' counts.
                                                        date_ = String.Join(" ", {line(actionDictionary("Value Date")).Trim, line(actionDictionary("Time")).Trim})
                                                    Else
                                                        date_ = String.Join(" ", {line(actionDictionary("Date")).Trim, line(actionDictionary("Time")).Trim})
                                                    End If
                                                    ' Day-first parse, for example "05/03/2021 02:15:30
                                                    ' PM" gives 5 March 2021 14:15:30. A line that
                                                    ' matches neither format is skipped without an entry
                                                    ' in errors.
                                                    If Date.TryParseExact([date_], {"dd/MM/yyyy HH:mm:ss tt", "dd/MM/yyyy hh:mm:ss tt"},
                                                                           Globalization.CultureInfo.InvariantCulture,
                                                                           Globalization.DateTimeStyles.None, dt_) Then
                                                        Try
                                                            dates.Add(dt_)
                                                            row = table.NewRow
                                                            row("Date") = dt_
                                                            dte = Format(dt_, "yyyyMMdd")
                                                            If FITIDDictionary.ContainsKey(dte) Then
                                                                FITIDDictionary(dte) += 1
                                                            Else
                                                                FITIDDictionary.Add(dte, 1)
                                                            End If
                                                            ' The sequence counts rows per calendar day in file
                                                            ' order, so the second row dated 5 March 2021 gets
                                                            ' FITID20210305002.
                                                            row("FITID") = "FITID" & dte & FITIDDictionary(dte).ToString("D3")
                                                            row("Currency") = ccy
                                                            ' The row's own Account Number cell wins when
                                                            ' present and non-blank. Otherwise the H2 number, or
                                                            ' the caller's defAccount, is used.
                                                            row("Account") = If(ChkHeader("Account Number"), line(actionDictionary("Account Number")), acctNumber)
                                                            If {0, 1}.Contains(dates.Count) AndAlso Not dates.Contains(dt_) Then dates.Add(dt_)
                                                            ' The Deposit is used when the Withdrawal cell is empty or
                                                            ' "0.00". Otherwise the Withdrawal value is negated, so a
                                                            ' withdrawal of 12.50 becomes -12.50.
                                                            row("Amount") = If(Not ChkHeader("Withdrawal") OrElse line(actionDictionary("Withdrawal")).Trim.Equals("0.00"), Decimal.Parse(line(actionDictionary("Deposit")), Globalization.NumberStyles.Any, enUSCulture), Decimal.Parse(line(actionDictionary("Withdrawal")), Globalization.NumberStyles.Any, enUSCulture) * -1)
                                                            ' A zero amount is typed DEBIT. The description
                                                            ' branches below may override the type.
                                                            row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")
                                                            ' Branches test the Description cell's leading text.
                                                            ' In this layout only the Misc DR-Debit and NETS
                                                            ' Debit branches add to payees, so payees set in
                                                            ' other branches or by the fallbacks below never
                                                            ' reach payeeTable.
                                                            If line(hour).Trim.StartsWith("Misc DR-Debit") Then
                                                                row("Payee") = If(ChkHeader("Our Reference"), line(actionDictionary("Our Reference")), Nothing)
                                                                ' With an empty Your Reference, the join gives "text
                                                                ' - ", which trims to "text -". The next line then
                                                                ' drops the final dash.
                                                                row("Memo") = String.Join(" - ", {If(ChkHeader("Description"), line(actionDictionary("Description")), Nothing), If(ChkHeader("Your Reference"), line(actionDictionary("Your Reference")), Nothing)})
                                                                If Not IsDBNull(row.Item("Memo")) AndAlso CStr(row("Memo")).Trim.EndsWith("-") Then row("Memo") = CStr(row("Memo")).Trim.Substring(0, CStr(row("Memo")).Trim.Length - 1)
                                                                row("TRNTYPE") = "DIRECTDEBIT"
                                                                If Not IsDBNull(row.Item("Payee")) AndAlso Not payees.Contains(CStr(row("Payee"))) Then payees.Add(CStr(row("Payee")))
                                                            ElseIf line(hour).Trim.StartsWith("Inward C") OrElse line(hour).Trim.StartsWith("Misc C") Then
                                                                row("TRNTYPE") = "DIRECTDEP"
                                                                row("Memo") = line(hour).Trim
                                                                ' Slashes are stripped from the payee, so "/ACME/"
                                                                ' becomes "ACME".
                                                                row("Payee") = If(ChkHeader("Our Reference"), line(actionDictionary("Our Reference")).Trim.Replace("/", String.Empty).Trim, Nothing)
                                                                row("Reference") = If(ChkHeader("Remarks"), line(actionDictionary("Remarks")).Trim, Nothing)
                                                            ElseIf line(hour).Trim.StartsWith("Chq Wdl") Then
                                                                ' The last space-separated word becomes the
                                                                ' reference, for example "Chq Wdl 123456" gives
                                                                ' "123456".
                                                                row("Reference") = line(hour).Split(" ").Last
                                                                row("TRNTYPE") = "CHECK"
                                                                row("Memo") = line(hour).Trim
                                                            ElseIf line(hour).Trim.StartsWith("NETS Debit") Then
                                                                row("Memo") = line(hour).Trim
                                                                row("Reference") = If(ChkHeader("Your Reference"), line(actionDictionary("Your Reference")).Trim, Nothing)
                                                                row("Payee") = If(ChkHeader("Our Reference"), line(actionDictionary("Our Reference")).Trim, Nothing)
                                                                If Not IsDBNull(row.Item("Payee")) AndAlso Not payees.Contains(CStr(row("Payee"))) Then payees.Add(CStr(row("Payee")))
                                                            ElseIf line(hour).Trim.StartsWith("Service Charge") Then
                                                                row("TRNTYPE") = "FEE"
                                                                row("Memo") = line(hour).Trim
                                                            ElseIf line(hour).Trim.StartsWith("Funds Transfer") Then
                                                                row("TRNTYPE") = "XFER"
                                                                row("Memo") = line(hour).Trim
                                                                row("Payee") = If(ChkHeader("Our Reference"), line(actionDictionary("Our Reference")).Trim, Nothing)
                                                            Else
                                                                row("Memo") = line(hour).Trim
                                                            End If
                                                            ' This relies on columns not assigned above still
                                                            ' being DBNull. Remarks is used only when no branch
                                                            ' set a reference.
                                                            row("Reference") = If(IsDBNull(row("Reference")) AndAlso ChkHeader("Remarks"), line(actionDictionary("Remarks")), row("Reference"))
                                                            ' Payee fallback order: Your Reference first, then
                                                            ' Our Reference when the payee is still null or
                                                            ' blank.
                                                            If IsDBNull(row.Item("Payee")) AndAlso actionDictionary.ContainsKey("Your Reference") AndAlso Not String.IsNullOrEmpty(line(actionDictionary("Your Reference"))) Then row("Payee") = line(actionDictionary("Your Reference")).Trim
                                                            If IsDBNull(row.Item("Payee")) OrElse String.IsNullOrEmpty(CStr(row("Payee")).Trim) Then
                                                                If actionDictionary.ContainsKey("Our Reference") AndAlso Not String.IsNullOrEmpty(line(actionDictionary("Our Reference"))) Then row("Payee") = line(actionDictionary("Our Reference")).Trim
                                                            End If
                                                            ' Each row overwrites the balance, so the currency
                                                            ' ends with the Ledger Balance of the last row in
                                                            ' file order that reached this step. The column is
                                                            ' found by its position in headers, not through
                                                            ' actionDictionary.
                                                            If balances.ContainsKey(ccy) Then
                                                                balances(ccy) = Decimal.Parse(line(Array.IndexOf(headers.ToArray, "Ledger Balance")).Trim, Globalization.NumberStyles.Any, enUSCulture)
                                                            Else
                                                                balances.Add(ccy, Decimal.Parse(line(Array.IndexOf(headers.ToArray, "Ledger Balance")).Trim, Globalization.NumberStyles.Any, enUSCulture))
                                                            End If

                                                            ' The row is added only if every step above
                                                            ' succeeded. A failed row is counted in errors.
                                                            table.Rows.Add(row)
                                                        Catch ex As Exception
                                                            If errors.ContainsKey(ex.Message) Then
                                                                errors(ex.Message) += 1
                                                            Else
                                                                errors.Add(ex.Message, 1)
                                                            End If
                                                        End Try
                                                    End If
                                                End If
                                        End Select
                                        ' End of data exits through Continue While, whose While
                                        ' test then fails. This is the only way out of the Do
                                        ' loop.
                                        If MyReader.EndOfData Then Continue While
                                        ' A malformed line throws here and is handled by the Catch
                                        ' below.
                                        line = MyReader.ReadFields()
                                    Catch ex As Exception
                                        If errors.ContainsKey(ex.Message) Then
                                            errors(ex.Message) += 1
                                        Else
                                            errors.Add(ex.Message, 1)
                                        End If
                                        ' The failed line is counted and left behind: an empty line
                                        ' matches no Case, so the next pass reads the following one.
                                        line = {String.Empty}
                                    End Try
                                Loop
                            End If
                            ' Header block of the date-first layout. The next non-blank line holds
                            ' the account number, account type, currency and two dates in columns
                            ' 4 and 5.
                            If line(0).ToLower.Contains("account number") Then
                                Do
                                    line = MyReader.ReadFields()
                                Loop While String.IsNullOrEmpty(line(0).Trim)
                                acctNumber = line(0).Trim
                                ccy = line(2).Trim
                                ' The type becomes savings only when column 1 mentions savings;
                                ' otherwise the current value is kept.
                                accountType = If(line(1).ToLower.Contains("savings"), "Savings / Deposit", accountType)
                                ' Accepts forms such as "5 Mar 2021" or "05 Mar 2021". The header
                                ' dates become the range returned as startDate and endDate.
                                If Date.TryParseExact(line(4).Trim, {"d MMM yyyy", "dd MMM yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt_) Then
                                    dates.Add(dt_)
                                End If
                                If Date.TryParseExact(line(5).Trim, {"d MMM yyyy", "dd MMM yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt_) Then
                                    dates.Add(dt_)
                                End If
                            End If
                            ' A row is a transaction only when its first cell is a date such as "5
                            ' Mar 2021" or "05-Mar-21". Column 1 is the description, 2 the
                            ' withdrawal, 3 the deposit and 4 the balance.
                            If Date.TryParseExact(line(0).Trim, {"d MMM yyyy", "dd MMM yyyy", "d-MMM-yy", "dd-MMM-yy"},
                                                  Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt_) Then
                                row = table.NewRow
                                row("Date") = dt_
                                If dateCounter.ContainsKey(dt_) Then
                                    dateCounter(dt_) += 1
                                Else
                                    dateCounter.Add(dt_, 1)
                                End If
                                ' Same FITID scheme as the tagged layout, counted with dateCounter
                                ' instead.
                                row("FITID") = "FITID" & Format(dt_, "yyyyMMdd") & dateCounter(dt_).ToString("D3")
                                row("Currency") = ccy
                                row("Account") = acctNumber
                                ' Transaction dates are added only while fewer than two dates are
                                ' known, so a header that gave both dates fixes the range.
                                If {0, 1}.Contains(dates.Count) AndAlso Not dates.Contains(dt_) Then dates.Add(dt_)
                                ' A withdrawal of exactly "0.00" selects the deposit column.
                                ' Otherwise the withdrawal is negated, so "12.50" becomes -12.50.
                                row("Amount") = If(line(2).Trim.Equals("0.00"), Decimal.Parse(line(3).Trim, Globalization.NumberStyles.Any, enUSCulture), Decimal.Parse(line(2).Trim, Globalization.NumberStyles.Any, enUSCulture) * -1)
                                ' As in the first layout, a zero amount is typed DEBIT; the
                                ' descriptions below may set a more specific type.
                                row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")
                                If line(1).Trim.StartsWith("Chq Wdl") Then
                                    row("Reference") = line(1).Split(" ").Last
                                    row("TRNTYPE") = "CHECK"
                                    row("Memo") = line(1).Trim
                                ElseIf line(1).Trim.StartsWith("Misc DR-Debit") Then
                                    ' The payee is the description minus its prefix, so "Misc
                                    ' DR-Debit Card SHOP X" gives "SHOP X". Only this branch adds
                                    ' to payees in this layout.
                                    row("Payee") = line(1).Replace("Misc DR-Debit Card", String.Empty).Trim
                                    If Not IsDBNull(row.Item("Payee")) AndAlso Not payees.Contains(CStr(row("Payee"))) Then payees.Add(CStr(row("Payee")))
                                    row("Memo") = "Misc DR-Debit Card"
                                    row("TRNTYPE") = "DIRECTDEBIT"
                                ElseIf line(1).Trim.StartsWith("Inward Credit") OrElse line(1).Trim.StartsWith("Misc CR-Debit") Then
                                    row("TRNTYPE") = "DIRECTDEP"
                                    row("Memo") = If(line(1).Trim.StartsWith("Misc"), "Misc CR-Debit Card", line(1).Trim)
                                    ' Inward Credit rows get an empty payee; Misc CR-Debit rows
                                    ' get the text after the prefix.
                                    row("Payee") = If(line(1).Trim.StartsWith("Misc"), line(1).Replace("Misc CR-Debit Card", String.Empty).Trim, String.Empty)
                                ElseIf line(1).Trim.StartsWith("NETS Debit") Then
                                    row("Memo") = "NETS Debit-Consumer"
                                    row("Payee") = line(1).Replace("NETS Debit-Consumer", String.Empty).Trim
                                ElseIf line(1).Trim.StartsWith("Service Charge") Then
                                    row("TRNTYPE") = "FEE"
                                    row("Memo") = line(1).Trim
                                Else
                                    row("Memo") = line(1).Trim
                                End If
                                If balances.ContainsKey(ccy) Then
                                    ' Column 4 of the last transaction row in file order sets the
                                    ' currency's balance.
                                    balances(ccy) = Decimal.Parse(line(4).Trim, Globalization.NumberStyles.Any, enUSCulture)
                                Else
                                    balances.Add(ccy, Decimal.Parse(line(4).Trim, Globalization.NumberStyles.Any, enUSCulture))
                                End If

                                table.Rows.Add(row)
                            End If
                        Catch ex As Exception
                            If errors.ContainsKey(ex.Message) Then
                                errors(ex.Message) += 1
                            Else
                                errors.Add(ex.Message, 1)
                            End If
                        End Try
                    End While
                End Using

                If payees.Count > 0 Then
                    ' Matches up to the first 32 characters from the start of the text, so longer
                    ' payee names are cut to 32.
                    Dim payeeRegex As New Text.RegularExpressions.Regex(".{0,32}")
                    For Each payee In payees
                        Try
                            If String.IsNullOrEmpty(payee) Then Continue For
                            ' Matching uses the payee as it is stored. A NAME cell
                            ' holding DBNull makes CStr throw, and that failure is counted in
                            ' errors.
                            Dim payeeName As String = payeeRegex.Match(Text.RegularExpressions.Regex.Replace(payee.Trim, "\s+", " ")).Value.Trim
                            ' The comparison is exact and case-sensitive. The list is rebuilt from
                            ' payeeTable on every pass, so two raw names that truncate to the same
                            ' text are added only once.
                            If Not payeeTable.Rows.Cast(Of Object).Select(Function(x) CStr(DirectCast(x, DataRow)("NAME"))).ToList.Contains(payeeName) Then
                                Dim p As DataRow = payeeTable.NewRow
                                p("NAME") = payeeName
                                payeeTable.Rows.Add(p)
                            End If
                        Catch ex As Exception
                            If errors.ContainsKey(ex.Message) Then
                                errors(ex.Message) = errors(ex.Message) + 1
                            Else
                                errors.Add(ex.Message, 1)
                            End If
                        End Try
                    Next
                End If

                ' Lines that could not be read are reported, whether or not others were loaded.
                If errors.Count > 0 Then
                    Dim errString As New StringBuilder
                    ' One line per distinct message with its count, for example "Input string was
                    ' not in a correct format. (3)".
                    Array.ForEach(errors.Keys.ToArray, Sub(x) errString.Append(x & " (" & errors(x) & ")" & vbCrLf))
                    MessageBox.Show(errString.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    errString.Length = 0
                End If

                ' By this point the table and accountTable are already cleared, and balances and
                ' payeeTable may already hold this file's updates.
                If table.Rows.Count = 0 Then
                    status.Text = "ERROR: File does not contain any transactions."
                    Return Nothing
                End If
                ' Only the view is sorted by date, then FITID; the rows themselves stay in file
                ' order.
                table.DefaultView.Sort = "Date, FITID ASC"
                Dim accountEntry As DataRow = accountTable.NewRow
                ' The values must follow accountTable's column order: account number twice, type,
                ' currency and balance. A currency with no balance entry throws
                ' KeyNotFoundException.
                accountEntry.ItemArray = {acctNumber, acctNumber, accountType, ccy, balances(ccy)}
                accountTable.Rows.Add(accountEntry)
                status.Text = "Ready ..."
                ' startDate and endDate are the first and last entries of dates, not its minimum
                ' and maximum. In the tagged layout these are the first and last parsed
                ' transactions in file order.
                Return New Dictionary(Of String, Object) From {
                    {"startDate", dates.First},
                    {"endDate", dates.Last},
                    {"acType", "SA"},
                    {"multiCurrency", False},
                    {"accountNumber", acctNumber},
                    {"balances", balances}
                    }
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the header is known and the current record's cell is non-empty. The cell is not
    ''' trimmed, so a cell of spaces counts as present. A record shorter than the column index
    ''' throws, and the caller's Catch counts it.
    ''' </summary>
    Private Function ChkHeader(ByVal item As String) As Boolean
        Return actionDictionary.ContainsKey(item) AndAlso Not String.IsNullOrEmpty(line(actionDictionary(item)))
    End Function

End Class
