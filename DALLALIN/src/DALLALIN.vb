Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports System.Globalization

Public Class DALLALIN
    Implements IBasicInterface

    'Required function.
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Dim import As New ToolStripButton With {
            .Text = "DALTAZA (CAD)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args("version")),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = System.Drawing.Color.Transparent,
            .AutoToolTip = False
            }

        Return import
    End Function

    'Required function
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim table = CType(args("table"), DataTable)
        Dim filePath = CType(args("filePath"), String)
        Dim priCur = CType(args("currency"), String)
        Dim accountsTbl = CType(args("accounts"), DataTable)
        Dim defAccount = CType(args("defAccount"), String)

        ' Every args key read here must exist, or a KeyNotFoundException is thrown before any
        ' parsing.
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim balances = CType(args("balances"), Dictionary(Of String, Double))

        Dim columns = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Memo", 1}, {"Debit", 2}, {"Credit", 3}, {"Balance", 4}}

        Dim fitIDDict As New Dictionary(Of Date, Integer)

        Dim acType As String = "Current / Checking"

        Dim errorCount As New Dictionary(Of String, Integer)

        Dim trndict As New Dictionary(Of String, String)
        trndict.Add("INT", "INT")
        trndict.Add("SAL", "DIRECTDEP")
        trndict.Add("BILL", "PAYMENT")

        Dim currentCulture = DateTimeFormatInfo.CurrentInfo
        Dim shortDatePatterns = currentCulture.GetAllDateTimePatterns("d"c)
        Dim dateFormats = shortDatePatterns.Select(Function(x) x).ToArray 'Appropriate date formats based on current locale.

        'If there's a clashing default date format setting, this will cause problems.
        dateFormats = If(CStr(args("dateFormat")).Equals("Default"), dateFormats, New String() {CStr(args("dateFormat"))})

        Dim currentRow = CType(Nothing, DataRow)

        'Clear table and accounts table in case a previous file has addedd data.
        table.Rows.Clear()
        accountsTbl.Rows.Clear()

        Dim cultureDictionary As New Dictionary(Of String, Integer)
        Dim frenchCulture As CultureInfo = CultureInfo.CreateSpecificCulture("fr-CA")


        ' The extension test ignores case; any other name goes to the CSV branch.
        If filePath.EndsWith("xlsx", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith("xls", StringComparison.OrdinalIgnoreCase) Then  'Excel File
            Dim excelConn = GetConnection(filePath)
            Dim excelTable = New DataTable


            'Check if connection initialised. If not, no compatible connection string is available.
            If IsNothing(excelConn) Then
                MessageBox.Show("Cannot load Excel file without either:" & vbNewLine & "1. Excel being installed." & vbNewLine & "OR:" & vbNewLine & "2. Access DB Engine driver installed." & vbNewLine & vbNewLine & "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                                "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0,
                                 "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables"
                                 )
                Return Nothing
            End If

            'Only xlsx is supported for now, due to OleDB compatibility.
            'xls requires Office 2003, and also requires the 32-bit engine to run with a 32-bit application.
            'That's an issue for Accounts Cleanup which is compiled "Any CPU".

            Try
                excelConn.Open()

                'Get table name    
                Dim schema = excelConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                ' Only the first table listed in the schema is read.
                Dim selectCmd = $"SELECT * FROM [{CStr(schema.Rows(0)("TABLE_NAME"))}]"


                Dim excelQuery = String.Format("SELECT * FROM [{0}]", schema.Rows(0)("TABLE_NAME").ToString())


                Using excelAdapter As New OleDbDataAdapter(excelQuery, excelConn)
                    excelAdapter.Fill(excelTable)
                End Using

                excelConn.Close()
            Catch ex As Exception
                excelConn.Dispose()
                MessageBox.Show("Error connecting to Excel file." & vbNewLine & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try

            'Rows with date are start of a new transaction.
            'Memo across multiple rows needs to be combined together.
            For Each row As DataRow In excelTable.Rows
                Try
                    ' Rows before the first dated row are ignored because currentRow is still
                    ' Nothing. A row with a null date only extends the pending memo.
                    If IsDate(row(columns("Date"))) Then
                        ' A transaction is added only when the next one starts, so the memo lines
                        ' that follow it can still be appended.
                        If Not IsNothing(currentRow) Then table.Rows.Add(currentRow)
                        currentRow = table.NewRow()

                        FillRow(currentRow, row, fitIDDict)
                    Else
                        If Not IsNothing(currentRow) Then
                            If IsDBNull(row(columns("Date"))) Then
                                'Not a new transaction.
                                'Row with memo details only.
                                currentRow("Memo") = If(IsDBNull(currentRow("Memo")), row(columns("Memo")), currentRow("Memo") & " " & row(columns("Memo")))
                            Else
                                table.Rows.Add(currentRow)
                                currentRow = table.NewRow()

                                FillRow(currentRow, row, fitIDDict)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    'Record any exceptions occurring during import.
                    'Add errors to dictionary as 1 if it hasn't been added before.
                    If errorCount.ContainsKey(ex.Message) Then
                        errorCount(ex.Message) += 1
                    Else
                        errorCount.Add(ex.Message, 1)
                    End If
                    ' A failing row is skipped and counted by its exception message, so identical
                    ' failures share one entry.
                    Continue For
                End Try
            Next

            'Add the last transaction.
            If Not IsNothing(currentRow) Then table.Rows.Add(currentRow)

        Else
            'CSV File.
            'Read all lines until the header is encountered, to check number format. US, France etc.
            'Use the CultureInfo to check both formats and return the appropriate data in the correct format.

            Dim fileLines As String() = Nothing
            Dim fields As String() = Nothing
            Dim fileContents As String() = Nothing
            Dim parser As TextFieldParser

            Try
                Try
                    fileLines = File.ReadAllLines(filePath)

                    Dim headerLine = fileLines.Where(Function(q) q.StartsWith("Date") OrElse q.StartsWith("Rendez-vous amoureux")).Select(Function(q) q).FirstOrDefault

                    ' Keeps non-blank lines after the header. With no header line, IndexOf of
                    ' Nothing is -1, so every non-blank line is kept.
                    fileContents = (From line In fileLines
                                Where Not String.IsNullOrEmpty(line.Trim) AndAlso
                                Array.IndexOf(fileLines, line) > Array.IndexOf(fileLines, headerLine)).ToArray

                    Dim cultures = {CultureInfo.GetCultureInfo("en-CA"), CultureInfo.GetCultureInfo("fr-CA")}

                    For Each cult In cultures
                        Dim testNum As Decimal = 0
                        For Each line As String In fileContents
                            parser = New TextFieldParser(New StringReader(line))
                            parser.Delimiters = New String() {","}
                            parser.HasFieldsEnclosedInQuotes = True
                            fields = parser.ReadFields

                            ' Fields 3 and 4 are Credit and Balance in the column map. A line with
                            ' fewer than five fields throws here, the file is rejected and Nothing
                            ' is returned.
                            If Decimal.TryParse(fields(3).Trim, NumberStyles.Any, NumberFormatInfo.GetInstance(cult), testNum) _
                               OrElse
                               Decimal.TryParse(fields(4).Trim, NumberStyles.Any, NumberFormatInfo.GetInstance(cult), testNum) Then
                                'Successfully parsed at least one of the numbers. Check is done on both forms
                                'as the number could be empty. Assume one of them is filled.
                                'Add to dictionary. If present, increment by 1.
                                If cultureDictionary.ContainsKey(cult.Name) Then
                                    cultureDictionary(cult.Name) += 1
                                Else
                                    cultureDictionary.Add(cult.Name, 1)
                                End If
                            End If
                        Next
                    Next

                Catch ex As Exception
                    MessageBox.Show($"Could not load file. Error encountered:{vbNewLine}{ex.Message}", "Error loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return Nothing
                End Try

                ' Rows are read when a culture parsed some amount. The culture that parsed the most
                ' lines is used; on a tie the later one, fr-CA, since en-CA reads "12,50" as 1250.
                If cultureDictionary.Count > 0 Then
                    'Handle account details: Account number.
                    defAccount = (From line In fileLines
                                 Where line.StartsWith("Account Number")
                                 Select line.Split(",")(1).Trim).DefaultIfEmpty("01234567890").FirstOrDefault

                    'I suppose they could add more than just CAD.
                    'Account currency:
                    priCur = (From line In fileLines
                              Where line.StartsWith("Account Currency")
                              Select line.Split(",")(1).Trim).DefaultIfEmpty("CAD").FirstOrDefault

                    'Extract (this only detects savings/checking. Doesn't account for Mastercard / VISA / RESP / TFSA.
                    acType = (From line In fileLines
                              Where line.StartsWith("Account Name")
                              Select If(line.Split(",")(1).Trim.Contains("Sav acc"), "Savings / Deposit", acType)).DefaultIfEmpty(acType).FirstOrDefault

                    'Parse date formats.
                    Dim fileCulture = CultureInfo.GetCultureInfo(cultureDictionary.OrderBy(Function(x) x.Value).Last.Key)
                    Dim number As Decimal = 0
                    Dim testDate As Date = Nothing
                    Dim testDateSplit As String() = Nothing

                    ' From here the file's detected culture decides the date patterns, replacing
                    ' the locale or user setting.
                    dateFormats = DateTimeFormatInfo.GetInstance(fileCulture).GetAllDateTimePatterns("d"c).Select(Function(x) x).ToArray

                    For Each line In fileContents
                        parser = New TextFieldParser(New StringReader(line))
                        parser.Delimiters = New String() {","}
                        parser.HasFieldsEnclosedInQuotes = True
                        testDateSplit = parser.ReadFields

                        ' number holds the Debit field if it parses, otherwise the Credit field.
                        ' Lines where neither parses, or where the date fails below, are skipped
                        ' without being counted as errors.
                        If Decimal.TryParse(testDateSplit(columns("Debit")).Trim, NumberStyles.Any, NumberFormatInfo.GetInstance(fileCulture), number) OrElse
                           Decimal.TryParse(testDateSplit(columns("Credit")).Trim, NumberStyles.Any, NumberFormatInfo.GetInstance(fileCulture), number) Then
                            ' A Nothing provider means the current culture is used along with the
                            ' four fixed patterns.
                            If Date.TryParseExact(testDateSplit(0), dateFormats.Union({"M/d/yyyy", "M/dd/yyyy", "d/M/yyyy", "dd,M/yyyy"}).ToArray, Nothing, DateTimeStyles.None, testDate) Then

                                Try
                                    'The local culture gets the CSV formatted correctly in other languages.

                                    If Not balances.ContainsKey(priCur) Then balances.Add(priCur, Convert.ToDouble(Decimal.Parse(testDateSplit(columns("Balance")), fileCulture)))

                                    currentRow = table.NewRow

                                    currentRow("Date") = testDate
                                    'Keep track of transaction dates and what count of the date we're at in the set.
                                    If fitIDDict.ContainsKey(testDate) Then fitIDDict(testDate) += 1 Else fitIDDict.Add(testDate, 1)
                                    ' FITID is "FITID" + the date as yyyyMMdd + a three-digit
                                    ' count of rows seen so far on that date, so the third row
                                    ' dated 5 March 2023 gets "FITID20230305003". IDs stay unique
                                    ' only while one fitIDDict is shared across the whole file.
                                    currentRow("FITID") = "FITID" & Format(testDate, "yyyyMMdd") & fitIDDict(testDate).ToString("D3")

                                    ' The sign comes only from whether the Debit field is empty. A
                                    ' non-empty Debit makes number negative.
                                    currentRow("Amount") = number * If(String.IsNullOrEmpty(testDateSplit(columns("Debit"))), 1, -1)
                                    currentRow("Account") = defAccount

                                    ' Memo is split on "." and empty pieces are dropped.
                                    ' "BILL.HYDRO.12345" gives Memo "BILL", Payee "HYDRO" and
                                    ' Reference "12345". A memo with no "." leaves one piece, so
                                    ' text(1) throws and the row is counted as an error.
                                    Dim text = testDateSplit(columns("Memo")).Split(".").Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) x).ToArray
                                    currentRow("TRNTYPE") = If(text(0).Equals("INTEREST"), "INT",
                                                              If(text(0).Equals("INTERBANK TRF"), "XFER",
                                                              If(CDec(currentRow("Amount")) > 0, "CREDIT", "DEBIT")))

                                    currentRow("Memo") = text(0).Trim
                                    currentRow("Payee") = text(1)
                                    ' IndexOf finds the first equal piece, so a later piece that
                                    ' repeats text(0) or text(1) is left out of the reference.
                                    currentRow("Reference") = String.Join(" ", text.Where(Function(x) Array.IndexOf(text, x) > 1).Select(Function(x) x).ToArray)

                                    table.Rows.Add(currentRow)

                                Catch ex As Exception
                                    'Record any exceptions occurring during import.
                                    'Add errors to dictionary as 1 if it hasn't been added before.
                                    If errorCount.ContainsKey(ex.Message) Then
                                        errorCount(ex.Message) += 1
                                    Else
                                        errorCount.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        End If
                    Next

                End If

            Catch ex As Exception
                'Record any exceptions occurring during import.
                If errorCount.ContainsKey(ex.Message) Then
                    errorCount(ex.Message) += 1
                Else
                    errorCount.Add(ex.Message, 1)
                End If
            End Try


        End If

        'Check if table has any data in it. If not, don't pass to datagridview.
        If table.Rows.Count = 0 Then
            ' Nothing is returned after this message.
            progress.Text = "ERROR: File does not contain any transactions."
        Else
            'Sort data table by date.
            Dim dateList = (From x As DataRow In table.AsEnumerable Select q = CDate(x(1)) Order By q).ToList
            ' Only the default view is sorted, and the rows themselves keep file order.
            table.DefaultView.Sort = "Date, FITID ASC"

            'Populate the account details.
            Dim newAccount As DataRow = accountsTbl.NewRow
            ' balances must already hold priCur. The Excel branch never adds one, so there it has
            ' to come from args. The value order must match the accounts table columns.
            newAccount.ItemArray = {defAccount, defAccount, acType, priCur, balances(priCur)}
            accountsTbl.Rows.Add(newAccount)

            progress.Text = "Ready ..."

            'Show any errors that may have occurred during the file parse.
            If errorCount.Count > 0 Then
                'Display any errors as a message box.
                'Messagebox was chosen as it's quick and simple.
                'The user can decide to ignore the errors - eg importing multiple files and only having issues with some.
                Dim errorMsg As New System.Text.StringBuilder
                ' Each distinct message is listed once with its count, such as "Input string was
                ' not in a correct format. (3)".
                Array.ForEach(errorCount.Keys.ToArray, Sub(x) errorMsg.Append(x & " (" & errorCount(x) & ")" & vbCrLf))

                MessageBox.Show(errorMsg.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                errorMsg.Length = 0
            End If

            Return New Dictionary(Of String, Object) From {
                    {"startDate", dateList.First},
                    {"endDate", dateList.Last},
                    {"acType", If(acType.Contains("Current"), "CR", "SA")},
                    {"multiCurrency", False},
                    {"accountNumber", defAccount},
                    {"balances", balances},
                    {"priCur", priCur}
                }
        End If

        Return Nothing
    End Function

    Private Function GetConnection(filePath As String) As OleDbConnection
        Try
            Dim fInfo As New FileInfo(filePath)

            Dim oleEnum As New OleDbEnumerator

            ' Column 0 of the enumerator table is the provider name.
            Dim test = oleEnum.GetElements.Rows.Cast(Of Object).Select(Function(x) CStr(CType(x, DataRow)(0))).ToList


            ' Providers are tried in order: ACE 12.0 with HDR=NO, then any other ACE version with
            ' HDR=YES, then Jet 4.0 for .xls only. With HDR=NO the sheet's first row arrives as
            ' data, and columns are addressed by position.
            If test.Contains("Microsoft.ACE.OLEDB.12.0") Then Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;""")
            If Not test.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault Is Nothing Then Return New OleDbConnection("Provider=" & test.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim & ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            If fInfo.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) AndAlso test.Contains("Microsoft.Jet.OLEDB.4.0") Then Return New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")

            Return Nothing

        Catch ex As Exception

        End Try

        ' Any failure, including enumeration, returns Nothing, and the caller then shows the
        ' driver message.
        Return Nothing
    End Function

    Public Function FillRow(target As DataRow, source As DataRow, FIDict As Dictionary(Of Date, Integer)) As String
        Dim currentRow As DataRow = source
        Dim table As DataRow = target

        Dim columns = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Memo", 1}, {"Debit", 2}, {"Credit", 3}, {"Balance", 4}}
        Dim numStyle As NumberStyles = NumberStyles.AllowCurrencySymbol Or NumberStyles.Integer Or NumberStyles.Number Or NumberStyles.AllowThousands

        '3rd-oct-23: Changed to fr-fr, as that's what it's been next to always.
        Dim frenchCulture As CultureInfo = CultureInfo.CreateSpecificCulture("fr-fr")

        Dim tmpDtae = CDate(currentRow(columns("Date")))
        table("Date") = tmpDtae

        If FIDict.ContainsKey(tmpDtae) Then FIDict(tmpDtae) += 1 Else FIDict.Add(tmpDtae, 1)
        ' Same FITID rule as the CSV branch. The caller must pass the same dictionary for every
        ' row, or the counters restart and IDs repeat.
        table("FITID") = "FITID" & Format(tmpDtae, "yyyyMMdd") & FIDict(tmpDtae).ToString("D3")

        ' Uses Debit when present, otherwise Credit, parsed with fr-FR separators, so "12,50"
        ' becomes 12.5. The cell's own sign is kept. If both cells are null, Trim throws and the
        ' caller counts the row as an error.
        table("Amount") = Double.Parse(If(IsDBNull(currentRow(columns("Debit"))), currentRow(columns("Credit")), currentRow(columns("Debit"))).Trim,
                                numStyle, frenchCulture)

        ' Zero counts as DEBIT.
        table("TRNTYPE") = If(table("Amount") > 0, "CREDIT", "DEBIT")

        table("Payee") = currentRow(columns("Memo"))

        If currentRow(columns("Memo")).StartsWith("CHEQUE") OrElse
           currentRow(columns("Memo")).StartsWith("FACTURES") Then

            table("TRNTYPE") = If(currentRow(columns("Memo")).StartsWith("CHEQUE"), "CHECK", table("TRNTYPE"))

            ' Replace removes every occurrence of the prefix, not only the leading one.
            table("Reference") = currentRow(columns("Memo")).Replace(If(currentRow(columns("Memo")).StartsWith("CHEQUE"), "CHEQUE ", "FACTURES "), String.Empty)

        End If

        Return Nothing
    End Function

End Class
