' Reads a bank export chosen by the user, either an Excel sheet or a tab-separated text file, into
' the caller's transactions table, and then builds one accounts row per account it found.
' GetConnection picks an installed OLE DB provider for the Excel path, and the text path uses
' TextFieldParser. Both paths split the description column into Reference, Payee and Memo in the
' same way, number each transaction per date to make FITID, and keep the last balance seen per
' account in the shared balances dictionary. LoadFile returns a dictionary with the date range,
' the account settings and the balances, or Nothing on cancel, failure or an empty result.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO

Public Class ABN_Amro_NL
    Implements IBasicInterface

    Public ownDialog As Boolean = True

    ''' <summary>
    ''' Builds a text-only button with a fixed 140 by 35 size, and stores the caller's "version"
    ''' argument as a string in its Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Dim tsbPlugin As New ToolStripButton
        With tsbPlugin
            .Text = "ABN Amro (NL)"
            .DisplayStyle = ToolStripItemDisplayStyle.Text
            .Tag = CStr(args.Item("version"))
            .Size = New Drawing.Size(140, 35)
            .AutoSize = False
            .ForeColor = Drawing.Color.Transparent
            .AutoToolTip = False
        End With
        Return tsbPlugin
    End Function

    ''' <summary>
    ''' Lists the installed OLE DB providers and returns a connection for the first match in this
    ''' order: ACE 12.0, then any other ACE provider, then Jet 4.0 (only for .xls files). If none
    ''' matches, or listing the providers raises an OleDbException, it returns Nothing, and LoadFile
    ''' treats that as a missing driver.
    ''' </summary>
    Private Function GetConnection(filePath As String) As System.Data.OleDb.OleDbConnection
        Try
            Dim fileInfo As New IO.FileInfo(filePath)
            ' Column 0 of each enumerator row holds the provider name, so providers ends up as a
            ' plain list of names to search.
            Dim providers = (New OleDb.OleDbEnumerator).GetElements.Rows.Cast(Of Object)().Select(Function(x) CStr(DirectCast(x, DataRow)(0))).ToList
            If providers.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;""")
            Else
                If Not IsNothing(providers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault) Then
                    Return New System.Data.OleDb.OleDbConnection("Provider=" & providers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim & ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
                Else
                    If fileInfo.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) AndAlso providers.Contains("Microsoft.Jet.OLEDB.4.0") Then
                        Return New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")
                    Else
                        Return Nothing
                    End If
                End If
            End If
        Catch ex As OleDb.OleDbException
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Clears both tables and fills them from the chosen file. It records one entry in errors per
    ''' distinct exception message, so a bad line or row is skipped without stopping the load.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile

        Dim transactionsTable As DataTable = DirectCast(args.Item("table"), DataTable)
        Dim filePath As String = CStr(args.Item("filePath"))
        Dim currency As String = CStr(args.Item("currency"))
        Dim accountsTable As DataTable = CType(args.Item("accounts"), DataTable)
        ' Not read during parsing and passed back unchanged as "accountNumber".
        Dim AcNo As String = args.Item("defAccount")
        Dim progress As ToolStripStatusLabel = DirectCast(args("progress"), ToolStripStatusLabel)
        Dim balances As Dictionary(Of String, Double) = DirectCast(args("balances"), Dictionary(Of String, Double))
        ' Counts how many transactions have been seen on each date, so that FITIDs are unique
        ' within one file.
        Dim runningIds As New Dictionary(Of Date, Integer)
        Dim dataRow As DataRow = Nothing
        Dim parsedText As String() = Nothing
        Dim transDate As Date = Nothing
        Dim errors As New Dictionary(Of String, Integer)
        Dim dates As New List(Of Date)

        ' The filePath argument is replaced by the dialog's choice. If the user cancels, the
        ' method skips straight to the final Return Nothing.
        Using dialog As New OpenFileDialog With {
                .Title = "Select ABN Amro (NL) file",
                .Filter = "XLS / TAB Files (*.xls, *.tab)|*.xls;*.tab;"
            }


            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                filePath = dialog.FileName

                'do the import
                Dim cultureInfo As New Globalization.CultureInfo("nl-NL")

                ' Both tables are emptied before any parsing, so their earlier contents are lost
                ' even when the load later fails.
                transactionsTable.Rows.Clear()
                accountsTable.Rows.Clear()
                'first we load the file in different ways depending upon the extension (slightly different formats on different online banking)
                'Excel first
                If filePath.ToLower.EndsWith(".xls") Then
                    Dim connection As OleDb.OleDbConnection = GetConnection(filePath)
                    Dim table As New DataTable
                    ' No usable provider means the file cannot be opened at all, so the method
                    ' stops before any rows are read.
                    If IsNothing(connection) Then
                        MessageBox.Show("Cannot load Excel file without either:
1. Excel being installed.
OR:
2. Access DB Engine driver installed.

Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                        Return Nothing
                    Else
                        Try
                            connection.Open()
                            ' Only the first table the provider lists is read. Any other sheets in
                            ' the workbook are ignored.
                            Dim fileTable = connection.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                            Using adapter As New OleDb.OleDbDataAdapter("SELECT * FROM [" & fileTable.Rows(0)("TABLE_NAME") & "]", connection)
                                adapter.Fill(table)
                            End Using
                            connection.Close()
                        Catch ex As Exception
                            MessageBox.Show("Error connecting to Excel file." & vbNewLine & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return Nothing
                        Finally
                            ' Runs after both the normal path and the error Return, so the
                            ' connection is released either way.
                            connection.Dispose()
                        End Try

                        For Each tRow As DataRow In table.Rows
                            ' Rows with fewer than six cells or an empty first cell (the account)
                            ' are skipped without being counted as errors. This drops blank and
                            ' short lines.
                            If tRow.ItemArray.Length >= 6 AndAlso Not IsDBNull(tRow(0)) Then
                                ' The date cell is tried as a compact year-month-day string with
                                ' one- or two-digit month and day. If its text holds a dot, only
                                ' the part before the first dot is tried again. Rows whose date
                                ' fails both tries are skipped silently, which filters out header
                                ' rows.
                                If Date.TryParseExact(CStr(tRow(2)), {"yyyyMd", "yyyyMdd", "yyyyMMdd"}, Nothing, Globalization.DateTimeStyles.None, transDate) OrElse (tRow(2).contains(".") AndAlso Date.TryParseExact(tRow(2).split(".").first, {"yyyyMd", "yyyyMdd", "yyyyMMdd"}, Nothing, Globalization.DateTimeStyles.None, transDate)) Then
                                    dataRow = transactionsTable.NewRow
                                    Try
                                        dataRow = transactionsTable.NewRow
                                        dataRow.Item("Date") = transDate
                                        dataRow.Item("Currency") = tRow(1)
                                        dataRow.Item("Amount") = tRow(6)
                                        ' The sign of the amount decides the type: a positive
                                        ' amount gives CREDIT, while zero or negative gives DEBIT.
                                        dataRow.Item("TRNTYPE") = If(CDbl(dataRow("Amount")) > 0, "CREDIT", "DEBIT")
                                        ' Example: "abc Naam: Shop Omschrijving: Inv 7". Reference
                                        ' first gets "Omschrijving: Inv 7". Payee becomes "Shop
                                        ' Omschrijving: Inv 7" and then "Shop" once that Reference
                                        ' text is removed. Only after that does Reference lose its
                                        ' label and become "Inv 7". Memo is "abc". Swapping the
                                        ' two Replace steps would leave the description inside
                                        ' Payee.
                                        If tRow.ItemArray.Length > 7 AndAlso Not IsDBNull(tRow(7)) AndAlso tRow(7).Trim.Contains("Naam:") Then
                                            If tRow(7).Contains("Omschrijving:") Then
                                                dataRow.Item("Reference") = tRow(7).Substring(tRow(7).IndexOf("Omschrijving:")).Trim
                                            End If
                                            ' Splitting on tab and taking the last piece keeps
                                            ' only the text after the last tab inside the cell.
                                            dataRow.Item("Payee") = tRow(7).Substring(tRow(7).IndexOf("Naam:")).Replace("Naam:", "").Trim.ToString.Split(vbTab).Last.Trim
                                            If Not IsDBNull(dataRow.Item("Reference")) Then
                                                dataRow.Item("Payee") = CStr(dataRow.Item("Payee")).Replace(dataRow.Item("Reference"), "").Trim
                                                dataRow.Item("Reference") = CStr(dataRow.Item("Reference")).Replace("Omschrijving:", "").Trim
                                            End If
                                            dataRow.Item("Memo") = tRow(7).Substring(0, tRow(7).IndexOf("Naam:")).Trim
                                        ElseIf tRow.ItemArray.Length > 7 AndAlso Not IsDBNull(tRow(7)) AndAlso tRow(7).Contains("NR:") Then
                                            dataRow.Item("Reference") = tRow(7).Substring(tRow(7).IndexOf("NR:")).ToString.Split(" ").First.Trim
                                            Dim temp As String = tRow(7).Substring(tRow(7).IndexOf("NR:")).Replace(CStr(dataRow.Item("Reference")), "").Trim
                                            dataRow.Item("Payee") = temp.Substring(temp.IndexOf(" ")).Split(",").First.Trim
                                            dataRow.Item("Memo") = tRow(7).Replace(CStr(dataRow.Item("Payee")), "").Replace(CStr(dataRow.Item("Reference")), "").Trim
                                            If Not IsDBNull(dataRow.Item("Reference")) Then
                                                dataRow.Item("Reference") = CStr(dataRow.Item("Reference")).Replace("NR:", "")
                                            End If
                                        Else
                                            If tRow.ItemArray.Length > 7 AndAlso Not IsDBNull(tRow(7)) Then dataRow.Item("Memo") = tRow(7).Trim
                                        End If

                                        If runningIds.ContainsKey(transDate) Then
                                            runningIds(transDate) += 1
                                        Else
                                            runningIds.Add(transDate, 1)
                                        End If
                                        ' The counter is padded to three digits. For example, the
                                        ' third transaction on a date gets "FITID", that date's
                                        ' yyyyMMdd digits, then "003".
                                        dataRow.Item("FITID") = "FITID" & Format(transDate, "yyyyMMdd") & runningIds(transDate).ToString("D3")

                                        dataRow.Item("Account") = tRow(0)

                                        transactionsTable.Rows.Add(dataRow)

                                        If Not dates.Contains(transDate) Then dates.Add(transDate)

                                        ' Each row overwrites the account's balance from column 5,
                                        ' so the balance kept is the one on the last row read for
                                        ' that account.
                                        If balances.ContainsKey(tRow(0)) Then
                                            balances(tRow(0)) = CDbl(tRow(5))
                                        Else
                                            balances.Add(tRow(0), CDbl(tRow(5)))
                                        End If


                                    Catch ex As Exception
                                        ' Any failure while building a row drops that row and is
                                        ' counted for the error report.
                                        If errors.ContainsKey(ex.Message) Then
                                            errors(ex.Message) += 1
                                        Else
                                            errors.Add(ex.Message, 1)
                                        End If
                                        Continue For
                                    End Try
                                End If
                            End If
                        Next
                    End If
                Else
                    'start with the first file type found
                    Using textParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = New String() {vbTab}}
                        'loop through what there is
                        Do Until textParser.EndOfData
                            ' Fields are split on tabs, with quoted fields kept whole. Each line
                            ' is one transaction candidate.
                            parsedText = textParser.ReadFields()
                            ' Lines with fewer than three fields, or with a third field that is
                            ' not a compact date, are skipped without being counted as errors.
                            ' This passes over headers and blank lines.
                            If parsedText IsNot Nothing AndAlso parsedText.Length > 2 AndAlso Not String.IsNullOrEmpty(parsedText(2).Trim) AndAlso Date.TryParseExact(parsedText(2).Trim, {"yyyyMd", "yyyyMdd", "yyyyMMdd"}, Nothing, Globalization.DateTimeStyles.None, transDate) Then
                                Try
                                    dataRow = transactionsTable.NewRow
                                    dataRow.Item("Date") = transDate
                                    dataRow.Item("Currency") = parsedText(1).Trim
                                    ' The amount is read with Dutch number rules, so "-12,50"
                                    ' becomes -12.5. It is then stored as text with two decimals
                                    ' in the current culture's format.
                                    dataRow.Item("Amount") = Double.Parse(parsedText(6).Trim, cultureInfo).ToString("n2")
                                    dataRow.Item("TRNTYPE") = If(CDbl(dataRow("Amount")) > 0, "CREDIT", "DEBIT")
                                    If parsedText(7).Trim.Contains("Naam:") Then
                                        If parsedText(7).Contains("Omschrijving:") Then
                                            dataRow.Item("Reference") = parsedText(7).Substring(parsedText(7).IndexOf("Omschrijving:")).Trim
                                        End If
                                        dataRow.Item("Payee") = parsedText(7).Substring(parsedText(7).IndexOf("Naam:")).Replace("Naam:", "").Trim.Split(vbTab).Last.Trim
                                        If Not IsDBNull(dataRow.Item("Reference")) Then
                                            dataRow.Item("Payee") = CStr(dataRow.Item("Payee")).Replace(dataRow.Item("Reference"), "").Trim
                                            dataRow.Item("Reference") = CStr(dataRow.Item("Reference")).Replace("Omschrijving:", "").Trim
                                        End If
                                        dataRow.Item("Memo") = parsedText(7).Substring(0, parsedText(7).IndexOf("Naam:")).Trim
                                    ElseIf parsedText(7).Contains("NR:") Then
                                        parsedText(7).Trim.IndexOf("NR:")
                                        dataRow.Item("Reference") = parsedText(7).Substring(parsedText(7).IndexOf("NR:")).Split(" ").First.Trim
                                        Dim temp As String = parsedText(7).Substring(parsedText(7).IndexOf("NR:")).Replace(dataRow.Item("Reference"), "").Trim
                                        dataRow.Item("Payee") = temp.Substring(temp.IndexOf(" ")).Split(",").First.Trim
                                        dataRow.Item("Memo") = parsedText(7).Replace(dataRow.Item("Payee"), "").Replace(dataRow.Item("Reference"), "").Trim
                                        If Not IsDBNull(dataRow.Item("Reference")) Then
                                            dataRow.Item("Reference") = CStr(dataRow.Item("Reference")).Replace("NR:", "")
                                        End If
                                    Else
                                        dataRow.Item("Memo") = parsedText(7).Trim
                                    End If

                                    ' Uses the same per-date numbering as the Excel path, so a
                                    ' file gives the same FITIDs whichever format it comes in.
                                    If runningIds.ContainsKey(transDate) Then
                                        runningIds(transDate) += 1
                                    Else
                                        runningIds.Add(transDate, 1)
                                    End If
                                    dataRow.Item("FITID") = "FITID" & Format(transDate, "yyyyMMdd") & runningIds(transDate).ToString("D3")

                                    dataRow.Item("Account") = parsedText(0).Trim

                                    transactionsTable.Rows.Add(dataRow)

                                    If Not dates.Contains(transDate) Then dates.Add(transDate)

                                    ' The tab layout takes the balance from column 5 and parses it
                                    ' with Dutch number rules. If that parse throws, the
                                    ' transaction row has already been added and is kept.
                                    If balances.ContainsKey(parsedText(0).Trim) Then
                                        balances(parsedText(0).Trim) = Convert.ToDouble(Decimal.Parse(parsedText(5).Trim, Globalization.NumberStyles.Any, cultureInfo))
                                    Else
                                        balances.Add(parsedText(0).Trim, Convert.ToDouble(Decimal.Parse(parsedText(5).Trim, Globalization.NumberStyles.Any, cultureInfo)))
                                    End If
                                Catch ex As Exception
                                    ' Any failure on a text line skips that line and is counted
                                    ' for the error report. If the failure comes after the row was
                                    ' added, the row stays in the table.
                                    If errors.ContainsKey(ex.Message) Then
                                        errors(ex.Message) += 1
                                    Else
                                        errors.Add(ex.Message, 1)
                                    End If
                                    Continue Do
                                End Try
                            End If
                        Loop
                    End Using
                End If

                ' Lines that could not be read are reported, whether or not others were loaded.
                If errors.Count > 0 Then
                    Dim message As New Text.StringBuilder
                    ' Each distinct message is listed once with its count; for example, a message
                    ' raised three times is shown followed by " (3)".
                    Array.ForEach(errors.Keys.ToArray, Sub(x) message.Append(x & " (" & errors(x) & ")" & vbNewLine))
                    MessageBox.Show(message.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    message.Length = 0
                End If

                ' Every added row also adds its date to dates, so passing this check means dates
                ' is not empty and its Min and Max below are defined.
                If transactionsTable.Rows.Count = 0 Then
                    progress.Text = "ERROR: File does not contain any transactions."
                    Return Nothing
                End If

                'post load processing
                'as these files only seem to have 1 account in, built into the file then we dont have to bother  the user with filling it in themselves as it is most likely that the account that they want to use is the only one in the file

                Try
                    ' The currency argument is overridden, so every account row gets EUR.
                    currency = "EUR"

                    ' Only the default view is sorted, by date and then FITID; the order of the
                    ' underlying Rows collection is unchanged.
                    transactionsTable.DefaultView.Sort = "Date, FITID ASC"

                    ' Builds one accounts row per distinct account number, holding the number
                    ' twice, a fixed account type, EUR and that account's last balance. The lookup
                    ' needs a balance to have been stored for every account that has a row.
                    For Each acNumber As String In (From w As DataRow In transactionsTable.Rows Select w.Item("Account")).ToList.Distinct

                        Dim dataRow1 As DataRow = accountsTable.NewRow
                        dataRow1.ItemArray = New Object() {acNumber, acNumber, "Current / Checking", currency, balances(acNumber)}
                        accountsTable.Rows.Add(dataRow1)

                    Next

                    ' The earliest and latest dates found are returned as startDate and endDate,
                    ' together with fixed "SA" and single-currency settings.
                    progress.Text = "Ready ..."

                    ' startDate and endDate are the earliest and latest dates found, whatever
                    ' the order of the file.
                    Return New Dictionary(Of String, Object) From {
                        {"startDate", dates.Min},
                        {"endDate", dates.Max},
                        {"acType", "SA"},
                        {"multiCurrency", False},
                        {"accountNumber", AcNo},
                        {"balances", balances}
                        }

                Catch ex As Exception
                    ' Any exception in the post-load block leaves the method to return Nothing
                    ' from its last line. The tables keep whatever rows were added before the
                    ' exception.
                    Exit Try
                End Try
            End If
        End Using
        Return Nothing
    End Function
End Class
