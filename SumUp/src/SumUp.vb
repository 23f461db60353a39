' Imports a SumUp CSV export that the user picks into the caller's transaction and account tables,
' and supplies the toolbar button for it. LoadFile fills the passed-in DataTables in place. Each
' successful sale becomes a credit row, with a negative fee row when a fee is present. It then
' adds account rows and returns the date range and account number. It returns Nothing on cancel,
' when no transactions are found, or on a failure after reading. Errors in single rows do not stop
' the import; they are counted by message and reported together at the end.
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO

Public Class SumUp
    Implements IBasicInterface
    Public ownDialog As Boolean = True
    ''' <summary>
    ''' Reads the args keys table, accounts, currency, dateFormat, defAccount and progress. Table
    ''' must already have the Date, Memo, Amount, TRNTYPE, FITID and Account columns, and accounts
    ''' must accept five values by position.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim table As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim accounts As DataTable = args("accounts")
        Dim dateFormat As String = args("dateFormat")
        Dim defAccount As String = args("defAccount")
        Dim bgWorker As ToolStripStatusLabel = args("progress")

        Dim curDate As Date

        Dim info As CultureInfo = CultureInfo.GetCultureInfo("en-US")

        Dim errorCounter As New Dictionary(Of String, Integer)
        Dim dates As New List(Of Date)

        Dim currentRow As String() = {}

        Using fDialog As New OpenFileDialog With {
            .Title = "Select SumUp CSV file",
            .Filter = "CSV Files (*.csv)|*.csv;"
        }
            ' Cancelling returns Nothing before either table is cleared, so data already loaded is
            ' kept.
            If fDialog.ShowDialog() = DialogResult.OK Then
                table.Rows.Clear()
                accounts.Rows.Clear()

                ' Fields are read as Windows-1252 text, separated by commas, and quoted fields may
                ' contain commas.
                Using MyReader As New TextFieldParser(fDialog.FileName, Encoding.GetEncoding(1252))
                    MyReader.HasFieldsEnclosedInQuotes = True
                    MyReader.Delimiters = New String() {","}
                    While Not MyReader.EndOfData
                        Try
                            currentRow = MyReader.ReadFields
                            ' Only rows whose status column reads "Successful" are used. With
                            ' dateFormat "Default", column 1 may be "yyyy-M-d H:mm:ss" or
                            ' "yyyy-M-dd H:mm:ss".
                            'tries to find the account number
                            If currentRow(0).Trim = "Card:" Then
                                ' A Card: line sets the account for every later row. Short values
                                ' are padded with X to nine characters, so 1234 becomes XXXXX1234.
                                ' Rows before this line keep the defAccount passed in.
                                defAccount = currentRow(1).Trim.PadLeft(9, "X")
                            ElseIf currentRow(4).Trim.Equals("Successful") Then
                                'Check if parsing works
                                If Date.TryParseExact(currentRow(1).Trim, If(dateFormat <> "Default", dateFormat, New String() {"yyyy-M-d H:mm:ss", "yyyy-M-dd H:mm:ss"}), CultureInfo.InvariantCulture, DateTimeStyles.None, curDate) Then
                                    ' Reaching here means the date parsed. Rows whose date fails
                                    ' to parse are skipped without being counted as errors.
                                    Dim importRow As DataRow = table.NewRow
                                    importRow.Item("Date") = curDate
                                    importRow.Item("Memo") = currentRow(3).Trim
                                    ' Uses en-US currency rules, so "$1,234.50" gives 1234.5. If
                                    ' parsing fails, the row is never added and the failure is
                                    ' counted by the Catch below.
                                    importRow.Item("Amount") = Double.Parse(currentRow(12).Trim, NumberStyles.Currency, info)
                                    importRow.Item("TRNTYPE") = "CREDIT"
                                    importRow.Item("FITID") = currentRow(2).Trim
                                    importRow.Item("Account") = defAccount

                                    'add import data to table to import to QuickBooks
                                    table.Rows.Add(importRow)

                                    'Add fee
                                    If IsNumeric(currentRow(16).Trim) Then
                                        Dim feeRow As DataRow = table.NewRow
                                        feeRow.Item("Date") = curDate
                                        feeRow.Item("Memo") = $"Fee for transaction {currentRow(2).Trim}"
                                        ' The fee is stored negated, so a fee of 0.25 becomes
                                        ' -0.25. Its FITID gets a _FEE suffix so it stays distinct
                                        ' from the sale's FITID.
                                        feeRow.Item("Amount") = Double.Parse(currentRow(16).Trim, NumberStyles.Currency, info) * -1
                                        feeRow.Item("TRNTYPE") = "FEE"
                                        feeRow.Item("FITID") = $"{currentRow(2).Trim}_FEE"
                                        feeRow.Item("Account") = defAccount

                                        table.Rows.Add(feeRow)
                                    End If

                                    'add date to list that later determines start and end date of the entire import range
                                    If Not dates.Contains(curDate) Then dates.Add(curDate)
                                End If
                            End If
                        Catch ex As Exception
                            ' Any failure in a row, such as too few fields or an amount that will
                            ' not parse, is counted under its message text and reading moves on.
                            If errorCounter.ContainsKey(ex.Message) Then
                                errorCounter(ex.Message) += 1
                            Else
                                errorCounter.Add(ex.Message, 1)
                            End If
                        End Try
                    End While
                End Using
            Else
                Return Nothing
            End If
        End Using

        ' Covers both an empty file and a file where no row passed the status and date checks.
        If table.Rows.Count = 0 Then
            bgWorker.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        Try

            ' Sorting DefaultView orders only the view; table.Rows stay in file order.
            table.DefaultView.Sort = "Date, FITID ASC"

            'Add account to list of accounts to be added to QuickBooks, as well as starting balance
            For Each acc As String In (From w As DataRow In table.Rows Select w("Account")).Distinct.ToList
                Dim newRow As DataRow = accounts.NewRow
                ' The balance is the sum of every Amount in the table, not just this account's
                ' rows. For example, a 10.00 credit and a 0.25 fee give 9.75.
                newRow.ItemArray = {acc, acc, "Current / Checking", currency, (From w As DataRow In table.Rows Select CDbl(w("Amount"))).Sum}
                accounts.Rows.Add(newRow)
            Next

            bgWorker.Text = "Ready ..."

            If errorCounter.Count > 0 Then
                Dim mString As New StringBuilder
                ' Each distinct message appears once with its count, so a message seen three times
                ' shows as "message (3)".
                Array.ForEach(errorCounter.Keys.ToArray, Sub(x As String) mString.Append(x & " (" & errorCounter(x) & ")" & vbNewLine))
                MessageBox.Show(mString.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                mString.Length = 0
            End If

            ' startDate and endDate are the first and last dates in the order they first appear in
            ' the file, not the earliest and latest dates.
            Return New Dictionary(Of String, Object) From {
                {"startDate", dates.First},
                {"endDate", dates.Last},
                {"acType", "CR"},
                {"multiCurrency", False},
                {"accountNumber", defAccount}
            }
        Catch exx As Exception
            MessageBox.Show(exx.Message, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Tag holds args("version") as a string. The 140 by 35 size stays fixed because AutoSize is
    ''' off.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {
            .Text = "SumUp",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args.Item("version")),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False
        }
    End Function
End Class
