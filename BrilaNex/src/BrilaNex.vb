' Imports bank or card statement transactions from an Excel workbook or a delimited text file into
' the caller's DataTable, filling in payees, memos, transaction types, generated FITIDs and
' default account and currency. LoadFile picks a reader by file extension: workbooks are read
' through an OLE DB connection from GetConnection, and text files through a TextFieldParser. Each
' reader recognises known header rows and swaps the column map it works from. Then it turns each
' data row into a transaction row, using ParseDecimal for text amounts. Errors are counted by
' message in one dictionary and shown together at the end. After the load, per-account totals go
' into the accounts table, and the first and last transaction dates are returned to the host.
Imports System.IO
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Plug-in class the host drives through IBasicInterface: GetButton makes its toolbar entry and
''' LoadFile does the import, with arguments and results passed as string-keyed dictionaries.
''' </summary>
Public Class BrilaNex
    Implements IBasicInterface
    ''' <summary>
    ''' Every specific culture, built once per instance; ParseDecimal tries each in turn when the
    ''' current culture cannot parse an amount.
    ''' </summary>
    Private ReadOnly cults As CultureInfo() = CultureInfo.GetCultures(CultureTypes.SpecificCultures)

    ''' <summary>
    ''' Builds a fixed-size, text-only toolbar button; the host's "version" argument is stored in
    ''' its Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton() With {.Text = "BrilaNex", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")),
            .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Reads every argument up front, so a missing key throws before anything is cleared. On
    ''' success it returns a summary dictionary; it returns Nothing when the workbook cannot be
    ''' opened or no rows were loaded.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim dt As DataTable = CType(args("table"), DataTable)
        Dim filePath As String = CStr(args("filePath"))
        Dim currency As String = CStr(args("currency"))
        Dim dateFormat As String = CStr(args("dateFormat"))
        Dim accounts As DataTable = CType(args("accounts"), DataTable)
        Dim defAccount As String = CStr(args("defAccount"))
        Dim progress As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel)
        Dim balances As Dictionary(Of String, Double) = CType(args("balances"), Dictionary(Of String, Double))
        Dim payeeTable As DataTable = CType(args("payeeTable"), DataTable)
        ' Splits the optional map on '^' into a layout part and a delimiter part.
        Dim fileMap As String() = If(args.ContainsKey("fileMap") AndAlso Not IsNothing(args("fileMap")), CStr(args("fileMap")).Split("^"c), Nothing)
        ' Lazy projection of existing payee names; the payee checks further down query payeeTable
        ' directly instead.
        Dim payees As IEnumerable(Of String) = payeeTable.Rows.Cast(Of Object).Select(Function(x) CStr(DirectCast(x, DataRow)("NAME")))
        ' Filled only when a map has a "Balance" column; its distinct accounts decide which
        ' summary rows are written to the accounts table at the end.
        Dim tranBals As New List(Of DBalance)
        ' Message text mapped to how many times it occurred, so a fault repeated on many rows is
        ' reported once with a count.
        Dim errorList As New Dictionary(Of String, Integer)

        Dim DateFormats As New List(Of String)
        ' Collects every general ("g"), long-date ("D") and short-date ("d") pattern of the
        ' current culture. These are the candidate formats when the caller passes "Default" as the
        ' date format.
        Array.ForEach(New Char() {"g"c, "D"c, "d"c}, Sub(f) DateFormats.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(f).ToList))
        ' Adds the UI culture's patterns too, so dates in either culture's style parse; Distinct
        ' on the next line drops the overlap.
        Array.ForEach(New Char() {"g"c, "D"c, "d"c}, Sub(f) DateFormats.AddRange(CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns(f).ToList))
        DateFormats = DateFormats.Distinct.ToList

        ' The map is set to fixed text here. Its second part starts with "C", which the text
        ' branch turns into a comma delimiter.
        fileMap = {"Date;0,Details;1,Memo;2,Amount (Single);3", "CT4"}
        Dim tran As DataRow = Nothing
        Dim acT As DataRow = Nothing
        Dim rowON As String() = Nothing
        Dim dl As String = Nothing
        Dim parsedDate As Date = Nothing
        ' Per-date counter used to number generated FITIDs. It spans the whole file, so rows on
        ' the same date from different sections keep counting up.
        Dim fitids As New Dictionary(Of Date, Integer)
        Dim parsedAmount As Double = 0.0

        ' The caller's table and accounts list are emptied, so each load replaces what was there
        ' before.
        dt.Rows.Clear()
        accounts.Clear()
        ' Default column map, field name to zero-based column index; the header checks below
        ' replace it when they recognise a layout.
        Dim ColumnIndexes As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Memo", 1}, {"Details", 2}, {"Amount", 3}}
        Dim acFields() As String = {"Date", "Description", "Category", "Amount"}
        Dim memo As String = Nothing
        Dim descr As String = Nothing

        ' Only the extension decides the branch; a file ending in "xls" or "xlsx" takes the OLE DB
        ' path, and anything else is parsed as delimited text.
        If filePath.ToLower.EndsWith("xls") OrElse filePath.ToLower.EndsWith("xlsx") Then   ' Excel file
            Dim cn As OleDbConnection = GetConnection(filePath)
            Dim Sheet As New DataTable
            ' No usable OLE DB provider was found, so the user is told what to install and the
            ' load stops with Nothing.
            If IsNothing(cn) Then
                MessageBox.Show("Cannot load Excel file without either:" & vbCrLf &
                                "1. Excel being installed." & vbCrLf &
                                "OR:" & vbCrLf &
                                "2. Access DB Engine driver installed." & vbCrLf & vbCrLf &
                                "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error",
                                MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0,
                                "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                                "Access DB Engine Redistributables")

                Return Nothing
            Else
                Try
                    cn.Open()
                    ' Lists the workbook's tables and reads the first one the schema returns, so
                    ' only one sheet is imported.
                    Dim dtSchema As DataTable = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, {Nothing, Nothing, Nothing, "TABLE"})
                    Using ad As New OleDbDataAdapter($"SELECT * FROM [{CStr(dtSchema.Rows(0)("TABLE_NAME"))}]", cn)
                        ad.Fill(Sheet)
                    End Using
                    cn.Close()
                Catch ex As Exception
                    ' A failed open or read disposes the connection and abandons the load, not
                    ' just the bad sheet.
                    cn.Dispose()
                    MessageBox.Show($"Error connecting to Excel file.{vbCrLf}{ex.Message}", "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return Nothing
                End Try
            End If
            ' For the default map this is 3; rows are compared with it to count layout mismatches.
            Dim lastCol As Integer = ColumnIndexes.Values.Select(Function(x) x).Max
            Dim ignoredRowCount As Integer = 0
            ' "Prepared for" in the first cell of the first row returned marks a statement layout
            ' with a preamble above the real header row.
            If Sheet.Rows(0)(0).Equals("Prepared for") Then
                ' Both "Memo" and "MEMO" are keys. Select Case and the Dictionary compare
                ' case-sensitively, so "Memo" copies column 4 as-is and "MEMO" appends column 3 to
                ' it.
                ColumnIndexes = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Amount", 2}, {"Description", 1}, {"Reference", 9}, {"Memo", 4}, {"FITID", 9}, {"MEMO", 3}}
                lastCol = ColumnIndexes.Values.Select(Function(x) x).Max
                ' Finds the index of the first row whose first cell is the text "Date";
                ' transactions start on the row after it.
                Dim tDataRow As Integer = Sheet.Rows.Cast(Of Object) _
                             .Select(Function(x) DirectCast(x, DataRow)) _
                             .Where(Function(x) Not IsDBNull(x(0)) AndAlso x(0).Equals("Date")).Select(Function(x) Sheet.Rows.IndexOf(x)).FirstOrDefault
                ' The account name sits in the first cell two rows above the header; when that
                ' cell is empty, the caller's default account is kept.
                defAccount = If(IsDBNull(Sheet.Rows(tDataRow - 2)(0)), defAccount, Sheet.Rows(tDataRow - 2)(0))
                ' Setting the column default means any row added without an account gets this
                ' value from the table itself.
                dt.Columns("Account").DefaultValue = defAccount
                For row As Integer = tDataRow + 1 To Sheet.Rows.Count - 1
                    Dim datarow As DataRow = Sheet.Rows(row)
                    rowON = datarow.ItemArray.Where(Function(x) Not IsDBNull(x)) _
                             .Select(Function(x) CStr(x)).ToArray()
                    ' Counts rows wider than the highest mapped column. The count is reported at
                    ' the end only if no transaction loaded.
                    If datarow.ItemArray.Count > lastCol Then ignoredRowCount += 1

                    If Not IsDBNull(datarow(ColumnIndexes("Date"))) Then
                        ' A cell the provider already typed as a date is used directly. Text is
                        ' parsed exactly against the candidate list, or the single configured
                        ' format; rows that fail either test are skipped.
                        If Not IsDate(datarow(ColumnIndexes("Date"))) Then If Not Date.TryParseExact(CStr(datarow(ColumnIndexes("Date"))), If(dateFormat = "Default", DateFormats.ToArray, {dateFormat}), Nothing, DateTimeStyles.None, parsedDate) Then Continue For
                        tran = dt.NewRow
                        tran("Date") = If(IsDate(datarow(ColumnIndexes("Date"))), CDate(datarow(ColumnIndexes("Date"))), parsedDate)
                        ' Description's payee logic reads tran("Amount"), so it needs Amount to
                        ' have been set earlier in this loop; each map built here lists Amount
                        ' ahead of Description.
                        For Each field As String In ColumnIndexes.Keys
                            If ColumnIndexes(field) <= lastCol Then
                                Try
                                    If field.Equals("Date") OrElse IsDBNull(datarow(ColumnIndexes(field))) Then Continue For
                                    Select Case field
                                        Case "Amount"
                                            ' NumberStyles.Any with a Nothing provider parses with
                                            ' the current culture, accepting currency symbols,
                                            ' thousands separators and parentheses.
                                            If Double.TryParse(CStr(datarow(ColumnIndexes(field))), NumberStyles.Any, Nothing, parsedAmount) Then
                                                tran("Amount") = parsedAmount
                                                ' Whenever the map has a Description column, the
                                                ' sign is flipped. A cell of 25.00 becomes -25 and
                                                ' is typed DEBIT; a cell of -25.00 becomes 25 and is
                                                ' typed CREDIT.
                                                If ColumnIndexes.ContainsKey("Description") Then tran("Amount") = CDec(tran("Amount")) * -1
                                                tran("TRNTYPE") = If(CDec(tran("Amount")) > 0, "CREDIT", "DEBIT")
                                            End If
                                        Case "Description"
                                            ' A strict "<" means the description column is read
                                            ' only when some mapped column lies to its right.
                                            If ColumnIndexes(field) < lastCol AndAlso Not String.IsNullOrEmpty(CStr(datarow(ColumnIndexes(field)))) Then
                                                descr = CStr(datarow(ColumnIndexes(field)).Trim)
                                                ' The payee candidate is the first 24 characters of
                                                ' the description, trimmed; shorter descriptions are
                                                ' used whole.
                                                memo = If(descr.Length >= 24, descr.Substring(0, 24).Trim, descr)

                                                ' The full description goes into Memo, with each run
                                                ' of whitespace collapsed to one space.
                                                tran("Memo") = Regex.Replace(descr, "\s+", " ")
                                                ' Payee is set only for zero or negative amounts.
                                                ' When the 24-character prefix contains '*', a space
                                                ' before the '*' keeps the text after it, and
                                                ' otherwise the text before it is kept. For example,
                                                ' "SHOP *ORDER 55" gives "ORDER 55" and "SHOP*ORDER"
                                                ' gives "SHOP".
                                                tran("Payee") = If(CDec(tran("Amount")) <= 0, If(Not memo.Contains("*"), memo, If(memo(memo.IndexOf("*"c) - 1).Equals(" "c),
                                                                                             memo.Substring(memo.IndexOf("*"c) + 1), memo.Substring(0, memo.IndexOf("*"c)))), Nothing)
                                                Try
                                                    ' For a negative amount, a payee not yet in
                                                    ' payeeTable is added, so the caller's payee list
                                                    ' grows with each new name.
                                                    If CDec(tran("Amount")) < 0 AndAlso Not IsDBNull(tran("Payee")) Then
                                                        If Not payeeTable.Rows.Cast(Of Object).Select(Function(xt) CStr(DirectCast(xt, DataRow)("NAME"))).ToArray.Contains(CStr(tran("Payee"))) Then
                                                            Dim drp As DataRow = payeeTable.NewRow
                                                            drp("NAME") = CStr(tran("Payee"))
                                                            payeeTable.Rows.Add(drp)
                                                        End If
                                                    ElseIf Not IsNothing(memo) AndAlso CDec(tran("Amount")) > 0 AndAlso memo.Contains("*") AndAlso IsDBNull(tran("Payee")) Then
                                                        tran("Payee") = memo.Substring(memo.IndexOf("*"c) + 1)
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Case "MEMO", "MEMO1", "MEMO2"
                                            ' Extra memo columns are appended with a single space.
                                            ' A Memo of "COFFEE SHOP" plus a MEMO cell of "LONDON"
                                            ' gives "COFFEE SHOP LONDON".
                                            If Not IsDBNull(datarow(ColumnIndexes(field))) Then tran("Memo") = If(IsDBNull(tran("Memo")), CStr(datarow(ColumnIndexes(field))), String.Join(" ", tran("Memo"), CStr(datarow(ColumnIndexes(field))).Trim))
                                        Case "FITID", "Currency", "Account", "Reference", "Payee", "Memo", "Details", "TRNTYPE"
                                            ' A "Details" column fills the Payee field; the other
                                            ' names write to the column of the same name, with the
                                            ' cell value copied untyped.
                                            If Not IsDBNull(datarow(ColumnIndexes(field))) Then tran(If(field.Equals("Details"), "Payee", field)) = datarow(ColumnIndexes(field))
                                        Case "Balance"
                                            Dim tBal As Decimal = 0.0
                                            If Decimal.TryParse(CStr(datarow(ColumnIndexes(field))).Trim, NumberStyles.Any, Nothing, tBal) Then
                                                ' Records a running balance together with the row's
                                                ' date, currency and account, as already set on tran
                                                ' at this point.
                                                tranBals.Add(New DBalance With {.tDate = CDate(tran("Date")), .bCur = CStr(tran("Currency")), .act = CStr(tran("Account")), .Balance = tBal})
                                            End If
                                    End Select
                                Catch ex As Exception
                                    ' Any failure on one field is counted by message, and the loop
                                    ' goes on with the row's next field.
                                    If errorList.ContainsKey(ex.Message) Then
                                        errorList(ex.Message) += 1
                                    Else
                                        errorList.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        Next
                        ' Rows whose amount is zero are dropped and never reach the table.
                        If Not IsNothing(tran) AndAlso CDec(tran("Amount")) <> 0 Then
                            Try
                                ' A FITID is generated only when the file supplied none. It is
                                ' "FITID", then the date as yyyyMMdd, then a three-digit count of
                                ' generated IDs for that date; the second one on a date ends in
                                ' "002".
                                If IsDBNull(tran("FITID")) Then
                                    If fitids.ContainsKey(CDate(tran("Date"))) Then
                                        fitids(CDate(tran("Date"))) += 1
                                    Else
                                        fitids.Add(CDate(tran("Date")), 1)
                                    End If
                                    tran("FITID") = $"FITID{CDate(tran("Date")).ToString("yyyyMMdd")}{fitids(CDate(tran("Date"))).ToString("D3")}"
                                End If
                                ' The account and currency read from the file win; empty ones take
                                ' the default account and the caller's currency.
                                tran("Account") = If(IsDBNull(tran("Account")), defAccount, CStr(tran("Account")))
                                tran("Currency") = If(IsDBNull(tran("Currency")), currency, CStr(tran("Currency")))
                            Catch ex As Exception
                                If errorList.ContainsKey(ex.Message) Then
                                    errorList(ex.Message) += 1
                                Else
                                    errorList.Add(ex.Message, 1)
                                End If
                            End Try
                            Try
                                ' A row the table rejects, for example through its constraints or
                                ' column types, is counted in errorList instead of stopping the
                                ' load.
                                dt.Rows.Add(tran)
                            Catch ex As Exception
                                If errorList.ContainsKey(ex.Message) Then
                                    errorList(ex.Message) += 1
                                Else
                                    errorList.Add(ex.Message, 1)
                                End If
                            End Try
                        End If
                        ' Cleared so that a skipped row later on cannot reuse the previous
                        ' transaction.
                        tran = Nothing
                    End If
                Next
            Else    ' Exported from website
                ' Every row of the sheet is walked. Header and account rows are recognised along
                ' the way and change the map or default account for the rows that follow them.
                For Each datarow As DataRow In Sheet.Rows
                    rowON = datarow.ItemArray.Where(Function(x) Not IsDBNull(x)).Select(Function(x) CStr(x)).ToArray
                    If datarow.ItemArray.Count > lastCol Then ignoredRowCount += 1
                    If Not IsDBNull(datarow(ColumnIndexes("Date"))) Then
                        ' A second cell starting "Account Number" sets the default account to the
                        ' text after its last colon.
                        If Not IsDBNull(datarow(1)) AndAlso datarow(1).ToString.StartsWith("Account Number") Then
                            defAccount = datarow(1).ToString.Split(":"c).Last.Trim
                        ElseIf rowON.Intersect({"Date", "Description", "Card Member", "Account #", "Amount", "Extended Details",
                                                "Appears On Your Statement As", "Address", "Town/City", "Postcode", "Country",
                                                "Reference"}).Count = 12 Then
                            ColumnIndexes = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Amount", 4}, {"Account", 3},
                                                                             {"Description", 1}, {"Reference", 11}}
                            lastCol = ColumnIndexes.Values.Select(Function(x) x).Max
                        ElseIf rowON.Intersect({"Date", "Description", "Card Member", "Account #", "Amount"}).Count = 5 Then
                            ColumnIndexes = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Amount", 4}, {"Description", 1},
                                                                             {"Account", 3}}
                            lastCol = ColumnIndexes.Values.Select(Function(x) x).Max
                        ElseIf rowON.Intersect({"Date", "Description", "Amount", "Extended Details", "Appears On Your Statement As",
                                                "Address", "Town/City", "Postcode", "Country", "Reference"}).Count = 10 Then
                            ColumnIndexes = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Amount", 2}, {"Description", 1},
                                                                             {"Reference", 9}, {"Memo", 3}}
                            lastCol = ColumnIndexes.Values.Select(Function(x) x).Max
                            ' In this layout the account name is taken from the first cell two
                            ' rows above the header row.
                            defAccount = If(IsDBNull(Sheet.Rows(Sheet.Rows.IndexOf(datarow) - 2)(0)), defAccount, Sheet.Rows(Sheet.Rows.IndexOf(datarow) - 2)(0))
                        ElseIf Not IsDBNull(datarow(0)) AndAlso datarow(0).ToString.Equals("Date") Then
                            ' A plain "Date" header restarts the mismatch count, so only rows
                            ' after the last header are counted.
                            ignoredRowCount = 0
                        End If
                        ' Header rows fall out here too, because their "Date" text does not parse
                        ' as a date.
                        If Not IsDate(datarow(ColumnIndexes("Date"))) Then If Not Date.TryParseExact(CStr(datarow(ColumnIndexes("Date"))), If(dateFormat = "Default", DateFormats.ToArray, {dateFormat}), Nothing, DateTimeStyles.None, parsedDate) Then Continue For
                        tran = dt.NewRow
                        tran("Date") = If(IsDate(datarow(ColumnIndexes("Date"))), CDate(datarow(ColumnIndexes("Date"))), parsedDate)
                        For Each field As String In ColumnIndexes.Keys
                            If ColumnIndexes(field) <= lastCol Then
                                Try
                                    If field.Equals("Date") OrElse IsDBNull(datarow(ColumnIndexes(field))) Then Continue For
                                    Select Case field
                                        Case "Amount"
                                            If Double.TryParse(CStr(datarow(ColumnIndexes(field))), NumberStyles.Any, Nothing, parsedAmount) Then
                                                ' The amount is negated, then negated back if the
                                                ' map has a Description column. Under the default
                                                ' map, 12.50 is stored as -12.50 (DEBIT); under a
                                                ' map with Description it stays 12.50 (CREDIT).
                                                tran("Amount") = parsedAmount * -1
                                                If ColumnIndexes.ContainsKey("Description") Then tran("Amount") = CDec(tran("Amount")) * -1
                                                tran("TRNTYPE") = If(CDec(tran("Amount")) > 0, "CREDIT", "DEBIT")
                                            End If
                                        Case "Description"
                                            If ColumnIndexes(field) < lastCol AndAlso Not String.IsNullOrEmpty(CStr(datarow(ColumnIndexes(field)))) Then
                                                descr = CStr(datarow(ColumnIndexes(field)).Trim)
                                                memo = If(descr.Length >= 24, descr.Substring(0, 24).Trim, descr)

                                                ' Descriptions shorter than 24 characters are used
                                                ' whole as the payee rather than DBNull, so it still
                                                ' passes the test at 236.
                                                If CDec(tran("Amount")) < 0 Then tran("Payee") = If(descr.Length >= 24, descr.Substring(0, 24).Trim, descr)
                                                tran("Memo") = Regex.Replace(descr, "\s+", " ")
                                                Try
                                                    If CDec(tran("Amount")) < 0 AndAlso Not IsDBNull(tran("Payee")) Then
                                                        If Not payeeTable.Rows.Cast(Of Object).Select(Function(xt) CStr(DirectCast(xt, DataRow)("NAME"))).ToArray.Contains(CStr(tran("Payee"))) Then
                                                            Dim drp As DataRow = payeeTable.NewRow
                                                            drp("NAME") = CStr(tran("Payee"))
                                                            payeeTable.Rows.Add(drp)
                                                        End If
                                                    ElseIf Not IsNothing(memo) AndAlso CDec(tran("Amount")) > 0 AndAlso memo.Contains("*") AndAlso IsDBNull(tran("Payee")) Then
                                                        tran("Payee") = memo.Substring(memo.IndexOf("*"c) + 1)
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Case "MEMO", "MEMO1", "MEMO2"
                                            ' The appended memo text is trimmed, but the first one
                                            ' stored is not.
                                            tran("Memo") = If(IsDBNull(tran("Memo")), CStr(datarow(ColumnIndexes(field))), String.Join(" ", tran("Memo"), CStr(datarow(ColumnIndexes(field))).Trim))
                                        Case "FITID", "Currency", "Account", "Reference", "Payee", "Memo", "Details", "TRNTYPE"
                                            If Not IsDBNull(datarow(ColumnIndexes(field))) AndAlso ColumnIndexes(field) <= lastCol Then tran(If(field.Equals("Details"), "Payee", field)) = CStr(datarow(ColumnIndexes(field))).Trim
                                        Case "CheckNo"
                                            ' A numeric check number turns the row into a CHECK
                                            ' transaction, with the number as Reference and in the
                                            ' Memo text.
                                            If Not String.IsNullOrEmpty(CStr(datarow(ColumnIndexes(field)))) AndAlso IsNumeric(datarow(ColumnIndexes(field)).Trim) Then
                                                tran("Memo") = $"Check No. {datarow(ColumnIndexes(field))}"
                                                tran("Reference") = datarow(ColumnIndexes(field)).Trim
                                                tran("TRNTYPE") = "CHECK"
                                            End If
                                        Case "Balance"
                                            Dim tBal As Decimal = 0.0
                                            If Decimal.TryParse(CStr(datarow(ColumnIndexes(field))).Trim, NumberStyles.Any, Nothing, tBal) Then
                                                ' Same balance capture as in the statement layout
                                                ' above.
                                                tranBals.Add(New DBalance With {.tDate = CDate(tran("Date")), .bCur = CStr(tran("Currency")), .act = CStr(tran("Account")), .Balance = tBal})
                                            End If
                                    End Select
                                Catch ex As Exception
                                    If errorList.ContainsKey(ex.Message) Then
                                        errorList(ex.Message) += 1
                                    Else
                                        errorList.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        Next
                        If Not IsNothing(tran) AndAlso CDec(tran("Amount")) <> 0 Then
                            Try
                                If IsDBNull(tran("FITID")) Then
                                    If fitids.ContainsKey(CDate(tran("Date"))) Then
                                        fitids(CDate(tran("Date"))) += 1
                                    Else
                                        fitids.Add(CDate(tran("Date")), 1)
                                    End If
                                    tran("FITID") = $"FITID{CDate(tran("Date")).ToString("yyyyMMdd")}{fitids(CDate(tran("Date"))).ToString("D3")}"
                                End If
                                tran("Account") = If(IsDBNull(tran("Account")), defAccount, CStr(tran("Account")))
                                tran("Currency") = If(IsDBNull(tran("Currency")), currency, CStr(tran("Currency")))
                            Catch ex As Exception
                                If errorList.ContainsKey(ex.Message) Then
                                    errorList(ex.Message) += 1
                                Else
                                    errorList.Add(ex.Message, 1)
                                End If
                            End Try
                            Try
                                dt.Rows.Add(tran)
                            Catch ex As Exception
                                If errorList.ContainsKey(ex.Message) Then
                                    errorList(ex.Message) += 1
                                Else
                                    errorList.Add(ex.Message, 1)
                                End If
                            End Try
                        End If
                        tran = Nothing
                    End If
                Next
            End If
            ' The workbook data is no longer needed once its rows are copied into dt.
            Sheet = Nothing
            ' Shown only when nothing loaded, and it lists the active map as "field => index"
            ' lines, such as "Date => 0". A layout mismatch is then shown as a script problem, not
            ' a data error.
            If ignoredRowCount > 0 AndAlso dt.Rows.Count = 0 Then MessageBox.Show($"{ignoredRowCount} Script Map errors were encountered while loading the file.{vbCrLf}You are using an incorrect script to load your file. Select the right script from the Scripts dialog.{vbCrLf}Active layout is:{vbCrLf}{String.Join(vbCrLf, ColumnIndexes.Keys.Select(Function(x) $"{x} => {ColumnIndexes(x)}").ToArray)}", "Script field count error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else    ' Not an Excel file
            ' The first character of the map's second part picks the delimiter: "C" for comma, "V"
            ' for tab, "L" for semicolon. Any other letter falls back to the detected delimiter,
            ' or "G", which lets the parser split on all three.
            Dim del As String = fileMap.Last.Substring(0, 1)
            Dim lastcol As Integer = ColumnIndexes.Values.Select(Function(x) x).Max
            Dim dlc As Integer = 0
            Dim detected As Object = DetectDelimiter(filePath)
            dl = If(del = "C", ",", If(del = "V", vbTab, If(del = "L", ";", If(IsNothing(detected), "G", CStr(detected)))))
            ' Text is decoded with code page 1252, and quoted fields may contain delimiters.
            Using tp As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) With {
                    .HasFieldsEnclosedInQuotes = True, .Delimiters = If(dl = "G", {",", vbTab, ";"}, {dl})}
                Try
                    While Not tp.EndOfData
                        rowON = tp.ReadFields()
                        ' An "Account Number" line in the second field only sets the default
                        ' account. The first line that is not one is treated as the header and
                        ' picks the map.
                        If rowON.Length > 1 AndAlso Not IsNothing(rowON(1).Trim) AndAlso rowON(1).StartsWith("Account Number") Then
                            defAccount = rowON(1).Split(":"c).Last.Trim
                        Else
                            ' These header checks run once. The inner loop below then reads the
                            ' rest of the file with the map chosen here, and if no layout matches,
                            ' the default map stays.
                            If rowON.Intersect({"Date", "Description", "Card Member", "Account #", "Amount", "Extended Details", "Appears On Your Statement As",
                                 "Address", "Town/City", "Postcode", "Country", "Reference"}).Count = 12 Then
                                ColumnIndexes = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Amount", 4}, {"Account", 3},
                                                                             {"Description", 1}, {"Reference", 11}}
                            ElseIf rowON.Intersect({"Date", "Description", "Card Member", "Account #", "Amount"}).Count = 5 Then
                                ColumnIndexes = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Amount", 4}, {"Description", 1},
                                                                             {"Account", 3}}
                            ElseIf rowON.Intersect({"Date", "Description", "Amount"}).Count = 3 Then
                                ColumnIndexes = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Amount", 2}, {"Description", 1}}
                            End If
                            lastcol = ColumnIndexes.Values.Select(Function(x) x).Max
                            ' Every remaining line is read as data by this loop, so the outer loop
                            ' ends once it finishes.
                            While Not tp.EndOfData
                                ' A malformed line is counted and skipped, and reading goes on
                                ' with the next line.
                                Try
                                    rowON = tp.ReadFields()
                                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                                    If errorList.ContainsKey(ex.Message) Then
                                        errorList(ex.Message) += 1
                                    Else
                                        errorList.Add(ex.Message, 1)
                                    End If
                                    Continue While
                                End Try
                                ' Counts lines wider than the highest mapped index; this counter
                                ' is not reported.
                                If rowON.Count > lastcol Then dlc += 1
                                For Each field In ColumnIndexes.Keys.ToArray
                                    Try
                                        If field = del Then Continue For
                                        Select Case field
                                            Case "Date"
                                                ' Every map puts Date first. An empty or unparsable
                                                ' date leaves tran as Nothing, so the remaining
                                                ' fields fail quietly and the line is not added.
                                                If String.IsNullOrEmpty(rowON(ColumnIndexes(field))) Then Exit For
                                                If Date.TryParseExact(rowON(ColumnIndexes(field)).Trim, If(dateFormat = "Default", DateFormats.ToArray, {dateFormat}), Nothing, DateTimeStyles.None, parsedDate) Then
                                                    tran = dt.NewRow
                                                    tran("Date") = parsedDate
                                                Else
                                                    Exit For
                                                End If
                                            Case "Amount"
                                                If ColumnIndexes(field) <= lastcol AndAlso Not String.IsNullOrEmpty(rowON(ColumnIndexes(field))) Then
                                                    parsedAmount = ParseDecimal(rowON(ColumnIndexes(field)))
                                                    ' Picks the sign multiplier. Maps with three keys or
                                                    ' with a Description column give -1, so 40.00
                                                    ' becomes -40 (DEBIT). Other maps give 1 unless the
                                                    ' field name mentions "debit" or "credit". For the
                                                    ' default "Amount" key neither applies, so 40.00
                                                    ' stays 40 (CREDIT).
                                                    tran("Amount") = parsedAmount * If(ColumnIndexes.Keys.Count <> 3 AndAlso Not ColumnIndexes.ContainsKey("Description"), If(Not field.ToLower.Contains("debit") OrElse parsedAmount <= 0, If(Not field.ToLower.Contains("credit") OrElse parsedAmount >= 0, 1, -1), -1), -1)
                                                    tran("TRNTYPE") = If(CDec(tran("Amount")) > 0, "CREDIT", "DEBIT")
                                                End If
                                            Case "Description"
                                                If ColumnIndexes(field) < rowON.Count AndAlso Not String.IsNullOrEmpty(rowON(ColumnIndexes(field))) Then
                                                    descr = rowON(ColumnIndexes(field)).Trim

                                                    ' The three-column layout uses the '*' payee rule;
                                                    ' wider layouts use the plain 24-character prefix
                                                    ' for negative amounts.
                                                    If ColumnIndexes.Keys.Count = 3 Then
                                                        memo = If(descr.Length >= 24, descr.Substring(0, 24).Trim, descr)

                                                        tran("Memo") = Regex.Replace(descr, "\s+", " ")
                                                        tran("Payee") = If(CDec(tran("Amount")) <= 0, If(Not memo.Contains("*"), memo, If(memo(memo.IndexOf("*"c) - 1).Equals(" "c),
                                                                                             memo.Substring(memo.IndexOf("*"c) + 1), memo.Substring(0, memo.IndexOf("*"c)))), Nothing)
                                                    Else
                                                        If CDec(tran("Amount")) < 0 Then tran("Payee") = If(descr.Length >= 24, descr.Substring(0, 24).Trim, descr)
                                                        tran("Memo") = Regex.Replace(descr, "\s+", " ")
                                                    End If
                                                    Try
                                                        If CDec(tran("Amount")) < 0 AndAlso Not IsDBNull(tran("Payee")) Then
                                                            If Not payeeTable.Rows.Cast(Of Object).Select(Function(xt) CStr(DirectCast(xt, DataRow)("NAME"))).ToArray.Contains(CStr(tran("Payee"))) Then
                                                                Dim drp As DataRow = payeeTable.NewRow
                                                                drp("NAME") = CStr(tran("Payee"))
                                                                payeeTable.Rows.Add(drp)
                                                            End If
                                                        ElseIf Not IsNothing(memo) AndAlso CDec(tran("Amount")) > 0 AndAlso memo.Contains("*") AndAlso IsDBNull(tran("Payee")) Then
                                                            tran("Payee") = memo.Substring(memo.IndexOf("*"c) + 1)
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                            Case "FITID", "Currency", "Account", "Reference", "Payee", "Memo", "Details", "TRNTYPE"
                                                ' Mapped text fields are trimmed and their
                                                ' whitespace runs collapsed before they are stored.
                                                If Not String.IsNullOrEmpty(rowON(ColumnIndexes(field))) AndAlso ColumnIndexes(field) < rowON.Count Then _
                                                    tran(If(field.Equals("Details"), "Payee", field)) = Regex.Replace(rowON(ColumnIndexes(field)).Trim, "\s+", " ")
                                                If field.Equals("Reference") Then
                                                    ' Reference values have apostrophes stripped.
                                                    tran("Reference") = rowON(ColumnIndexes(field)).Trim.Replace("'", String.Empty)
                                                End If
                                                ' Account numbers lose hyphens and are left-padded
                                                ' with '*' to nine characters, so "12-34" becomes
                                                ' "*****1234".
                                                If field.Equals("Account") Then tran("Account") = rowON(ColumnIndexes(field)).Trim.Replace("-", String.Empty).PadLeft(9, "*"c)
                                        End Select
                                    Catch ex As Exception
                                    End Try
                                Next
                                ' Every line that got a parsed date is added, including those with
                                ' a zero or missing amount.
                                If Not IsNothing(tran) Then
                                    Try
                                        If IsDBNull(tran("FITID")) Then
                                            If fitids.ContainsKey(CDate(tran("Date"))) Then
                                                fitids(CDate(tran("Date"))) += 1
                                            Else
                                                fitids.Add(CDate(tran("Date")), 1)
                                            End If
                                            tran("FITID") = $"FITID{CDate(tran("Date")).ToString("yyyyMMdd")}{fitids(CDate(tran("Date"))).ToString("D3")}"
                                        End If
                                        tran("Account") = If(IsDBNull(tran("Account")), defAccount, CStr(tran("Account")))
                                        tran("Currency") = If(IsDBNull(tran("Currency")), currency, CStr(tran("Currency")))
                                        dt.Rows.Add(tran)
                                    Catch ex As Exception
                                        If errorList.ContainsKey(ex.Message) Then
                                            errorList(ex.Message) += 1
                                        Else
                                            errorList.Add(ex.Message, 1)
                                        End If
                                    End Try
                                End If
                                tran = Nothing
                            End While
                        End If
                    End While
                Catch ex As Exception
                    If errorList.ContainsKey(ex.Message) Then
                        errorList(ex.Message) += 1
                    Else
                        errorList.Add(ex.Message, 1)
                    End If
                End Try
            End Using
        End If
        ' Rows and lines that could not be read are reported, whether or not others were loaded.
        If errorList.Count > 0 Then
            Dim errMessage As New System.Text.StringBuilder()
            ' Each distinct message is listed once with its count, for example "Input string was
            ' not in a correct format. (3)".
            Array.ForEach(errorList.Keys.ToArray(), Sub(x) errMessage.Append(x & " (" & errorList(x) & ")" & vbCrLf))
            MessageBox.Show(errMessage.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        If dt.Rows.Count > 0 Then
            progress.Text = "Ready ... "
            ' Only the default view is sorted, by date and then FITID; the rows in dt stay in load
            ' order.
            dt.DefaultView.Sort = "Date, FITID ASC"
            ' Summary rows are built only for accounts that have a recorded balance.
            Dim ats As List(Of String) = tranBals.Select(Function(x) x.act).Distinct.ToList
            Dim cus As List(Of String) = Nothing
            For Each AccountNumber As String In ats
                Dim currRows As IEnumerable(Of Object) = dt.Rows.Cast(Of Object) _
                             .Where(Function(x) Not IsDBNull(DirectCast(x, DataRow)("Currency")) AndAlso DirectCast(x, DataRow)("Account").Equals(AccountNumber))
                ' Distinct currencies used by this account's rows; each pair of account and
                ' currency gets its own summary row.
                cus = currRows.Select(Function(x) CStr(DirectCast(x, DataRow)("Currency"))).Distinct.ToList
                For Each CurrencyCode As String In cus
                    Try
                        Dim tdt As IEnumerable(Of Object) = dt.Rows.Cast(Of Object) _
                                                                  .Where(Function(x) DirectCast(x, DataRow)("Currency").Equals(CurrencyCode) AndAlso
                                                                                     DirectCast(x, DataRow)("Account").Equals(AccountNumber) AndAlso
                                                                                     Not IsDBNull(DirectCast(x, DataRow)("Amount")))
                        ' The summary balance is the sum of the loaded amounts for that account
                        ' and currency, not a balance taken from the file.
                        Dim balance As Decimal = tdt.Select(Function(x) CDec(DirectCast(x, DataRow)("Amount"))).Sum
                        acT = accounts.NewRow
                        ' Assumes the accounts table's first five columns are number, name, type,
                        ' currency and balance; the account number fills both of the first two.
                        acT.ItemArray = New Object() {AccountNumber, AccountNumber, "Credit Card", CurrencyCode, balance}
                        accounts.Rows.Add(acT)
                    Catch ex As Exception
                    End Try
                Next
            Next
            ' All non-null dates in ascending order; the first and last give the returned date
            ' range.
            Dim datesinrange As List(Of Date) = (From q In dt.Rows.Cast(Of Object) _
                        .Where(Function(x) Not IsDBNull(DirectCast(x, DataRow)("Date"))) _
                        .Select(Function(x) CDate(DirectCast(x, DataRow)("Date"))) _
                        Order By q Ascending).ToList
            ' Force early garbage collection
            GC.WaitForPendingFinalizers()
            GC.Collect()
            ' Reports the date range along with fixed values: account type "CC", single currency,
            ' and no rates or account number.
            Return New Dictionary(Of String, Object) From {{"startDate", datesinrange.First}, {"endDate", datesinrange.Last},
            {"rates", Nothing}, {"acType", "CC"}, {"multiCurrency", False}, {"accountNumber", Nothing}}
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns an unopened connection for the workbook, or Nothing when no suitable provider is
    ''' registered. Providers are preferred in this order: ACE 12.0, then any other ACE version,
    ''' then Jet 4.0 for ".xls" files.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection

        Try
            Dim fi As New FileInfo(filePath)
            Dim ole As New OleDbEnumerator
            ' Column 0 of the enumerator's table holds each registered provider's name.
            Dim providers As List(Of String) = ole.GetElements.Rows.Cast(Of Object) _
                        .Select(Function(x) CStr(DirectCast(x, DataRow)(0))).ToList
            If providers.Contains("Microsoft.ACE.OLEDB.12.0") Then
                ' HDR=YES makes the provider treat the sheet's first row as column names rather
                ' than data.
                GetConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf Not IsNothing(providers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault) Then
                GetConnection = New OleDbConnection("Provider=" & providers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim & ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf fi.Extension.ToLower.Equals(".xls") AndAlso providers.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' Jet cannot read the newer format, so it is offered for ".xls" files only; IMEX=1
                ' reads mixed-type columns as text.
                GetConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1""")
            Else
                GetConnection = Nothing
            End If
        Catch ex As OleDbException
            GetConnection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Guesses the delimiter by adding up, over all lines, how many pieces each line splits into
    ''' for comma, tab and semicolon, and returning the candidate with the largest total.
    ''' </summary>
    Private Shared Function DetectDelimiter(filepath As String) As Object
        Dim counts As New Dictionary(Of String, Integer) From
            {
                {"cm", 0},
                {"tb", 0},
                {"sc", 0}
            }
        Dim line As String = Nothing
        Using sr As New System.IO.StreamReader(filepath)
            While Not sr.EndOfStream
                Try
                    line = sr.ReadLine()
                    ' A line with no delimiter still adds 1 to each count, so blank or
                    ' single-field lines do not change which one wins.
                    counts("cm") += line.Split(","c).Count
                    counts("tb") += line.Split(ControlChars.Tab).Count
                    counts("sc") += line.Split(";"c).Count
                Catch ex As SystemException
                End Try
            End While
        End Using
        ' Ties go to the later key, since the left item is kept only when strictly larger. For the
        ' line "a,b;c" the counts are comma 2, tab 1 and semicolon 2, so ";" wins.
        Select Case counts.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
            Case "cm"
                Return ","
            Case "tb"
                Return vbTab
            Case Else
                Return ";"
        End Select
    End Function

    ''' <summary>
    ''' Parses amount text, first with the current culture and then with each specific culture, and
    ''' returns 0 when nothing parses, because a failed TryParse leaves 0 in its result.
    ''' </summary>
    Public Function ParseDecimal(value As String) As Double
        Dim soundNumber As Double = 0.0
        Dim glue As String = String.Empty
        Dim ia(0) As String
        ' The fallback text keeps only digits, '.', ',', '-' and spaces. Plus signs, parentheses
        ' and currency symbols are removed.
        ia(0) = New String(value.ToCharArray.Where(Function(x) IsNumeric(x) OrElse
                                                   {".", ",", " ", "-"}.Contains(x)).Select(Function(x) x).ToArray)
        Dim test As String = String.Join(glue, ia)
        ' The raw text is tried first and then the filtered text. "12.50 CR" fails as written but
        ' parses from "12.50 " because the trailing space is allowed.
        If Double.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, soundNumber) OrElse
                                                   Double.TryParse(test, NumberStyles.Currency, CultureInfo.CurrentCulture, soundNumber) Then
            ' NumberStyles.Currency already reads "(12.50)" as -12.5. The flip here applies only
            ' when the text has '(' and the parsed value is still positive.
            Return If(value.Contains("(") AndAlso soundNumber > 0, -1, 1) * soundNumber
        Else
            ' Cultures are tried in the order GetCultures listed them, and the first one that
            ' parses the raw text decides the value, so a separator can be read differently than
            ' intended.
            For Each ci As CultureInfo In cults
                If Double.TryParse(value, NumberStyles.Currency, ci, soundNumber) Then Return soundNumber
            Next
        End If
        Return soundNumber
    End Function

    ''' <summary>
    ''' One recorded balance: the date, currency and account of the row it came from, and the amount
    ''' read from the file's balance column.
    ''' </summary>
    Private Structure DBalance
        Dim tDate As Date
        Dim bCur As String
        Dim act As String
        Dim Balance As Decimal
    End Structure

End Class
