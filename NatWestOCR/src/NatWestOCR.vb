' Imports a credit card statement, either an Excel workbook or an HTML page saved as xls, into the
' caller's transaction, account and payee tables through the plug-in interface. LoadFile asks the
' user for the file and gets an OLE DB connection from GetConnection, which picks whichever ACE or
' Jet provider is registered. It then reads the first table of the workbook into memory. Each row
' whose first cell is a date becomes a transaction with a signed amount, a payee and a FITID.
' Afterwards one account row per distinct account is totalled and a summary dictionary is
' returned, while GetButton supplies the toolbar button for the importer.
Imports System.IO
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Data

Public Class NatWestOCR
    Implements IBasicInterface

    Public ownDialog As Boolean = True

    ''' <summary>
    ''' Builds, but does not open, a connection for the chosen file; LoadFile opens and disposes it.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection
        Dim html As Boolean = False
        Try
            ' A file whose text contains "<html" is an HTML page rather than a real workbook, so
            ' the HTML Import driver is used for it. If the file cannot be read, html stays False
            ' and the workbook settings are used.
            html = File.ReadAllText(filePath).Contains("<html")
        Catch ex As Exception

        Finally
        End Try
        Try
            Dim fi As New FileInfo(filePath)
            Dim srs As New OleDbEnumerator
            ' Names of the OLE DB providers registered on this machine, taken from the first
            ' column of the enumerator's table.
            Dim lst = (From x In srs.GetElements.Rows Select CStr(DirectCast(x, DataRow).Item(0))).ToList
            ' Providers are tried in this order: exact ACE 12.0, any other ACE version, exact Jet
            ' 4.0, then any other Jet version. HDR=No makes the first sheet row ordinary data, so
            ' LoadFile addresses cells by position.
            If lst.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties={1}{2}{3};", filePath, Chr(34), If(html, "HTML Import;HDR=No;IMEX=1", "Excel 12.0;HDR=No"), Chr(34)))
            ElseIf Not IsNothing((From x As String In lst Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault) Then
                ' The part of the provider name after the ACE prefix is placed after "Excel" in
                ' the extended properties.
                Dim bit As String = (From x As String In lst Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault.Replace("Microsoft.ACE.OLEDB", String.Empty).Trim
                Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}{3}{4};", (From x As String In lst Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault.Trim, filePath, Chr(34), If(html, "HTML Import;HDR=No;IMEX=1", String.Format("Excel {0};HDR=No", bit)), Chr(34)))
            ElseIf lst.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' With Jet, HDR=YES turns the first row into column names, and IMEX=1 reads
                ' mixed-type columns as text.
                Return New OleDbConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties={1}Excel 8.0;HDR=YES;IMEX=1{2}", filePath, Chr(34), Chr(34)))
            ElseIf Not IsNothing((From x As String In lst Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault) Then
                Dim bit As String = (From x As String In lst Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault.Replace("Microsoft.Jet.OLEDB", String.Empty).Trim
                Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}Excel 8.0;HDR=YES;IMEX=1{3}", (From x As String In lst Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault.Trim, filePath, Chr(34), Chr(34)))
            Else
                ' Nothing tells LoadFile that no usable provider exists, which it then reports to
                ' the user.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Match with this pattern returns the leading 0 to 32 characters of a string, stopping early
    ''' at a newline; it is used to cap payee names.
    ''' </summary>
    Private ReadOnly limit_32 As New System.Text.RegularExpressions.Regex(".{0,32}")

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled, no provider is found, the workbook cannot be
    ''' read, or no row is imported; otherwise it returns a summary of the imported statement.
    ''' </summary>
    Public Function LoadFile(args As System.Collections.Generic.Dictionary(Of String, Object)) As System.Collections.Generic.Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim transactionsTable As DataTable = args("table")
        Dim FilePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim dateformat As String = args("dateFormat")
        Dim accounts As System.Data.DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progressBar As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")
        Dim namesTable As DataTable = args("payeeTable")
        ' A deferred query over namesTable, so each Contains below re-reads the table and sees
        ' payees added earlier in the same import.
        Dim names = (From x In namesTable.Rows Select CStr(DirectCast(x, DataRow)("NAME")))
        Dim nRw As DataRow = Nothing
        Dim aRow As DataRow = Nothing
        Dim CardAccount As DateTime = DateTime.MinValue
        ' Per-day counters used to build FITIDs for rows that have no reference of their own.
        Dim uniqueNumber As New Dictionary(Of String, Integer)
        Using fdlg As New OpenFileDialog With {.Title = "Select Natwest Credit Card File", .Filter = "Natwest Credit Card File (*.xls,*.xlsx)|*.xls;*.xlsx"}
            With fdlg
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' The caller's tables are emptied before loading, so an import replaces
                    ' earlier data rather than adding to it.
                    transactionsTable.Rows.Clear()
                    accounts.Clear()
                    ' New rows take these defaults, because no sheet column is read into Account
                    ' or Currency.
                    transactionsTable.Columns("Account").DefaultValue = "0123456789"
                    transactionsTable.Columns("Currency").DefaultValue = currency
                    If .FileName.ToLowerInvariant.EndsWith("xls") OrElse .FileName.ToLowerInvariant.EndsWith("xlsx") Then
                        Dim connect As OleDbConnection = GetConnection(.FileName)
                        Dim worksheet1 As New DataTable
                        If IsNothing(connect) Then
                            MessageBox.Show("Cannot load Excel file without either:" & vbCrLf & "1. Excel being installed." & vbCrLf & "OR:" & vbCrLf & "2. Access DB Engine driver installed." & vbCrLf & vbCrLf & "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                            Return Nothing
                        Else
                            Try
                                connect.Open()
                                Dim schemaTable As DataTable = connect.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                                ' Only the first table in the schema list is read, and its name
                                ' comes from the schema.
                                Using oleAdap As New OleDbDataAdapter("SELECT * FROM [" & schemaTable.Rows(0)("TABLE_NAME") & "]", connect)
                                    oleAdap.Fill(worksheet1)
                                End Using
                                connect.Close()
                            Catch ex As Exception
                                MessageBox.Show("Error connecting to Excel file." & vbCrLf & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return Nothing
                            Finally
                                ' Also runs when the Catch returns, so the connection is released
                                ' on failure too.
                                connect.Dispose()
                            End Try
                            ' Suffix counter for FITID clashes, shared across the whole file
                            ' rather than reset per day.
                            Dim uniqueAccount As Integer = 1
                            For Each r As DataRow In worksheet1.Rows
                                ' Only rows whose first cell reads as a date are transactions;
                                ' title, header and blank rows fail this test and are skipped.
                                If IsDate(r(0)) Then
                                    Try
                                        nRw = transactionsTable.NewRow
                                        nRw("Date") = r(0)
                                        ' Column 1 is used as the value date when it holds a date;
                                        ' otherwise the posting date is repeated.
                                        If transactionsTable.Columns.Contains("valueDate") Then nRw("valueDate") = r(If(IsDate(r(1)), 1, 0))
                                        ' Column 5 holds money out and column 6 money in: "12.50"
                                        ' in column 5 gives -12.5, while an empty column 5 with
                                        ' "30" in column 6 gives 30. NumberStyles.Any accepts
                                        ' currency symbols and thousands separators.
                                        nRw("Amount") = Double.Parse(r(If(IsDBNull(r(5)), 6, 5)), Globalization.NumberStyles.Any) * If(IsDBNull(r(5)), 1, -1)
                                        ' A zero amount is labelled DEBIT.
                                        nRw("TRNTYPE") = If(CDec(nRw("Amount")) > 0, "CREDIT", "DEBIT")
                                        nRw("Memo") = r(3)
                                        If CDec(nRw("Amount")) < 0 Then
                                            ' A payee is set only for outgoing amounts: the text
                                            ' before the first "*" in the description, trimmed and
                                            ' cut to 32 characters.
                                            nRw("Payee") = limit_32.Match(If(r(3).contains("*"c), r(3).ToString.Split("*"c).First.Trim, r(3)))
                                            If Not names.Contains(nRw("Payee")) Then
                                                Dim pRw As DataRow = namesTable.NewRow
                                                pRw("NAME") = nRw("Payee")
                                                namesTable.Rows.Add(pRw)
                                            End If
                                        End If
                                        ' Column 2 is the reference. Without one, an ID is built
                                        ' as FITID plus the yyyyMMdd date plus a three-digit count
                                        ' for that day, so the third such row on one day ends in
                                        ' 003.
                                        If IsDBNull(r(2)) Then
                                            Dim fitid As String = CDate(nRw("Date")).ToString("yyyyMMdd")
                                            If uniqueNumber.ContainsKey(fitid) Then
                                                uniqueNumber(fitid) += 1
                                            Else
                                                uniqueNumber.Add(fitid, 1)
                                            End If
                                            nRw("FITID") = String.Format("FITID{0}{1:D3}", fitid, uniqueNumber(fitid))
                                        Else
                                            nRw("FITID") = r(2)
                                        End If
                                        transactionsTable.Rows.Add(nRw)
                                    Catch ex As Exception
                                        ' A failure mentioning FITID, such as a duplicate ID, is
                                        ' retried once with cb set and a _NNN suffix. Other
                                        ' failures, and a second failure, drop the row silently.
                                        If ex.Message.Contains("FITID") Then
                                            nRw("cb") = True
                                            nRw("FITID") = String.Format("{0}_{1:D3}", nRw("FITID"), uniqueAccount)
                                            uniqueAccount += 1
                                            Try
                                                transactionsTable.Rows.Add(nRw)
                                            Catch ex1 As Exception
                                            End Try
                                        End If
                                    End Try
                                End If
                            Next
                        End If
                    End If
                Else
                    Return Nothing
                End If
            End With
        End Using
        ' The summary is built only if at least one row was imported.
        If transactionsTable.Rows.Count > 0 Then
            progressBar.Text = "Ready ... "
            transactionsTable.DefaultView.Sort = "Date, FITID ASC"
            ' Adds one account row per distinct Account value, with the sum of its amounts as
            ' balance; with the default set above, every row shares one account. The ItemArray
            ' order must match the accounts table's column order.
            For Each acct In (From x In transactionsTable.Rows Where Not IsDBNull(DirectCast(x, DataRow)("Account")) Select CStr(DirectCast(x, DataRow)("Account"))).ToArray.Distinct.ToArray
                Dim total As Decimal = (From x In transactionsTable.Rows Where CStr(DirectCast(x, DataRow)("Account")).Equals(acct) Select CDec(DirectCast(x, DataRow)("Amount"))).Sum
                aRow = accounts.NewRow
                aRow.ItemArray = {acct, acct, "Credit Card", currency, total}
                accounts.Rows.Add(aRow)
            Next
            ' Sorted dates give the statement's first and last day for startDate and endDate.
            Dim dates As List(Of Date) = (From x In transactionsTable.Rows Where Not IsDBNull(DirectCast(x, DataRow)("Date")) Select CDate(DirectCast(x, DataRow)("Date"))).OrderBy(Function(q) q).ToList
            Dim currencies As List(Of String) = (From x In transactionsTable.Rows Where Not IsDBNull(DirectCast(x, DataRow)("Currency")) Select CStr(DirectCast(x, DataRow)("Currency"))).ToArray.Distinct.ToList
            ' If every row carries one currency that differs from the one passed in, that currency
            ' becomes the primary one.
            If currencies.Count = 1 AndAlso Not currencies.First.Equals(currency) Then
                currency = currencies.First
            End If
            GC.WaitForPendingFinalizers()
            GC.Collect()
            ' multiCurrency is true when the rows' currencies, together with the primary one,
            ' number more than one.
            Return New Dictionary(Of String, Object) From {{"startDate", dates.First}, {"endDate", dates.Last}, {"rates", Nothing}, {"acType", "CC"}, {"priCur", currency}, {"multiCurrency", currencies.Union(New String() {currency}).Distinct.Count > 1}, {"accountNumber", Nothing}}
        End If
        Return Nothing
    End Function

    Public Function GetButton(args As System.Collections.Generic.Dictionary(Of String, Object)) As System.Windows.Forms.ToolStripButton Implements IBasicInterface.GetButton
        ' Tag carries the caller's version string, and the lookup throws if args has no "version"
        ' key. The fixed 140 by 35 size holds because AutoSize is off.
        Return New ToolStripButton With {.Text = "NW CC (OCR)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Drawing.Size(140, 35), .AutoSize = False, .ForeColor = Drawing.Color.Transparent, .AutoToolTip = False}
    End Function

End Class
