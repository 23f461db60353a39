' Imports Lloyds UK bank statement exports into the caller's transaction and accounts tables, and
' supplies the toolbar button that goes with the import. LoadFile takes the shared tables and
' settings from its args dictionary, asks the user for a CSV or TXT file, and reads it row by row
' with TextFieldParser. A row holding all the merchant header names switches to a second parser
' that reads the rest of the file. Before that, each row is treated as a closing-balance line, a
' summary line to skip, or a dated transaction. Transactions get per-date FITIDs, payees,
' references, types and amounts, while row failures are tallied by message and shown together at
' the end. On success it returns the first and last transaction dates with fixed account settings.
Imports System.Text.RegularExpressions

Public Class Lloyds_Merchant
    Implements IBasicInterface

    Public ownDialog As Boolean = True
    ''' <summary>
    ''' Builds a fixed-size, text-only toolbar button; args must hold a "version" key, and its value
    ''' is stored as text in Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As System.Windows.Forms.ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {
                        .Text = "Lloyds Merchant (UK)",
                        .DisplayStyle = ToolStripItemDisplayStyle.Text,
                        .Tag = CStr(args("version")),
                        .Size = New Size(140, 35),
                        .AutoSize = False,
                        .ForeColor = Color.Transparent,
                        .AutoToolTip = False
                    }
    End Function

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled or no rows load; otherwise it fills
    ''' args("table") and args("accounts") in place and returns startDate, endDate and fixed
    ''' settings. Every args key read below must be present, because the Dictionary indexer throws
    ''' on a missing key.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim activeTable As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim dateFormat As String = args("dateFormat")
        Dim accountsTable As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progbar As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")

        ' payees
        Dim payeeTable As DataTable = args("payeeTable")
        ' Names already in the payee table, kept in step with payeeTable as card-voucher payees
        ' are added, so each name is inserted only once.
        Dim payeeList As List(Of String) = payeeTable.Rows.Cast(Of Object).Select(Function(x) CStr(CType(x, DataRow)("NAME"))).ToList
        Dim payeeRow As DataRow = Nothing

        Dim balRow As DataRow = Nothing
        Dim LRow As DataRow = Nothing

        Dim transactionDate As Date = Date.MinValue
        ' Counts transactions per date so each one gets a distinct FITID suffix; both file layouts
        ' share it.
        Dim trnUID As New Dictionary(Of Date, Integer)
        Dim trnCount As Integer = 0

        ' default date formats 
        Dim d_formats As String() = If(dateFormat.Equals("Default"),
            {"dMMMyy", "d-MMM-yy"},
            {"dMMMyy", "d-MMM-yy", dateFormat})

        ' Maps each exception message to the number of rows that raised it, so one bad column
        ' gives one line in the final report rather than one dialog per row.
        Dim errDict As New Dictionary(Of String, Integer)

        ' file Picker
        Dim OFD As New OpenFileDialog With {
            .Title = "Select Lloyds Merchant / Commercial (UK) file",
            .Filter = "Lloyds UK CSV / TXT Files (*.csv,*.txt)|*.csv;*.txt"
        }

        Using OFD
            If OFD.ShowDialog = DialogResult.OK Then
                ' Both tables are cleared only after the user confirms a file, so cancelling
                ' leaves existing data untouched.
                activeTable.Rows.Clear()
                accountsTable.Clear()
                ' Reads with the Windows-1252 code page, splits on commas or tabs and honours
                ' quoted fields, so a quoted description may contain commas.
                Using csv_file As New FileIO.TextFieldParser(OFD.FileName, System.Text.Encoding.GetEncoding(1252)) With {
                    .HasFieldsEnclosedInQuotes = True,
                    .Delimiters = {",", vbTab}
                }
                    ' Header names of the merchant/commercial layout; a row that contains all ten
                    ' marks that layout.
                    Dim commonFields As String() = {"Posting Date", "Transaction Description", "Status", "Debit/Credit",
                        "Bank Reference", "Debit Account Reference", "Transaction Group", "Transaction Detail",
                        "Additional Information", "Amount"}
                    ' this bit checks for a different type of file
                    Do While Not csv_file.EndOfData
                        Dim currentRow As String() = csv_file.ReadFields
                        ' Intersect counts distinct matches, so this tests only that every header
                        ' name appears somewhere in the row, not where it appears; the column
                        ' indexes used below are fixed positions in commonFields' order.
                        Dim count As Integer = currentRow.Intersect(commonFields).Count
                        If count = commonFields.Count Then
                            ' this is where the file appears to be different  
                            d_formats = If(dateFormat.Equals("Default"),
                             {"d/MM/yyyy", "dd/MM/yyyy"},
                             {dateFormat})

                            ' This inner loop reads the remainder of the file, so the outer loop
                            ' ends after it. Dates here use d/MM/yyyy or dd/MM/yyyy, or only the
                            ' user's format when one is set.
                            Do While Not csv_file.EndOfData
                                Try
                                    currentRow = csv_file.ReadFields
                                    ' Rows whose first field is not a date in these formats, such
                                    ' as blank or trailer lines, are skipped without being counted
                                    ' as errors.
                                    If Date.TryParseExact(currentRow(0).Trim(), d_formats, Globalization.CultureInfo.InvariantCulture,
                                                          Globalization.DateTimeStyles.None, transactionDate) Then
                                        Try

                                            If trnUID.ContainsKey(transactionDate) Then
                                                trnUID(transactionDate) += 1
                                            Else
                                                ' create uid for transaction
                                                trnUID.Add(transactionDate, 1)
                                            End If
                                            ' check for presence of double spaces in payee field
                                            If currentRow(3).Contains("  ") Then
                                                Dim x As Integer = currentRow(3).IndexOf("  ")
                                            End If

                                            balRow = activeTable.NewRow
                                            balRow("Date") = transactionDate
                                            ' FITID is "FITID", then the date as yyyyMMdd, then a
                                            ' three-digit per-date counter; the third row dated 5
                                            ' March 2021 gives FITID20210305003.
                                            balRow("FITID") = "FITID" & Format(transactionDate, "yyyyMMdd") & trnUID(transactionDate).ToString("D3")


                                            balRow("Memo") = currentRow(7).Trim()
                                            ' Double.Parse uses the current culture; a value it
                                            ' cannot read throws, and the row is tallied in
                                            ' errDict instead of being added.
                                            balRow("Amount") = Double.Parse(currentRow(9).Trim())

                                            ' Negative amounts with a Debit Account Reference
                                            ' (column 5) are treated as card vouchers: the payee
                                            ' is the first 18 characters of the detail, and new
                                            ' names are added to the shared payee table.
                                            If CDec(balRow("Amount")) < 0 Then
                                                ' process card vouchers
                                                If Not String.IsNullOrEmpty(currentRow(5).Trim()) Then
                                                    ' create payee list
                                                    If currentRow(7).Trim.Length >= 18 Then
                                                        balRow("Payee") = currentRow(7).Trim.Substring(0, 18)
                                                        If Not payeeList.Contains(currentRow(7).Trim.Substring(0, 18)) Then
                                                            ' A failed insert into the payee table is tallied,
                                                            ' but the transaction row is still added.
                                                            Try
                                                                payeeRow = payeeTable.NewRow
                                                                payeeRow("NAME") = currentRow(7).Trim.Substring(0, 18)
                                                                payeeTable.Rows.Add(payeeRow)
                                                                payeeList.Add(currentRow(7).Trim.Substring(0, 18))
                                                            Catch ex As Exception
                                                                If errDict.ContainsKey(ex.Message) Then
                                                                    errDict(ex.Message) += 1
                                                                Else
                                                                    errDict.Add(ex.Message, 1)
                                                                End If
                                                            End Try
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' Other amounts take the same 18-character payee but
                                                ' do not register it in the payee table.
                                                If currentRow(7).Trim.Length >= 18 Then
                                                    balRow("Payee") = currentRow(7).Trim.Substring(0, 18)
                                                End If
                                            End If

                                            ' arbitrary payee name if it does not exist
                                            If IsDBNull(balRow("Payee")) Then
                                                ' Details shorter than 18 characters, and negative
                                                ' rows without a debit account reference, fall back
                                                ' to the whole trimmed detail as payee.
                                                balRow("Payee") = currentRow(7).Trim
                                            End If

                                            ' get reference 
                                            If Not String.IsNullOrEmpty(currentRow(4).Trim()) Then
                                                balRow("Reference") = currentRow(4).Trim()
                                            End If
                                            ' Bank Reference (column 4) takes priority as the
                                            ' reference. A Debit Account Reference becomes the
                                            ' reference only when there is no bank reference;
                                            ' otherwise it is appended to the memo as "detail -
                                            ' account reference".
                                            If Not String.IsNullOrEmpty(currentRow(5).Trim()) Then
                                                If String.IsNullOrEmpty(currentRow(4).Trim()) Then
                                                    balRow("Reference") = currentRow(5).Trim()
                                                Else
                                                    balRow("Memo") = String.Format("{0} - {1}", currentRow(7).Trim, currentRow(5).Trim)
                                                End If

                                            End If


                                            ' get transaction type
                                            balRow("TRNTYPE") = If({"CREDIT", "DEBIT"}.Contains(currentRow(3).Trim.ToUpper),
                                                currentRow(3).Trim.ToUpper, If(CDec(balRow("Amount")) > 0, "CREDIT", "DEBIT"))

                                            ' The Debit/Credit column is used when it reads CREDIT
                                            ' or DEBIT in any letter case; otherwise the amount
                                            ' sign decides, and zero counts as DEBIT. The
                                            ' description then overrides that choice: Faster
                                            ' Payment becomes DIRECTDEP or PAYMENT by sign,
                                            ' Miscellaneous with reference SERVICE CHARGES becomes
                                            ' SRVCHG, and any description starting with Direct
                                            ' Debit becomes DIRECTDEBIT.
                                            If currentRow(1).Trim.StartsWith("Direct Debit") OrElse {"Miscellaneous", "Faster Payment"}.Contains(currentRow(1).Trim) Then

                                                Select Case currentRow(1).Trim
                                                    Case "Faster Payment"
                                                        balRow("TRNTYPE") = If(CDec(balRow("Amount")) > 0, "DIRECTDEP", "PAYMENT")
                                                    Case "Miscellaneous"
                                                        If currentRow(4).Trim.Equals("SERVICE CHARGES") Then
                                                            balRow("TRNTYPE") = "SRVCHG"
                                                        Else
                                                            ' Other Miscellaneous rows keep the type chosen
                                                            ' above.
                                                            Exit Select
                                                        End If
                                                    Case Else
                                                        If currentRow(1).Trim.StartsWith("Direct Debit") Then
                                                            balRow("TRNTYPE") = "DIRECTDEBIT"
                                                        End If
                                                End Select
                                            End If

                                            ' shall we add it
                                            activeTable.Rows.Add(balRow)
                                        Catch ex As Exception
                                            If errDict.ContainsKey(ex.Message) Then
                                                errDict(ex.Message) += 1
                                            Else
                                                errDict.Add(ex.Message, 1)
                                            End If
                                        End Try
                                    End If
                                Catch ex As Exception
                                    ' Catches failures outside the per-row block, such as a line
                                    ' ReadFields cannot parse or a row with no fields.
                                    If errDict.ContainsKey(ex.Message) Then
                                        errDict(ex.Message) += 1
                                    Else
                                        errDict.Add(ex.Message, 1)
                                    End If
                                End Try
                            Loop

                            LRow = Nothing
                            ' After the merchant rows load, one accounts row is made per distinct
                            ' Account value. It holds the name twice, a fixed type, the caller's
                            ' currency and the summed amounts as text with two decimals, so
                            ' amounts of -12.50 and 100 give "87.50".
                            For Each strAc As String In (From x As DataRow In activeTable.Rows.Cast(Of Object) Select CStr(x("Account"))).Distinct.ToArray
                                LRow = accountsTable.NewRow
                                LRow.ItemArray = {strAc, strAc, "Current / Checking", currency,
                                    (From s As DataRow In activeTable.Rows.Cast(Of Object) Where s("Account").Equals(strAc) Select CDbl(s("Amount"))).Sum.ToString("N2")}
                                accountsTable.Rows.Add(LRow)
                            Next
                        ElseIf Not Join(currentRow, ",").Contains("Value of Credits") AndAlso
                               Not Join(currentRow, ",").Contains("Value of Debits") Then
                            ' Account statements section
                            If Join(currentRow, ",").Contains("Closing Ledger Balance") OrElse
                                Join(currentRow, ",").Contains("Closing Cleared Balance") Then
                                ' checking for account statement
                                If Join(currentRow, ",").Contains("Closing Ledger Balance") Then
                                    ' Rows mentioning Value of Credits or Value of Debits are
                                    ' skipped, and closing-balance rows are handled here. The
                                    ' currency is the text inside the first parentheses of the
                                    ' account field, so "Current (GBP)" gives GBP; with no
                                    ' parentheses, the table's default Currency is used.
                                    Dim result As String = Regex.Match(currentRow(0).Trim, "(?<=\().*?(?=\))").Groups(0).Value
                                    Dim currentCurrency As String = If(String.IsNullOrEmpty(result.Trim), CStr(activeTable.Columns("Currency").DefaultValue), result.Trim)

                                    LRow = accountsTable.NewRow
                                    ' Only Closing Ledger Balance rows create an account, with the
                                    ' balance parsed from column 7; ItemArray fills columns by
                                    ' position, so this order must match accountsTable's columns.
                                    LRow.ItemArray = {currentRow(0).Trim, currentRow(0).Trim, "Current / Checking", currentCurrency, Double.Parse(currentRow(7).Trim())}
                                    accountsTable.Rows.Add(LRow)
                                End If

                                ' Failures in this block are dropped rather than tallied, so an
                                ' unreadable balance row simply does not appear.
                                Try
                                    If Date.TryParseExact(currentRow(1).Trim(), d_formats, Globalization.CultureInfo.InvariantCulture,
                                                          Globalization.DateTimeStyles.None, transactionDate) Then
                                        ' start of creating end of statement file 
                                        Dim currencyResult As String = Regex.Match(currentRow(0).Trim, "(?<=\().*?(?=\))").Groups(0).Value
                                        ' The balance comes from the last field whatever the row's
                                        ' width; its sign chooses CREDIT or DEBIT, with zero as
                                        ' DEBIT.
                                        Dim balance As String = currentRow(currentRow.Count - 1).Trim

                                        ' Values are assigned by column position; index 1 must be
                                        ' the Date column, because the date range below reads rows
                                        ' at that position.
                                        balRow = activeTable.NewRow()
                                        balRow.ItemArray = {True, transactionDate, Nothing, String.Format("{0}{1}", currentRow(3).Replace(" ", String.Empty).Trim, currentRow(0).Trim),
                                        currentRow(3).Trim, currentRow(3).Trim, Nothing, If(CDbl(balance) > 0, "CREDIT", "DEBIT"), balance, currencyResult, 1, currentRow(0).Trim}
                                        activeTable.Rows.Add(balRow)
                                    End If
                                Catch ex As Exception
                                End Try

                                ' Transaction statements section
                            ElseIf Date.TryParseExact(currentRow(1).Trim(), d_formats, Globalization.CultureInfo.InvariantCulture,
                                                          Globalization.DateTimeStyles.None, transactionDate) Then
                                ' start of existing statement structure 
                                Try
                                    ' Rows reaching this branch are those whose second field
                                    ' parses as a date; the per-date counter is the same one the
                                    ' merchant branch uses.
                                    If trnUID.ContainsKey(transactionDate) Then
                                        trnUID(transactionDate) += 1
                                    Else
                                        ' create uid for transaction
                                        trnUID.Add(transactionDate, 1)
                                    End If

                                    ' check for presence of double spaces in payee field
                                    Dim dblSpaceIndex = If(currentRow(3).Contains("  "), currentRow(3).IndexOf("  "), -1)
                                    balRow = activeTable.NewRow
                                    balRow("Account") = currentRow(0).Trim
                                    balRow("Date") = transactionDate
                                    balRow("FITID") = "FITID" & Format(transactionDate, "yyyyMMdd") & trnUID(transactionDate).ToString("D3")
                                    ' A double space in the description splits payee from memo, so
                                    ' "SHOP NAME  TOWN" gives payee "SHOP NAME" and memo "TOWN".
                                    ' With no double space, or one at index 0, the memo is the
                                    ' whole text and the payee is empty.
                                    balRow("Memo") = If(dblSpaceIndex > 0, currentRow(3).Substring(dblSpaceIndex).Trim(), currentRow(3).Trim())
                                    balRow("Payee") = If(dblSpaceIndex > 0, currentRow(3).Substring(0, dblSpaceIndex + 1).Trim(), String.Empty)
                                    ' Bank codes in column 2 map D/D, CHQ and BGC to fixed types;
                                    ' any other code is CREDIT when the debit column (5) is empty,
                                    ' else DEBIT. The amount below is the debit column negated
                                    ' when present, else the credit column (6), so a debit of
                                    ' "12.50" gives -12.5.
                                    balRow("TRNTYPE") = If(currentRow(2).Trim = "D/D", "DIRECTDEBIT",
                                                           If(currentRow(2).Trim = "CHQ", "CHECK",
                                                              If(currentRow(2).Trim = "BGC", "DIRECTDEP",
                                                                If(String.IsNullOrEmpty(currentRow(5).Trim),
                                                                 "CREDIT", "DEBIT"))))
                                    ' get amount
                                    balRow("Amount") = CDbl(If(String.IsNullOrEmpty(currentRow(5).Trim), currentRow(6).Trim(), currentRow(5).Trim())) * If(String.IsNullOrEmpty(currentRow(5).Trim()), 1, -1)
                                    ' get reference for cheque transactions
                                    If balRow("TRNTYPE") = "CHECK" AndAlso Not String.IsNullOrEmpty(currentRow(3).Trim()) Then
                                        ' this should take the cheque number
                                        balRow("Reference") = currentRow(3).Trim()
                                    End If
                                    ' get currency
                                    Dim result As String = Regex.Match(currentRow(0).Trim, "(?<=\().*?(?=\))").Groups(0).Value
                                    ' Rows with no parenthesised currency in the account field
                                    ' keep the Currency column's default; cheque rows above take
                                    ' the whole description as their reference.
                                    If Not String.IsNullOrEmpty(result.Trim) Then
                                        balRow("Currency") = result.Trim
                                    End If

                                    activeTable.Rows.Add(balRow)
                                Catch ex As Exception
                                    If errDict.ContainsKey(ex.Message) Then
                                        errDict(ex.Message) += 1
                                    Else
                                        errDict.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        End If
                    Loop
                End Using

                ' Each distinct message is listed once with its count, so a message raised by four
                ' rows appears as "message (4)".
                If errDict.Count > 0 Then
                    ' Report errors here
                    Dim strError As New System.Text.StringBuilder
                    Array.ForEach(errDict.Keys.ToArray, Sub(x As String) strError.Append(x & " (" & errDict(x) & ")" & vbCrLf))
                    MessageBox.Show(strError.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    strError.Length = 0
                End If
                ' An empty table after parsing is reported, and the method returns Nothing with
                ' both tables left cleared.
                If activeTable.Rows.Count = 0 Then
                    MessageBox.Show("Error processing " & CStr(trnCount) & " transactions.", "File does not contain any transactions.")
                    Return Nothing
                End If
                ' process completed
                progbar.Text = "Ready ... "
                ' The view orders by date, then by FITID; the three-digit padding keeps string
                ' order equal to counter order for up to 999 rows per day.
                activeTable.DefaultView.Sort = "Date, FITID ASC"

                ' dates needs to be sorted
                Dim datesArray As List(Of Date) = activeTable.Rows.Cast(Of Object).Where(Function(x) Not CType(x, DataRow)("FITID").ToString.Contains("Closing")).
                    Select(Function(x) CDate(CType(x, DataRow)(1))).OrderBy(Function(q) q).ToList


                ' Start and end dates come from position 1 of each row whose FITID does not
                ' contain "Closing", sorted ascending.
                Return New Dictionary(Of String, Object) From {
                    {"startDate", datesArray.First},
                    {"endDate", datesArray.Last},
                    {"rates", Nothing},
                    {"acType", "CR"},
                    {"multiCurrency", False},
                    {"accountNumber", Nothing}
                }
            End If
        End Using
        ' Reached only when the dialog is not confirmed with OK.
        Return Nothing
    End Function

End Class
