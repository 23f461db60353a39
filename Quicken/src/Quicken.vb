' Imports a tab-delimited Quicken text export into the caller's transaction, account and payee
' tables, and supplies the toolbar button for this importer. LoadFile asks the user for a file and
' streams it through a TextFieldParser. Each dated line becomes a transaction row with a per-day
' FITID, and split groups, payees and parse failures are collected along the way. Split groups are
' held back until the whole file is read; the user then chooses between importing the child lines
' or only the parent. Finally it adds new payees and one account row holding the last running
' balance, and returns the date range and balances.
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class Quicken
    Implements IBasicInterface

    Public ownDialog As Boolean = True

    ''' <summary>
    ''' Builds a fixed-size, text-only button whose Tag carries the caller's version string; args
    ''' must contain a version key, or the lookup throws KeyNotFoundException.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As System.Windows.Forms.ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {.Text = "Quicken", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled or the file yields no transaction rows;
    ''' otherwise fills the passed tables in place and returns the statement's date range and
    ''' balances. The caller's filePath value is replaced by the file the user picks.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        ' The arguments arrive as Objects and are converted implicitly, so each key must be
        ' present and hold the expected type; the tables and balances dictionary are the caller's
        ' own and are changed in place.
        Dim transTable As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currencyAbbr As String = args("currency")
        Dim accountTable As DataTable = args("accounts")
        Dim defAccountNumber As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        ' Counts transactions per date so each one gets a distinct numeric suffix in its FITID.
        Dim fitidCounter As New Dictionary(Of Date, Integer)
        Dim balances As Dictionary(Of String, Double) = args("balances")
        Dim payeeTable As DataTable = args("payeeTable")
        Dim currentLine As String() = Nothing
        Dim newRow As DataRow = Nothing
        Dim newDate As Date = Nothing
        Dim netAmount As Decimal = 0
        Dim payee As String = Nothing
        ' Maps each exception message to how many lines failed with it, for the summary shown
        ' after loading.
        Dim failedRecords As New Dictionary(Of String, Integer)
        Dim payeeList As New List(Of String)
        Dim categoryList As New List(Of String)
        ' Holds each split group keyed by its order of discovery; element 0 is the parent row and
        ' the rest are its child lines.
        Dim splitTransactions As New Dictionary(Of Integer, List(Of DataRow))
        ' True when the previous split group stopped on a line it had already read, so the next
        ' pass reuses currentLine instead of reading a new one.
        Dim splits = False
        Using ofd As New OpenFileDialog With {.Title = "Select Quicken TXT file", .Filter = "TXT Files (*.txt)|*.txt;"}
            If ofd.ShowDialog() = DialogResult.OK Then
                ' Both tables are emptied only after the user confirms a file; cancelling leaves
                ' them untouched.
                transTable.Rows.Clear()
                accountTable.Rows.Clear()
                filePath = ofd.FileName
                ' Starts the running balance at zero; Add throws if balances already holds this
                ' currency key.
                balances.Add(currencyAbbr, 0)
                ' The file is read as Windows-1252 text, split on tabs, with quoted fields allowed
                ' to contain tabs.
                Using parser As New FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = {vbTab}}
                    ' The caller's date format is tried first unless it is Default; d/M/yyyy is
                    ' tried as a fallback in every case.
                    Dim dateFormat As String = If(CStr(args("dateFormat")).Equals("Default"), Nothing, CStr(args("dateFormat")))
                    ' AndAlso binds tighter than OrElse, so the loop runs once more at end of file
                    ' when a split group left an unprocessed line in currentLine.
                    While Not parser.EndOfData OrElse splits AndAlso currentLine IsNot Nothing
                        currentLine = If(splits, currentLine, parser.ReadFields)
                        splits = False
                        progress.Text = "Loading Quicken TXT file .... line: " & CStr(parser.LineNumber)
                        progress.Invalidate()
                        ' Lines whose first field parses as neither date format, such as headers,
                        ' blank lines or stray detail lines, are skipped.
                        If Not IsNothing(dateFormat) AndAlso Date.TryParseExact(currentLine(0).Trim, dateFormat, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, newDate) OrElse Date.TryParseExact(currentLine(0).Trim, "d/M/yyyy", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, newDate) Then
                            ' Opening balance lines create no row and touch neither the balance
                            ' nor the FITID counter.
                            If currentLine(2).Contains("Opening Balance") Then
                            Else
                                ' The balance is overwritten on each dated line with a numeric
                                ' column 6, so the account row ends with the last such value.
                                If IsNumeric(currentLine(6).Trim) Then
                                    balances(currencyAbbr) = CDec(currentLine(6).Trim)
                                End If
                                If fitidCounter.ContainsKey(newDate) Then
                                    fitidCounter(newDate) += 1
                                Else
                                    fitidCounter.Add(newDate, 1)
                                End If

                                ' Any exception below, such as a line with too few fields or an
                                ' unparsable amount, drops this line and is tallied in
                                ' failedRecords instead of stopping the import.
                                Try
                                    If Not String.IsNullOrEmpty(currentLine(1).Trim) AndAlso Not categoryList.Contains(currentLine(1).Trim) AndAlso Not IsNumeric(currentLine(1).Trim) Then
                                        categoryList.Add(currentLine(1).Trim)
                                    End If
                                    newRow = transTable.NewRow
                                    newRow.Item("Date") = newDate
                                    ' FITID is the date plus the day's counter padded to three
                                    ' digits: the third line on one day gives FITID, then
                                    ' yyyyMMdd, then 003. D3 is only a minimum width, so a
                                    ' thousandth line on one day gets four digits.
                                    newRow.Item("FITID") = "FITID" & Format(newDate, "yyyyMMdd") & fitidCounter(newDate).ToString("D3")
                                    payee = currentLine(2).Trim
                                    ' Column 3 holds debits and column 5 credits; a debit is
                                    ' negated so outflows are negative. Both parse with en-GB
                                    ' rules and NumberStyles.Any, so a currency symbol and
                                    ' thousands separators are accepted.
                                    If Not String.IsNullOrEmpty(currentLine(3).Trim) Then
                                        netAmount = Decimal.Parse(currentLine(3), Globalization.NumberStyles.Any, Globalization.CultureInfo.GetCultureInfo("en-GB")) * -1
                                        ' A numeric column 1 is a cheque number, kept as
                                        ' Reference; otherwise its code picks the type: D/D gives
                                        ' DIRECTDEBIT, EFT gives PAYMENT, anything else DEBIT.
                                        If IsNumeric(currentLine(1).Trim) Then
                                            newRow.Item("TRNTYPE") = "CHECK"
                                            newRow.Item("Reference") = currentLine(1).Trim
                                        Else
                                            newRow.Item("TRNTYPE") = If(currentLine(1).Trim.Equals("D/D"), "DIRECTDEBIT", If(currentLine(1).Trim.Equals("EFT"), "PAYMENT", "DEBIT"))
                                        End If
                                    Else
                                        netAmount = Decimal.Parse(currentLine(5), Globalization.NumberStyles.Any, Globalization.CultureInfo.GetCultureInfo("en-GB"))
                                        newRow.Item("TRNTYPE") = If(currentLine(1).Trim.Equals("DEP"), "DEP", "CREDIT")
                                    End If
                                    ' Finds the cells holding the cat: and memo: markers, whose
                                    ' values sit in the following cell. FirstOrDefault yields 0
                                    ' when there is no marker, which the > 0 tests below treat as
                                    ' absent.
                                    Dim iCategory = currentLine.Where(Function(x) x.Trim.Equals("cat:")).Select(Function(x) Array.IndexOf(currentLine, x)).FirstOrDefault
                                    Dim iMemo = currentLine.Where(Function(x) x.Trim.Equals("memo:")).Select(Function(x) Array.IndexOf(currentLine, x)).FirstOrDefault
                                    If Not IsNothing(iMemo) AndAlso iMemo > 0 Then
                                        Dim tMemo As String = currentLine(iMemo + 1).Trim
                                        newRow.Item("Memo") = If(IsDBNull(newRow.Item("Memo")), tMemo, (newRow.Item("Memo") & " [" & tMemo & "]").replace("]]", "]").replace("[[", "["))
                                    Else
                                        ' Without a memo: marker, column 10 supplies the memo;
                                        ' column 8 is the last fallback when neither memo nor
                                        ' category gave any text.
                                        If Not String.IsNullOrEmpty(currentLine(10).Trim) Then
                                            newRow.Item("Memo") = currentLine(10).Trim
                                        End If
                                    End If
                                    If Not IsNothing(iCategory) AndAlso iCategory > 0 Then
                                        Dim Category As String = currentLine(iCategory + 1).Trim
                                        ' Appends the category in brackets, so memo Rent with
                                        ' category Housing becomes Rent [Housing]; collapsing ]]
                                        ' and [[ keeps an already bracketed category from doubling
                                        ' its brackets.
                                        newRow.Item("Memo") = If(IsDBNull(newRow.Item("Memo")), Category, (newRow.Item("Memo") & " [" & Category & "]").replace("]]", "]").replace("[[", "["))
                                    End If
                                    If IsDBNull(newRow.Item("Memo")) AndAlso Not String.IsNullOrEmpty(currentLine(8).Trim) Then newRow.Item("Memo") = currentLine(8).Trim
                                    newRow.Item("Payee") = payee
                                    newRow.Item("Amount") = netAmount
                                    newRow.Item("Currency") = currencyAbbr
                                    ' Rows carry the same fixed account number that the account
                                    ' row built after the loop uses.
                                    newRow.Item("Account") = "1234567890"
                                    ' Contains tests for a cell equal to SPLIT. The parent row is
                                    ' not added to the table here; it becomes element 0 of its
                                    ' group and is decided on after the whole file is read.
                                    If currentLine.Contains("SPLIT") Then 'multiple categories
                                        splits = True
                                        ' Later code reads ItemArray indexes 1, 4, 5, 6 and 7 as
                                        ' Date, Memo, Payee, Reference and TRNTYPE, so the table's
                                        ' column order must match.
                                        Dim originaltrans As Object() = newRow.ItemArray
                                        Dim repeat = True
                                        Dim newRows As New List(Of DataRow)
                                        newRows.Add(newRow)
                                        ' Reads the group's detail lines until the next dated line
                                        ' or end of file. repeat is True when a new line must be
                                        ' read and False when currentLine already holds one read
                                        ' by the previous pass.
                                        While True
                                            If repeat Then currentLine = parser.ReadFields
                                            ' A dated line ends the group without being consumed;
                                            ' splits stays True so the outer loop processes that
                                            ' line next.
                                            If currentLine Is Nothing OrElse Date.TryParseExact(currentLine(0).Trim, "d/M/yyyy", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, newDate) Then
                                                Exit While
                                            ElseIf Not (String.IsNullOrEmpty(currentLine(5).Trim) AndAlso String.IsNullOrEmpty(currentLine(3).Trim)) Then
                                                fitidCounter(CDate(originaltrans(1))) += 1
                                                ' When the previous child was not completed by a
                                                ' memo-only line it is still pending, so it is
                                                ' stored before newRow is replaced.
                                                If Not repeat Then newRows.Add(newRow)
                                                ' Column 2 text after its first space becomes a
                                                ' bracketed memo part, so Cat Food Items gives [Food
                                                ' Items]; text without a space is kept whole.
                                                Dim newMemo As String = If(String.IsNullOrEmpty(currentLine(2).Trim), Nothing,
                                                If(currentLine(2).Contains(" "), "[" & currentLine(2).Substring(currentLine(2).IndexOf(" ")).Trim & "]", currentLine(2).Trim))
                                                newRow = transTable.NewRow
                                                ' Child FITIDs continue the parent date's counter,
                                                ' so children take the suffixes following the
                                                ' parent's.
                                                newRow.Item("FITID") = "FITID" & Format(CDate(originaltrans(1)), "yyyyMMdd") & fitidCounter(CDate(originaltrans(1))).ToString("D3")
                                                ' A credit in column 5 stays positive; otherwise
                                                ' column 3 is read and negated, as for the parent.
                                                newRow.Item("Amount") = Decimal.Parse(currentLine(If(String.IsNullOrEmpty(currentLine(5).Trim), 3, 5)), Globalization.NumberStyles.Any, Globalization.CultureInfo.GetCultureInfo("en-GB")) * If(String.IsNullOrEmpty(currentLine(5).Trim), -1, 1)
                                                newRow.Item("Memo") = String.Join(" ", originaltrans(4), newMemo)
                                                newRow.Item("TRNTYPE") = originaltrans(7)
                                                newRow.Item("Currency") = currencyAbbr
                                                newRow.Item("Account") = "1234567890"
                                                newRow.Item("Date") = CDate(originaltrans(1))
                                                newRow.Item("Reference") = originaltrans(6)
                                                newRow.Item("Payee") = originaltrans(5)
                                                ' Reads ahead to see whether this child continues on
                                                ' a memo-only line or the group has ended.
                                                currentLine = parser.ReadFields
                                                ' A non-empty first column means a new transaction,
                                                ' and the end of the file ends the group too, so the
                                                ' pending child is stored and the group ends.
                                                If currentLine Is Nothing OrElse Not String.IsNullOrEmpty(currentLine(0).Trim) Then
                                                    newRows.Add(newRow)
                                                    Exit While
                                                End If
                                                ' False makes the next pass examine the line just
                                                ' read instead of reading another.
                                                repeat = False
                                            Else
                                                ' A line without amounts completes the pending
                                                ' child with more memo text.
                                                If Not IsNothing(newRow) Then
                                                    newRow.Item("Payee") = originaltrans(5)
                                                    newRow.Item("Memo") = String.Join(" ", {CStr(newRow.Item("Memo")), currentLine(2).Trim})
                                                    newRows.Add(newRow)
                                                    newRow = Nothing
                                                End If
                                                repeat = True
                                            End If
                                        End While
                                        ' Keys run 0, 1, 2 in file order, since each new key is
                                        ' the current count.
                                        splitTransactions.Add(splitTransactions.Keys.Count, newRows)
                                    Else
                                        transTable.Rows.Add(newRow)
                                    End If
                                    ' Each payee name is collected once, and only when column 1 of
                                    ' currentLine is not DEP.
                                    If Not IsNothing(payee) AndAlso Not payeeList.Contains(payee) AndAlso (currentLine Is Nothing OrElse Not currentLine(1).Trim.Equals("DEP")) Then
                                        payeeList.Add(payee)
                                        payee = Nothing
                                    End If
                                Catch ex As Exception
                                    If failedRecords.ContainsKey(ex.Message) Then
                                        failedRecords(ex.Message) += 1
                                    Else
                                        failedRecords.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        End If
                    End While
                    ' Split groups are resolved only after the whole file is read, with one
                    ' question covering all of them.
                    If splitTransactions.Keys.Count > 0 Then
                        Dim splitRegex As New Regex("\[.*?\]") ' Define the regex pattern to find text between square brackets
                        Dim Category As String = Nothing ' Variable to store the extracted category
                        Dim answer As DialogResult = MessageBox.Show("This file contains " & splitTransactions.Keys.Count & " split transactions." & vbCrLf & "Do you wish to import split transactions?" & vbCrLf & vbCrLf &
                            "1. Select Yes to import the split transactions" & vbCrLf & "2. Select No to import the parent transaction (gross amount)" & vbCrLf & vbCrLf,
                            "Split transactions", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If answer = DialogResult.Yes Then
                            For Each cat In splitTransactions.Keys
                                Dim splitRow() As DataRow = splitTransactions(cat).ToArray
                                ' Yes imports the child rows and leaves out the parent at index 0;
                                ' IndexOf compares references, so any further appearance of the
                                ' parent object is left out too.
                                For Each row In splitRow.Where(Function(w) Array.IndexOf(splitRow, w) <> 0).Select(Function(w) w).ToList
                                    Try
                                        ' The lazy regex takes the first bracketed span; Replace
                                        ' removes it wherever it occurs and it is appended once,
                                        ' so [Food] weekly shop becomes weekly shop [Food] with a
                                        ' leading space.
                                        Category = splitRegex.Match(CStr(row.Item("Memo"))).ToString ' Extract the Category from the Memo field
                                        row.Item("Memo") = If(String.IsNullOrEmpty(Category), row.Item("Memo"), CStr(row.Item("Memo")).Replace(Category, Nothing) & " " & Category) ' Move the Category to the end of the Memo field
                                        ' A row the table rejects is skipped without being counted
                                        ' in failedRecords.
                                        transTable.Rows.Add(row)
                                    Catch ex As Exception
                                    End Try
                                Next
                            Next
                        Else
                            ' No imports only each group's parent row, which carries the gross
                            ' amount, with its category moved to the end of the memo.
                            For Each cat In splitTransactions.Keys
                                Dim originaltrans As List(Of DataRow) = splitTransactions(cat)
                                Try
                                    Dim splitRow = originaltrans.Where(Function(w) Array.IndexOf(originaltrans.ToArray, w) = 0).Select(Function(w) w).FirstOrDefault
                                    If Not IsDBNull(splitRow.Item("Memo")) Then
                                        Category = splitRegex.Match(CStr(splitRow.Item("Memo"))).ToString ' Extract the Category from the Memo field
                                        splitRow.Item("Memo") = If(String.IsNullOrEmpty(Category), CStr(splitRow.Item("Memo")), CStr(splitRow.Item("Memo")).Replace(Category, Nothing) & " " & Category) ' Move the Category to the end of the Memo field
                                    End If
                                    transTable.Rows.Add(splitRow)
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    End If
                    ' An empty result returns Nothing, the same as a cancelled dialog, with the
                    ' error left in the status label.
                    If transTable.Rows.Count = 0 Then
                        progress.Text = "ERROR: File does not contain any transactions."
                        Return Nothing
                    End If
                    If failedRecords.Count > 0 Then
                        Dim sb As New StringBuilder
                        ' Each distinct failure message is listed with its count in brackets.
                        Array.ForEach(failedRecords.Keys.ToArray, Sub(x) sb.Append(x & " (" & failedRecords(x) & ")" & vbCrLf))
                        MessageBox.Show(sb.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        sb.Length = 0
                    End If
                    If payeeList.Count > 0 Then
                        ' Payee names are whitespace-collapsed, cut to their first 32 characters
                        ' and trimmed before being compared with and added to the NAME column.
                        Dim nameRegex As New Regex(".{0,32}")
                        For Each pay In payeeList
                            ' The existing names are re-read for every payee, so two source names
                            ' that shorten to the same text add only one row.
                            If Not String.IsNullOrEmpty(pay) AndAlso Not payeeTable.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("NAME"))).ToList.Contains(nameRegex.Match(Regex.Replace(pay.Trim, "\s+", " ")).Value.Trim) Then
                                Dim payeeRow As DataRow = payeeTable.NewRow
                                ' replaces multiple whitespace characters with a single whitespace (" ") character
                                payeeRow("NAME") = nameRegex.Match(Regex.Replace(pay.Trim, "\s+", " ")).Value.Trim
                                payeeTable.Rows.Add(payeeRow)
                            End If
                        Next
                    End If
                    ' build account table
                    newRow = accountTable.NewRow
                    Try
                        ' The six values must follow accountTable's column order; the balance is
                        ' the last numeric column 6 value, or 0 when there was none. If the
                        ' assignment throws, the error is ignored and the row is still added with
                        ' its default values.
                        newRow.ItemArray = {"1234567890", "1234567890", "Current / Checking", currencyAbbr, balances(currencyAbbr), 1}
                    Catch ex As Exception
                    End Try
                    accountTable.Rows.Add(newRow)

                    ' sort datatable by date then fitid
                    transTable.DefaultView.Sort = "Date, FITID ASC"
                    ' The view sort leaves Rows in insertion order, so the date range comes from a
                    ' separately sorted list of column 1 values; at least one row exists here, so
                    ' First and Last are defined.
                    Dim dates As List(Of Date) = transTable.Rows.Cast(Of DataRow).Select(Function(x) CDate(x(1))).OrderBy(Function(q) q).ToList
                    progress.Text = "Ready ..."
                    ' Returns the first and last transaction dates, a fixed account type of CR and
                    ' the updated balances, with accountNumber left as Nothing.
                    Return New Dictionary(Of String, Object) From {{"startDate", dates.First}, {"endDate", dates.Last}, {"acType", "CR"}, {"multiCurrency", False}, {"accountNumber", Nothing}, {"balances", balances}}
                End Using
            End If
        End Using
        ' Reached only when the file dialog is cancelled.
        Return Nothing
    End Function

End Class
