' Reads a delimited bank statement export into caller-supplied DataTables and returns a summary of
' the loaded period and currencies. LoadFile first calls DetectDelimiter, which scans the whole
' file once. It then parses each record into a transaction row, builds per-account totals and a
' list of new payee names, and shows all collected error messages in one dialog. Per-row failures
' are counted by message text instead of stopping the load. GetButton only builds the toolbar
' entry and shares no state with loading.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class NatWest
    Implements IBasicInterface

    ''' <summary>
    ''' args must hold the keys table, filePath, currency, accounts, defAccount, progress,
    ''' payeeTable and balances, or the lookup throws before any work starts. The output and account
    ''' tables are cleared, so their earlier rows are lost, while the payee table is only appended
    ''' to.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile

        Dim dtOutput As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim Currency As String = args("currency")
        Dim dtAccounts As DataTable = args("accounts")
        Dim DefAccount As String = args("defAccount")
        Dim tslResults As ToolStripStatusLabel = args("progress")

        ' Counts transactions per date so that each one gets a sequence number in its FITID.
        Dim TRNCtr As New Dictionary(Of DateTime, Integer)
        Dim dtPayee As DataTable = args("payeeTable")

        Dim balances As Dictionary(Of String, Double) = args("balances")

        dtOutput.Rows.Clear()
        dtAccounts.Rows.Clear()

        Dim tline As String() = Nothing
        Dim row As DataRow = Nothing
        Dim _Date As DateTime = Nothing
        ' Maps each exception message to how often it occurred, so a repeated failure is reported
        ' once with a count.
        Dim errorCollection As New Dictionary(Of String, Integer)
        Dim Amount As Decimal = -9999999999D
        Dim balDate As DateTime = Nothing
        Dim names As New List(Of String)
        Dim ukCulture As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")

        ' Matches the first 0 to 32 characters, which is used to cap payee names at 32 characters.
        Dim payeeRegex = New Regex(".{0,32}")

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.Default)

            MyReader.HasFieldsEnclosedInQuotes = True
            MyReader.Delimiters = {DetectDelimiter(filePath)}

            While Not MyReader.EndOfData
                Try
                    tline = MyReader.ReadFields


                    ' Column 9 must parse as a date, tried day-first under en-GB before the
                    ' current culture. A record whose date fails both, such as a header line, is
                    ' skipped silently. A record with fewer fields throws and is counted by the
                    ' outer handler.
                    If Date.TryParse(tline(9).Trim, ukCulture, DateTimeStyles.None, _Date) OrElse Date.TryParse(tline(9).Trim, CultureInfo.CurrentCulture, DateTimeStyles.None, _Date) Then
                        Try
                            If TRNCtr.ContainsKey(_Date) Then
                                TRNCtr(_Date) += 1
                            Else
                                TRNCtr.Add(_Date, 1)
                            End If

                            row = dtOutput.NewRow
                            row("Date") = _Date
                            ' The counter is bumped before the row is added, so a row that later
                            ' fails still uses up a number. For example, the third row on a day
                            ' gets "FITID", the yyyyMMdd date and "003".
                            row("FITID") = "FITID" & Format(_Date, "yyyyMMdd") & TRNCtr(_Date).ToString("D3")
                            ' Column 16 is the debit and column 17 the credit, and a blank column
                            ' 16 selects 17. The text is parsed with en-GB number rules and keeps
                            ' whatever sign the file gives it.
                            row("Amount") = Decimal.Parse(tline(If(String.IsNullOrEmpty(tline(16).Trim), 17, 16)), ukCulture)
                            row("TRNTYPE") = If(String.IsNullOrEmpty(tline(16).Trim), "CREDIT", "DEBIT")
                            row("Currency") = tline(4).Trim
                            row("Account") = tline(1).Trim

                            ' Joins column 14 and then column 13 with a space, skipping blanks, so
                            ' "A" and "" give "A". When both are blank, Reference stays unset.
                            If Not String.IsNullOrEmpty(tline(14).Trim) OrElse Not String.IsNullOrEmpty(tline(13).Trim) Then
                                row("Reference") = String.Join(" ", {tline(14).Trim, tline(13).Trim}.Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) x).ToArray).Trim
                            End If

                            ' Columns 10 and 11 swap roles by sign: a positive amount takes its
                            ' memo from 10 and its payee from 11, and zero or negative does the
                            ' reverse.
                            If CDec(row("Amount")) > 0D Then
                                row("Memo") = tline(10).Trim
                                row("Payee") = tline(11).Trim
                            Else
                                row("Memo") = tline(11).Trim
                                row("Payee") = tline(10).Trim
                            End If

                            If Not String.IsNullOrEmpty(tline(15).Trim) Then
                                ' A known code in column 15 overrides the CREDIT/DEBIT type, and
                                ' an unknown code leaves it as it is.
                                Select Case tline(15).Trim
                                    Case "D/D"
                                        row("TRNTYPE") = "DIRECTDEBIT"
                                    Case "ITL", "STF"
                                        row("TRNTYPE") = "XFER"
                                    Case "S/O"
                                        row("TRNTYPE") = "REPEATPMT"
                                    Case "IBP"
                                        row("TRNTYPE") = "PAYMENT"
                                End Select
                            End If

                            ' When column 10 starts with FROM or TO and its trimmed text splits
                            ' into exactly two parts at single spaces, the row becomes a transfer.
                            ' This overrides any type set above.
                            If tline(10).StartsWith("FROM") OrElse tline(10).StartsWith("TO") Then
                                If tline(10).Trim.Split(" ").Count = 2 Then
                                    row("TRNTYPE") = "XFER"
                                    row("Memo") = tline(10).Trim
                                    row("Payee") = tline(10).Trim
                                End If
                            End If

                            ' Only negative, non-transfer, non-numeric payees not yet in names are
                            ' cleaned and collected. The Contains check uses the raw payee while
                            ' the cleaned value is stored, so two raw spellings can add the same
                            ' cleaned name. The payee-table step below skips the repeat.
                            If (Not row("TRNTYPE").Equals("XFER")) AndAlso (Not (IsNumeric(row("Payee")))) AndAlso CDec(row("Amount")) < 0D AndAlso (Not IsDBNull(row("Payee"))) AndAlso (Not names.Contains(CStr(row("Payee")))) Then
                                ' Because AndAlso binds tighter than OrElse, this excludes exactly
                                ' the records matched by the transfer rule above.
                                If (Not tline(10).StartsWith("FROM")) AndAlso (Not tline(10).StartsWith("TO")) OrElse tline(10).Trim.Split(" ").Count <> 2 Then
                                    ' Whitespace runs collapse to one space, then the name is cut
                                    ' to 32 characters and trimmed again, so "SHOP   NAME  "
                                    ' becomes "SHOP NAME".
                                    row("Payee") = (payeeRegex.Match(Regex.Replace(CStr(row("Payee")).Trim, "\s+", " ")).Value).Trim
                                    names.Add(CStr(row("Payee")))
                                End If
                            End If

                            dtOutput.Rows.Add(row)
                        Catch ex As Exception
                            If errorCollection.ContainsKey(ex.Message) Then
                                errorCollection(ex.Message) += 1
                            Else
                                errorCollection.Add(ex.Message, 1)
                            End If
                        End Try
                    End If
                Catch ex As Exception
                    If errorCollection.ContainsKey(ex.Message) Then
                        errorCollection(ex.Message) += 1
                    Else
                        errorCollection.Add(ex.Message, 1)
                    End If
                End Try
            End While
        End Using


        ' Returns Nothing, which the caller must handle, and errors counted so far are not shown
        ' on this path.
        If dtOutput.Rows.Count = 0 Then

            tslResults.Text = "ERROR: File does not contain any transactions."
            Return Nothing

        End If

        ' When all rows share one currency, it replaces the caller's currency as the primary one;
        ' otherwise the passed-in value is returned.
        Dim currencies = dtOutput.Rows.Cast(Of Object).Select(Function(x) CType(CType(x, DataRow)("Currency"), String)).Distinct.ToArray
        If currencies.Count = 1 Then
            Currency = currencies.First
        End If

        Dim accounts = dtOutput.Rows.Cast(Of Object).Select(Function(x) CType(CType(x, DataRow)("Account"), String)).Distinct.ToArray
        Dim startDate As DateTime
        Dim endDate As DateTime

        Try
            ' Adds one accounts row per account and currency pair, using the sum of that pair's
            ' amounts as the balance, so amounts 100 and -40 give 60. The ItemArray order must
            ' match the accounts table's columns.
            For Each acct In accounts

                Dim srows = dtOutput.Rows.Cast(Of Object).Where(Function(x) CType(x, DataRow)("Account").Equals(acct))
                Dim curs = srows.Select(Function(x) CType(CType(x, DataRow)("Currency"), String)).Distinct().ToArray
                For Each cur In curs
                    Amount = dtOutput.Rows.Cast(Of Object).Where(Function(x) CType(x, DataRow)("Account").Equals(acct) AndAlso CType(x, DataRow)("Currency").Equals(cur)).Select(Function(x) CType(CType(x, DataRow)("Amount"), Decimal)).Sum

                    Dim R = dtAccounts.NewRow
                    R.ItemArray = {acct, acct, "Current / Checking", cur, Amount, 1}
                    dtAccounts.Rows.Add(R)
                Next
            Next

        Catch ex As Exception
            If errorCollection.ContainsKey(ex.Message) Then
                errorCollection(ex.Message) += 1
            Else
                errorCollection.Add(ex.Message, 1)
            End If
        End Try

        ' Names not already in the payee table's NAME column are appended, and empty names are
        ' skipped.
        If names.Count > 0 Then
            For Each nm In names
                Try
                    If String.IsNullOrEmpty(nm) Then Continue For
                    If Not dtPayee.Rows.Cast(Of Object).Select(Function(x) CType(CType(x, DataRow)("NAME"), String)).ToList.Contains(nm) Then
                        Dim rw = dtPayee.NewRow
                        rw.Item("NAME") = nm
                        dtPayee.Rows.Add(rw)
                    End If
                Catch ex As Exception
                    If errorCollection.ContainsKey(ex.Message) Then
                        errorCollection(ex.Message) += 1
                    Else
                        errorCollection.Add(ex.Message, 1)
                    End If
                End Try
            Next
        End If

        ' Only the default view is sorted, and the rows themselves stay in file order.
        dtOutput.DefaultView.Sort = "Date, FITID ASC"
        tslResults.Text = "Ready ..."

        If errorCollection.Count > 0 Then
            Dim sb As New System.Text.StringBuilder
            Array.ForEach(errorCollection.Keys.ToArray, Sub(x) sb.Append(x & " (" & errorCollection(x) & ")" & vbNewLine))
            MessageBox.Show(sb.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            sb.Length = 0
        End If

        ' Reads the date by column index 1, which relies on Date being the table's second column.
        ' The empty case returned earlier, so First and Last have rows to read.
        Dim sortedDates = dtOutput.Rows.Cast(Of Object).Select(Function(x) CDate(CType(x, DataRow)(1))).OrderBy(Function(q) q).ToList
        startDate = sortedDates.First
        endDate = sortedDates.Last
        ' Rows without a currency are ignored, and more than one distinct value sets
        ' multiCurrency.
        Dim currency2 = dtOutput.Rows.Cast(Of Object).Where(Function(x) Not IsDBNull(CType(x, DataRow)("Currency"))).Select(Function(x) CType(CType(x, DataRow)("Currency"), String)).ToList.Distinct.ToArray

        ' acType is fixed at "CR" and accountNumber is always Nothing.
        Return New Dictionary(Of String, Object) From {{"startDate", startDate}, {"endDate", endDate}, {"acType", "CR"}, {"multiCurrency", currency2.Count > 1}, {"priCur", Currency}, {"accountNumber", Nothing}}

    End Function

    ''' <summary>
    ''' args must hold a version entry, which is stored in the button's Tag. The button has a fixed
    ''' size and shows text only.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton

        Return New ToolStripButton With {.Text = "NatWest (UK)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CType(args("version"), String), .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}

    End Function

    ''' <summary>
    ''' Sums, over every line, how many pieces a comma, a tab and a semicolon each split the line
    ''' into, and picks the largest total. Every line adds at least one to each count, so a file
    ''' with none of them still yields a comma. On a tie Aggregate keeps the later entry, so
    ''' semicolon beats tab and tab beats comma.
    ''' </summary>
    Private Shared Function DetectDelimiter(filepath As String) As String

        Dim delimeterCounter As New Dictionary(Of String, Integer) From {{"cm", 0}, {"tb", 0}, {"sc", 0}}
        Dim tline As String = Nothing
        Dim delimiterKey As String

        Using sR As New System.IO.StreamReader(filepath)
            While Not sR.EndOfStream
                Try
                    tline = sR.ReadLine
                    delimeterCounter("cm") += tline.Split(",").Count
                    delimeterCounter("tb") += tline.Split(vbTab).Count
                    delimeterCounter("sc") += tline.Split(";").Count
                Catch ex As Exception

                End Try
            End While

        End Using

        delimiterKey = delimeterCounter.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
        If delimiterKey.Equals("sc") Then
            Return ";"
        ElseIf delimiterKey.Equals("tb") Then
            Return vbTab
        Else
            Return ","
        End If

    End Function

End Class
