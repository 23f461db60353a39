' Imports a spreadsheet or HTML-table export through OLE DB into tables the caller supplies, and
' implements IBasicInterface. LoadFile asks GetConnection for a provider connection and reads the
' first table the provider lists. It turns each row whose second column holds a usable date into a
' transaction row, then adds one account row built from the default account. It returns a summary
' of the date range and currency, or Nothing when no connection exists, reading fails or no row
' qualifies. GetButton supplies the toolbar entry, whose Tag carries the version the caller passes
' in.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Public Class ServiceOne

    Implements IBasicInterface

    Private DebugFlag As Boolean = False
    Private DebugLogFolder As String

    ''' <summary>
    ''' Indexes args directly, so a missing key of table, filePath, currency, dateFormat, accounts,
    ''' defAccount, progress or payeeTable throws KeyNotFoundException before any work is done.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile

        Dim csvTable As DataTable = CType(args("table"), DataTable)

        Dim filePath As String = CType(args("filePath"), String)
        Dim currency As String = CType(args("currency"), String)
        Dim dateFormat As String = CType(args("dateFormat"), String)
        Dim accountsTable As DataTable = CType(args("accounts"), DataTable)
        Dim defaultAccount As String = CType(args("defAccount"), String)

        Dim progress As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel)

        Dim payeesList As DataTable = CType(args("payeeTable"), DataTable)

        If args.ContainsKey("fileMap") AndAlso Not IsNothing(args("fileMap")) Then
            Dim mapping As String() = CType(args("fileMap"), String).Split("^"c)
        End If

        Dim payees As IEnumerable(Of String) = From x As DataRow In payeesList.Rows Select CType(x.Item("NAME"), String)

        ' Stays zero and becomes the balance value of the account row added below.
        Dim now As Decimal = 0

        ' The candidates are the general, long and short patterns of both the current culture and
        ' the UI culture, with duplicates removed. They are used only when dateFormat is
        ' "Default".
        Dim possibleDateFormats As New List(Of String)
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(w As Char)
                                              possibleDateFormats.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList)
                                          End Sub)

        Array.ForEach({"g"c, "D"c, "d"c}, Sub(w As Char)
                                              possibleDateFormats.AddRange(CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList)
                                          End Sub)
        possibleDateFormats = possibleDateFormats.Distinct.ToList

        ' Both caller tables are emptied before the file is opened, so a failed load leaves them
        ' empty rather than holding a previous import.
        csvTable.Rows.Clear()
        accountsTable.Rows.Clear()

        Dim entityRegEx As New Regex(".{0,22}")

        Dim excelConnection As OleDbConnection = GetConnection(filePath)
        Dim excelTable As New DataTable

        If IsNothing(excelConnection) Then
            MessageBox.Show("Cannot load Excel file without either:" & vbCrLf &
                            "1. Excel being installed." & vbCrLf &
                            "OR:" & vbCrLf &
                            "2. Access DB Engine driver installed." & vbCrLf & vbCrLf &
                            "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                                "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions),
                                "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
            Return Nothing
        Else
            Try
                excelConnection.Open()
                ' The schema query is restricted to TABLE entries and only the first one is read;
                ' an empty result makes Rows(0) throw, which the Catch turns into a message and
                ' Nothing.
                Dim Tables As DataTable = excelConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                Using dataAdp As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM [" & CStr(Tables.Rows(0)("TABLE_NAME")) & "]", excelConnection)

                    dataAdp.Fill(excelTable)
                End Using
                excelConnection.Close()
            Catch ex As Exception
                MessageBox.Show("Error connecting to Excel file." & vbCrLf &
                                ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                excelConnection.Dispose()
                Return Nothing
            End Try
        End If

        Dim row As DataRow = Nothing

        Dim datum As Date = Nothing

        Dim dates As New Dictionary(Of Date, Integer)

        ' Columns 1 to 6 are read by index, so a sheet with fewer than seven columns yields no
        ' rows and LoadFile returns Nothing.
        If excelTable.Rows.Count > 0 AndAlso excelTable.Rows(0).ItemArray.Length >= 7 Then
            For Each sheetrow As DataRow In excelTable.Rows
                ' Any failed conversion inside a row drops only that row and the loop carries on.
                Try

                    ' A row qualifies if the provider already typed the cell as Date, or in
                    ' Default mode IsDate accepts it, or an exact parse succeeds against the
                    ' candidates or the single configured format. A header line whose cell holds
                    ' plain text fails all three and is skipped.
                    If TypeOf sheetrow.Item(1) Is Date OrElse (dateFormat = "Default" AndAlso IsDate(sheetrow.Item(1))) OrElse DateTime.TryParseExact(CType(sheetrow.Item(1), String), If(dateFormat = "Default", possibleDateFormats.ToArray, {dateFormat}), Nothing, DateTimeStyles.None, datum) Then

                        row = csvTable.NewRow
                        ' Columns 4 and 3 are joined only so their capital letters can be taken
                        ' for the memo. For example, "Direct Debit" with "Online" gives "DDO".
                        Dim desc As String = $"{CType(sheetrow.Item(4), String)}{CType(sheetrow.Item(3), String)}"

                        ' Repeats the first two checks of the date test so the original cell value
                        ' is kept, and the parsed datum is used only when the exact parse was the
                        ' test that passed.
                        row.Item("Date") = If(TypeOf sheetrow.Item(1) Is Date OrElse (dateFormat = "Default" AndAlso IsDate(sheetrow.Item(1))), sheetrow.Item(1), datum)
                        row.Item("Currency") = currency
                        row.Item("Account") = defaultAccount
                        ' Memo is the text after the last hyphen of column 2, then the capitals, a
                        ' space and column 5. For example, "REF-1234" with "DDO" and "Shop" gives
                        ' "1234DDO Shop".
                        row.Item("Memo") = String.Format("{0}{1} {2}", CType(sheetrow.Item(2), String).Split("-"c).Last, String.Concat(desc.Where(Function(x) Char.IsUpper(x))), CType(sheetrow.Item(5), String))
                        ' An empty amount cell becomes 0, and otherwise the trimmed text is
                        ' stored. A zero amount is typed DEBIT by the next line.
                        row.Item("Amount") = If(IsDBNull(sheetrow.Item(6)), 0, CType(sheetrow.Item(6), String).Trim)
                        row("TRNTYPE") = If(CDec(row.Item("Amount")) > 0, "CREDIT", "DEBIT")

                        ' Counts rows per Date value, time included, so each row on the same day
                        ' gets the next sequence number. The third such row ends in "003", and D3
                        ' widens past 999.
                        If dates.ContainsKey(CType(row.Item("Date"), Date)) Then
                            dates(CType(row.Item("Date"), Date)) += 1
                        Else
                            dates.Add(CType(row.Item("Date"), Date), 1)
                        End If
                        row("FITID") = "FITID" & CType(row.Item("Date"), Date).ToString("yyyyMMdd") & dates(CType(row.Item("Date"), Date)).ToString("D3")
                        csvTable.Rows.Add(row)


                    End If
                Catch ex As Exception

                End Try

            Next
        End If

        ' Reaching this point means at least one row was imported.
        If csvTable.Rows.Count > 0 Then
            progress.Text = "Ready ... "

            ' Only the default view is sorted; the rows in the table keep file order.
            csvTable.DefaultView.Sort = "Date, FITID ASC"

            Dim accountRow As DataRow = accountsTable.NewRow
            ' The five values must match the column order of the accounts table: two copies of the
            ' default account, the type, the currency and the zero balance.
            accountRow.ItemArray = {defaultAccount, defaultAccount, "Current / Checking", currency, now}
            accountsTable.Rows.Add(accountRow)


            ' Sorting the dates lets First and Last give the range; every imported row has a Date,
            ' so the list is not empty here.
            Dim earliestDate = (From x As DataRow In csvTable.Rows Where IsDBNull(x("Date")) = False Select CType(x("Date"), Date)).OrderBy(Function(q) q).ToList
            GC.WaitForPendingFinalizers()
            GC.Collect()
            Return New Dictionary(Of String, Object) From {{"startDate", earliestDate.First},
                                                    {"endDate", earliestDate.Last},
                                                    {"rates", Nothing},
                                                    {"acType", "CR"},
                                                    {"priCur", currency},
                                                    {"multiCurrency", False},
                                                    {"accountNumber", Nothing}}

        Else
            ' Nothing tells the caller no usable rows were found.
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' args must contain "version", which is stored in the button's Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton

        Return New ToolStripButton With {.Text = "ServiceOne (US)",
                                         .DisplayStyle = ToolStripItemDisplayStyle.Text,
                                        .Tag = CStr(args("version")), ' <-- Important! Sets the version of the assembly that will be saved.
                                        .Size = New Drawing.Size(140, 35), .AutoSize = False,
                                        .ForeColor = Drawing.Color.Transparent,
                                        .AutoToolTip = False}

    End Function


    ''' <summary>
    ''' Checks the raw text for "&lt;html" to choose the HTML Import mode. Providers are then tried
    ''' in order: exact ACE 12.0, any other ACE, exact Jet 4.0, any other Jet. It returns Nothing
    ''' when none is installed or enumeration throws.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection
        Dim isHTML As Boolean = False

        Try
            ' A read failure leaves isHTML False, so the file is still tried as a workbook.
            isHTML = File.ReadAllText(filePath).Contains("<html")
        Catch ex As Exception
            If DebugFlag Then
                File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL Error Reading raw file - {ex.Message} => {ex.StackTrace}{vbCrLf}")
            End If
        Finally

        End Try

        Try
            Dim fi As New FileInfo(filePath)
            Dim enumerator As New OleDbEnumerator
            ' The first column of the enumerator's rows holds the provider name.
            Dim providerNames As List(Of String) = (From x As DataRow In enumerator.GetElements.Rows Select CType(x(0), String)).ToList
            If providerNames.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties={1}{2}{3};",
                                                         filePath, """",
                                                         If(isHTML, "HTML Import;HDR=No;IMEX=1", "Excel 12.0;HDR=No"),
                                                         """"))
            ElseIf Not IsNothing(providerNames.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault) Then
                Dim reqProvider As String = providerNames.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Replace("Microsoft.ACE.OLEDB", String.Empty).Trim
                Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}{3}{4};",
                                                         providerNames.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim,
                                                         filePath, """",
                                                         If(isHTML, "HTML Import;HDR=No;IMEX=1", $"Excel {reqProvider};HDR=No"),
                                                         """"))
            ElseIf providerNames.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' Unlike the ACE branches, the Jet strings use HDR=YES, so the first sheet row
                ' becomes column names, and they have no HTML mode.
                Return New OleDbConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties={1}Excel 8.0;HDR=YES;IMEX=1{2}",
                                                         filePath,
                                                         """", """"))
            ElseIf Not IsNothing(providerNames.Where(Function(x) x.StartsWith("Microsoft.Jet.OLEDB")).Select(Function(x) x).FirstOrDefault) Then
                Dim reqProvider As String = providerNames.Where(Function(x) x.StartsWith("Microsoft.Jet.OLEDB")).Select(Function(x) x).FirstOrDefault.Replace("Microsoft.Jet.OLEDB", String.Empty).Trim
                Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}Excel 8.0;HDR=YES;IMEX=1{3}",
                                                         providerNames.Where(Function(x) x.StartsWith("Microsoft.Jet.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim,
                                                         filePath,
                                                         """", """"))
            Else
                Return Nothing
            End If

        Catch ex As Exception
            If DebugFlag Then
                File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL Error getting OleDbConnector - {ex.Message} => {ex.StackTrace}{vbCrLf}")
            End If
        End Try

        ' Reached only when the provider lookup threw.
        Return Nothing

    End Function

End Class
