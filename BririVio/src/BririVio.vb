' Loads a bank CSV export into tables the caller supplies for transactions, accounts and payees,
' and into a balance map, then returns the period and currency details; it also builds the toolbar
' button for this loader. The first record picks the layout. A six-name header selects a savings
' layout where each row names its own account. Any other first record is skipped, and the
' remaining rows follow a fixed column layout posted to the default account, with payee details
' collected along the way. Both paths share one per-date counter for FITIDs and one error tally
' keyed by message.
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Drawing

Public Class BririVio
    Implements IBasicInterface
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        ' Every key is read by indexer with an implicit cast, so a missing key throws before any
        ' table is cleared.
        Dim table As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim accounts As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")

        Dim fieldMap As New Dictionary(Of String, Integer) From {
            {"Date", 0},
            {"Description", 1},
            {"Amount", 2},
            {"Balance", 3}
        }

        ' One counter per calendar date, so each transaction id is unique within the file; a
        ' skipped zero-amount row still uses up its number.
        Dim transCounters As New Dictionary(Of Date, Integer)
        Dim acType As String = "Current / Checking"
        Dim newRow As DataRow = Nothing
        Dim errorMessages = New Dictionary(Of String, Integer)
        Dim currencies As String()
        Dim data As String() = Nothing
        ' The en-GB culture is used only for amounts and for the file-name dates; transaction
        ' dates are parsed with the current culture.
        Dim provider = CultureInfo.CreateSpecificCulture("en-GB")
        Dim dt As Date = Date.MinValue
        Dim num As Decimal = 0

        'Clear table
        table.Rows.Clear()
        accounts.Rows.Clear()

        Dim payeeTable As DataTable = args("payeeTable")
        Dim fileInfo As FileInfo = New FileInfo(filePath)
        ' Only an exact ".csv" or ".CSV" suffix is removed. A name like "X-A-B.csv" splits into
        ' three parts and keeps A and B, while a name with two parts is kept as it is.
        Dim CR As String() = fileInfo.Name.Replace(".csv", String.Empty).Replace(".CSV", String.Empty).Split("-")
        If CR.Count = 3 Then CR = {CR(1), CR(2)}

        ' The file is read in code page 1252, with quoted fields allowed to hold commas.
        Using parser As New FileIO.TextFieldParser(filePath, Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = {","}}
            While Not parser.EndOfData
                Try
                    data = parser.ReadFields()

                    ' Check header
                    If data.Intersect({"Account Number", "Transaction Date", "Transaction Amount", "Transaction Type", "Transaction Description", "Balance"}).Count = 6 Then
                        acType = "Savings / Deposit"
                        While Not parser.EndOfData
                            Try
                                data = parser.ReadFields()
                                ' Rows whose column 1 is not a date under either attempt are
                                ' skipped silently, with no error counted.
                                If (Date.TryParseExact(data(1).Trim, {"M/d/yy", "MM/dd/yy", "M/d/yyyy", "MM/dd/yyyy"}, Nothing, DateTimeStyles.None, dt) OrElse Date.TryParse(data(1).Trim, dt)) Then
                                    newRow = table.NewRow()
                                    newRow("Date") = dt
                                    newRow("Memo") = data(4).Trim
                                    ' The payee is the text after the last hyphen in the
                                    ' description, or empty when there is no hyphen.
                                    newRow("Payee") = If(Not String.IsNullOrEmpty(data(4).Trim) AndAlso data(4).Trim.Contains("-"), data(4).Trim.Split("-").Last, String.Empty)
                                    ' Column 0 is left-padded with asterisks to nine characters,
                                    ' and the same padded value keys the balances map below.
                                    newRow("Account") = data(0).Trim.PadLeft(9, "*")

                                    newRow("Amount") = If(Double.TryParse(data(2), Globalization.NumberStyles.Any, provider, num), num, 0)
                                    newRow("TRNTYPE") = If(newRow("Amount") < 0, "DEBIT", "CREDIT")

                                    If transCounters.ContainsKey(dt) Then
                                        transCounters(dt) += 1
                                    Else
                                        transCounters.Add(dt, 1)
                                    End If
                                    ' For example, the third row on a given day gets "FITID" plus
                                    ' that day as yyyyMMdd plus "003".
                                    newRow("FITID") = String.Format("FITID{0:yyyyMMdd}{1:D3}", dt, transCounters(dt))

                                    If CDec(newRow("Amount")) <> 0 Then table.Rows.Add(newRow)

                                    ' Only the first balance seen for each account is kept, and an
                                    ' unparsable balance becomes 0.
                                    If Not balances.ContainsKey(data(0).Trim.PadLeft(9, "*")) Then balances.Add(data(0).Trim.PadLeft(9, "*"), If(Double.TryParse(data(5).Trim, Globalization.NumberStyles.Any, provider, num), num, 0))

                                End If
                            Catch ex As Exception
                                ' Errors are counted per distinct message. They are only shown
                                ' when no row loaded at all, or when the load fails afterwards.
                                If errorMessages.ContainsKey(ex.Message) Then
                                    errorMessages(ex.Message) += 1
                                Else
                                    errorMessages.Add(ex.Message, 1)
                                End If
                            End Try
                        End While
                        If table.Rows.Count = 0 Then
                            progress.Text = "ERROR: File does not contain any transactions that were successfully parsed."

                            ' Leaves the Try with the parser already at the end of the file, so
                            ' the outer loop stops; the errors are shown at the end and the
                            ' function returns Nothing.
                            Exit Try
                        End If
                        ' Column 1 of the table is read as the row date, and sorting gives the
                        ' earliest and latest dates for the result.
                        Dim sd As Date() = (From row As DataRow In table.AsEnumerable() Select q = CDate(row.Item(1)) Order By q).ToArray()
                        For Each key In balances.Keys
                            Dim newAccount As DataRow = accounts.NewRow
                            ' The keys are already padded, so the account number and the name are
                            ' the same value.
                            newAccount.ItemArray = {key.PadLeft(9, "*"), key.PadLeft(9, "*"), acType, currency, balances(key)}
                            accounts.Rows.Add(newAccount)
                        Next
                        Return New Dictionary(Of String, Object) From {{"startDate", sd.First}, {"endDate", sd.Last}, {"acType", "CC"}, {"multiCurrency", False}, {"priCur", currency}, {"accountNumber", Nothing}}
                    End If

                    While Not parser.EndOfData
                        data = parser.ReadFields()
                        If Date.TryParse(data(0).Trim, dt) Then

                            newRow = table.NewRow
                            newRow("Date") = dt
                            newRow("Memo") = data(3).Trim
                            newRow("Payee") = data(3).Trim
                            ' Column 9 equal to "Debit" flips the sign. For example, "12.50" with
                            ' "Debit" gives -12.50 and DEBIT; a missing column 9 gives a positive
                            ' CREDIT.
                            newRow("Amount") = If(Decimal.TryParse(data(2), Globalization.NumberStyles.Any, provider, num), num, 0) * If(data.Count > 9 AndAlso data(9).Trim.Equals("Debit"), -1, 1)
                            newRow("TRNTYPE") = If(data.Count > 9 AndAlso data(9).Trim.Equals("Debit"), "DEBIT", "CREDIT")
                            ' This overrides DEBIT or CREDIT only when the description holds
                            ' "TRANSACTION FEE" and column 13 is present but blank.
                            If data(3).Contains("TRANSACTION FEE") AndAlso data.Count > 13 AndAlso String.IsNullOrEmpty(data(13).Trim) Then newRow("TRNTYPE") = "FEE"
                            If data.Count > 8 AndAlso Not String.IsNullOrEmpty(data(8).Trim) Then newRow("Currency") = data(8).Trim
                            ' For example, description "Coffee", column 5 "3.00" and column 6
                            ' "1.17" give the memo "Coffee (3.00 @ 1.17)". A column 6 of "0" or
                            ' "1" leaves the plain description.
                            If data.Count > 6 AndAlso Not String.IsNullOrEmpty(data(6).Trim) AndAlso {"0", "1"}.Contains(data(6).Trim) = False Then newRow("Memo") = $"{data(3).Trim} ({data(5)} @ {data(6)})"
                            newRow("Account") = defAccount

                            If transCounters.ContainsKey(newRow("Date")) Then
                                transCounters(newRow("Date")) += 1
                            Else
                                transCounters.Add(newRow("Date"), 1)
                            End If
                            ' This builds the same id pattern as the savings path, keyed by the
                            ' row's own Date value.
                            newRow("FITID") = "FITID" & CDate(newRow("Date")).ToString("yyyyMMdd") & transCounters(newRow("Date")).ToString("D3")

                            Try
                                If CDec(newRow("Amount")) <> 0 Then table.Rows.Add(newRow)
                                ' Payee details are taken only for debits that have both column 10
                                ' and column 13 filled. The row is already in the table, so
                                ' setting Payee afterwards still updates it.
                                If CStr(newRow("TRNTYPE")).Equals("DEBIT") AndAlso data.Count > 13 AndAlso Not String.IsNullOrEmpty(data(10)) AndAlso Not String.IsNullOrEmpty(data(13)) Then
                                    Try
                                        Dim payee As String = data(10).Trim
                                        newRow("Payee") = payee
                                        Dim RgxUrl As New Regex(".{0,32}")
                                        ' Whitespace runs are collapsed to one space, then the
                                        ' first 32 characters at most are kept as the payee name.
                                        Dim payeeName As String = RgxUrl.Match(Regex.Replace(payee.Trim(), "\s+", " ")).Value.Trim()
                                        ' The match is exact against existing NAME values, so a
                                        ' payee already listed is not added again or updated.
                                        If Not (From x As DataRow In payeeTable.Rows Select CStr(x.Item("NAME"))).ToList.Contains(payeeName) Then
                                            Dim newpayee As DataRow = payeeTable.NewRow
                                            newpayee("NAME") = payeeName
                                            If data.Count > 11 AndAlso Not String.IsNullOrEmpty(data(11).Trim) Then newpayee("ADDR1") = data(11)
                                            If data.Count > 12 AndAlso Not String.IsNullOrEmpty(data(12).Trim) Then newpayee("POSTALCODE") = data(12)
                                            If data.Count > 13 AndAlso Not String.IsNullOrEmpty(data(13).Trim) Then newpayee("COUNTRY") = data(13)
                                            payeeTable.Rows.Add(newpayee)
                                        End If
                                    Catch ex As Exception
                                        If errorMessages.ContainsKey(ex.Message) Then
                                            errorMessages(ex.Message) += 1
                                        Else
                                            errorMessages.Add(ex.Message, 1)
                                        End If
                                    End Try
                                End If

                            Catch ex As Exception
                                If errorMessages.ContainsKey(ex.Message) Then
                                    errorMessages(ex.Message) += 1
                                Else
                                    errorMessages.Add(ex.Message, 1)
                                End If
                            End Try

                        End If
                    End While
                    If table.Rows.Count = 0 Then
                        progress.Text = "ERROR: File does not contain any transactions that were successfully parsed."

                        Exit Try
                    End If

                    currencies = (From x As DataRow In table.Rows Where Not IsDBNull(x("Currency")) Select CStr(x("Currency"))).Distinct.ToArray()
                    ' The sum is used only when the caller passed no balances. It is stored under
                    ' the single file currency, or the default currency when there are none or
                    ' several; for example, amounts 10 and -3.5 all in EUR store EUR → 6.5.
                    If balances.Keys.Count = 0 Then balances.Add(If(currencies.Count = 1, currencies.First, currency), (From x As DataRow In table.Rows Select CDec(x("Amount"))).Sum)

                    ' Adjust date order
                    Dim dataDates As List(Of Date) = (From row As DataRow In
                            table.AsEnumerable()
                                                      Select q = CDate(row.Item(1)) Order By q).ToList()

                    ' This sorts only the default view; the underlying row order is unchanged.
                    table.DefaultView.Sort = "Date, FITID ASC"

                    ' Add primary account
                    Dim newAccount1 As DataRow = accounts.NewRow
                    newAccount1.ItemArray = {defAccount, defAccount, acType, If(currencies.Count = 1, currencies.First, currency), balances(If(currencies.Count = 1, currencies.First, currency))}
                    accounts.Rows.Add(newAccount1)

                    progress.Text = "Ready ..."

                    If CR.Count = 2 Then
                        Try
                            dataDates.Clear()
                            ' The period comes from the file name as yyyyMd. If the first parse
                            ' throws, the list stays empty after Clear, and the check below
                            ' restores the dates from the rows.
                            dataDates.AddRange({Date.ParseExact(CR.First, "yyyyMd", provider), Date.ParseExact(CR.Last, "yyyyMd", provider)})
                        Catch ex2 As Exception
                        End Try

                        If dataDates.Count <> 2 Then dataDates = (From row As DataRow In table.Rows Select q = CDate(row.Item(1)) Order By q).ToList()
                    End If
                    ' Returning here leaves the loop and the Using block, so any counted errors
                    ' are never shown on a successful load.
                    Return New Dictionary(Of String, Object) From {
                        {"startDate", dataDates.First},
                        {"endDate", dataDates.Last},
                        {"acType", "CC"},
                        {"multiCurrency", currencies.Count > 1},
                        {"accountNumber", defAccount},
                        {"balances", balances},
                        {"priCur", If(currencies.Count = 1, currencies.First, currency)}
                        }

                Catch ex As Exception
                    If errorMessages.ContainsKey(ex.Message) Then
                        errorMessages(ex.Message) += 1
                    Else
                        errorMessages.Add(ex.Message, 1)
                    End If
                End Try

            End While
        End Using

        ' Each distinct message is listed once with its count, and the caller receives Nothing.
        If errorMessages.Count > 0 Then
            Dim errorString As New StringBuilder()
            Array.ForEach(errorMessages.Keys.ToArray(), Sub(x)
                                                            errorString.Append(x & " (" & errorMessages(x) & ")" & vbNewLine)
                                                        End Sub)
            MessageBox.Show(errorString.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            errorMessages.Clear()
        End If

        Return Nothing
    End Function

    Public Function GetButton(args As Dictionary(Of String, Object)) As System.Windows.Forms.ToolStripButton Implements IBasicInterface.GetButton
        ' The Tag carries args("version") as a string. The size is fixed at 140 by 35 with
        ' AutoSize off, and the text colour is transparent.
        Return New ToolStripButton() With {.Text = "BririVio (UK)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Drawing.Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function
End Class
