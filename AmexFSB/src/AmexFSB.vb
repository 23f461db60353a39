' Imports an Amex FSB statement into the caller's transaction table and builds the matching
' account summary rows. The statement can be a spreadsheet read through OLE DB or a delimited text
' file. LoadFile picks the reader by file extension. For spreadsheets it asks GetConnection for a
' provider-specific connection and reads the first sheet. Text files are parsed line by line in
' one of two column layouts, one of which marks the file as a credit card export. Both paths share
' per-date FITID counters, a running balance and an error tally keyed by exception message, and
' these are reported after all rows are read.
Imports System.IO
Imports System.Globalization
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms

Public Class AmexFSB
    Implements IBasicInterface

    ''' <summary>
    ''' Chooses an OLE DB provider from those registered on the machine: the 12.0 ACE provider
    ''' first, then any other ACE version, then Jet 4.0 but only for .xls files. Returns Nothing
    ''' when none fits or enumeration raises an OleDbException, and LoadFile treats that as a
    ''' missing driver.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection
        Try
            Dim fi As New FileInfo(filePath)
            Dim oledbEnum As OleDbEnumerator = New OleDbEnumerator()
            ' Column 0 of each enumerator row holds the provider's registered name, so this is a
            ' plain list of names to compare against.
            Dim oledb As System.Collections.Generic.List(Of String) = (From dr As DataRow In oledbEnum.GetElements.Rows Select CStr(dr(0))).ToList()

            If oledb.Contains("Microsoft.ACE.OLEDB.12.0") Then
                ' HDR=NO returns the first sheet row as data, so a header line reaches LoadFile
                ' and is dropped there by the date test.
                Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;""")
            Else
                If Not IsNothing((From x In oledb Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault()) Then
                    Return New OleDbConnection("Provider=" & (From x In oledb Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault().Trim() & ";Data Source=" + filePath + ";Extended Properties=""Excel 12.0;HDR=YES;""")
                ElseIf fi.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) AndAlso oledb.Contains("Microsoft.Jet.OLEDB.4.0") Then
                    ' IMEX=1 makes the Jet driver read mixed-type columns as text, which suits the
                    ' CStr and IsDate checks LoadFile applies to each cell.
                    Return New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Data.OleDb.OleDbException
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills args("table") from args("filePath") after clearing it and args("accounts"). Returns
    ''' the first and last transaction dates, an account type of CC or CR, and fixed multi-currency
    ''' and account-number entries. Returns Nothing when no spreadsheet provider is found, the sheet
    ''' can't be read, or no transaction rows survive parsing. Every key read below must be present,
    ''' and the target table needs Date, FITID, TRNTYPE, Reference, Memo, Payee, Amount, Currency,
    ''' Account and cb columns.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim dataTable As DataTable = CType(args("table"), DataTable)
        Dim filePath As String = CType(args("filePath"), String)
        Dim currency As String = CType(args("currency"), String)
        Dim accountsTable As DataTable = CType(args("accounts"), DataTable)
        Dim defaultAccount As String = CType(args("defAccount"), String)
        Dim tsProgress As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel)
        ' Counts transactions per date to build each FITID suffix: the third row on a given day
        ' gets its yyyyMMdd date followed by 003.
        Dim fitidDictionary As New Dictionary(Of Date, Integer)
        Dim payeeTable As DataTable = CType(args("payeeTable"), DataTable)
        ' Summed only by the bank-account layouts, including the opening balance line, so it ends
        ' as the closing balance; the credit card layout never adds to it.
        Dim closingBalance As Decimal = 0D
        dataTable.Rows.Clear()
        accountsTable.Rows.Clear()
        Dim fields As String() = Nothing
        Dim amexRow As DataRow = Nothing
        Dim amexDate As Date
        ' Maps each distinct exception message to how many rows raised it, so a bad file gives one
        ' summary dialog instead of one per row.
        Dim errDict As New Dictionary(Of String, Integer)
        Dim errList As New List(Of String)
        Dim amount As Decimal = 0D
        Dim payee As String = Nothing
        ' Set by the text path when a line matches the credit card layout; it decides the account
        ' type text and the returned acType.
        Dim isCreditCard As Boolean = False
        If filePath.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
            Dim oleDbConnection As OleDbConnection = GetConnection(filePath)
            Dim excelDataTable As New DataTable()
            If IsNothing(oleDbConnection) Then
                MessageBox.Show(
                    "Cannot load Excel file without either:" & vbCrLf & "1. Excel being installed." & vbCrLf & "OR:" &
                    vbCrLf &
                    "2. Access DB Engine driver installed." & vbCrLf & vbCrLf &
                    "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                    "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error,
                    MessageBoxDefaultButton.Button1, 0,
                    "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                Return Nothing
            Else
                Try
                    oleDbConnection.Open()

                    ' Only the first table listed in the schema is read, so a workbook with
                    ' several sheets loads just that one.
                    Dim oleDbSchemaTable As DataTable = oleDbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

                    Using oleDBDataAdapter As New OleDb.OleDbDataAdapter("SELECT * FROM [" & CStr(oleDbSchemaTable.Rows(0)("TABLE_NAME")) & "]", oleDbConnection)
                        oleDBDataAdapter.Fill(excelDataTable)
                    End Using
                    oleDbConnection.Close()
                Catch ex As Exception
                    oleDbConnection.Dispose()
                    MessageBox.Show("Error connecting to Excel file." & vbCrLf & ex.Message, "Excel Error.",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                    Return Nothing
                End Try
                amexRow = Nothing

                Dim excelFilteredDataTable As New DataTable()
                ' Eight untyped columns receive fields split out of a one-cell row; assigning
                ' ItemArray throws if ReadFields returns more than eight values.
                excelFilteredDataTable.Columns.AddRange(
                    {New DataColumn(), New DataColumn(), New DataColumn(), New DataColumn(), New DataColumn(),
                     New DataColumn(), New DataColumn(), New DataColumn()})
                For Each dataRow As DataRow In excelDataTable.Rows
                    tsProgress.Text = "Loading Amex FSB file .... line: " & excelDataTable.Rows.IndexOf(amexRow)
                    ' Fewer than two cells means the whole semicolon-delimited line sits in one
                    ' cell, so it is split with a quote-aware parser; otherwise the sheet's own
                    ' columns are used.
                    If dataRow.ItemArray.Count() < 2 Then
                        Using lineParser As TextFieldParser = New TextFieldParser(
                                New MemoryStream(
                                    Encoding.UTF8.GetBytes(CStr(dataRow(0)))),
                                Encoding.UTF8)
                            lineParser.Delimiters = New String() {";"}
                            lineParser.HasFieldsEnclosedInQuotes = True
                            amexRow = excelFilteredDataTable.NewRow()
                            amexRow.ItemArray = lineParser.ReadFields()
                        End Using
                    Else
                        amexRow = dataRow
                    End If
                    ' Rows whose first cell is neither a date value nor M/d/yyyy text, such as
                    ' headers and blank lines, are skipped without counting as errors.
                    If IsDate(amexRow(0)) OrElse Date.TryParseExact(CStr(amexRow(0)), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, amexDate) Then
                        If IsDate(amexRow(0)) Then
                            amexDate = CDate(amexRow(0))
                        End If

                        ' Any failure below, such as a non-numeric amount or a missing column,
                        ' only increments the tally for its message, and the loop moves on.
                        Try
                            ' The counter is bumped before the opening balance check, so an
                            ' opening balance row uses up suffix 001 for its date.
                            If fitidDictionary.ContainsKey(amexDate) Then
                                fitidDictionary(amexDate) += 1
                            Else
                                fitidDictionary.Add(amexDate, 1)
                            End If
                            ' US formatting with NumberStyles.Any turns text such as $1,234.50 or
                            ' (12.00) into a signed decimal.
                            amount = Decimal.Parse(CStr(amexRow(5)), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))
                            closingBalance += amount
                            ' The opening balance line only seeds closingBalance and produces no
                            ' transaction.
                            If CStr(amexRow(3)).ToLower().Equals("opening balance") Then Continue For
                            ' Columns used: 0 date, 2 reference, 3 description as payee, 4 and 6
                            ' joined as memo, 5 amount.
                            Dim amexDataRow As DataRow = dataTable.NewRow()
                            amexDataRow("Date") = amexDate
                            amexDataRow("FITID") = "FITID" & Format(amexDate, "yyyyMMdd") & fitidDictionary(amexDate).ToString("D3")
                            amexDataRow("TRNTYPE") = If(amount > 0, "CREDIT", "DEBIT")
                            amexDataRow("Reference") = CStr(amexRow(2)).Trim()
                            ' A purely numeric reference is taken as a check number and overrides
                            ' the CREDIT/DEBIT choice.
                            If IsNumeric(CStr(amexRow(2)).Trim()) Then
                                amexDataRow("TRNTYPE") = "CHECK"
                            End If
                            amexDataRow("Memo") = CStr(amexRow(4)).Trim() & " - " & CStr(amexRow(6)).Trim()
                            amexDataRow("Payee") = CStr(amexRow(3)).Trim()
                            amexDataRow("Amount") = amount
                            amexDataRow("Currency") = currency
                            amexDataRow("Account") = defaultAccount
                            ' cb is True only for zero-amount rows.
                            amexDataRow("cb") = amount.Equals(0D)
                            dataTable.Rows.Add(amexDataRow)
                        Catch ex As Exception
                            If errDict.ContainsKey(ex.Message) Then
                                errDict(ex.Message) += 1
                            Else
                                errDict.Add(ex.Message, 1)
                            End If
                        End Try
                    End If
                Next

            End If
        Else
            ' Maps the text file's code in field 2 to a transaction type; codes missing here fall
            ' back to the description or the amount sign below.
            Dim descDict As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                    {"DEP", "DEP"},
                    {"BKCHG", "FEE"},
                    {"INTEREST", "INT"},
                    {"TRANSFER", "XFER"},
                    {"BK CHG", "SRVCHG"},
                    {"DEPOSIT", "DIRECTDEP"},
                    {"CASH", "CASH"}
                }
            Dim additionalMemo As String = Nothing
            Using csvPath = New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath,
                                                                             System.Text.Encoding.GetEncoding(1252))
                csvPath.HasFieldsEnclosedInQuotes = True
                ' Either separator splits fields; only quoted fields keep embedded commas or
                ' semicolons.
                csvPath.Delimiters = New String() {";", ","}
                While Not csvPath.EndOfData
                    fields = csvPath.ReadFields()
                    tsProgress.Text = "Loading Amex FSB file .... line: " & csvPath.LineNumber
                    ' The first field is tried as M/d/yyyy, then again with any text after a space
                    ' removed; lines passing neither test, such as headers, are skipped.
                    If Date.TryParseExact(fields(0).Trim(), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, amexDate) _
                        OrElse
                        Date.TryParseExact(fields(0).Split(" "c).First().Trim(), "M/d/yyyy", CultureInfo.InvariantCulture,
                                           DateTimeStyles.AssumeLocal, amexDate) Then
                        ' More than 15 fields with a numeric field 7 marks the credit card layout,
                        ' with the description in field 2 and the amount in field 7.
                        If fields.Count() > 15 AndAlso IsNumeric(fields(7).Trim()) Then
                            ' Once set it stays True, so a single matching line makes the whole
                            ' file a credit card import.
                            isCreditCard = True
                            Try
                                amexRow = dataTable.NewRow()
                                amount = Decimal.Parse(fields(7), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))

                                If fitidDictionary.ContainsKey(amexDate) Then
                                    fitidDictionary(amexDate) += 1
                                Else
                                    fitidDictionary.Add(amexDate, 1)
                                End If

                                amexRow("Date") = amexDate
                                amexRow("FITID") = "FITID" & Format(amexDate, "yyyyMMdd") & fitidDictionary(amexDate).ToString("D3")
                                ' Charges arrive positive and are sign-flipped: a 25.00 charge is
                                ' stored as -25.00 with type POS, and a -5.00 refund becomes a
                                ' 5.00 CREDIT.
                                amexRow("TRNTYPE") = If(amount < 0, "CREDIT", "POS")
                                amexRow("Amount") = amount * -1
                                amexRow("Currency") = currency
                                amexRow("Account") = defaultAccount
                                amexRow("Memo") = fields(2).Trim()
                                Try
                                    ' Only debits whose description contains a hyphen get a
                                    ' derived payee; errors in this block are swallowed, so the
                                    ' row is still added with whatever was set.
                                    If CDec(amexRow("Amount")) < 0 AndAlso Not String.IsNullOrEmpty(fields(2).Trim()) _
                                        AndAlso fields(2).Trim.Contains("-") Then
                                        ' The payee is the description cut to 32 characters, so a
                                        ' 40-character description keeps only its first 32.
                                        payee = If(fields(2).Trim().Length > 32, fields(2).Trim().Substring(0, 32),
                                                   fields(2).Trim()).Trim
                                        amexRow("Payee") = payee

                                        ' Once a payee is set the memo is cleared, so the
                                        ' description isn't shown twice.
                                        If Not String.IsNullOrEmpty(payee) Then
                                            amexRow("Memo") = Nothing
                                        End If

                                        Dim payeeList As List(Of String) =
                                                (From dr As DataRow In payeeTable.Rows() Where Not IsDBNull(dr("NAME"))
                                                 Select CStr(dr("NAME"))).ToList()

                                        ' An unknown payee is appended to payeeTable, which must
                                        ' take eight values. The text after the last hyphen is
                                        ' split at commas, and its first and last parts fill the
                                        ' fourth and fifth columns. For example, 'SHOP - TOWN, ST'
                                        ' adds TOWN and ST.
                                        If Not payeeList.Contains(payee) AndAlso fields(2).Contains("-") Then
                                            additionalMemo = fields(2).Trim().Substring(fields(2).LastIndexOf("-"c) + 1).Trim()
                                            Dim newDataRow As DataRow = payeeTable.NewRow()
                                            newDataRow.ItemArray = New Object() {Nothing, payee, "N/A", additionalMemo.Split(","c).First().Trim(),
                                                                         additionalMemo.Split(","c).Last().Trim(), "N/A", Nothing, "N/A"}
                                            payeeTable.Rows.Add(newDataRow)
                                        End If
                                    Else
                                        amexRow("Payee") = fields(2).Trim()
                                    End If
                                Catch ex As Exception
                                End Try
                                dataTable.Rows.Add(amexRow)
                            Catch ex As Exception
                                If errDict.ContainsKey(ex.Message) Then
                                    errDict(ex.Message) += 1
                                Else
                                    errDict.Add(ex.Message, 1)
                                End If
                            End Try
                        Else
                            Try
                                ' Bank-account layout: same columns as the spreadsheet path, with
                                ' field 5 as the amount.
                                amount = Decimal.Parse(fields(5), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))
                                closingBalance += amount
                                ' The opening balance line is skipped after adding to
                                ' closingBalance but before any FITID counter is bumped.
                                If fields(3).ToLower().Equals("opening balance") Then Continue While
                                amexRow = dataTable.NewRow()
                                If fitidDictionary.ContainsKey(amexDate) Then
                                    fitidDictionary(amexDate) += 1
                                Else
                                    fitidDictionary.Add(amexDate, 1)
                                End If
                                amexRow("Date") = amexDate
                                amexRow("FITID") = "FITID" & Format(amexDate, "yyyyMMdd") & fitidDictionary(amexDate).ToString("D3")

                                ' Type precedence is a known code in field 2, then a TRANSFER
                                ' description, then the amount sign. For example, BKCHG gives FEE,
                                ' and an unknown code with -10.00 gives DEBIT.
                                amexRow("TRNTYPE") =
                                    If(descDict.ContainsKey(fields(2).Trim()), descDict(fields(2).Trim()),
                                       If(fields(3).Trim().Equals("TRANSFER"), "XFER",
                                          If(amount > 0, "CREDIT", "DEBIT")))
                                ' Numeric codes are check numbers and override the type; only then
                                ' is Reference filled on this path.
                                If IsNumeric(fields(2).Trim()) Then
                                    amexRow("TRNTYPE") = "CHECK"
                                    amexRow("Reference") = fields(2).Trim()
                                End If
                                amexRow("Memo") = fields(4).Trim() & " - " & fields(6).Trim()
                                amexRow("Payee") = fields(3).Trim()
                                amexRow("Amount") = amount
                                amexRow("Currency") = currency
                                amexRow("Account") = defaultAccount
                                amexRow("cb") = amount.Equals(0D)
                                dataTable.Rows.Add(amexRow)
                            Catch ex As Exception
                                If errDict.ContainsKey(ex.Message) Then
                                    errDict(ex.Message) += 1
                                Else
                                    errDict.Add(ex.Message, 1)
                                End If
                            End Try
                        End If
                    End If

                End While

            End Using
        End If
        ' Header-only files, or files where every row failed, end here with both tables left
        ' cleared.
        If dataTable.Rows.Count = 0 Then
            tsProgress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If
        If errDict.Count > 0 Then
            Dim errMessage As New StringBuilder()
            ' Each message is listed with its count, for example 'Input string was not in a
            ' correct format. (3)'.
            Array.ForEach(errDict.Keys.ToArray(),
                          Sub(x) errMessage.Append(x & " (" & errDict(x) & ")" & vbCrLf))
            MessageBox.Show(errMessage.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            errMessage.Length = 0
        End If
        ' Builds account rows from the distinct Account values, carrying the type text, currency
        ' and closingBalance formatted to two decimals.
        Dim newAccountRow As DataRow = accountsTable.NewRow
        Dim accountList As List(Of String) =
                (From dr As DataRow In dataTable.Rows() Where Not IsDBNull(dr("Account"))
                 Select CStr(dr("Account"))).Distinct.ToList()
        ' Column 1 is read as the date; the row-count check above guarantees the list is non-empty
        ' for First and Last below.
        Dim spArr As List(Of Date) = (From tx As DataRow In dataTable.Rows Select CDate(tx(1))).OrderBy(Function(q) q).ToList

        For Each Account As String In accountList
            newAccountRow.ItemArray = New Object() {Account, Account, If(isCreditCard, "Credit Card", "Current / Checking"), currency,
                                                    closingBalance.ToString("N2"), 1}
            accountsTable.Rows.Add(newAccountRow)
        Next
        ' FITID suffixes are zero-padded and rise with file position, so sorting by date then
        ' FITID keeps same-day rows in file order.
        dataTable.DefaultView.Sort = "Date, FITID ASC"
        tsProgress.Text = "Ready ..."
        ' acType is CC when any credit card line was seen, otherwise CR.
        Return New Dictionary(Of String, Object) From {{"startDate", spArr.First()}, {"endDate", spArr.Last()}, {"acType", If(isCreditCard, "CC", "CR")}, {"multiCurrency", False}, {"accountNumber", Nothing}}
    End Function

    ''' <summary>
    ''' Builds the fixed-size, text-only button the host shows for this importer; its Tag carries
    ''' args("version").
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Dim TSButton As New ToolStripButton() With {
                    .Text = "Amex FSB (US)",
                    .DisplayStyle = ToolStripItemDisplayStyle.Text,
                    .Tag = CType(args("version"), String),
                    .Size = New Size(140, 35),
                    .AutoSize = False,
                    .ForeColor = Color.Transparent,
                    .AutoToolTip = False
                    }
        Return TSButton
    End Function
End Class
