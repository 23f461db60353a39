' Reads a bank CSV export into the caller's transaction, account and payee tables, for use from a
' toolbar button. LoadFile checks the first row to pick a layout: a savings layout whose header
' starts "Account Number", or a card layout with one transaction per row. Each parsed row gets an
' id built from its date plus a per-date counter. Row failures are counted by message and shown
' once at the end. A summary dictionary holds the date range, account type and currency flag, or
' Nothing when no transaction was read.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class VirginMoney
    Implements IBasicInterface
    ''' <summary>
    ''' Matches at most the first 32 characters of a string, so Match(...).Value cuts payee names to
    ''' 32 characters; a shorter name comes back whole.
    ''' </summary>
    Private ReadOnly limit_32 As New Regex(".{0,32}")

    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        ' Each key must be present in args; Dictionary.Item throws KeyNotFoundException for a
        ' missing key, before any table is touched.
        Dim therows = CType(args.Item("table"), DataTable)
        Dim filePath = CType(args.Item("filePath"), String)
        Dim accountCurrency = CType(args.Item("currency"), String)
        Dim acctable = CType(args.Item("accounts"), DataTable)
        Dim AccountNumber = CType(args.Item("defAccount"), String)
        Dim progressBar = CType(args.Item("progress"), ToolStripStatusLabel)
        ' Counts rows per transaction date across the whole file, whatever the account, so that
        ' ids on the same day stay distinct.
        Dim fitid1 As New Dictionary(Of DateTime, Integer)
        Dim payeeTable = CType(args.Item("payeeTable"), DataTable)
        Dim errortype As New Dictionary(Of String, Integer)
        Dim parsedFields As String() = Nothing
        Dim row As DataRow = Nothing
        Dim rdate As DateTime = Nothing
        Dim payeelist As New List(Of Payee)
        ' Names already in the payee table, used so that existing payees are not added again.
        Dim payees = (From x As DataRow In payeeTable.Rows Select CStr(x.Item("NAME"))).ToList

        ' Both caller-owned tables are emptied first, so a load replaces earlier contents instead
        ' of appending to them.
        therows.Rows.Clear()
        acctable.Rows.Clear()
        Using reader As New FileIO.TextFieldParser(filePath, System.Text.Encoding.UTF8) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = {","}}
            ' The first record is read only to choose the layout; in the card layout it is
            ' discarded as a header.
            parsedFields = reader.ReadFields()
            If parsedFields(0).Trim.Equals("Account Number") Then
                Dim ClosingBalance As Double = 0
                Dim culture_en_uk = Globalization.CultureInfo.GetCultureInfo("en-GB")
                ' A non-empty second header field replaces the default account passed in args.
                AccountNumber = If(String.IsNullOrEmpty(parsedFields(1).Trim), AccountNumber, parsedFields(1).Trim)
                Do Until reader.EndOfData
                    parsedFields = reader.ReadFields
                    ' Records whose first field is not a day/month/year date are skipped without
                    ' being counted as errors; only the "Account Balance" record below is read
                    ' from them.
                    If Date.TryParseExact(parsedFields(0).Trim, {"d/M/yyyy", "dd/M/yyyy"}, culture_en_uk, Globalization.DateTimeStyles.None, rdate) Then
                        Try
                            If fitid1.ContainsKey(rdate) Then
                                fitid1.Item(rdate) += 1
                            Else
                                fitid1.Add(rdate, 1)
                            End If
                            row = therows.NewRow
                            row("Date") = rdate
                            ' The id is "FITID", the date as yyyyMMdd, and the day's counter
                            ' padded to three digits, so the second row on a day ends in 002.
                            row.Item("FITID") = String.Format("FITID{0}{1:D3}", Format$(rdate, "yyyyMMdd"), fitid1.Item(rdate))
                            row.Item("Account") = AccountNumber
                            row.Item("Currency") = accountCurrency
                            row.Item("Memo") = parsedFields(1).Trim
                            ' A non-empty column 2 is taken as an outgoing amount and negated;
                            ' otherwise column 3 is used as is. For example "12.50" in column 2
                            ' gives -12.50, and an empty column 2 with "40.00" in column 3 gives
                            ' 40.00.
                            row.Item("Amount") = Double.Parse(parsedFields(If(String.IsNullOrEmpty(parsedFields(2).Trim), 3, 2)).Trim, culture_en_uk) * If(String.IsNullOrEmpty(parsedFields(2).Trim), 1, -1)
                            ' A zero amount is typed DEBIT, since only amounts above zero are
                            ' CREDIT.
                            row("TRNTYPE") = If(CDec(row.Item("Amount")) > 0, "CREDIT", "DEBIT")
                            therows.Rows.Add(row)
                        Catch ex As Exception
                            If errortype.ContainsKey(ex.Message) Then
                                errortype(ex.Message) += 1
                            Else
                                errortype.Add(ex.Message, 1)
                            End If
                        End Try
                    ElseIf parsedFields(0).Trim.Equals("Account Balance") Then
                        ' The last balance record read wins; if none appears, the account's
                        ' balance stays 0.
                        ClosingBalance = Double.Parse(parsedFields(1).Trim, culture_en_uk)
                    End If
                Loop
                ' With no rows, the status label shows the error and Nothing is returned, so
                ' callers must check for it.
                If therows.Rows.Count = 0 Then
                    progressBar.Text = "ERROR: File does not contain any transactions."
                    Return Nothing
                Else
                    Dim AccountSet = (From x As DataRow In therows.Rows Select CStr(x.Item("Account"))).Distinct
                    For Each accountNo As String In AccountSet
                        Try
                            Dim theAccountrow As DataRow = acctable.NewRow
                            ' In this layout every account gets the same closing balance taken
                            ' from the file's balance record.
                            theAccountrow.ItemArray = {accountNo, accountNo, "Savings / Deposit", accountCurrency, ClosingBalance, 1}
                            acctable.Rows.Add(theAccountrow)
                        Catch ex As Exception
                            If errortype.ContainsKey(ex.Message) Then
                                errortype(ex.Message) += 1
                            Else
                                errortype.Add(ex.Message, 1)
                            End If
                        End Try
                    Next
                    ' Only the default view is sorted; the rows stay in file order in the table.
                    therows.DefaultView.Sort = "Date, FITID ASC"
                    progressBar.Text = ("Ready ...")
                    If errortype.Count > 0 Then
                        Dim sb As New System.Text.StringBuilder
                        ' Each line reads as the message followed by its count in brackets.
                        Array.ForEach(errortype.Keys.ToArray, Sub(x) sb.Append(x & " (" & CStr(errortype.Item(x)) & ")" & vbNewLine))
                        MessageBox.Show(sb.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        sb.Length = 0
                    End If
                    Dim accountDates = (From x As DataRow In therows.Rows Select q = CDate(x.Item(1)) Order By q Ascending).ToList
                    ' Rows with a null currency are ignored; more than one distinct code sets the
                    ' multiCurrency flag.
                    Dim currencies = (From x As DataRow In therows.Rows Where Not IsDBNull(x.Item("Currency")) Select CStr(x.Item("Currency"))).ToList.Distinct.ToArray
                    Return New Dictionary(Of String, Object) From
                           {{"startDate", accountDates.First},
                            {"endDate", accountDates.Last},
                            {"acType", "SA"},
                            {"multiCurrency", currencies.Count > 1},
                            {"priCur", accountCurrency},
                            {"accountNumber", AccountNumber}}
                End If
            Else
                Do Until reader.EndOfData
                    parsedFields = reader.ReadFields
                    ' Dates in this layout are parsed with the invariant culture, and amounts are
                    ' always parsed as en-GB.
                    If Date.TryParseExact(parsedFields(0).Trim, {"d/M/yyyy", "dd/M/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, rdate) Then
                        Try
                            If fitid1.ContainsKey(rdate) Then
                                fitid1.Item(rdate) += 1
                            Else
                                fitid1.Add(rdate, 1)
                            End If
                            row = therows.NewRow
                            row.Item("Date") = rdate
                            ' The value date is stored only when the caller's table has that
                            ' column; a malformed value throws and drops the whole row through the
                            ' catch.
                            If therows.Columns.Contains("valueDate") AndAlso Not String.IsNullOrEmpty(parsedFields(1).Trim) Then
                                row.Item("valueDate") = Date.ParseExact(parsedFields(1).Trim, {"d/M/yyyy", "dd/M/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                            End If
                            row.Item("FITID") = String.Format("FITID{0}{1:D3}", Format$(rdate, "yyyyMMdd"), fitid1.Item(rdate))
                            ' Column 13 is padded to nine characters with asterisks, so "1234"
                            ' becomes "*****1234"; longer values are kept unchanged.
                            row.Item("Account") = parsedFields(13).Trim.PadLeft(9, "*"c)
                            row.Item("Currency") = parsedFields(11).Trim
                            row.Item("Payee") = parsedFields(3).Trim
                            row.Item("Memo") = $"{parsedFields(3).Trim} ({parsedFields(7).Trim})"
                            row.Item("Reference") = parsedFields(7).Trim
                            ' Column 8 gives the direction: text starting with "D" (any case)
                            ' negates the amount, so "25.00" with "Debit" becomes -25.00.
                            row.Item("Amount") = Decimal.Parse(parsedFields(2).Trim, Globalization.CultureInfo.GetCultureInfo("en-GB")) * If(parsedFields(8).Trim.ToUpper.StartsWith("D"), -1, 1)
                            row("TRNTYPE") = If(CDec(row.Item("Amount")) > 0, "CREDIT", "DEBIT")
                            ' cb is True when column 10 starts with "Pending".
                            row("cb") = parsedFields(10).Trim?.StartsWith("Pending")

                            ' Only outgoing rows with a non-empty payee create a payee, and only
                            ' if its 32-character name is not already in the table or in the
                            ' pending list.
                            If Not String.IsNullOrEmpty(parsedFields(3).Trim) AndAlso CDec(row("Amount")) < 0 AndAlso Not payees.Contains(limit_32.Match(parsedFields(3).Trim).Value) Then
                                If Not payeelist.Any(Function(f) f.NAME.Equals(limit_32.Match(parsedFields(3).Trim).Value)) Then
                                    payeelist.Add(New Payee With {.NAME = limit_32.Match(parsedFields(3).Trim).Value,
                                                  .CITY = parsedFields(4).Trim,
                                                  .STATE = parsedFields(5).Trim,
                                                  .POSTCODE = parsedFields(6).Trim})
                                End If
                            End If
                            therows.Rows.Add(row)
                        Catch ex As Exception
                            If errortype.ContainsKey(ex.Message) Then
                                errortype(ex.Message) += 1
                            Else
                                errortype.Add(ex.Message, 1)
                            End If
                        End Try
                    End If
                Loop
                ' Collected payees are written before the empty-result check, and the payee table
                ' is not cleared first, unlike the other two.
                If payeelist.Count > 0 Then AddPayess(payeelist.ToArray, payeeTable)
                If therows.Rows.Count = 0 Then
                    progressBar.Text = "ERROR: File does not contain any transactions."
                    Return Nothing
                Else
                    Dim AccountSet = (From x As DataRow In therows.Rows Select CStr(x.Item("Account"))).Distinct
                    For Each accountNo As String In AccountSet
                        Try
                            Dim theAccountrow As DataRow = acctable.NewRow
                            ' Each card account's balance is the sum of all amounts loaded for it,
                            ' so debits push it negative.
                            theAccountrow.ItemArray = {accountNo, accountNo, "Credit Card", accountCurrency, (From q As DataRow In therows.Rows Where CStr(q.Item("Account")).Equals(accountNo) Select CDec(q.Item("Amount"))).Sum, 1}
                            acctable.Rows.Add(theAccountrow)
                        Catch ex As Exception
                            If errortype.ContainsKey(ex.Message) Then
                                errortype(ex.Message) += 1
                            Else
                                errortype.Add(ex.Message, 1)
                            End If
                        End Try
                    Next
                    therows.DefaultView.Sort = "Date, FITID ASC"
                    progressBar.Text = ("Ready ...")
                    If errortype.Count > 0 Then
                        Dim sb As New System.Text.StringBuilder
                        Array.ForEach(errortype.Keys.ToArray, Sub(x) sb.Append(x & " (" & CStr(errortype.Item(x)) & ")" & vbNewLine))
                        MessageBox.Show(sb.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        sb.Length = 0
                    End If
                    ' The first and last entries of this ascending list give the date range
                    ' returned to the caller.
                    Dim accountDates = (From x As DataRow In therows.Rows Select q = CDate(x.Item(1)) Order By q Ascending).ToList
                    Dim currencies = (From x As DataRow In therows.Rows Where Not IsDBNull(x.Item("Currency")) Select CStr(x.Item("Currency"))).ToList.Distinct.ToArray

                    Return New Dictionary(Of String, Object) From
                                   {{"startDate", accountDates.First},
                                    {"endDate", accountDates.Last},
                                    {"acType", "CC"},
                                    {"multiCurrency", currencies.Count > 1},
                                    {"priCur", accountCurrency},
                                    {"accountNumber", Nothing}}
                End If
            End If
        End Using
    End Function

    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' The version string from args is kept in Tag; AutoSize is off so the fixed 140 by 35 size
        ' is used.
        Return New ToolStripButton With {.Text = "Virgin Money CC",
                                         .DisplayStyle = ToolStripItemDisplayStyle.Text,
                                         .Tag = CType(args.Item("version"), String),
                                         .Size = New Size(140, 35),
                                         .AutoSize = False,
                                         .ForeColor = Color.Transparent,
                                         .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Adds one payee row per entry; a row that fails, for example on a duplicate key or a missing
    ''' column, is skipped so that the rest still load.
    ''' </summary>
    Private Sub AddPayess(names() As Payee, ByRef thetable As DataTable)
        For Each name In names
            Try
                Dim thisrow = thetable.NewRow
                ' The name is cut again to 32 characters, keeping it in step with the duplicate
                ' check in LoadFile.
                thisrow.Item("NAME") = limit_32.Match(name.NAME).Value
                If Not String.IsNullOrEmpty(name.CITY) Then
                    thisrow("CITY") = name.CITY
                End If
                If Not String.IsNullOrEmpty(name.STATE) Then
                    ' The STATE value is written to the COUNTRY column; empty fields are left
                    ' unset.
                    thisrow("COUNTRY") = name.STATE
                End If
                If Not String.IsNullOrEmpty(name.POSTCODE) Then
                    thisrow("POSTALCODE") = name.POSTCODE
                End If
                thetable.Rows.Add(thisrow)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Holds one new payee before it is written: the cut name plus columns 4 to 6 of the row that
    ''' created it.
    ''' </summary>
    Private Structure Payee
        Public NAME As String
        Public CITY As String
        Public STATE As String
        Public POSTCODE As String
    End Structure
End Class
