' Reads a bank statement spreadsheet in the older Excel format through an OLE DB provider, then
' fills the host's transaction and account tables. LoadFile checks the extension and asks
' GetConnection for a provider-specific connection. It copies the first sheet into a DataTable,
' then finds the transaction header row, the account number and the currency. Each later row
' becomes a transaction with a date-based FITID. The balance from the row with the latest value
' date goes into the shared balances dictionary and the account row. Failures are counted by
' message and shown only when no transaction loads.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class ElneRex : Implements IBasicInterface
    ''' <summary>
    ''' Expects the keys table, filePath, currency, accounts, defAccount, progress and balances;
    ''' dateFormat is optional, and a missing required key throws before any work is done. Returns a
    ''' summary dictionary when at least one transaction loads, otherwise Nothing, while the
    ''' caller's tables and balances dictionary are changed in place.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim currentTable As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim accountsTable As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")
        ' "Default" selects en-GB parsing of text dates; any other value is used as an exact
        ' format pattern under the invariant culture.
        Dim dateformat As String = If(args.ContainsKey("dateFormat"), CStr(args("dateFormat")), "Default")

        Dim fieldPosDict As New Dictionary(Of String, Integer) From {
            {"Date", 1},
            {"Amount", 3}
        }

        ' Counts transactions per booking date so each one gets a running number in its FITID.
        Dim rowDatesTaken As New Dictionary(Of DateTime, Integer)
        Dim lastRow As DataRow = Nothing

        ' Out targets for the two TryParse calls below; their starting values are never returned
        ' as parsed dates.
        Dim addedDateStr As DateTime = DateTime.MinValue
        Dim baseline As DateTime = DateTime.MinValue

        Dim fileTable As DataTable
        Dim errorsDict As New Dictionary(Of String, Integer)

        If Not filePath.Trim().ToLower().EndsWith(".xls") Then
            MessageBox.Show($"The Brim Baninter script currently suppports XLS files only. The expected header is:{vbCrLf}{vbCrLf}FECHA CONTABLE,FECHA VALOR,DESCRIPCION,IMPORTE,SALDO",
                            "Unsupported file extension", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If

        ' The host tables are emptied before the file is opened, so an early return after this
        ' point leaves them empty.
        currentTable.Rows.Clear()
        accountsTable.Rows.Clear()

        ' GetConnection returns Nothing when no suitable OLE DB provider is installed.
        Dim threadConnection As OleDbConnection = GetConnection(filePath)
        fileTable = New DataTable()

        If IsNothing(threadConnection) Then
            MessageBox.Show(
                "Cannot load Excel file without either:" & vbCrLf &
                "1. Excel being installed." & vbCrLf &
                "OR:" & vbCrLf &
                "2. Access DB Engine driver installed." & vbCrLf & vbCrLf &
                "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                "Excel Error",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                MessageBoxDefaultButton.Button1,
                CType(0, MessageBoxOptions),
                "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                "Access DB Engine Redistributables")
            Return Nothing
        Else
            Try
                threadConnection.Open()
                ' Only the first table listed in the provider's schema is read. With HDR=YES the
                ' sheet's first row becomes the column names, so the rows below are reached by
                ' ordinal.
                Dim sheetData As DataTable = threadConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                Using adpt As New OleDbDataAdapter($"SELECT * FROM [{CStr(sheetData.Rows(0)("TABLE_NAME"))}]", threadConnection)
                    adpt.Fill(fileTable)
                End Using
                threadConnection.Close()
            Catch ex As Exception
                MessageBox.Show("Error connecting to Excel file." & vbCrLf & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            Finally
                ' Also runs when the Catch returns, so the connection is released on both paths.
                threadConnection.Dispose()
            End Try

            ' Starts at DateTime.MinValue with balance 0, so the first row with a later value date
            ' replaces it; if no row does, 0 goes into the account row.
            Dim globalLastDateTaken As New KeyValuePair(Of DateTime, Double)
            Try
                ' Casting to Integer? makes FirstOrDefault return Nothing when no first cell reads
                ' FECHA CONTABLE (case-insensitively), instead of 0, which would be a valid index.
                Dim indexHeader As Integer? =
                    fileTable.Rows.Cast(Of DataRow) _
                        .Where(Function(x) Not IsDBNull(x(0)) AndAlso CStr(x(0)).ToUpper().Equals("FECHA CONTABLE")) _
                        .Select(Function(x) fileTable.Rows.IndexOf(x)) _
                        .Cast(Of Integer?)() _
                        .FirstOrDefault()

                If IsNothing(indexHeader) Then
                    MessageBox.Show(
                        $"Script was unable to detect transaction header. Current supported header is:{vbCrLf}{vbCrLf}FECHA CONTABLE,FECHA VALOR,DESCRIPCION,IMPORTE,SALDO",
                        "Unble to detect header", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return Nothing
                End If

                ' Transactions start on the row after the header; a header found at index 5 starts
                ' the loop at 6.
                indexHeader += 1

                Dim accountData As String = fileTable.Rows.Cast(Of DataRow) _
                    .Where(Function(x) Not IsDBNull(x(0)) AndAlso CStr(x(0)).Trim.StartsWith("IBAN")) _
                    .Select(Function(x) CStr(x(0)).Trim()) _
                    .FirstOrDefault()

                ' The last 10 characters of the first IBAN cell become the account number, so a
                ' 24-character cell gives Substring(14). A missing or shorter cell keeps the host
                ' default.
                defAccount = If(IsNothing(accountData) OrElse accountData.Length < 10, defAccount, accountData.Trim().Substring(accountData.Length - 10))

                ' Currency is the last cell of the first row that has a cell equal to "Divisa:".
                ' If no such row exists, the host's currency is kept.
                currency = If(CStr(fileTable.Rows.Cast(Of DataRow) _
                    .Where(Function(x) x.ItemArray.Contains("Divisa:") AndAlso Not IsDBNull(x(x.ItemArray.Count - 1))) _
                    .Select(Function(x) x(x.ItemArray.Count - 1)) _
                    .FirstOrDefault()), currency)

                ' en-GB reads text dates day first.
                Dim corp As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")
                ' Each row has its own Try, so a failing row is counted in errorsDict and the loop
                ' goes on.
                For i = indexHeader.Value To fileTable.Rows.Count - 1
                    Try
                        Dim row As DataRow = fileTable.Rows(i)
                        ' Rows with an empty first cell, such as blank or trailing lines, are
                        ' skipped without recording an error.
                        If Not IsDBNull(row(0)) Then
                            ' Cells the provider already typed as dates are used as they are. Text
                            ' is parsed with en-GB, or exactly with the host's format, and a
                            ' failed parse yields Nothing.
                            Dim dateTaken As DateTime? = If(TypeOf (row(0)) Is String, If(dateformat.Equals("Default"), If(DateTime.TryParse(CStr(row(0)), corp, DateTimeStyles.None, addedDateStr), addedDateStr, CType(Nothing, DateTime?)),
                                                                           If(DateTime.TryParseExact(CStr(row(0)), dateformat, CultureInfo.InvariantCulture, DateTimeStyles.None, addedDateStr), addedDateStr, CType(Nothing, DateTime?))), row(0))
                            ' The value date in the second column is parsed the same way, into
                            ' baseline.
                            Dim valueDate As DateTime? = If(TypeOf (row(1)) Is String, If(dateformat.Equals("Default"), If(DateTime.TryParse(CStr(row(1)), corp, DateTimeStyles.None, baseline), baseline, CType(Nothing, DateTime?)),
                                                                           If(DateTime.TryParseExact(CStr(row(1)), dateformat, CultureInfo.InvariantCulture, DateTimeStyles.None, baseline), baseline, CType(Nothing, DateTime?))), row(1))

                            ' The key embeds the unreadable value, so repeated bad values share
                            ' one counter; when both dates fail, the first column's value is
                            ' shown.
                            If IsNothing(dateTaken) OrElse IsNothing(valueDate) Then
                                Dim errStr = $"Unable to parse date: {If(IsNothing(dateTaken), row(0), row(1))}"
                                If errorsDict.ContainsKey(errStr) Then
                                    errorsDict(errStr) += 1
                                Else
                                    errorsDict.Add(errStr, 1)
                                End If
                            Else
                                If rowDatesTaken.ContainsKey(dateTaken.Value) Then
                                    rowDatesTaken(dateTaken.Value) += 1
                                Else
                                    rowDatesTaken.Add(dateTaken.Value, 1)
                                End If

                                lastRow = currentTable.NewRow()
                                ' The FITID is the text FITID, then the booking date as yyyyMMdd,
                                ' then the per-date count padded to three digits. The third
                                ' transaction on one date ends in 003, so numbers depend on the
                                ' file's row order.
                                lastRow("FITID") = $"FITID{Format(dateTaken, "yyyyMMdd")}{rowDatesTaken.Item(dateTaken.Value):D3}"
                                lastRow("Date") = dateTaken
                                lastRow("valueDate") = valueDate

                                ' The strict comparison keeps the first row, in file order, among
                                ' rows that share the latest value date; its fifth column is taken
                                ' as the balance for this currency.
                                If valueDate.Value > globalLastDateTaken.Key Then
                                    ' A non-numeric or empty balance cell throws here, so the row
                                    ' is counted as an error and not added.
                                    globalLastDateTaken = New KeyValuePair(Of DateTime, Double)(valueDate.Value, CDbl(row(4)))
                                    If balances.ContainsKey(currency) Then
                                        balances(currency) = CDbl(row(4))
                                    Else
                                        balances.Add(currency, CDbl(row(4)))
                                    End If
                                End If

                                lastRow("Memo") = row(2)
                                lastRow("Amount") = row(3)
                                ' Positive amounts are credits; zero and negative ones are debits.
                                ' An empty amount makes CDec throw, and the row is skipped.
                                lastRow("TRNTYPE") = If(CDec(lastRow("Amount")) > 0, "CREDIT", "DEBIT")
                                lastRow("Account") = defAccount

                                currentTable.Rows.Add(lastRow)
                            End If
                        End If
                    Catch ex As Exception
                        If errorsDict.ContainsKey(ex.Message) Then
                            errorsDict(ex.Message) += 1
                        Else
                            errorsDict.Add(ex.Message, 1)
                        End If
                    End Try
                Next
            Catch ex As Exception
                ' Catches failures outside the row loop, such as in header, account or currency
                ' detection, which stop processing of the remaining rows.
                If errorsDict.ContainsKey(ex.Message) Then
                    errorsDict(ex.Message) += 1
                Else
                    errorsDict.Add(ex.Message, 1)
                End If
            End Try

            ' Collected errors are reported only when nothing loaded; otherwise they are dropped.
            If currentTable.Rows.Count = 0 Then
                progress.Text = "ERROR: File does not contain any transactions."

                If errorsDict.Count > 0 Then
                    Dim errorString As New StringBuilder
                    ' Each line is the message followed by its count in brackets.
                    Array.ForEach(errorsDict.Keys.ToArray(), Sub(x) errorString.Append(x & " (" & CStr(errorsDict.Item(x)) & ")" & vbCrLf))
                    MessageBox.Show(errorString.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    errorString.Length = 0
                End If
            Else
                ' Only the default view is sorted; the Rows collection keeps file order.
                currentTable.DefaultView.Sort = "Date, FITID ASC"

                Dim acCurDR As DataRow = accountsTable.NewRow()
                ' Values are assigned by position, so they must match the accounts table's column
                ' order; the last one is the balance chosen above.
                acCurDR.ItemArray = {defAccount, defAccount, "Current/Checking", currency, globalLastDateTaken.Value}
                accountsTable.Rows.Add(acCurDR)

                ' Reads the column at ordinal 1 of currentTable, so the host table's column order
                ' decides which date sets the range; sorting puts the earliest first and the
                ' latest last.
                Dim dates = currentTable.Rows.Cast(Of DataRow) _
                    .Select(Function(x) CDate(x(1))) _
                    .OrderBy(Function(q) q) _
                    .ToList()

                progress.Text = "Ready ..."

                ' The returned dates bound the statement range; the account type and
                ' single-currency flag are fixed for this format.
                Return New Dictionary(Of String, Object) From {
                    {"priCur", currency},
                    {"startDate", dates.First()},
                    {"endDate", dates.Last()},
                    {"acType", "CR"},
                    {"multiCurrency", False},
                    {"accountNumber", defAccount},
                    {"balances", balances}
                }
            End If
        End If

        ' Reached when no transactions loaded, after any errors were shown.
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the version entry from args into the button's Tag; the button has a fixed 140 by 35
    ''' size and a transparent text colour.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton() With {
            .Text = "Bankinter (ES)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args("version")),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False
        }
    End Function

    ''' <summary>
    ''' Chooses from the installed providers: the exact ACE 12.0 name first, then any other ACE
    ''' name, then Jet 4.0 for .xls files only. Returns Nothing when none match or enumeration
    ''' raises an OleDbException; other exceptions reach the caller.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection
        Try
            Dim fInfo As New FileInfo(filePath)
            Dim ole As New OleDbEnumerator
            ' The first column of the enumerator's result holds each provider's name.
            Dim prs = ole.GetElements().Rows.Cast(Of DataRow).Select(Function(x) CStr(x(0))).ToList()

            If prs.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf Not IsNothing(prs.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault()) Then
                Return New OleDbConnection(
                    "Provider=" &
                    prs.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault().Trim() &
                    ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf fInfo.Extension.ToLower().Equals(".xls") AndAlso prs.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' IMEX=1 makes Jet read mixed-type columns as text, which LoadFile's string checks
                ' then parse.
                Return New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1""")
            Else
                Return Nothing
            End If
        Catch ex As OleDbException
        End Try
        Return Nothing
    End Function
End Class
