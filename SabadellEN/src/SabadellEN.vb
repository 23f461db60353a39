' Imports a bank statement spreadsheet into a caller-supplied transaction table and reports its
' date range and currency. LoadFile opens the first worksheet through an OLE DB connection built
' by GetConnection, then walks the sheet rows in order: label rows set the running account and
' currency, and rows with a usable date become transactions with a credit/debit type and a per-day
' FITID. Account and currency values apply only to transactions read after them, so row order
' matters. When rows were loaded it adds one account row and returns a summary dictionary,
' otherwise Nothing. GetButton supplies the toolbar button shown for this importer.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Data

Public Class SabadellEN
    Implements IBasicInterface

    ''' <summary>
    ''' Fills args("table") and args("accounts") in place and returns startDate, endDate and
    ''' currency details. It returns Nothing when the file cannot be opened, its extension is not
    ''' .xls or .xlsx, or no transaction row survives parsing.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim returns As Dictionary(Of String, Object)
        Dim table As DataTable = args("table") 'Pass the reference here to the destination table.
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim dateFormat As String = args("dateFormat")
        Dim accounts As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim payeeTable As DataTable = args("payeeTable")
        Dim map As String() = Nothing

        ' fileMap is optional; when present it is split on the caret character.
        If args.ContainsKey("fileMap") AndAlso Not IsNothing(args("fileMap")) Then
            map = CType(args("fileMap"), String).Split("^")
        End If

        'THIS ARE ALL YOUR PAYEES. yOU MUST AMTACH THESE BY FULL SELECT TEXT MATCH ONLY.
        Dim determinePayee As IEnumerable(Of String) = From x In payeeTable.Rows
              Select CStr(DirectCast(x, DataRow).Item("NAME"))
        Dim tmpAmount As Decimal = 0.0
        Dim formats As New List(Of String)
        ' Collects the general, long and short date patterns of the current culture, then those of
        ' the UI culture, for the "Default" date format.
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(w) formats.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList))
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(w) formats.AddRange(CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList))

        ' Both cultures are often the same, so duplicates are removed before the list is tried.
        formats = formats.Distinct.ToList

        ' Both tables are cleared first, so each load replaces earlier content instead of
        ' appending to it.
        table.Rows.Clear()
        accounts.Rows.Clear()

        If filePath.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then

            ' Matches at most the first 22 characters, so an account value of 30 characters after
            ' space removal keeps only its first 22.
            Dim noNumbers As New Regex(".{0,22}")

            Dim cnnXLS As OleDbConnection = GetConnection(filePath)

            Dim dataXLS As New DataTable
            ' GetConnection returns Nothing when no ACE or Jet provider is registered or provider
            ' enumeration fails.
            If IsNothing(cnnXLS) Then
                MessageBox.Show("Cannot load Excel file without either:" & vbNewLine &
                                "1. Excel being installed." & vbNewLine &
                                "OR:" & vbNewLine &
                                "2. Access DB Engine driver installed." & vbNewLine & vbNewLine &
                                "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                                "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0,
                                "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                                "Access DB Engine Redistributables")
                Return Nothing
            End If
            Try
                cnnXLS.Open()


                ' Only the first table listed in the schema is read; any other sheets are ignored.
                Dim schemaTable As DataTable = cnnXLS.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})


                ' HDR=No on the ACE connections keeps the first sheet row as data, so the code
                ' below addresses cells by index rather than by header name.
                Using oleDA As New OleDbDataAdapter("SELECT * FROM [" & schemaTable.Rows(0)("TABLE_NAME") & "]", cnnXLS)
                    oleDA.Fill(dataXLS)
                End Using
                cnnXLS.Close()
            Catch e As Exception
                MessageBox.Show("Error connecting to Excel file." & vbNewLine & e.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            Finally
                ' Runs on both the success and error paths, so the connection is released even
                ' when Fill throws.
                cnnXLS.Dispose()
            End Try

            Dim dataRow As DataRow = Nothing
            ' Holds the last date parsed from column 0 and carries it to later rows whose column 2
            ' is not a date.
            Dim dCurrentDate As DateTime = Nothing
            ' Counts transactions per day so each row on the same date gets the next sequence
            ' number for its FITID.
            Dim dictDateCounter As New Dictionary(Of Date, Integer)
            For Each row As DataRow In dataXLS.Rows
                Try
                    ' Label rows carry the account in column 1; spaces are removed before the
                    ' length cut above.
                    If Not IsNothing(row(0)) AndAlso {"Compte:", "Account:"}.Contains(CType(row(0), String).Trim) Then
                        defAccount = noNumbers.Match(row(1).ToString.Trim.Replace(" ", String.Empty)).Value
                    End If

                    If Not IsNothing(row(0)) AndAlso {"Devise:", "Currency:"}.Contains(CType(row(0), String).Trim) Then
                        currency = row(1).ToString.Trim
                    End If

                    ' A row is kept when column 2 is a date or column 0 parses with the chosen
                    ' format(s); every other row, such as a heading or blank, is skipped.
                    If Not IsDate(row(2)) Then
                        ' A dateFormat of "Default" tries every gathered culture pattern; any
                        ' other value is used as the single exact pattern, with the current
                        ' culture and no style flags.
                        If Not DateTime.TryParseExact(CType(row(0), String), If(dateFormat = "Default", formats.ToArray, {dateFormat}), Nothing, Nothing, dCurrentDate) Then
                            Continue For
                        End If
                    End If

                    dataRow = table.NewRow
                    '"Date","Currency","Account","Transaction","Memo","Amount","Reference"
                    dataRow("Date") = If(IsDate(row(2)), row(2), dCurrentDate)
                    dataRow("Currency") = currency
                    dataRow("Account") = defAccount
                    ' DBNull cells become Nothing instead of throwing on the String conversion.
                    dataRow("Memo") = If(IsDBNull(row(1)), Nothing, CType(row(1), String).Trim)
                    dataRow("Amount") = If(IsDBNull(row(3)), Nothing, CType(row(3), String).Trim)
                    ' Columns 5 and 6 are joined with one space; a missing or null one counts as
                    ' empty, so "ABC" in column 5 with nothing in column 6 yields "ABC ".
                    dataRow("Reference") = String.Join(" ", {If(row.ItemArray.Count > 5 AndAlso Not IsDBNull(row(5)), CType(row(5), String), Nothing),
                                                              If(row.ItemArray.Count > 6 AndAlso Not IsDBNull(row(6)), CType(row(6), String), Nothing)})

                    ' If Amount is empty or not numeric, CDec throws and the empty Catch drops the
                    ' row before it is added. Zero counts as DEBIT, and -12.50 gives DEBIT.
                    dataRow("TRNTYPE") = If(CDec(dataRow("Amount")) > 0, "CREDIT", "DEBIT")

                    If dictDateCounter.ContainsKey(dataRow("Date")) Then
                        dictDateCounter.Item(dataRow("Date")) = dictDateCounter.Item(dataRow("Date")) + 1
                    Else
                        dictDateCounter.Add(dataRow("Date"), 1)
                    End If

                    ' The third transaction on a day gets "FITID" plus that day as yyyyMMdd plus
                    ' "003"; D3 pads the count to three digits, and the count restarts for each
                    ' date.
                    dataRow("FITID") = "FITID" & CType(dataRow("Date"), Date).ToString("yyyyMMdd") & dictDateCounter.Item(dataRow("Date")).ToString("D3")
                    table.Rows.Add(dataRow)
                Catch ex As Exception

                End Try

            Next
        Else
            ' Any other extension lands here and the method returns Nothing.
            MessageBox.Show("FIle format not supported.", "This script only supports *.xls and / or *.xlsx files", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        If table.Rows.Count > 0 Then
            progress.Text = "Ready ... "

            ' Sorts only the default view by Date then FITID, which keeps the in-sheet order
            ' within a day; the row collection order is unchanged.
            table.DefaultView.Sort = "Date, FITID ASC"

            Dim account As DataRow = accounts.NewRow
            ' The account number also serves as the account name; the balance is always 0 here
            ' because tmpAmount is never changed.
            account.ItemArray() = {defAccount, defAccount, "Current / Checking", currency, tmpAmount}
            accounts.Rows.Add(account)

            ' Ordered ascending, so First and Last below give the earliest and latest transaction
            ' dates; the list is not empty because at least one row was added.
            Dim rangeDates As List(Of DateTime) = (From x In table.Rows
                                                   Where Not IsDBNull(DirectCast(x, DataRow).Item("Date"))
                                                   Select q = CType(DirectCast(x, DataRow).Item("Date"), DateTime)
                                                   Order By q).ToList
            GC.WaitForPendingFinalizers()
            GC.Collect()
            ' Rates and accountNumber are left as Nothing, and the account is reported as
            ' single-currency with the last currency read from the sheet.
            returns = New Dictionary(Of String, Object) From {{"startDate", rangeDates.First},
                                                              {"endDate", rangeDates.Last},
                                                              {"rates", Nothing},
                                                              {"acType", "CR"},
                                                              {"priCur", currency},
                                                              {"multiCurrency", False},
                                                              {"accountNumber", Nothing}}
        Else
            returns = Nothing
        End If
        Return returns
    End Function
    ''' <summary>
    ''' The button's Tag carries args("version"), and the fixed 140x35 size applies because AutoSize
    ''' is off.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {
            .Text = "Sabadell (JK)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CType(args("version"), String),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False
        }
    End Function

    ''' <summary>
    ''' Chooses a provider in this order: exact ACE 12.0, any other ACE, exact Jet 4.0, any other
    ''' Jet; otherwise Nothing.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection

        Dim html As Boolean = False

        Try
            ' A file saved as HTML contains "<html" in its text and needs the "HTML Import"
            ' property; if reading fails, the file is treated as a normal workbook.
            html = System.IO.File.ReadAllText(filePath).Contains("<html")
        Catch ex As Exception

        Finally

        End Try

        Try
            Dim f As New FileInfo(filePath)
            ' Create a new instance of the OleDbEnumerator class.
            Dim myOleDbEnumerator As New OleDbEnumerator

            ' Use the GetElements() method to retrieve a DataTable containing
            ' selected field values. Convert the DataTable to a List(Of String) for ease of use.
            Dim lstSourcesRDS As List(Of String) = (From x In myOleDbEnumerator.GetElements().Rows
                                                    Select CStr(DirectCast(x, DataRow).Item(0))).ToList

            If lstSourcesRDS.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties={1}{2}{3};",
                                                         filePath,
                                                         """",
                                                          If(html,
                                                             "HTML Import;HDR=No;IMEX=1",
                                                             "Excel 12.0;HDR=No"),
                                                         """"))
            ElseIf Not IsNothing((From x In lstSourcesRDS
                                  Where x.StartsWith("Microsoft.ACE.OLEDB")
                                  Select x).FirstOrDefault) Then


                ' The version part of the provider name, after the ACE prefix is removed, builds
                ' the "Excel {version}" extended property.
                Dim strVersion As String = (From y In lstSourcesRDS
                                            Where y.StartsWith("Microsoft.ACE.OLEDB")
                                            Select y).FirstOrDefault.Replace("Microsoft.ACE.OLEDB", String.Empty).Trim


                Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}{3}{4};",
                                                         (From y In lstSourcesRDS
                                                          Where y.StartsWith("Microsoft.ACE.OLEDB")
                                                          Select y).FirstOrDefault.Trim,
                                                         filePath,
                                                         """",
                                                         If(html,
                                                            "HTML Import;HDR=No;IMEX=1",
                                                            String.Format("Excel {0};HDR=No", strVersion)),
                                                         """"))
            ElseIf lstSourcesRDS.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' Jet connections use HDR=YES, so the first sheet row becomes column names instead
                ' of data, and IMEX=1 for mixed-type columns.
                Return New OleDbConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties={1}Excel 8.0;HDR=YES;IMEX=1{2}",
                                                         filePath,
                                                         """",
                                                         """"))
            ElseIf Not IsNothing((From x In lstSourcesRDS
                                  Where x.StartsWith("Microsoft.Jet.OLEDB")
                                  Select x).FirstOrDefault) Then


                Dim strVersion As String = (From y In lstSourcesRDS
                                            Where y.StartsWith("Microsoft.Jet.OLEDB")
                                            Select y).FirstOrDefault.Replace("Microsoft.Jet.OLEDB", String.Empty).Trim


                Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}Excel 8.0;HDR=YES;IMEX=1{3}",
                                                         (From y In lstSourcesRDS
                                                          Where y.StartsWith("Microsoft.Jet.OLEDB")
                                                          Select y).FirstOrDefault.Trim,
                                                         filePath,
                                                         """",
                                                         """"))
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any failure while listing providers or building the string returns Nothing, which
            ' LoadFile reports as a missing Excel driver.
            Return Nothing
        End Try
    End Function
End Class
