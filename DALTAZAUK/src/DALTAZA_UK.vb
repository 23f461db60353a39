' Reads a bank CSV export into the host's transaction table and adds one account row that
' describes it. LoadFile picks a column layout from the header line, or, for the internet-banking
' variant, from a later header row starting with "Date". It then turns each following record into
' a row with a signed amount, a transaction type and a per-day FITID, and counts failures by
' message. The caller's balances dictionary is shared state: it is filled from the first parseable
' Balance cell, or else from the sum of amounts, and only when it arrives empty. GetButton only
' builds the toolbar entry.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Statement importer for DALTAZA UK CSV exports. The host calls GetButton for its toolbar entry and
''' LoadFile to fill the transaction table.
''' </summary>
Public Class DALTAZA_UK
    Implements IBasicInterface

    ''' <summary>
    ''' Builds a fixed 140x35 text button whose Tag holds args("version") as a string, so the host
    ''' must supply a "version" key or the indexer throws.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton

        Return New ToolStripButton() With {
                             .Text = "DALTAZA (UK)",
                             .DisplayStyle = ToolStripItemDisplayStyle.Text,
                             .Tag = CStr(args("version")),
                             .Size = New Drawing.Size(140, 35),
                             .AutoSize = False,
                             .ForeColor = Color.Transparent,
                             .AutoToolTip = False
                             }

    End Function

    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        ' All seven keys must be present in args with these types, or the lookup or cast throws
        ' before any reading starts.
        Dim table As DataTable = CType(args("table"), DataTable)
        Dim filePath As String = CStr(args("filePath"))
        Dim currency As String = CStr(args("currency"))
        Dim accounts As DataTable = CType(args("accounts"), DataTable)
        Dim defAccount As String = CStr(args("defAccount"))
        Dim progress As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel)
        Dim balances As Dictionary(Of String, Double) = CType(args("balances"), Dictionary(Of String, Double))

        ' Default layout: it is kept only if no header test below replaces it, and it also
        ' supplies the column list shown in the format error message.
        Dim columnsWithIndex As New Dictionary(Of String, Integer) From {
        {"Date", 0},
        {"Description", 1},
        {"Amount", 2},
        {"Balance", 3}
    }

        ' Counts rows per date so transactions on the same day get FITID suffixes 001, 002 and so
        ' on.
        Dim transactionCount As New Dictionary(Of Date, Integer)
        Dim accountType As String = "Current / Checking"

        Dim row As DataRow = Nothing
        Dim loadErrors As New Dictionary(Of String, Integer)
        Dim fileFields As String() = Nothing
        ' en-GB culture makes two-number dates read day-first and lets pound-formatted amounts
        ' parse.
        Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")
        Dim transactionDate As Date = Nothing
        Dim transactionAmount As Decimal = Nothing


        ' Both tables are cleared, so each load replaces earlier contents instead of appending to
        ' them.
        table.Rows.Clear()
        accounts.Rows.Clear()

        Dim fileName As String = Path.GetFileName(filePath)
        ' The account comes from the text after the last underscore, lower-cased and without
        ' ".csv"; for example "stmt_12345678.csv" gives "12345678" as Current / Checking, while a
        ' suffix containing a space is treated as a Credit Card.
        If fileName.Contains("_") Then
            If fileName.Split("_"c).Last.Length > 0 Then
                defAccount = fileName.Split("_"c).Last.ToLower.Replace(".csv", String.Empty)
                accountType = If(defAccount.Contains(" "), "Credit Card", "Current / Checking")
            End If
        End If

        ' Fields may be quoted and are comma-separated; Windows-1252 is used to read the bytes.
        Using textParser As New TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) With {
                .HasFieldsEnclosedInQuotes = True,
                .Delimiters = {","}
                }

            ' ReadFields returns Nothing for an empty file, so an empty array keeps the tests
            ' below from failing on null.
            fileFields = If(textParser.ReadFields, New String() {})

            ' Blank cells are dropped and the rest trimmed, so a trailing comma does not change
            ' the field count that the layout tests rely on.
            fileFields = fileFields.Where(Function(x) Not String.IsNullOrEmpty(x.Trim)).Select(Function(x) x.Trim()).ToArray

            ' Internet-banking exports start with a preamble, so lines are skipped until one whose
            ' first non-blank field is "Date"; the loop exits on that header, and record reading
            ' resumes on the line after it.
            If fileFields.Count > 0 AndAlso fileFields(0).Equals("DALTAZA Internet Banking") Then
                Do Until textParser.EndOfData
                    fileFields = textParser.ReadFields
                    fileFields = fileFields.Where(Function(x) Not String.IsNullOrEmpty(x.Trim)).Select(Function(x) x.Trim()).ToArray

                    If fileFields.Count > 0 AndAlso fileFields(0).Equals("Date") Then
                        columnsWithIndex = New Dictionary(Of String, Integer) From {
                            {"Date", 0},
                            {"Description", 1},
                            {"Amount (Debit)", 2},
                            {"Amount (Credit)", 3},
                            {"Balance", 4}
                        }
                        Exit Do
                    End If
                Loop
                ' Reaching the end without such a header means the preamble had no data section,
                ' so the load stops with no rows.
                If fileFields.Count = 0 OrElse Not fileFields(0).Equals("Date") Then
                    MessageBox.Show($"File format not recognised.{vbCrLf}Either try the .NET script or ensure the first line of the file is the header with the columns: {vbCrLf}{String.Join(",", columnsWithIndex.Keys.ToArray)}", "File format error")
                    Return Nothing
                End If

            ElseIf fileFields.Intersect({"Date", "Type", "Description", "Amount", "Balance"}).Count = 5 Then
                ' Needs all five names in any order, but the indexes assume the order Date, Type,
                ' Description, Amount, Balance.
                columnsWithIndex = New Dictionary(Of String, Integer) From {
                    {"Date", 0},
                    {"Description", 2},
                    {"Amount", 3},
                    {"Balance", 4},
                    {"Type", 1}
                    }

            Else
                ' Without known names, the layout is chosen by header field count; six fields
                ' means separate Paid Out and Paid In columns plus a Type code.
                If fileFields.Count = 6 Then
                    columnsWithIndex = New Dictionary(Of String, Integer) From {
                        {"Date", 0},
                        {"Type", 1},
                        {"Description", 2},
                        {"Paid Out", 3},
                        {"Paid In", 4},
                        {"Balance", 5}
                        }

                ElseIf fileFields.Count = 5 Then
                    columnsWithIndex = New Dictionary(Of String, Integer) From {
                        {"Date", 0},
                        {"Description", 1},
                        {"Details", 2},
                        {"Amount", 3},
                        {"Balance", 4}
                        }
                End If

                ' The tests run in sequence, and a later match replaces whatever layout an earlier
                ' one set.
                If fileFields.Count = 5 AndAlso Not fileFields.Contains("Balance") Then
                    columnsWithIndex = New Dictionary(Of String, Integer) From {
                        {"Date", 0},
                        {"Description", 2},
                        {"Amount (Debit)", 3},
                        {"Amount (Credit)", 4}
                        }
                End If

                ' This runs after the previous test, so any header of four or more fields without
                ' "Balance" ends with this Payee layout, unless the four-name Paid Out/Paid In
                ' test below matches.
                If fileFields.Count >= 4 AndAlso Not fileFields.Contains("Balance") Then
                    columnsWithIndex = New Dictionary(Of String, Integer) From {
                        {"Date", 0},
                        {"Description", 1},
                        {"Payee", 2},
                        {"Amount (Debit)", 3},
                        {"Amount (Credit)", 4}
                        }
                End If
                ' Needs exactly these four names, so only that header gets the four-column layout.
                If fileFields.Count = 4 AndAlso fileFields.Intersect({"Date", "Description", "Paid Out", "Paid In"}).Count = 4 Then
                    columnsWithIndex = New Dictionary(Of String, Integer) From {
                        {"Date", 0},
                        {"Description", 1},
                        {"Paid Out", 2},
                        {"Paid In", 3}
                        }
                End If

                ' Field counts outside four to six are rejected; the message lists the keys of
                ' whichever layout was last assigned.
                If fileFields.Count < 4 OrElse fileFields.Count > 6 Then
                    MessageBox.Show($"File format not recognised.{vbCrLf}Either try the .NET script or ensure the first line of the file is the header with the columns: {vbCrLf}{String.Join(",", columnsWithIndex.Keys.ToArray)}", "File format error")
                    Return Nothing
                End If
            End If

            ' Holds the Type cell last seen and carries over between records, so a Payee that
            ' equals that bare code can be swapped for the Memo.
            Dim lastType As String = Nothing

            ' Each record runs inside its own Try, so a short or malformed line is counted by its
            ' exception message and reading goes on.
            Do While textParser.EndOfData = False
                Try

                    fileFields = textParser.ReadFields
                    ' Reset per record so values from the previous line cannot leak into this one.
                    transactionDate = Nothing
                    transactionAmount = Nothing

                    ' Lines whose first mapped field is not a date in one of these day-first
                    ' forms, such as footers, are counted as date errors rather than added.
                    If Date.TryParseExact(fileFields(columnsWithIndex("Date")), {"d/M/yyyy", "dd/M/yyyy", "d MMM yyyy", "dd MMM yyyy"}, culture, DateTimeStyles.None, transactionDate) Then
                        row = table.NewRow

                        For Each header As String In columnsWithIndex.Keys
                            ' Empty cells are skipped completely, so a blank Paid Out leaves the
                            ' Amount set from Paid In on the same line.
                            If Not String.IsNullOrEmpty(fileFields(columnsWithIndex(header)).Trim) Then
                                Select Case header
                                    Case "Date"
                                        row("Date") = transactionDate

                                    Case "Description"
                                        If accountType.Equals("Credit Card") Then
                                            ' For cards, tabs or runs of two or more spaces become
                                            ' " - " in the Memo, and the Payee is the first 23
                                            ' characters of the raw text.
                                            row("Memo") = Regex.Replace(fileFields(columnsWithIndex(header)), If(fileFields(columnsWithIndex(header)).Contains(vbTab), vbTab, " {2,}"), " - ").Trim
                                            row("Payee") = If(fileFields(columnsWithIndex(header)).Count >= 23, fileFields(columnsWithIndex(header)).Substring(0, 23), fileFields(columnsWithIndex(header))).Trim
                                        Else
                                            row("Memo") = fileFields(columnsWithIndex(header))
                                            ' Seven spaces or a tab mark where the payee name
                                            ' ends; the Payee is the text before the first
                                            ' separator, and the Memo collapses separators into
                                            ' single spaces.
                                            If fileFields(columnsWithIndex(header)).Contains("       ") OrElse fileFields(columnsWithIndex(header)).Contains(vbTab) Then
                                                Try
                                                    row("Payee") = fileFields(columnsWithIndex(header)).Split(If(fileFields(columnsWithIndex(header)).Contains(vbTab), {vbTab}, {"       "}), StringSplitOptions.None).First.Trim
                                                    row("Memo") = Regex.Replace(row("Memo"), If(fileFields(columnsWithIndex(header)).Contains(vbTab), vbTab, " {2,}"), " ").Trim
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If
                                        Try
                                            ' A Payee that is still empty, or that only repeats
                                            ' the type code, is replaced by the whole Memo.
                                            If IsDBNull(row("Payee")) OrElse row("Payee").Equals(lastType) Then row("Payee") = row("Memo")
                                        Catch ex As Exception

                                        End Try

                                    Case "Payee"
                                        row("Payee") = fileFields(columnsWithIndex(header))

                                    ' Amount and credit-style columns stay positive, while Paid
                                    ' Out and Amount (Debit) are negated; for example, Paid Out
                                    ' "12.50" becomes -12.50 and DEBIT. The sign sets TRNTYPE only
                                    ' when it is empty or already DEBIT/CREDIT, so a code mapped
                                    ' from the Type column is kept.
                                    Case "Amount", "Amount (Debit)", "Amount (Credit)", "Paid In", "Paid Out"
                                        If Decimal.TryParse(fileFields(columnsWithIndex(header)), NumberStyles.Any, culture, transactionAmount) Then
                                            row("Amount") = transactionAmount * If(New String() {"Amount", "Amount (Credit)", "Paid In"}.Contains(header), 1, -1)
                                            If IsDBNull(row("TRNTYPE")) OrElse (Not IsDBNull(row("TRNTYPE")) AndAlso New String() {"DEBIT", "CREDIT"}.Contains(CStr(row("TRNTYPE")))) Then
                                                row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")
                                            End If
                                        Else
                                            ' A zero amount makes the row fail the non-zero test
                                            ' at the end, so an unparseable amount drops the line
                                            ' and is counted.
                                            row("Amount") = 0
                                            If loadErrors.ContainsKey("Unable to parse amount") Then
                                                loadErrors("Unable to parse amount") += 1
                                            Else
                                                loadErrors.Add("Unable to parse amount", 1)

                                            End If
                                        End If

                                    Case "Balance"
                                        ' Only the first parseable Balance cell in file order is
                                        ' stored, and only when the caller passed an empty
                                        ' dictionary; after that the key count is non-zero and
                                        ' later cells are ignored.
                                        If balances.Keys.Count = 0 Then
                                            If Not String.IsNullOrEmpty(fileFields(columnsWithIndex(header)).Trim) Then
                                                If Decimal.TryParse(fileFields(columnsWithIndex(header)), NumberStyles.Any, culture, transactionAmount) Then
                                                    balances.Add(currency, transactionAmount)
                                                End If
                                            End If
                                        End If

                                    Case "Type"

                                        lastType = fileFields(columnsWithIndex(header))

                                        ' Maps the bank's short type codes to OFX-style TRNTYPE
                                        ' values; the Else branch uses the sign of Amount, so it
                                        ' depends on Amount already being set on this row.
                                        Select Case lastType
                                            Case "TRF"
                                                row("TRNTYPE") = "XFER"

                                            Case "DD"
                                                row("TRNTYPE") = "DIRECTDEBIT"

                                            Case "SO"
                                                row("TRNTYPE") = "REPEATPMT"
                                            Case "VIS"
                                                row("TRNTYPE") = "POS"

                                            Case "BP"
                                                row("TRNTYPE") = "PAYMENT"

                                            Case "CR"
                                                row("TRNTYPE") = "CREDIT"

                                            Case "INT"
                                                row("TRNTYPE") = "INT"

                                            Case Else
                                                row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")

                                        End Select

                                        If IsDBNull(row("Payee")) Then row("Payee") = lastType

                                End Select
                            End If

                        Next

                        ' The per-date counter is incremented before the zero-amount check, so
                        ' dropped lines still use up a sequence number; for example, the third
                        ' line on a day gets "FITID" plus yyyyMMdd plus "003".
                        row("Account") = defAccount
                        If transactionCount.ContainsKey(row("Date")) Then
                            transactionCount(row("Date")) += 1
                        Else
                            transactionCount.Add(row("Date"), 1)
                        End If
                        row("FITID") = "FITID" & CDate(row("Date")).ToString("yyyyMMdd") & transactionCount(row("Date")).ToString("D3")

                        ' If no amount cell was filled, Amount is DBNull, the conversion throws,
                        ' and the line is counted under that message by the Catch.
                        If CDec(row("Amount")) <> 0 Then table.Rows.Add(row)
                    Else
                        If loadErrors.ContainsKey("Unable to parse date") Then
                            loadErrors("Unable to parse date") += 1
                        Else
                            loadErrors.Add("Unable to parse date", 1)

                        End If
                    End If

                Catch ex As Exception
                    If loadErrors.ContainsKey(ex.Message) Then
                        loadErrors(ex.Message) += 1
                    Else
                        loadErrors.Add(ex.Message, 1)

                    End If

                End Try
            Loop

        End Using

        ' Each distinct error is shown once with its count, so many bad lines produce a single
        ' dialog.
        If loadErrors.Count > 0 Then
            Dim errorMsg As New Text.StringBuilder
            Array.ForEach(loadErrors.Keys.ToArray, Sub(x) errorMsg.Append(x & " (" & loadErrors(x) & ")" & vbCrLf))
            MessageBox.Show(errorMsg.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            errorMsg.Length = 0
        End If


        ' With no rows, no account row is added and Nothing is returned, with the reason left in
        ' the status label.
        If table.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions that were successfully parsed."
            Return Nothing
        End If

        ' If no Balance cell was usable, the sum of all imported amounts is used as the balance.
        If balances.Keys.Count = 0 Then balances.Add(currency, (From tableRow As DataRow In table.Rows Select CType(tableRow("Amount"), Decimal)).Sum)
        ' Reads column index 1 of each row as a date and sorts them ascending, so First and Last
        ' give the returned date range.
        Dim transactionDates As List(Of Date) = (From dr As DataRow In table.AsEnumerable Select q = CDate(dr(1)) Order By q Ascending).ToList
        table.DefaultView.Sort = "Date, FITID ASC"
        Dim newAccount As DataRow = accounts.NewRow
        ' Fills the account row by position: the account twice, then the type, the currency and
        ' the balance held for that currency.
        newAccount.ItemArray = {defAccount, defAccount, accountType, currency, balances(currency)}
        accounts.Rows.Add(newAccount)
        progress.Text = "Ready ..."
        ' acType is "CR" for Current / Checking and "CC" otherwise; only a single currency is
        ' reported.
        Return New Dictionary(Of String, Object) From {
                {"startDate", transactionDates.First},
                {"endDate", transactionDates.Last},
                {"acType", If(accountType.Contains("Current"), "CR", "CC")},
                {"multiCurrency", False},
                {"accountNumber", defAccount},
                {"balances", balances},
                {"priCur", currency}
            }
    End Function

End Class
