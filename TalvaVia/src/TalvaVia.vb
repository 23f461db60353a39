' Converts a bank statement export into transaction rows in the caller's main table, plus payee
' names and one account row per account seen. The export is either a spreadsheet read through an
' OLE DB provider or a comma-separated text file. Both branches walk the rows once, using a column
' map that starts as a fixed positional layout and is replaced whenever a row whose first cell is
' "Date" appears, so a header row governs every row after it. Each dated row yields a signed
' amount, a per-date sequential FITID and a transaction type chosen from the check number,
' description and category. Row failures are tallied by message and shown together at the end, and
' the method returns the statement's date range and account details, or Nothing when nothing could
' be loaded.
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.OleDb

Public Class TalvaVia
    Implements IBasicInterface

    ''' <summary>
    ''' Picks an OLE DB provider for the spreadsheet from those registered on the machine, returning
    ''' Nothing when none fits or when enumeration throws, which LoadFile treats as "cannot open".
    ''' HDR=NO makes the header row come back as an ordinary data row, which LoadFile relies on to
    ''' find the "Date" header.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection
        Dim con As OleDbConnection
        Try
            Dim fi As New FileInfo(filePath)
            Dim t = New OleDbEnumerator
            ' The first column of each enumerator row holds the provider name, which is what the
            ' checks below match against.
            Dim availableOleDBDrivers As List(Of String) = (
                                                From oledbProvider As Object In t.GetElements().Rows Select CStr(CType(oledbProvider, DataRow)(0))).ToList()

            ' Preference order: the exact ACE 12.0 provider, then any other provider whose name
            ' starts with the ACE prefix, then the Jet 4.0 provider, which is used only for files
            ' with an .xls extension.
            If availableOleDBDrivers.Contains("Microsoft.ACE.OLEDB.12.0") Then
                con = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + filePath + ";Extended Properties=""Excel 12.0;HDR=NO;""")
            ElseIf Not IsNothing(availableOleDBDrivers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault()) Then
                ' The name found by the prefix filter is trimmed and used in place of the fixed
                ' provider name, keeping the same Excel 12.0 properties.
                con = New OleDbConnection("Provider=" + availableOleDBDrivers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault().Trim + ";Data Source=" + filePath + ";Extended Properties=""Excel 12.0;HDR=NO;""")
            ElseIf fi.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) AndAlso availableOleDBDrivers.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' IMEX=1 asks the Jet driver to read mixed-type columns as text.
                con = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + filePath + ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")
            Else
                Return Nothing
            End If


        Catch ex As Exception
            ' Any failure here is reported as Nothing rather than thrown, so the caller has a
            ' single failure case to handle.
            Return Nothing
        End Try

        Return con
    End Function

    ''' <summary>
    ''' Reads its inputs from fixed keys in args, and a missing key throws before any work starts.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim dtMain As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim dateFormat As String = args("dateFormat")
        Dim dtAccounts As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")
        Dim dtPayees As DataTable = args("payeeTable")
        Dim existingPayees As IEnumerable(Of String) = (From x As Object In dtPayees.Rows Select CStr(CType(x, DataRow)("NAME")))

        Dim dayFormat As New List(Of String)
        Dim dic As New Dictionary(Of String, Integer)
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(w)
                                              dayFormat.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList)
                                          End Sub)

        Dim drNew As DataRow = Nothing
        Dim drAC As DataRow = Nothing
        Dim tDate As Date = Nothing
        ' Per-date count of kept rows, shared by both branches, which supplies the running suffix
        ' of each FITID.
        Dim dCount As New Dictionary(Of Date, Integer)

        ' Clearing both tables makes each call replace any previously loaded statement, and new
        ' rows without a currency get the caller's default.
        dtMain.Rows.Clear()
        dtAccounts.Rows.Clear()
        dtMain.Columns("Currency").DefaultValue = currency

        Dim payees As New List(Of String)
        Try
            ' The account number comes from the first bracketed word in the file name; for
            ' example, "export [Main].csv" gives "Main", padded to ten characters as "******Main".
            ' The passed-in defAccount is always overwritten.
            defAccount = (From x As Object In Regex.Matches(New FileInfo(filePath).Name, "\[(\w*)\]") Select CType(x, Match).Groups(1)).FirstOrDefault().Value
            ' Empty brackets fall back to a fixed number. With no brackets, FirstOrDefault yields
            ' Nothing, the Value access throws, and the Catch sets the same fallback.
            defAccount = If(String.IsNullOrEmpty(defAccount.Trim), "1234567890", defAccount.Trim.PadLeft(10, "*"c))
        Catch ex As Exception
            defAccount = "1234567890"
        End Try

        ' The file name's ending decides the reader: names ending in xls or xlsx go through OLE
        ' DB, and everything else is parsed as delimited text.
        If filePath.EndsWith("xlsx", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith("xls", StringComparison.OrdinalIgnoreCase) Then
            Dim con = GetConnection(filePath)
            Dim dtExcel As New DataTable
            Dim amount As Decimal = 0
            Dim headers As Dictionary(Of String, Integer)
            Dim errMsgHead = "Script expects both Deposit and Expense columns. Total txs: "

            If IsNothing(con) Then
                MessageBox.Show("Cannot load Excel file without either:" + vbNewLine +
                            "1. Excel being installed." + vbNewLine +
                            "OR:" + vbNewLine +
                            "2. Access DB Engine driver installed." + vbNewLine + vbNewLine +
                            "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                            "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0,
                            "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                Return Nothing
            End If

            Try
                con.Open()
                ' Only the first table listed in the workbook schema is read.
                Dim myTableName = con.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                Using adp As New OleDbDataAdapter("SELECT * FROM [" & myTableName.Rows(0)("TABLE_NAME") & "]", con)
                    adp.Fill(dtExcel)
                End Using
                con.Close()
            Catch ex As Exception
                MessageBox.Show("Error connecting to Excel file." + vbNewLine + ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                con.Dispose()
                Return Nothing
            End Try

            ' Default positional layout used until a header row is seen, from the date in column 0
            ' to the deposit in column 7.
            headers = New Dictionary(Of String, Integer) From {
                {"Date", 0},
                {"Account Name", 1},
                {"Check #", 2},
                {"Transaction", 3},
                {"Category", 4},
                {"Note", 5},
                {"Expense", 6},
                {"Deposit", 7}
            }

            ' Amounts are parsed with en-US number rules whatever the current culture, so
            ' "1,234.50" reads as 1234.5.
            Dim c As New CultureInfo("en-US")
            For Each r As DataRow In dtExcel.Rows
                ' Rows whose first cell is not a date are either the header row or ignored, such
                ' as titles or totals.
                If IsDate(r(0)) Then
                    Try
                        If headers.ContainsKey("Deposit") AndAlso headers.ContainsKey("Expense") Then
                            ' Expense takes priority. With Expense "12.50" and Deposit empty, the
                            ' amount parses as 12.50 and is negated to -12.50; with Expense empty
                            ' and Deposit "40.00", it stays 40. An Expense that is already
                            ' negative stays negative, because the flip needs amount > 0.
                            amount = Double.Parse(If(String.IsNullOrEmpty(r(headers("Expense")).ToString.Trim), r(headers("Deposit")).ToString.Trim, r(headers("Expense")).ToString.Trim), NumberStyles.Any, c)
                            amount *= If(Not String.IsNullOrEmpty(r(headers("Expense")).ToString.Trim) AndAlso amount > 0, -1, 1)
                        Else
                            ' Without both money columns the amount stays 0, so the row is dropped
                            ' below, and each such row adds one to this message's count.
                            If dic.ContainsKey(errMsgHead) Then
                                dic(errMsgHead) += 1
                            Else
                                dic.Add(errMsgHead, 1)
                            End If
                        End If

                        ' Zero or blank amounts are dropped before a FITID number is taken, so the
                        ' numbering counts only kept rows.
                        If Convert.ToDouble(amount) = 0 Then Continue For

                        drNew = dtMain.NewRow
                        drNew("Date") = r(headers("Date"))
                        tDate = CDate(drNew("Date"))
                        drNew("Amount") = amount
                        drNew("Account") = If(headers.ContainsKey("Account Name"), CType(r(headers("Account Name")), Object), defAccount)

                        If dCount.ContainsKey(tDate) Then
                            dCount(tDate) += 1
                        Else
                            dCount.Add(tDate, 1)
                        End If

                        ' The FITID is "FITID", then the date as yyyyMMdd, then a three-digit
                        ' count of kept rows on that date, so the third kept row on one date ends
                        ' in "003".
                        drNew("FITID") = "FITID" & Format(tDate, "yyyyMMdd") & dCount(tDate).ToString("D3")
                        ' The default type is CHECK when a check number is present, otherwise
                        ' CREDIT for a positive amount and DEBIT for a negative one; the chain
                        ' below may override it.
                        drNew("TRNTYPE") = If(headers.ContainsKey("Check #") AndAlso Not String.IsNullOrEmpty(r(headers("Check #")).ToString.Trim), "CHECK", If(drNew("Amount") > 0, "CREDIT", "DEBIT"))
                        drNew("Reference") = If(headers.ContainsKey("Check #") AndAlso Not String.IsNullOrEmpty(r(headers("Check #")).ToString.Trim), r(headers("Check #")).ToString.Trim, Nothing)
                        drNew("Memo") = If(headers.ContainsKey("Transaction"), r(headers("Transaction")).ToString.Trim, Nothing)
                        ' Until a rule below overrides them, Memo holds the description and Payee
                        ' holds the category.
                        drNew("Payee") = If(headers.ContainsKey("Category"), r(headers("Category")).ToString.Trim, Nothing)

                        ' The first matching rule wins. A description like "DD: Gym, Monthly"
                        ' becomes type DIRECTDEBIT with payee "DD: Gym" and memo "Monthly", taking
                        ' the text before the first comma and after the last.
                        If headers.ContainsKey("Transaction") AndAlso r(headers("Transaction")).ToString.Trim.StartsWith("DD:") Then
                            drNew("TRNTYPE") = "DIRECTDEBIT"
                            drNew("Payee") = r(headers("Transaction")).ToString.Split(","c).First.Trim
                            drNew("Memo") = r(headers("Transaction")).ToString.Split(","c).Last.Trim
                        ElseIf headers.ContainsKey("Category") AndAlso r(headers("Category")).ToString.Trim.StartsWith("Bank Fee") Then
                            drNew("TRNTYPE") = "FEE"
                        ElseIf headers.ContainsKey("Category") AndAlso {"Transfer In", "Transfer Out"}.Contains(r(headers("Category")).ToString.Trim) Then
                            drNew("TRNTYPE") = "XFER"
                        ElseIf headers.ContainsKey("Transaction") AndAlso r(headers("Transaction")).ToString.Trim.Equals("ATM") Then
                            drNew("TRNTYPE") = "ATM"
                        ElseIf CDec(drNew("Amount")) < 0 Then
                            drNew("Payee") = If(headers.ContainsKey("Transaction"), r(headers("Transaction")).ToString.Trim, Nothing)
                            drNew("Memo") = If(headers.ContainsKey("Category"), r(headers("Category")).ToString.Trim, Nothing)

                            If headers.ContainsKey("Transaction") AndAlso Not String.IsNullOrEmpty(r(headers("Transaction")).ToString.Trim) Then
                                If Not payees.Contains(r(headers("Transaction")).ToString.Trim) Then payees.Add(r(headers("Transaction")).ToString.Trim)
                            End If
                        End If

                        ' A note is appended to the memo with " - "; for example, memo "Coffee"
                        ' and note "work" become "Coffee - work".
                        If headers.ContainsKey("Note") AndAlso Not String.IsNullOrEmpty(r(headers("Note")).ToString) Then
                            drNew("Memo") = String.Join(" - ", drNew("Memo"), r(headers("Note")))
                        End If

                        ' A Currency column, present only if a header row named one, overrides the
                        ' caller's currency for that row when its cell is not null.
                        drNew("Currency") = If(headers.ContainsKey("Currency") AndAlso Not IsDBNull(r(headers("Currency"))), r(headers("Currency")), currency)
                        dtMain.Rows.Add(drNew)
                    Catch ex As Exception
                        ' Any failure on a row is counted under its exception message, so repeated
                        ' errors become one line with a count, and the loop goes on to the next
                        ' row.
                        If dic.ContainsKey(ex.Message) Then
                            dic(ex.Message) += 1
                        Else
                            dic.Add(ex.Message, 1)
                        End If
                    Finally
                        ' Resetting here keeps a failed or skipped row's amount from carrying into
                        ' the next row's zero check.
                        amount = 0
                    End Try
                Else

                    ' The header row rebuilds the map from names to positions, counting only
                    ' non-null cells. Duplicate names make ToDictionary throw, which is ignored
                    ' and leaves the earlier map in place.
                    If r(0).Equals("Date") Then
                        Try
                            Dim columns = (From x In r.ItemArray Where Not IsDBNull(x) Select CStr(x)).ToArray
                            headers = Enumerable.Range(0, columns.Length).ToDictionary(Function(x) columns(x), Function(x) x)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next

        Else
            Dim amount As Decimal = 0
            Dim headers As Dictionary(Of String, Integer) = Nothing
            Dim errMsgHead = "Script expects both Deposit and Expense columns. Total txs: "
            Dim valsL As String()

            ' Text is decoded as code page 1252 and split on commas, with quoted fields allowed to
            ' contain commas.
            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
                parser.HasFieldsEnclosedInQuotes = True
                parser.Delimiters = New String() {","}

                Dim c As New CultureInfo("en-US")
                headers = New Dictionary(Of String, Integer) From {
                {"Date", 0},
                {"Account Name", 1},
                {"Check #", 2},
                {"Transaction", 3},
                {"Category", 4},
                {"Note", 5},
                {"Expense", 6},
                {"Deposit", 7}
            }

                While Not parser.EndOfData
                    valsL = parser.ReadFields
                    ' Rows with an empty first field are ignored outright, and a first field that
                    ' parses as a date under en-US rules marks a transaction row.
                    If Not String.IsNullOrEmpty(valsL(0)) Then
                        If DateTime.TryParse(valsL(0).Trim, c, DateTimeStyles.None, tDate) Then
                            Try
                                If headers.ContainsKey("Deposit") AndAlso headers.ContainsKey("Expense") Then
                                    ' Same sign rule as the spreadsheet branch, but parsed
                                    ' straight to Decimal; for example, Expense "9.99" gives
                                    ' -9.99.
                                    amount = Decimal.Parse(If(String.IsNullOrEmpty(valsL(headers("Expense")).Trim), valsL(headers("Deposit")).Trim, valsL(headers("Expense")).Trim), NumberStyles.Any, c)
                                    amount *= If(Not String.IsNullOrEmpty(valsL(headers("Expense")).Trim) AndAlso amount > 0, -1, 1)
                                Else
                                    If dic.ContainsKey(errMsgHead) Then
                                        dic(errMsgHead) += 1
                                    Else
                                        dic.Add(errMsgHead, 1)
                                    End If
                                End If

                                If Convert.ToDouble(amount) = 0 Then Continue While

                                drNew = dtMain.NewRow
                                drNew("Date") = tDate
                                drNew("Amount") = amount
                                ' A row with fewer fields than the map expects throws
                                ' IndexOutOfRangeException, which the Catch counts instead of
                                ' stopping the load.
                                drNew("Account") = If(headers.ContainsKey("Account Name"), valsL(headers("Account Name")), defAccount)
                                If dCount.ContainsKey(tDate) Then
                                    dCount(tDate) += 1
                                Else
                                    dCount.Add(tDate, 1)
                                End If

                                drNew("FITID") = "FITID" & Format(tDate, "yyyyMMdd") & dCount(tDate).ToString("D3")

                                drNew("TRNTYPE") = If(headers.ContainsKey("Check #") AndAlso Not String.IsNullOrEmpty(valsL(headers("Check #")).Trim), "CHECK", If(CDec(drNew("Amount")) > 0, "CREDIT", "DEBIT"))
                                drNew("Reference") = If(headers.ContainsKey("Check #") AndAlso Not String.IsNullOrEmpty(valsL(headers("Check #")).Trim), valsL(headers("Check #")).Trim, Nothing)
                                drNew("Memo") = If(headers.ContainsKey("Transaction"), valsL(headers("Transaction")).Trim, Nothing)
                                drNew("Payee") = If(headers.ContainsKey("Category"), valsL(headers("Category")).Trim, Nothing)

                                If headers.ContainsKey("Transaction") AndAlso valsL(headers("Transaction")).Trim.StartsWith("DD:") Then
                                    drNew("TRNTYPE") = "DIRECTDEBIT"
                                    drNew("Payee") = valsL(headers("Transaction")).Split(","c).First.Trim
                                    drNew("Memo") = valsL(headers("Transaction")).Split(","c).Last.Trim
                                ElseIf headers.ContainsKey("Category") AndAlso valsL(headers("Category")).Trim.StartsWith("Bank Fee") Then
                                    drNew("TRNTYPE") = "FEE"
                                ElseIf headers.ContainsKey("Category") AndAlso {"Transfer In", "Transfer Out"}.Contains(valsL(headers("Category")).Trim) Then
                                    drNew("TRNTYPE") = "XFER"
                                ElseIf headers.ContainsKey("Transaction") AndAlso valsL(headers("Transaction")).Trim.Equals("ATM") Then
                                    drNew("TRNTYPE") = "ATM"
                                ElseIf CDec(drNew("Amount")) < 0 Then
                                    drNew("Payee") = If(headers.ContainsKey("Transaction"), valsL(headers("Transaction")).Trim, Nothing)
                                    drNew("Memo") = If(headers.ContainsKey("Category"), valsL(headers("Category")).Trim, Nothing)

                                    If headers.ContainsKey("Transaction") AndAlso Not String.IsNullOrEmpty(valsL(headers("Transaction")).Trim) Then
                                        If Not payees.Contains(valsL(headers("Transaction")).Trim) Then payees.Add(valsL(headers("Transaction")).Trim)
                                    End If
                                End If

                                If headers.ContainsKey("Note") AndAlso Not String.IsNullOrEmpty(valsL(headers("Note"))) Then
                                    drNew("Memo") = String.Join(" - ", drNew("Memo"), valsL(headers("Note")))
                                End If

                                ' Here an empty Currency field also falls back to the caller's
                                ' currency, not only a missing column.
                                drNew("Currency") = If(headers.ContainsKey("Currency") AndAlso Not String.IsNullOrEmpty(valsL(headers("Currency")).Trim), valsL(headers("Currency")), currency)
                                dtMain.Rows.Add(drNew)
                            Catch ex As Exception
                                If dic.ContainsKey(ex.Message) Then
                                    dic(ex.Message) += 1
                                Else
                                    dic.Add(ex.Message, 1)
                                End If
                            Finally
                                amount = 0
                            End Try
                        Else
                            ' Header detection here ignores case and surrounding spaces. Empty
                            ' fields are removed before positions are assigned, and a duplicate
                            ' name leaves the earlier map in place.
                            If valsL(0).Trim.ToLower.Equals("date") Then
                                Try
                                    valsL = (From x In valsL Where Not String.IsNullOrEmpty(x) Select x).ToArray
                                    headers = Enumerable.Range(0, valsL.Length).ToDictionary(Function(x) valsL(x), Function(x) x)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                End While
            End Using
        End If

        ' Each new payee is trimmed, has runs of whitespace collapsed to one space and is cut to
        ' its first 32 characters. It is then added only when that form is not already a NAME in
        ' the payee table.
        If payees.Count > 0 Then
            existingPayees = (From x As Object In dtPayees.Rows Select CStr(CType(x, DataRow)("NAME"))).ToList

            Dim d = New Regex(".{0,32}")
            For Each payee In payees
                If Not String.IsNullOrEmpty(payee) AndAlso Not existingPayees.Contains(d.Match(Regex.Replace(payee.Trim, "\s+", " ")).Value.Trim) Then
                    Dim rowP = dtPayees.NewRow
                    rowP("NAME") = d.Match(Regex.Replace(payee.Trim, "\s+", " ")).Value.Trim
                    dtPayees.Rows.Add(rowP)
                End If
            Next
        End If

        ' An empty result is reported on the status label and returns Nothing, skipping account
        ' creation and the error summary.
        If dtMain.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        ' Dates are read from the column at position 1 of each main row and sorted, so First and
        ' Last give the statement's range.
        Dim dates As List(Of DateTime) = dtMain.AsEnumerable.Select(Function(x) CDate(x(1))).OrderBy(Function(q) q).ToList

        Dim currencies As List(Of String) = Nothing
        dtMain.DefaultView.Sort = "Date, FITID ASC"
        ' One account row is made per distinct non-null account value. Its currency is the
        ' caller's default if any of its rows use it, otherwise the currency of its first row.
        For Each account In dtMain.AsEnumerable.Where(Function(x) Not IsDBNull(x("Account"))).Select(Function(x) CStr(x("Account"))).Distinct.ToArray
            currencies = (From x As Object In dtMain.Rows Where CType(x, DataRow)("Account").Equals(account) Select CStr(CType(x, DataRow)("Currency"))).ToList()

            drAC = dtAccounts.NewRow
            ' Values fill the accounts table's columns in order: the account number twice, the
            ' account type text, the currency and a zero balance.
            drAC.ItemArray = {account, account, "Current / Checking", If(currencies.Contains(currency), currency, currencies.First), 0.0}
            dtAccounts.Rows.Add(drAC)
        Next

        progress.Text = "Ready ..."

        ' Collected errors are shown once, as "message (count)" lines, after the status text is
        ' set.
        If dic.Count > 0 Then
            Dim sB As New StringBuilder
            Array.ForEach(dic.Keys.ToArray, Sub(x)
                                                sB.Append(x & " (" & CStr(dic(x)) & ")" & vbNewLine)
                                            End Sub)
            MessageBox.Show(sB.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            sB.Length = 0
        End If

        ' The date range, the account type code and whether more than one currency occurs go back
        ' to the caller, and balances is returned as received.
        Dim dictArgs As New Dictionary(Of String, Object) From {
            {"startDate", dates.First},
            {"endDate", dates.Last},
            {"acType", "CC"}
        }

        dictArgs.Add("multiCurrency", (From x As Object In dtMain.Rows Select CType(x, DataRow)("Currency")).Distinct.Count > 1)
        dictArgs.Add("accountNumber", defAccount)
        dictArgs.Add("balances", balances)

        Return dictArgs
    End Function

    ''' <summary>
    ''' Builds the toolbar button for this importer, tagged with the caller's version string. The
    ''' fixed 140 by 35 size with AutoSize off keeps the button from resizing to fit its text.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {.Text = "Go Bank (US)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function
End Class
