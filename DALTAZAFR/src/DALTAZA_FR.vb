' Reads a bank statement, either an Excel sheet read through OLE DB or a pipe-delimited text
' export, into a transactions table and a one-row accounts table. LoadFile picks the reader by the
' file ending. In both readers, a row whose first column holds a date starts an entry, undated
' rows append to its memo, and the entry is added only when the next dated row or the end of input
' closes it. The Excel path hands each new entry to fillRow, while the text path builds it inline
' by the same rules. A per-date counter kept for the whole load numbers the FITID values, and
' failures are counted by message and shown once at the end.
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms

Public Class DALTAZA_FR
    Implements IBasicInterface


    ''' <summary>
    ''' Fills one transaction from an Excel row and always returns Nothing. Any parse failure
    ''' escapes to LoadFile's Catch, which drops the entry. Memo is left unset here, so the first
    ''' continuation row sets it.
    ''' </summary>
    Public Function fillRow(target As DataRow, source As DataRow, FIDict As Dictionary(Of Date, Integer)) As String
        ' Source positions are fixed. Column 1 is never read.
        Dim columns As New Dictionary(Of String, Integer) From {{"Date", 0}, {"Memo", 2}, {"Debit", 3}, {"Credit", 4}}
        Dim nStyle As NumberStyles = NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol
        ' The French culture reads a comma as the decimal separator, and it also supplies the
        ' currency symbol allowed by nStyle.
        Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("fr-fr")
        Dim dtDate As Date = CDate(source(columns("Date")))
        target("Date") = dtDate

        ' FIDict belongs to the caller and lives for the whole load, so entries on the same date
        ' get 1, 2, 3 and so on in file order.
        If FIDict.ContainsKey(dtDate) Then
            FIDict(dtDate) += 1
        Else
            FIDict.Add(dtDate, 1)
        End If

        ' The ID is "FITID", then the date as yyyyMMdd, then the count padded to three digits, so
        ' the second entry on a day ends in 002. A count of 1000 or more gives four digits.
        target("FITID") = "FITID" + Format(dtDate, "yyyyMMdd") + FIDict(dtDate).ToString("D3")
        ' Debit is used unless it is DBNull, otherwise Credit. The sign comes from the text
        ' itself.
        target("Amount") = Double.Parse(If(IsDBNull(source(columns("Debit"))), source(columns("Credit")), source(columns("Debit"))).Trim(), nStyle, culture)
        ' A zero amount counts as DEBIT.
        target("TRNTYPE") = If(target("Amount") > 0, "CREDIT", "DEBIT")
        target("Payee") = source(columns("Memo"))

        If source(columns("Memo")).StartsWith("CHEQUE") OrElse source(columns("Memo")).StartsWith("FACTURES") Then
            target("TRNTYPE") = If(source(columns("Memo")).StartsWith("CHEQUE"), "CHECK", target("TRNTYPE"))
            ' Replace removes every occurrence of the prefix, so "CHEQUE 1234567" gives the
            ' reference "1234567".
            target("Reference") = source(columns("Memo")).Replace(If(source(columns("Memo")).StartsWith("CHEQUE"), "CHEQUE ", "FACTURES "), String.Empty)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Picks an Excel-capable OLE DB provider from those installed. An exact ACE 12.0 match comes
    ''' first, then any ACE provider, then Jet 4.0 for .xls files only. It returns Nothing when none
    ''' fits or when the enumeration throws, and LoadFile treats Nothing as a missing driver.
    ''' </summary>
    Private Function getConnection(filePath As String) As Data.OleDb.OleDbConnection
        Try
            Dim fi As New IO.FileInfo(filePath)
            ' Column 0 of the enumerator's rows holds each provider's name.
            Dim oleList As List(Of String) = (From row As Data.DataRow In New Data.OleDb.OleDbEnumerator().GetElements().Rows
                                              Select CStr(row.Item(0))).ToList
            If oleList.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;""")
            ElseIf Not IsNothing((From x In oleList Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault) Then
                Return New Data.OleDb.OleDbConnection("Provider=" + (From x In oleList Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault.Trim +
                                                    ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf fi.Extension.ToLower = ".xls" AndAlso oleList.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' IMEX=1 makes Jet read columns that mix types as text.
                Return New Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Args must hold the keys table, filePath, currency, accounts, defAccount, progress and
    ''' balances. The method returns Nothing when the Excel file cannot be opened or no transaction
    ''' is found. Otherwise it returns the date range, the account type and the balances.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim table As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim actable As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")
        Dim columns As New Dictionary(Of String, Integer) From {{"Date", 0}, {"Memo", 2}, {"Debit", 3}, {"Credit", 4}}
        Dim nStyle As NumberStyles = NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol
        ' Used only by the text reader. fillRow builds its own culture.
        Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("fr-CA")
        Dim FIDict As New Dictionary(Of DateTime, Integer)
        Dim tRow As DataRow = Nothing
        Dim line As String() = Nothing
        ' Date.MinValue means that no text entry is in progress.
        Dim lastReaded As Date = Nothing
        ' True reads a new line. False handles the line already held in line one more time.
        Dim forwardCheck As Boolean = True
        Dim ExceptionList As New Dictionary(Of String, Integer)
        Dim tableTrantype As New Dictionary(Of String, String) From {{"INT", "INT"},
                                                                     {"SAL", "DIRECTDEP"},
                                                                     {"BILL", "PAYMENT"}}
        ' Both tables are cleared so a repeat load starts empty.
        table.Rows.Clear()
        actable.Rows.Clear()

        ' This check ignores case; every other ending goes to the pipe-text reader.
        If filePath.EndsWith("xlsx", StringComparison.OrdinalIgnoreCase) Or filePath.EndsWith("xls", StringComparison.OrdinalIgnoreCase) Then
            Dim connection As Data.OleDb.OleDbConnection = getConnection(filePath)
            Dim excelData As New DataTable
            If IsNothing(connection) Then
                MessageBox.Show("Cannot load Excel file without either:" + vbNewLine +
                                "1. Excel being installed." + vbNewLine +
                                "OR:" + vbNewLine + "2. Access DB Engine driver installed." &
                    vbNewLine + vbNewLine + "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                    "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                Return Nothing
            End If

            Try
                connection.Open()
                Dim shema As Data.DataTable = connection.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

                ' Only the first table in the schema is read. Any "]" in its name is doubled so
                ' the bracketed name stays valid. An empty schema makes Rows(0) throw, which lands
                ' in the Catch below.
                Using da As New Data.OleDb.OleDbDataAdapter("SELECT * FROM [" & CStr(shema.Rows(0)("TABLE_NAME")).Replace("]", "]]") & "]", connection)
                    da.Fill(excelData)
                End Using
                connection.Close()
            Catch ex As Exception
                connection.Dispose()
                MessageBox.Show("Error connecting to Excel file." + vbNewLine + ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try
            excelData.Locale = New CultureInfo("fr-fr")
            For Each r As DataRow In excelData.Rows
                Try
                    ' Rows before the first dated row are ignored because tRow is still Nothing.
                    If IsDate(r(columns("Date"))) Then
                        If Not IsNothing(tRow) Then
                            ' The previous entry is added only now, so the rows after it could
                            ' still extend its memo.
                            table.Rows.Add(tRow)
                        End If
                        tRow = table.NewRow
                        fillRow(tRow, r, FIDict)
                    Else
                        If Not IsNothing(tRow) Then

                            ' A DBNull date marks a continuation line. A non-empty value that is
                            ' not a date closes the current entry and tries to start a new one
                            ' from that row.
                            If IsDBNull(r(columns("Date"))) Then
                                ' The first continuation sets Memo, and later ones are appended
                                ' after a space.
                                tRow("Memo") = If(IsDBNull(tRow("Memo")), r(columns("Memo")), tRow("Memo") & " " & r(columns("Memo")))
                            Else
                                table.Rows.Add(tRow)
                                tRow = table.NewRow
                                fillRow(tRow, r, FIDict)
                            End If

                        End If
                    End If
                Catch ex As Exception
                    ' A failing row is skipped: its entry is dropped, and the next dated row
                    ' starts a new one. Errors are grouped by message with a count and shown once
                    ' after loading.
                    tRow = Nothing
                    If ExceptionList.ContainsKey(ex.Message) Then
                        ExceptionList(ex.Message) += 1
                    Else
                        ExceptionList.Add(ex.Message, 1)
                    End If
                End Try
            Next
        Else


            ' Reads the text with code page 1252, splitting fields on "|" and honouring quotes.
            Using tfp As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = New String() {"|"}}
                ' The loop also keeps going while a re-read is pending, so a dated line read last
                ' still starts its entry after EndOfData.
                While Not tfp.EndOfData OrElse Not forwardCheck
                    Try
                        If forwardCheck Then
                            line = tfp.ReadFields
                        End If
                        forwardCheck = True

                        lastReaded.ToString()
                        ' Lines with an empty date and an empty memo are skipped. A line with too
                        ' few fields throws and is counted as an error.
                        If String.IsNullOrEmpty(line(0)) AndAlso String.IsNullOrEmpty(line(2)) Then
                            Continue While


                        ElseIf lastReaded = Date.MinValue AndAlso Date.TryParse(line(0), CultureInfo.GetCultureInfo("fr-FR"), DateTimeStyles.None, lastReaded) Then
                            ' A new entry starts only when none is in progress and column 0 parses
                            ' as a French (day first) date. '?' characters are stripped from the
                            ' amount first. The fr-CA culture reads a comma as the decimal
                            ' separator. The amount is read before the entry is made, so a line
                            ' whose amount fails makes none.
                            Dim amount As Double = Double.Parse((If(String.IsNullOrEmpty(line(3)), line(4), line(3))).Replace("?", String.Empty).Trim, nStyle, culture)
                            tRow = table.NewRow
                            tRow("Date") = lastReaded

                            ' Same per-date numbering as fillRow, shared with it through FIDict.
                            If FIDict.ContainsKey(lastReaded) Then
                                FIDict(lastReaded) += 1
                            Else
                                FIDict.Add(lastReaded, 1)
                            End If

                            tRow("FITID") = "FITID" + Format(lastReaded, "yyyyMMdd") + FIDict(lastReaded).ToString("D3")
                            tRow("Amount") = amount
                            ' A zero amount counts as DEBIT.
                            tRow("TRNTYPE") = If(tRow("Amount") > 0, "CREDIT", "DEBIT")
                            tRow("Payee") = line(2)

                            If line(2).StartsWith("CHEQUE") OrElse line(2).StartsWith("FACTURES") Then
                                tRow("TRNTYPE") = If(line(2).StartsWith("CHEQUE"), "CHECK", tRow("TRNTYPE"))
                                tRow("Reference") = line(2).Replace(If(line(2).StartsWith("CHEQUE"), "CHEQUE ", "FACTURES "), String.Empty)
                            End If

                            forwardCheck = True

                        ElseIf Not IsNothing(tRow) Then

                            ' An undated line while an entry is open extends its memo. A dated
                            ' line that appears while no entry is in progress and fails to parse
                            ' is ignored.
                            If String.IsNullOrEmpty(line(0)) Then

                                tRow("Memo") = If(IsDBNull(tRow("Memo")), line(2), tRow("Memo") & " " & line(2))

                            Else

                                ' A dated line closes the current entry. The next pass takes
                                ' that same line again, once, and starts a new entry from it.
                                forwardCheck = False
                                ' The sentinel is reset so the re-read passes the MinValue test
                                ' and parses the date again.
                                lastReaded = Nothing

                                table.Rows.Add(tRow)
                                tRow = Nothing

                            End If

                        End If

                    Catch ex As Exception
                        ' A line that failed to start an entry leaves none in progress, so the
                        ' next dated line starts one.
                        If IsNothing(tRow) Then lastReaded = Nothing
                        ' The same message counting as in the Excel loop.
                        If ExceptionList.ContainsKey(ex.Message) Then
                            ExceptionList(ex.Message) += 1
                        Else
                            ExceptionList.Add(ex.Message, 1)
                        End If
                    End Try
                End While
            End Using

        End If
        ' Adds the last entry, which no following dated line has closed.
        If Not IsNothing(tRow) Then table.Rows.Add(tRow)

        ' When nothing was read, the status label reports it and the method returns Nothing.
        If table.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        ' Dictionary.Add throws if the caller's balances already hold this currency. The starting
        ' balance is always 0.
        balances.Add(currency, 0)
        ' The values at column position 1 are sorted ascending, and their first and last give
        ' startDate and endDate.
        Dim dates As List(Of Date) = (From x As DataRow In table
                                     Select q = CDate(x(1))
                                     Order By q).ToList
        ' Only the default view is sorted. The rows stay in file order, and FITID breaks ties
        ' within a date.
        table.DefaultView.Sort = "Date, FITID ASC"
        Dim tmpRow As DataRow = actable.NewRow
        ' The values follow the accounts table's column order and end with the zero balance.
        tmpRow.ItemArray = {defAccount, defAccount, "Current / Checking", currency, balances.Item(currency)}
        actable.Rows.Add(tmpRow)
        progress.Text = "Ready ..."
        If (ExceptionList.Count > 0) Then
            Dim errStr As New StringBuilder
            ' Each message appears once with its count, for example "Input string was not in a
            ' correct format. (3)".
            Array.ForEach(ExceptionList.Keys.ToArray, Sub(x) errStr.Append(x & " (" & CStr(ExceptionList(x)) & ")" & vbNewLine))
            MessageBox.Show(errStr.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            errStr.Length = 0
        End If

        Return New Dictionary(Of String, Object) From {{"startDate", CDate(dates.First)}, {"endDate", CDate(dates.Last)}, {"acType", "Current / Checking"}, {"multiCurrency", False}, {"accountNumber", defAccount}, {"balances", balances}}
    End Function

    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' The button carries the caller's version string in Tag. AutoSize is off, so it keeps the
        ' fixed 140 by 35 size.
        Return New ToolStripButton() With {.Text = "DALTAZA (FR)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Drawing.Size(140, 35), .AutoSize = False, .ForeColor = Drawing.Color.Transparent, .AutoToolTip = False}
    End Function
End Class
