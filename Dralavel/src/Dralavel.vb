' Imports a Norwegian bank's transaction export, either an Excel workbook read through OLE DB or a
' delimited text file, into the caller's transactions and accounts tables. LoadFile picks the path
' by file extension; on the Excel path it asks getConnection for a provider-specific connection,
' reads the first table the provider lists, and re-splits rows that arrive as one semicolon-joined
' cell. Both paths turn each dated row into a transaction row with a per-day FITID, derive a payee
' from the description when the payee column is blank, and tally per-row failures by exception
' message instead of aborting. After the loop one account row per distinct account is added, and
' the date range is returned to the caller.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Public Class Dralavel
    Implements IBasicInterface

    ''' <summary>
    ''' The button's Tag carries the caller's "version" argument as a string, so args must contain
    ''' that key or the dictionary lookup throws.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {
                .Text = "Dralavel Bank (NO)",
                .DisplayStyle = ToolStripItemDisplayStyle.Text,
                .Tag = CStr(args("version")),
                .Size = New Size(140, 35),
                .AutoSize = False,
                .ForeColor = Color.Transparent,
                .AutoToolTip = False
            }
    End Function

    ''' <summary>
    ''' Tries the providers in a fixed order: ACE 12.0 first, then any other provider whose name
    ''' starts with the ACE prefix, then Jet 4.0, which is used only for .xls files. Returns Nothing
    ''' when none of these is registered or when enumeration throws, and LoadFile treats that as "no
    ''' Excel support".
    ''' </summary>
    Private Function getConnection(filePath As String) As OleDbConnection
        Try
            Dim fInfo As New FileInfo(filePath)

            ' The first column of each enumerator row holds the provider's registered name, which
            ' is what the checks below compare against.
            Dim drivers = New OleDbEnumerator().GetElements.Rows.Cast(Of Object).Select(Function(x) CStr(CType(x, DataRow).ItemArray(0))).ToList
            If drivers.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;""")
            ElseIf Not IsNothing(drivers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault) Then
                ' Unlike the other two branches this one asks for HDR=YES, so the provider treats
                ' the sheet's first row as column names rather than data.
                Return New OleDbConnection("Provider=" & drivers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim & ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf fInfo.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) AndAlso drivers.Contains("Microsoft.Jet.OLEDB.4.0") Then
                Return New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Expects args to hold "table", "filePath", "currency", "accounts", "defAccount", "progress"
    ''' and "payeeTable". Both tables are emptied first, so a failed load leaves them empty. Returns
    ''' a dictionary with the date range and account type, or Nothing when the connection fails or
    ''' no transaction was added.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim transactionsTable As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim accountsTable As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim status As ToolStripStatusLabel = args("progress")
        ' Counts rows seen per date; the running count becomes the sequence number inside each
        ' FITID.
        Dim trnList As New Dictionary(Of Date, Integer)

        Dim payeeTable As DataTable = args("payeeTable")
        ' Assigning Nothing to a Decimal gives 0, which is the balance reported if no row's
        ' balance parses.
        Dim runningBalance As Decimal = Nothing

        transactionsTable.Rows.Clear()
        accountsTable.Rows.Clear()

        ' The currency argument is always overwritten, so every row and account carries NOK.
        currency = "NOK"
        Dim line() As String = Nothing
        Dim newRow As DataRow = Nothing
        Dim transactionDate As Date = Nothing
        Dim error_counter As New Dictionary(Of String, Integer)
        Dim list As New List(Of String)
        Dim transactionAmount As Decimal = Nothing

        ' Only .xls and .xlsx go through OLE DB; any other extension is read as delimited text.
        If filePath.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then

            Dim excelConn As OleDbConnection = getConnection(filePath)
            Dim ds As New DataTable

            If IsNothing(excelConn) Then
                MessageBox.Show("Cannot load Excel file without either:" & vbNewLine &
                            "1. Excel being installed." & vbNewLine &
                            "OR:" & vbNewLine &
                            "2. Access DB Engine driver installed." & vbNewLine & vbNewLine &
                            "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                            "Excel Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error,
                            MessageBoxDefaultButton.Button1,
                            0,
                            "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                             "Access DB Engine Redistributables")
                ' Returning Nothing here leaves both tables empty, since they were cleared above.
                Return Nothing
            End If

            Try

                excelConn.Open()

                Dim tables = excelConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

                ' Only the first table in the schema list is read, so other sheets in the workbook
                ' are ignored.
                Using da As New OleDbDataAdapter("SELECT * FROM [" & tables.Rows(0)("TABLE_NAME") & "]", excelConn)
                    da.Fill(ds)
                End Using

                excelConn.Close()

            Catch ex As Exception
                ' On any open or read failure the connection is disposed and the load stops with
                ' Nothing.
                excelConn.Dispose()
                MessageBox.Show("Error connecting to Excel file." & vbNewLine & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try

            Dim row As DataRow = Nothing
            Dim ds2 As New DataTable

            For Each dsRow As DataRow In ds.Rows

                status.Text = "Loading Dralavel Bank file .... line: " & ds.Rows.IndexOf(dsRow)

                ' A row with fewer than two columns means the sheet holds each record as one
                ' semicolon-delimited text cell.
                If dsRow.ItemArray.Count < 2 Then
                    ' The parser splits that cell on semicolons, honouring quotes, and its fields
                    ' are assigned to a fresh row of ds2.
                    Using txtParser As New TextFieldParser(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(CStr(dsRow(0)))), Encoding.UTF8)
                        txtParser.Delimiters = {";"}
                        txtParser.HasFieldsEnclosedInQuotes = True
                        row = ds2.NewRow
                        row.ItemArray = txtParser.ReadFields
                    End Using
                Else
                    row = dsRow
                End If

                ' Accepts any value IsDate recognises, or text in exact M/d/yyyy form; rows that
                ' match neither, such as headers, are skipped without counting as errors.
                If IsDate(row(0)) OrElse Date.TryParseExact(CStr(row(0)), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, transactionDate) Then
                    If IsDate(row(0)) Then transactionDate = CDate(row(0))
                    Try
                        If trnList.ContainsKey(transactionDate) Then
                            trnList(transactionDate) += 1
                        Else
                            trnList.Add(transactionDate, 1)
                        End If

                        ' Column 5 is the balance and column 4 the amount; text is parsed with
                        ' en-US rules, so "1,234.50" gives 1234.50. The balance is stored before
                        ' the amount is parsed, so a row that later fails still updates it.
                        runningBalance = If(IsNumeric(row(5)), row(5), Decimal.Parse(CStr(row(5)), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US")))
                        transactionAmount = If(IsNumeric(row(4)), row(4), Decimal.Parse(CStr(row(4)), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US")))

                        newRow = transactionsTable.NewRow
                        newRow.Item("Date") = transactionDate
                        ' The second row dated on a given day gets FITID followed by its yyyyMMdd
                        ' and "002"; the suffix depends on file order, so reordering rows changes
                        ' the IDs.
                        newRow.Item("FITID") = "FITID" & Format(transactionDate, "yyyyMMdd") & trnList(transactionDate).ToString("D3")
                        ' Column 3 is the payee; when it is empty the payee is derived from the
                        ' description in column 2.
                        If IsDBNull(row(3)) Then
                            Dim parts() As String = CStr(row(2)).Split(CChar(" "))
                            If transactionAmount > 0 Then 'Transaction is deposit - Inntekt
                                ' Deposit whose description ends in a number: "Innskudd" entries
                                ' get a memo only; otherwise the first word is dropped, so
                                ' "Overføring ABC 12345" gives payee "ABC 12345".
                                If IsNumeric(CStr(row(2)).Split(CChar(" ")).Last.Trim) Then
                                    If CStr(row(2)).StartsWith("Innskudd") Then
                                        newRow.Item("Memo") = CStr(row(2))
                                    Else
                                        ' IndexOf returns the first occurrence, so every repeat of
                                        ' the first word is dropped as well.
                                        newRow.Item("Payee") = String.Join(" ", parts.Where(Function(x) CBool(Array.IndexOf(parts, x))).Select(Function(x) x).ToArray)
                                        newRow.Item("Memo") = CStr(row(2))
                                    End If
                                Else
                                    If CStr(row(2)).Contains(",") Then
                                        ' Only the text before the first comma is used, again
                                        ' without its first word.
                                        parts = CStr(row(2)).Split(CChar(",")).First.Split(CChar(" "))
                                        newRow.Item("Payee") = String.Join(" ", parts.Where(Function(x) CBool(Array.IndexOf(parts, x))).Select(Function(x) x).ToArray)
                                        newRow.Item("Memo") = CStr(row(2))
                                    Else
                                        ' Drops numeric words and the first two positions, so
                                        ' "Betaling fra ABC XYZ" gives "ABC XYZ".
                                        newRow.Item("Payee") = String.Join(" ", parts.Where(Function(x) Not IsNumeric(x) AndAlso Not {0, 1}.Contains(Array.IndexOf(parts, x))).Select(Function(x) x).ToArray)
                                        newRow.Item("Memo") = CStr(row(2))
                                    End If
                                End If
                            Else
                                ' For debits the payee is the run of all-caps, non-numeric words
                                ' longer than one character, so "Kjøp ABC BUTIKK 1234" gives "ABC
                                ' BUTIKK".
                                Dim payeeI As String = String.Join(" ", parts.Where(Function(x) Not IsNumeric(x) AndAlso AllCaps(x) AndAlso x.Trim.Length > 1).Select(Function(x) x).ToArray).Trim
                                ' When no caps word exists and the description has "DBT." and ends
                                ' in a number, the text after the last dot is used with numbers
                                ' and one-letter words removed.
                                If CStr(row(2)).Contains("DBT.") AndAlso IsNumeric(parts.Last) AndAlso String.IsNullOrEmpty(payeeI.Trim) Then
                                    parts = CStr(row(2)).Split(CChar(".")).Last.Split(CChar(" "))
                                    payeeI = String.Join(" ", parts.Where(Function(x) Not IsNumeric(x) AndAlso Not String.IsNullOrEmpty(x.Trim) AndAlso x.Trim.Length > 1).Select(Function(x) x).ToArray).Trim
                                End If
                                ' Falls back to the whole description if nothing was extracted.
                                newRow.Item("Payee") = If(String.IsNullOrEmpty(payeeI), CStr(row(2)), payeeI)
                                newRow.Item("Memo") = CStr(row(2))
                            End If
                        Else
                            newRow.Item("Payee") = CStr(row(3))
                            newRow.Item("Memo") = CStr(row(2))
                        End If

                        ' Column 7 holds the reference; a row with fewer than eight fields throws
                        ' into the catch below and is counted as an error.
                        If Not IsDBNull(row(7)) Then newRow.Item("Reference") = CStr(row(7))
                        newRow.Item("Currency") = currency
                        ' Zero amounts are typed CREDIT, since only negatives give DEBIT.
                        newRow.Item("TRNTYPE") = If(transactionAmount < 0, "DEBIT", "CREDIT")
                        newRow.Item("Amount") = transactionAmount
                        ' Every row gets the same fixed account number, so one account row is
                        ' added below.
                        newRow.Item("Account") = "1234567890"

                        transactionsTable.Rows.Add(newRow)
                    Catch ex As Exception
                        If error_counter.ContainsKey(ex.Message) Then
                            error_counter.Item(ex.Message) += 1
                        Else
                            error_counter.Add(ex.Message, 1)
                        End If
                    End Try
                End If
            Next
        Else
            ' Comma is the default; a semicolon anywhere in the first non-blank line switches the
            ' whole file to semicolons.
            Dim delim As String = ","
            Using reader As New System.IO.StreamReader(filePath)
                Dim firstline As String
                Do
                    firstline = reader.ReadLine
                Loop While String.IsNullOrEmpty(firstline.Trim)
                delim = If(firstline.Trim.Contains(";"), ";", ",")
            End Using

            ' The text is decoded as Windows-1252, so Norwegian letters in an ANSI export read
            ' correctly.
            Dim parser As New FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
            parser.HasFieldsEnclosedInQuotes = True
            parser.Delimiters = {delim}
            Using txtParser As TextFieldParser = parser
                Do While Not txtParser.EndOfData
                    line = txtParser.ReadFields()

                    status.Text = "Loading Dralavel Bank file .... line: " & txtParser.LineNumber

                    ' Unlike the Excel path, only exact M/d/yyyy text (after trimming) is accepted
                    ' here.
                    If Date.TryParseExact(line(0).Trim, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, transactionDate) Then
                        Try
                            If trnList.ContainsKey(transactionDate) Then
                                trnList(transactionDate) += 1
                            Else
                                trnList.Add(transactionDate, 1)
                            End If

                            runningBalance = Decimal.Parse(line(5), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))
                            transactionAmount = Decimal.Parse(line(4), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))

                            newRow = transactionsTable.NewRow
                            newRow.Item("Date") = transactionDate
                            newRow.Item("FITID") = "FITID" & Format(transactionDate, "yyyyMMdd") & trnList(transactionDate).ToString("D3")
                            ' The text path mirrors the Excel rules above, but tests for empty
                            ' strings instead of DBNull and trims each field.
                            If String.IsNullOrEmpty(line(3).Trim) Then
                                Dim parts() As String = line(2).Trim.Split(CChar(" "))
                                If transactionAmount > 0 Then 'Transaction is deposit - Inntekt
                                    If IsNumeric(line(2).Trim.Split(CChar(" ")).Last.Trim) Then
                                        If line(2).Trim.StartsWith("Innskudd") Then
                                            newRow.Item("Memo") = line(2).Trim
                                        Else
                                            newRow.Item("Payee") = String.Join(" ", parts.Where(Function(x) CBool(Array.IndexOf(parts, x))).Select(Function(x) x).ToArray)
                                            newRow.Item("Memo") = line(2).Trim
                                        End If
                                    Else
                                        If line(2).Trim.Contains(",") Then
                                            parts = line(2).Trim.Split(CChar(",")).First.Split(CChar(" "))
                                            newRow.Item("Payee") = String.Join(" ", parts.Where(Function(x) CBool(Array.IndexOf(parts, x))).Select(Function(x) x).ToArray)
                                            newRow.Item("Memo") = line(2).Trim
                                        Else
                                            newRow.Item("Payee") = String.Join(" ", parts.Where(Function(x) Not IsNumeric(x) AndAlso Not {0, 1}.Contains(Array.IndexOf(parts, x))).Select(Function(x) x).ToArray)
                                            newRow.Item("Memo") = line(2).Trim
                                        End If
                                    End If
                                Else
                                    Dim payeeI As String = String.Join(" ", parts.Where(Function(x) Not IsNumeric(x) AndAlso AllCaps(x) AndAlso x.Trim.Length > 1).Select(Function(x) x).ToArray).Trim
                                    If line(2).Trim.Contains("DBT.") AndAlso IsNumeric(parts.Last) AndAlso String.IsNullOrEmpty(payeeI.Trim) Then
                                        parts = line(2).Trim.Split(CChar(".")).Last.Split(CChar(" "))
                                        payeeI = String.Join(" ", parts.Where(Function(x) Not IsNumeric(x) AndAlso Not String.IsNullOrEmpty(x.Trim) AndAlso x.Trim.Length > 1).Select(Function(x) x).ToArray).Trim
                                    End If
                                    newRow.Item("Payee") = If(String.IsNullOrEmpty(payeeI), line(2).Trim, payeeI)
                                    newRow.Item("Memo") = line(2).Trim
                                End If
                            Else
                                newRow.Item("Payee") = line(3).Trim
                                newRow.Item("Memo") = line(2).Trim
                            End If

                            ' Reading field 7 throws for shorter lines, which the catch tallies
                            ' like any other row error.
                            If Not String.IsNullOrEmpty(line(7)) Then newRow.Item("Reference") = line(7).Trim
                            newRow.Item("Currency") = currency
                            newRow.Item("TRNTYPE") = If(transactionAmount < 0, "DEBIT", "CREDIT")
                            newRow.Item("Amount") = transactionAmount
                            newRow.Item("Account") = "1234567890"

                            transactionsTable.Rows.Add(newRow)
                        Catch ex As Exception
                            If error_counter.ContainsKey(ex.Message) Then
                                error_counter.Item(ex.Message) += 1
                            Else
                                error_counter.Add(ex.Message, 1)
                            End If
                        End Try
                    End If
                Loop
            End Using
        End If

        ' With no rows added the method ends by returning Nothing, after setting the status text.
        If transactionsTable.Rows.Count = 0 Then
            status.Text = "ERROR: File does not contain any transactions."
        Else
            ' The error summary is shown only when some rows did load; each line reads like
            ' "message (3)".
            If error_counter.Count > 0 Then
                Dim stringBuilder As New StringBuilder
                Array.ForEach(error_counter.Keys.ToArray,
                              Sub(x)
                                  stringBuilder.Append(x & " (" & error_counter(x) & ")" & vbNewLine)
                              End Sub)
                MessageBox.Show(stringBuilder.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                stringBuilder.Length = 0
            End If

            Dim acts As DataRow = accountsTable.NewRow
            ' One account row per distinct non-null Account value, given the balance from the last
            ' row whose balance parsed, typed "Current / Checking".
            For Each act In (From i As DataRow In transactionsTable.Rows Where Not IsDBNull(i("Account")) Select CStr(i("Account"))).ToList.Distinct
                acts.ItemArray = {act, act, "Current / Checking", currency, CStr(runningBalance), 1}
                accountsTable.Rows.Add(acts)
            Next

            ' Sorting the default view by Date then FITID keeps same-day rows in file order,
            ' because the FITID suffix rises with each row.
            transactionsTable.DefaultView.Sort = "Date, FITID ASC"

            ' Reads column ordinal 1 as the date and orders the values, so First and Last give the
            ' earliest and latest transaction.
            Dim dateList As List(Of Date) = (From q In transactionsTable.Rows.Cast(Of DataRow) Select CDate(q(1))).OrderBy(Function(q) q).ToList

            status.Text = "Ready ..."

            ' The account number is returned as Nothing; the caller gets the account from the
            ' accounts table instead.
            Return New Dictionary(Of String, Object) From {
                {"startDate", dateList.First},
                {"endDate", dateList.Last},
                {"acType", "CC"},
                {"multiCurrency", False},
                {"accountNumber", Nothing}
            }
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True when upper-casing changes nothing under a binary comparison, so "ABC" and "123" pass
    ''' while "Abc" fails; LoadFile filters numerics out separately.
    ''' </summary>
    Public Function AllCaps(ByVal stringToCheck As String) As Boolean
        Return StrComp(stringToCheck, UCase(stringToCheck), CompareMethod.Binary) = 0
    End Function
End Class
