' Imports a bank statement export, either an Excel sheet read through OLE DB or a comma-separated
' text file, into a caller-supplied transaction table, and builds an account list from the account
' numbers it finds. LoadFile gets all inputs and output tables through an args dictionary and
' clears both tables first. Each row whose second column holds a date becomes one transaction row;
' rows that throw are counted by error message and reported together in one message box.
' getConnection picks the OLE DB provider for Excel input, and GetButton builds the toolbar button
' for this importer.
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Globalization
Imports System.Text

''' <summary>
''' Both members take a loosely typed dictionary whose keys are fixed by the implementation; a key
''' the implementation reads but the caller omits throws KeyNotFoundException.
''' </summary>
Public Interface IBasicInterface
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
Public Class CommercialBankUS
    Implements IBasicInterface

    ''' <summary>
    ''' Lists the OLE DB providers registered on the machine and returns a connection for the first
    ''' match, in this order: ACE 12.0, then any other ACE version, then Jet 4.0 (only for .xls). It
    ''' returns Nothing when no provider fits or enumeration throws, and LoadFile treats Nothing as
    ''' a missing driver. The ACE 12.0 and Jet strings use HDR=NO, so the header row arrives as
    ''' data, while the other ACE string uses HDR=YES, so the first row becomes column names.
    ''' </summary>
    Private Function getConnection(filePath As String) As OleDbConnection
        Try
            Dim fInfo As New FileInfo(filePath)
            Dim oName As New OleDbEnumerator
            ' Column 0 of each enumerator row is the provider name.
            Dim drv = oName.GetElements.Rows.Cast(Of Object).Select(Function(x) CStr(CType(x, DataRow)(0))).ToList

            If drv.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection _
                ("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;""")
            ElseIf Not IsNothing(drv.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault) Then
                Return New OleDbConnection _
                    ("Provider=" & drv.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).Select(Function(x) x).FirstOrDefault.Trim() &
                     ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf fInfo.Extension.Equals(".xls") AndAlso drv.Contains("Microsoft.Jet.OLEDB.4.0") Then
                Return New OleDbConnection _
                    ("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim accountTable As DataTable = CType(args("table"), DataTable)
        Dim filePath As String = CStr(args("filePath"))
        Dim currency As String = CStr(args("currency"))
        Dim accountList As DataTable = CType(args("accounts"), DataTable)
        Dim defAccount As String = CStr(args("defAccount"))
        Dim progress As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel)
        ' Counts the rows seen per date so that transactions on the same day get distinct FITID
        ' sequence numbers.
        Dim FITIDList As New Dictionary(Of Date, Integer)
        Dim payeeDefs As DataTable = CType(args("payeeTable"), DataTable)
        Dim amount As Decimal = 0

        ' Both tables are emptied before any parsing, so their old contents are lost even when
        ' this load later returns Nothing.
        accountTable.Rows.Clear()
        accountList.Rows.Clear()
        Dim lineFields() As String = Nothing
        Dim currentRow As DataRow = Nothing
        Dim transDate As Date = Nothing
        Dim excludedTransactions As New Dictionary(Of String, Integer)
        Dim skipTransType As New List(Of String)
        Dim transAmount As Decimal = 0

        ' The extension check ignores case; any other name goes to the comma-separated reader.
        If filePath.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
            ' Read the Excel file
            Dim Conn As OleDbConnection = getConnection(filePath)
            Dim dt As New DataTable

            ' Nothing here means no usable OLE DB provider was found; the user is told and no rows
            ' are loaded.
            If IsNothing(Conn) Then
                MessageBox.Show("Cannot load Excel file without either:" & vbCrLf &
                                "1. Excel being installed." & vbCrLf &
                                "OR:" & vbCrLf &
                                "2. Access DB Engine driver installed." & vbCrLf & vbCrLf &
                                "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                                "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1,
                                CType(0, MessageBoxOptions), "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                                "Access DB Engine Redistributables")
                Return Nothing
            End If
            Try
                Conn.Open()
                ' Only TABLE-type schema entries are listed, and only the first one is read. A
                ' workbook with no such entry makes Rows(0) throw, and the Catch below handles it.
                Dim tables As DataTable = Conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables,
                    New Object() {Nothing, Nothing, Nothing, "TABLE"})
                Using adapter As OleDbDataAdapter = New OleDbDataAdapter _
                        ("SELECT * FROM [" & CStr(tables.Rows(0).Item("TABLE_NAME")) & "]", Conn)
                    adapter.Fill(dt)
                End Using
                Conn.Close()
            Catch ex4 As Exception
                Conn.Dispose()
                MessageBox.Show("Error connecting to Excel file." & vbCrLf &
                                ex4.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try

            ' Process the file
            For Each x As DataRow In dt.Rows
                progress.Text = "Loading Commercial Bank file .... line: " & dt.Rows.IndexOf(x)

                ' Columns are used as 0 account, 1 date, 2 reference, 3 description, 4 debit, 5
                ' credit and 6 status. Rows whose column 1 is neither a date value nor M/d/yyyy
                ' text (headers, blanks) are skipped silently and are not counted as errors. When
                ' IsDate fails, TryParseExact has already filled transDate.
                If IsDate(x(1)) OrElse _
                        DateTime.TryParseExact(x(1).ToString, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, transDate) Then
                    If IsDate(x(1)) Then
                        transDate = CDate(x(1))
                    End If
                    Try
                        ' The counter is incremented before the amount is parsed, so a row that
                        ' later throws still uses up a sequence number.
                        If FITIDList.ContainsKey(transDate) Then
                            FITIDList(transDate) += 1
                        Else
                            FITIDList.Add(transDate, 1)
                        End If

                        ' The debit column is used when it is non-empty, otherwise the credit
                        ' column. With NumberStyles.Any and en-US, text such as "$1,234.50" or
                        ' "(12.00)" parses. If both columns are empty, Parse throws and the row is
                        ' counted as excluded.
                        transAmount = Decimal.Parse _
                            ((If(String.IsNullOrEmpty(x(4).ToString), CStr(x(5)), CStr(x(4)))), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))

                        currentRow = accountTable.NewRow

                        With currentRow
                            .Item("Date") = transDate
                            ' FITID is "FITID", then the date as yyyyMMdd, then the per-day count
                            ' padded to three digits. For example, the third row on a day ends in
                            ' 003.
                            .Item("FITID") = "FITID" & Format(transDate, "yyyyMMdd") & FITIDList(transDate).ToString("D3")
                            If Not String.IsNullOrEmpty(x(2).ToString.Trim()) Then
                                .Item("Reference") = CStr(x(2)).Trim()
                                ' A numeric reference below 9999 marks a check: "1042" gives
                                ' CHECK. "12345" falls back to DEBIT when column 4 has a value and
                                ' to CREDIT when it is empty.
                                .Item("TRNTYPE") = If(IsNumeric(CStr(x(2))),
                                                If(CDec(CStr(x(2))) < 9999, "CHECK", If(String.IsNullOrEmpty(x(4).ToString), "CREDIT", "DEBIT")),
                                                If(String.IsNullOrEmpty(x(4).ToString), "CREDIT", "DEBIT"))
                            Else
                                .Item("TRNTYPE") = If(String.IsNullOrEmpty(x(4).ToString), "CREDIT", "DEBIT")
                            End If

                            .Item("Memo") = CStr(x(3)).Trim()

                            ' A payee is set only when the description contains a double space; it
                            ' is then the first space-separated word. For example, "SHOP  CITY"
                            ' gives "SHOP".
                            .Item("Payee") = If(CStr(x(3)).Trim().Contains("  "), CStr(x(3)).Trim().Split(" "c).First.Trim, Nothing)

                            ' Debits are stored as negative amounts and credits as positive ones.
                            ' For example, a debit column of "25.00" gives -25.00.
                            .Item("Amount") = If(String.IsNullOrEmpty(x(4).ToString), transAmount, (transAmount * -1))
                            ' The cb flag is True only when the trimmed status is exactly
                            ' "Pending", matched case-sensitively.
                            .Item("cb") = CStr(x(6)).Trim.Equals("Pending")
                            .Item("Currency") = currency
                            .Item("Account") = CStr(x(0)).Trim
                            accountTable.Rows.Add(currentRow)
                        End With
                    Catch ex3 As Exception
                        ' Errors are keyed by message text, so repeated failures of the same kind
                        ' collapse into one entry with a count.
                        If excludedTransactions.ContainsKey(ex3.Message) Then
                            excludedTransactions(ex3.Message) += 1
                        Else
                            excludedTransactions.Add(ex3.Message, 1)
                        End If
                    End Try
                End If
            Next
        Else
            ' Text is decoded as code page 1252, and quoted fields may contain commas without
            ' being split.
            Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
                MyReader.HasFieldsEnclosedInQuotes = True
                MyReader.Delimiters = New String() {","}

                While Not MyReader.EndOfData
                    lineFields = MyReader.ReadFields()
                    progress.Text = "Loading Commercial Bank file .... line: " & MyReader.LineNumber
                    ' Length > 1 guards only index 1. A row with fewer than seven fields throws
                    ' IndexOutOfRange below and is counted as excluded.
                    If lineFields.Length > 1 AndAlso DateTime.TryParseExact(lineFields(1).Trim(), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, transDate) Then
                        Try
                            If FITIDList.ContainsKey(transDate) Then
                                FITIDList(transDate) += 1
                            Else
                                FITIDList.Add(transDate, 1)
                            End If

                            transAmount = Decimal.Parse _
                                ((If(String.IsNullOrEmpty(lineFields(4)), lineFields(5), lineFields(4))), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))

                            currentRow = accountTable.NewRow

                            With currentRow
                                .Item("Date") = transDate
                                .Item("FITID") = "FITID" & Format(transDate, "yyyyMMdd") & FITIDList(transDate).ToString("D3")
                                If Not String.IsNullOrEmpty(lineFields(2).Trim()) Then
                                    .Item("Reference") = lineFields(2).Trim()
                                    .Item("TRNTYPE") = If(IsNumeric(lineFields(2)),
                                                    If(CDec(lineFields(2)) < 9999, "CHECK", If(String.IsNullOrEmpty(lineFields(4)), "CREDIT", "DEBIT")),
                                                    If(String.IsNullOrEmpty(lineFields(4)), "CREDIT", "DEBIT"))
                                Else
                                    .Item("TRNTYPE") = If(String.IsNullOrEmpty(lineFields(4)), "CREDIT", "DEBIT")
                                End If

                                ' Unlike the Excel path, the payee is cut at the first '*' (or '#'
                                ' if there is no '*'). For example, "STORE*1234 CITY" gives Payee
                                ' "STORE" and Memo "1234 CITY". The Memo step removes every
                                ' occurrence of the payee text and of that separator.
                                If Not String.IsNullOrEmpty(lineFields(3).Trim) AndAlso
                                        (lineFields(3).Contains("*") OrElse lineFields(3).Contains("#")) Then
                                    .Item("Payee") = If(lineFields(3).Contains("*"), lineFields(3).Split("*"c).First, _
                                                        If(lineFields(3).Contains("#"), lineFields(3).Split("#"c).First, Nothing)).Trim
                                    .Item("Memo") = lineFields(3).Replace(CType(.Item("Payee"), String), String.Empty).Trim _
                                        .Replace(If(lineFields(3).Contains("*"), "*", If(lineFields(3).Contains("#"), "#", Nothing)), Nothing).Trim
                                Else
                                    .Item("Memo") = lineFields(3).Trim()
                                    ' When the description has no separator, the same double-space
                                    ' rule as the Excel path applies.
                                    .Item("Payee") = If(lineFields(3).Trim().Contains("  "), lineFields(3).Trim().Split(" "c).First.Trim, Nothing)
                                End If

                                .Item("Amount") = If(String.IsNullOrEmpty(lineFields(4)), transAmount, (transAmount * -1))
                                .Item("cb") = lineFields(6).Trim.Equals("Pending")
                                .Item("Currency") = currency
                                .Item("Account") = lineFields(0).Trim
                                accountTable.Rows.Add(currentRow)
                            End With
                        Catch ex5 As Exception
                            If excludedTransactions.ContainsKey(ex5.Message) Then
                                excludedTransactions(ex5.Message) += 1
                            Else
                                excludedTransactions.Add(ex5.Message, 1)
                            End If
                        End Try
                    End If
                End While
            End Using
        End If
        ' Nothing is returned when no dated row survived, whether because there were none or all
        ' of them threw.
        If accountTable.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        Else
            ' Excluded-row errors are shown only when at least one transaction loaded.
            If excludedTransactions.Count > 0 Then
                Dim ms As New StringBuilder
                Array.ForEach _
                    (Of String)(excludedTransactions.Keys.ToArray, Sub(x) ms.Append(x & " (" & excludedTransactions(x) & ")" & vbCrLf))
                MessageBox.Show(ms.ToString,
                    "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                ms.Length = 0
            End If

            ' Adds one account row per distinct non-null account number, in first-seen order.
            For Each accountNo In accountTable.Rows.Cast(Of Object).Select(Function(x) CType(x, DataRow)) _
                    .Where(Function(x As DataRow) Not IsDBNull(x.Item("Account"))) _
                    .Select(Function(x As DataRow) CStr(x.Item("Account"))).ToList.Distinct
                Dim newAccount As DataRow = accountList.NewRow
                ' The item order must match accountList's column order. The balance is always "0"
                ' because amount is never changed.
                newAccount.ItemArray = New Object() {accountNo, accountNo, "Current / Checking", currency, CStr(amount), 1}
                accountList.Rows.Add(newAccount)
            Next

            ' Only the DefaultView is sorted; the order of accountTable.Rows is unchanged.
            accountTable.DefaultView.Sort = "Date, FITID ASC"
            ' Index 1 is taken to be the Date column. Sorting the dates makes First and Last the
            ' earliest and latest transaction dates.
            Dim dateList As List(Of Date) = accountTable.Rows _
                    .Cast(Of Object).Select(Function(x) CDate(CType(x, DataRow)(1))).OrderBy(Function(q) q).ToList

            progress.Text = "Ready ..."

            ' Statement-level values are fixed: account type "CC", a single currency and no
            ' statement account number.
            Return New Dictionary(Of String, Object) From {{"startDate", dateList.First},
                                                           {"endDate", dateList.Last},
                                                           {"acType", "CC"},
                                                           {"multiCurrency", False},
                                                           {"accountNumber", Nothing}}
        End If

    End Function

    ''' <summary>
    ''' The button text is the only thing that identifies the importer, and Tag carries the caller's
    ''' "version" string. AutoSize is off, so the button stays at 140 by 35.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {.Text = "Commercial Bank (US)",
                                         .DisplayStyle = ToolStripItemDisplayStyle.Text,
                                         .Tag = CStr(args("version")),
                                         .Size = New Size(140, 35),
                                         .AutoSize = False,
                                         .ForeColor = Color.Transparent,
                                         .AutoToolTip = False}
    End Function
End Class
