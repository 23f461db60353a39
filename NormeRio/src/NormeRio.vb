' Imports transactions from a bank statement, given as an Excel workbook or as delimited text,
' into the caller's transaction table, and adds one account row to the caller's accounts table.
' LoadFile picks the path by file extension. Excel files are read through an OleDb connection from
' GetConnection. Other files are split with the delimiter chosen by DetectDelimiter. Both paths
' scan French header lines for the account number, currency, period dates and closing balance,
' then turn each dated line into a typed transaction row. GetButton builds the toolbar entry that
' the host shows for this importer.
Imports System.Globalization
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Public Class NormeRio
    Implements IBasicInterface

    ''' <summary>
    ''' Function to load the file.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile

        Const csv As String = "csv"
        Const xls As String = "xls"
        Const xlsx As String = "xlsx"

        ' Every value comes from the args dictionary by key, so a missing key throws before any
        ' work starts.
        Dim table As DataTable = DirectCast(args("table"), DataTable)
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim accountsTable As DataTable = DirectCast(args("accounts"), DataTable)
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = DirectCast(args("progress"), ToolStripStatusLabel)
        Dim transactionYears As List(Of DateTime) = New List(Of DateTime)

        Dim payeeTable As DataTable = DirectCast(args("payeeTable"), DataTable)

        ' Clearing both tables first means each load replaces the previous import instead of
        ' appending to it.
        table.Rows.Clear()
        accountsTable.Rows.Clear()

        Dim RowsParts As String() = Nothing
        Dim row As DataRow = Nothing
        Dim rowDate As DateTime = Nothing

        Dim loadErrors As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        ' These initial values stay in effect unless a header line overwrites them. The balance
        ' value is tested again after each parsing path to see whether any "Solde en fin de
        ' période" line was found.
        Dim accountNumber As String = "1234567890"
        Dim closeBalance As Decimal = -9999999999D

        ' The suffix check is case-sensitive, so only names ending exactly in "xls" or "xlsx" take
        ' the Excel path. Every other file is parsed as delimited text.
        If filePath.EndsWith(xls) OrElse filePath.EndsWith(xlsx) Then
            Dim conx As OleDbConnection = GetConnection(filePath)

            Dim dt As DataTable = New DataTable
            ' GetConnection returns Nothing when no usable OleDb provider is registered, so the
            ' user is told to install one and nothing is loaded.
            If (IsNothing(conx)) Then
                MessageBox.Show("Cannot load Excel file without either:" & vbCrLf &
                                "1. Excel being installed." & vbCrLf &
                                "OR:" & vbCrLf &
                                "2. Access DB Engine driver installed." & vbCrLf & vbCrLf &
                                "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                                    "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error,
                                    MessageBoxDefaultButton.Button1, Nothing,
                                    "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                                    "Access DB Engine Redistributables")
                Return Nothing

            End If


            Try
                conx.Open()
                ' The schema query lists the workbook's tables, and only the first one returned
                ' (Rows(0)) is read. Because of HDR=YES in the connection string, its first row
                ' becomes column names rather than data.
                Dim dataTable As DataTable = conx.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

                Using da As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM [" & dataTable.Rows(0)("TABLE_NAME") & "]", conx)
                    da.Fill(dt)
                End Using
                conx.Close()

            Catch ex As Exception
                conx.Dispose()
                MessageBox.Show("Error connecting to Excel file." & vbCrLf & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try

            For Each thisrow As DataRow In dt.Rows
                Dim line As Object() = thisrow.ItemArray
                ' A row counts as a transaction only when its first cell is a date. Any other row
                ' is searched for header values instead. Any exception while building a
                ' transaction row drops that row silently.
                If IsDate(line(0)) Then
                    Try
                        row = table.NewRow()

                        row("Currency") = currency
                        row("Account") = accountNumber

                        row("Date") = line(0)
                        row("FITID") = line(1)
                        ' An empty debit cell (column 3) means the amount is taken from the credit
                        ' cell (column 4). Text amounts are parsed with French number rules, so
                        ' "-12,50" becomes -12.5.
                        If IsDBNull(line(3)) Then
                            row("Amount") = If(IsNumeric(line(4)), line(4), Decimal.Parse(line(4).Trim, NumberStyles.Any, CultureInfo.GetCultureInfo("fr-FR")))
                            row("TRNTYPE") = "CREDIT"
                        Else
                            row("Amount") = If(IsNumeric(line(3)), line(3), Decimal.Parse(line(3).Trim, NumberStyles.Any, CultureInfo.GetCultureInfo("fr-FR")))
                            row("TRNTYPE") = "DEBIT"
                        End If
                        row("Memo") = line(5)
                        row("Payee") = line(2)

                        ' The type is refined from the label. For example, "CHEQUE 1234567" with a
                        ' negative amount becomes CHECK, with Reference "1234567" (the last
                        ' space-separated word). A positive "VIR SEPA" label becomes DIRECTDEP.
                        If Not IsDBNull(line(2)) AndAlso line(2).Trim.StartsWith("CHEQUE") AndAlso CDec(row("Amount")) < 0 Then
                            row("TRNTYPE") = "CHECK"
                            If Not IsDBNull(line(2)) Then
                                row("Reference") = line(2).ToString.Trim.Split(" ").Last.Trim
                            End If
                        ElseIf Not IsDBNull(line(2)) AndAlso line(2).Trim.StartsWith("VIR SEPA") AndAlso CDec(row("Amount")) > 0 Then
                            row("TRNTYPE") = "DIRECTDEP"
                        End If

                        table.Rows.Add(row)
                    Catch ex As Exception
                    End Try
                Else
                    Try
                        ' The closing balance sits in column 5 of the "Solde en fin de période"
                        ' row.
                        If Not IsDBNull(line(0)) AndAlso line(0).ToString.Contains("Solde en fin de période") Then
                            closeBalance = If(IsNumeric(line(5)), line(5), Decimal.Parse(line(5).ToString, NumberStyles.Any, CultureInfo.GetCultureInfo("fr-FR")))

                        End If
                        If (Not IsDBNull(line(0)) AndAlso line(0).ToString.Contains("Numéro de compte")) OrElse
                        (Not IsDBNull(line(1)) AndAlso line(1).ToString.Contains("Nom du compte")) Then
                            ' The account number is the text after the last colon, taken from
                            ' column 0 or column 1, whichever holds the label. The currency is
                            ' read the same way from column 2.
                            accountNumber = line(If(Not IsDBNull(line(0)) AndAlso line(0).ToString.Contains("Numéro de compte"), 0, 1)).ToString.Split(":").Last.Trim
                            currency = line(2).ToString.Split(":").Last.Trim
                        End If

                        'Get start/end dates
                        If Not IsDBNull(line(0)) AndAlso line(0).ToString.Contains("Code de la banque") Then
                            ' The bank-code line carries the statement start and end dates in
                            ' columns 2 and 3, each after a colon, in d/M/yyyy form. They are
                            ' stored in that order, so First and Last later give start and end.
                            transactionYears.Add(DateTime.ParseExact(line(2).ToString.Split(":").Last.Trim, "d/M/yyyy",
                                CultureInfo.InvariantCulture,
                                System.Globalization.DateTimeStyles.AssumeLocal))

                            transactionYears.Add(DateTime.ParseExact(line(3).ToString.Split(":").Last.Trim, "d/M/yyyy",
                                CultureInfo.InvariantCulture,
                                System.Globalization.DateTimeStyles.AssumeLocal))

                        End If

                    Catch

                    End Try

                End If
            Next

            ' If no closing balance was found, it falls back to the sum of all amounts. For
            ' example, rows of -20 and 50 give 30.
            If table.Rows.Count > 0 AndAlso closeBalance = -9999999999D Then
                closeBalance = (From x As DataRow In table.Rows Select CDec(x("Amount"))).Sum
            End If


        Else
            ' The text file is decoded as Windows-1252, and quoted fields may contain the
            ' delimiter.
            Using TextFieldParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
                TextFieldParser.HasFieldsEnclosedInQuotes = True
                TextFieldParser.Delimiters = {DetectDelimiter(filePath)}

                ' The first pass reads header lines only. It stops at the column-title row that
                ' contains all six titles. If that row never appears, this pass consumes the whole
                ' file, no transactions are read, and the load ends with the "no transactions"
                ' message.
                While Not TextFieldParser.EndOfData
                    RowsParts = TextFieldParser.ReadFields

                    Try
                        If RowsParts(0).Contains("Numéro de compte") Then
                            accountNumber = RowsParts(0).Split(":").Last.Trim
                            currency = RowsParts(2).Split(":").Last.Trim
                        End If

                        If RowsParts(0).Contains("Code de la banque") Then
                            transactionYears.Add(DateTime.ParseExact(RowsParts(2).Split(":").Last.Trim, "d/M/yyyy",
                                CultureInfo.InvariantCulture,
                                System.Globalization.DateTimeStyles.AssumeLocal))

                            transactionYears.Add(DateTime.ParseExact(RowsParts(3).Split(":").Last.Trim, "d/M/yyyy",
                                CultureInfo.InvariantCulture,
                                System.Globalization.DateTimeStyles.AssumeLocal))
                        End If


                        If RowsParts.First.Contains("Solde en fin de période") Then
                            ' In delimited files the closing balance is the last field of its row,
                            ' not a fixed column.
                            closeBalance = Decimal.Parse(RowsParts.Last, NumberStyles.Any, CultureInfo.GetCultureInfo("fr-FR"))
                        End If

                        If RowsParts.Intersect({"Date", "Numéro d'opération", "Libellé", "Débit", "Crédit", "Détail"}).Count = 6 Then
                            Exit While
                        End If
                    Catch ex As Exception

                    End Try
                End While

                While Not TextFieldParser.EndOfData
                    RowsParts = TextFieldParser.ReadFields

                    ' Lines after the title row become transactions only when the first field
                    ' parses as day/month/two-digit year. Blank or summary lines are skipped.
                    ' Unlike the Excel path, a parse error here is not caught.
                    If DateTime.TryParseExact(RowsParts(0).Trim, "d/M/yy",
                        CultureInfo.InvariantCulture,
                        System.Globalization.DateTimeStyles.AssumeLocal, rowDate) OrElse
                    DateTime.TryParseExact(RowsParts(0).Trim, "dd/M/yy",
                        CultureInfo.InvariantCulture,
                        System.Globalization.DateTimeStyles.AssumeLocal, rowDate) Then

                        row = table.NewRow()

                        row("Currency") = currency
                        row("Account") = accountNumber

                        row("Date") = rowDate
                        row("FITID") = RowsParts(1).Trim
                        ' As in the Excel path, an empty debit field selects the credit field and
                        ' marks the row CREDIT.
                        If String.IsNullOrEmpty(RowsParts(3).Trim) Then
                            row("Amount") = Decimal.Parse(RowsParts(4).Trim, NumberStyles.Any, CultureInfo.GetCultureInfo("fr-FR"))
                            row("TRNTYPE") = "CREDIT"
                        Else
                            row("Amount") = Decimal.Parse(RowsParts(3).Trim, NumberStyles.Any, CultureInfo.GetCultureInfo("fr-FR"))
                            row("TRNTYPE") = "DEBIT"
                        End If
                        row("Memo") = RowsParts(5).Trim
                        row("Payee") = RowsParts(2).Trim

                        If RowsParts(2).Trim.StartsWith("CHEQUE") AndAlso CDec(row("Amount")) < 0 Then
                            row("TRNTYPE") = "CHECK"
                            row("Reference") = RowsParts(2).Trim.Split(" ").Last.Trim

                        End If

                        ' This is a separate If rather than ElseIf, but a label cannot start with
                        ' both prefixes, so at most one refinement applies.
                        If RowsParts(2).Trim.StartsWith("VIR SEPA") AndAlso CDec(row("Amount")) > 0 Then
                            row("TRNTYPE") = "DIRECTDEP"
                        End If

                        table.Rows.Add(row)

                    End If

                End While

            End Using

            If table.Rows.Count > 0 AndAlso closeBalance = -9999999999D Then
                closeBalance = (From x As DataRow In table.Rows Select CDec(x("Amount"))).Sum
            End If

        End If

        ' Without transactions there is no date range or balance to report, so the caller receives
        ' Nothing and a status message.
        If table.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        Try
            Dim accountRow As DataRow = accountsTable.NewRow
            ' The six values must match the accounts table's column order and types. The balance
            ' is stored as text, and a mismatch is recorded in loadErrors rather than thrown.
            accountRow.ItemArray = {accountNumber, accountNumber, "Current / Checking", currency, CStr(closeBalance), 1}

            accountsTable.Rows.Add(accountRow)
        Catch ex As Exception
            ' Errors are grouped by message with a count, so repeated failures show once as
            ' "message (n)".
            If loadErrors.ContainsKey(ex.Message) Then
                loadErrors(ex.Message) += 1
            Else
                loadErrors.Add(ex.Message, 1)
            End If
        End Try

        ' Only the default view is sorted, by date and then FITID. The rows themselves keep file
        ' order.
        table.DefaultView.Sort = "Date, FITID ASC"
        progress.Text = "Ready ..."

        If loadErrors.Count > 0 Then
            Dim summary As StringBuilder = New StringBuilder
            Array.ForEach(loadErrors.Keys.ToArray, Sub(x) summary.Append(x & " (" & loadErrors(x) & ")" & vbCrLf))

            MessageBox.Show(summary.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            summary.Length = 0
        End If

        If transactionYears.Count = 0 Then
            ' When no bank-code line supplied the period, the sorted row dates give it, so First
            ' and Last are the earliest and latest dates.
            transactionYears = (From x As DataRow In table.Rows Select q = CDate(x(1)) Order By q).ToList()
        End If

        Return New Dictionary(Of String, Object) From {{"startDate", transactionYears.First()}, {"endDate", transactionYears.Last()},
                    {"acType", "CR"}, {"multiCurrency", False},
                    {"accountNumber", defAccount}, {"priCur", currency}}


    End Function


    ''' <summary>
    ''' Function to determine the delimiter used in the file being loaded.
    ''' </summary>
    Private Shared Function DetectDelimiter(filepath As String)
        ' Each line adds the number of pieces it splits into for each candidate. A line with no
        ' delimiter at all still adds 1 to every count.
        Dim delimiterCount As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer) From {{"cm", 0}, {"tb", 0}, {"sc", 0}}
        Dim line As String = Nothing

        Using myStream As New StreamReader(filepath)

            While Not (myStream.EndOfStream)

                Try
                    line = myStream.ReadLine
                    delimiterCount("cm") += line.Split(",").Count
                    delimiterCount("tb") += line.Split(vbTab).Count
                    delimiterCount("sc") += line.Split(";").Count
                Catch ex As Exception

                End Try

            End While

        End Using
        ' The aggregate keeps the right-hand entry on ties, so later keys win. For example, if
        ' every line is "a;b;c", the totals are 1, 1 and 3 per line and the semicolon wins. If all
        ' totals are equal, the semicolon is also chosen.
        Dim val = (delimiterCount.Aggregate(Function(l, r) If(l.Value > r.Value, l, r))).Key
        Return If(val = "cm", ",", If(val = "tb", vbTab, ";"))

    End Function


    ''' <summary>
    ''' Function to get a connection to the Excel file.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection
        Try

            Dim f As FileInfo = New FileInfo(filePath)
            Dim oleEnum As OleDbEnumerator = New OleDbEnumerator
            ' Column 0 of the enumerator's rows holds each registered OleDb provider name. Those
            ' names drive the choice below.
            Dim sources As List(Of String) = (From x As DataRow In oleEnum.GetElements.Rows Select CStr(x(0))).ToList()

            ' The ACE 12.0 provider is preferred. Failing that, the first other ACE provider is
            ' used with the same Excel 12.0 settings. Jet 4.0 is used only for .xls files, with
            ' IMEX=1 so mixed-type columns are read as text.
            If sources.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                          ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf sources.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault IsNot Nothing Then
                Return New OleDbConnection("Provider=" & sources.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim &
                                           ";Data Source=" & filePath &
                                           ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf f.Extension.Equals(".xls") AndAlso sources.Contains("Microsoft.Jet.OLEDB.4.0") Then
                Return New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath &
                           ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1""")
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Any failure while enumerating providers is reported to LoadFile the same way as
            ' having no provider at all.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Function to load the buttons and any metadata required.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' The Tag carries the version string passed in by the host. With AutoSize off, the button
        ' keeps its fixed 140 by 35 size.
        Return New ToolStripButton With {
                .Text = "Caisse d'Epargne (FR)",
                .DisplayStyle = ToolStripItemDisplayStyle.Text,
                .Tag = CStr(args("version")),
                .Size = New Size(140, 35),
                .AutoSize = False,
                .ForeColor = Color.Transparent,
                .AutoToolTip = False
            }
    End Function


End Class
