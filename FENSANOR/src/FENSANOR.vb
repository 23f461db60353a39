' Reads a delimited bank statement export and fills caller-supplied DataTables with transactions,
' one account row and any new payee names, behind a plugin interface. GetButton gives the host a
' toolbar button, and LoadFile does the import. LoadFile first calls DetectDelimiter to pick comma
' or tab. It then scans for an "Account Number" line and a "Txn Date" header, and turns each later
' line whose first field parses as a date into a transaction row. Failures are tallied by message
' in one Errors dictionary and shown together at the end, so a bad line costs only itself.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Holds no state of its own; each LoadFile call works only on the tables and values passed in
''' args.
''' </summary>
Public Class FENSANOR
  Implements IBasicInterface

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Reads args("version") and keeps it in the button's Tag. AutoSize is off so the fixed 140 x 35
  ''' size holds.
  ''' </summary>
  Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
    Dim button = New ToolStripButton() With {
      .Text = "State Bank of India (IN)",
      .DisplayStyle = ToolStripItemDisplayStyle.Text,
      .Tag = CStr(args("version")),
      .Size = New Size(140, 35),
      .AutoSize = False,
      .ForeColor = Color.Transparent,
      .AutoToolTip = False
    }
    Return button
  End Function

  ''' <summary>
  ''' Expects the keys "table", "filePath", "currency", "accounts", "defAccount", "progress" and
  ''' "payeeTable". The tables must already have the columns written below. Both the transaction and
  ''' accounts tables are cleared first, so their earlier rows are lost. Returns Nothing when no
  ''' transaction row was added.
  ''' </summary>
  Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
    Dim ipTable = DirectCast(args("table"), DataTable)
    Dim ipFilePath = CStr(args("filePath"))
    Dim ipCurrency = CStr(args("currency"))
    Dim ipAccountsTable = DirectCast(args("accounts"), DataTable)
    Dim ipDefaultAccount = CStr(args("defAccount"))
    Dim ipProgressLabel = DirectCast(args("progress"), ToolStripStatusLabel)
    ' Counts rows per date so each FITID is unique within one file. For example, the third row
    ' dated 5 Mar 2020 gets FITID20200305003.
    Dim fitidDuplicates As New Dictionary(Of Date, Integer)
    Dim ipPayeeTable = DirectCast(args("payeeTable"), DataTable)
    ipTable.Rows.Clear()
    ipAccountsTable.Rows.Clear()
    Dim colValues As String() = Nothing
    Dim ipRow As DataRow = Nothing
    Dim ipDate As Date = Nothing
    Dim Errors As New Dictionary(Of String, Integer)

    ' Rows take whatever value this holds when they are built. An "Account Number" line replaces
    ' it only if it comes before the "Txn Date" header.
    Dim ipAccount = "1234567890"
    Dim ipAmount As Decimal = 0
    Dim payeeList As New List(Of String)
    ' Overwritten by the balance column of each row that parses. It ends as the last parsed
    ' balance and is written to the accounts row.
    Dim ipBalance As Decimal = -9999999999D

    If String.IsNullOrEmpty(ipCurrency) = True Then ipCurrency = "INR"

    'Read memo info .... 
    Dim pattern = "_(.+)_"
    Dim regex As New Regex(pattern, RegexOptions.IgnoreCase)
    Dim match As Match = Nothing

    'Read Transaction Table ....
    Using MyReader As New TextFieldParser(ipFilePath, System.Text.Encoding.GetEncoding(1252))
      MyReader.HasFieldsEnclosedInQuotes = True
      ' DetectDelimiter reads the whole file once before this parser starts.
      MyReader.Delimiters = {CStr(DetectDelimiter(ipFilePath))}
      Do Until MyReader.EndOfData

        colValues = MyReader.ReadFields()
        ' Lines before the header are only checked for the account number. The inner loop then
        ' consumes the rest of the file, so an "Account Number" line after the header is never
        ' seen.
        If colValues(0).Trim.Equals("Txn Date") Then

          Do Until MyReader.EndOfData
            colValues = MyReader.ReadFields()

            ' Rows whose first field is not a date, such as footer lines, are skipped. The
            ' invariant culture gives the English month abbreviations, like "Mar".
            If DateTime.TryParseExact(colValues(0).Trim, "d-MMM-yy", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, ipDate) = True OrElse DateTime.TryParseExact(colValues(0).Trim, "dd-MMM-yy", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, ipDate) = True Then
              ' If anything throws before Rows.Add, the row is dropped and the message is counted.
              Try

                'Write value to the datatable
                If fitidDuplicates.ContainsKey(ipDate) = True Then
                  fitidDuplicates(ipDate) += 1
                Else
                  fitidDuplicates.Add(ipDate, 1)
                End If

                ipRow = ipTable.NewRow()
                ipRow("Currency") = ipCurrency
                ipRow("Account") = ipAccount
                ipRow("Date") = ipDate
                ipRow("FITID") = "FITID" & Format(ipDate, "yyyyMMdd") & fitidDuplicates(ipDate).ToString("D3")
                ' Column 4 is used when it is non-empty, otherwise column 5. The sign is negative
                ' whenever column 5 is empty: "1,250.00" with an empty column 5 gives -1250, and
                ' an empty column 4 with "500.00" gives 500. If both are empty, Parse throws and
                ' the row is dropped.
                ipAmount = Decimal.Parse(If(String.IsNullOrEmpty(colValues(4).Trim), colValues(5).Trim, colValues(4).Trim), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"))
                ipRow("Amount") = ipAmount * If(String.IsNullOrEmpty(colValues(5).Trim), -1, 1)

                ' Zero counts as DEBIT. The memo checks below override this value, and a later
                ' check wins over an earlier one.
                ipRow("TRNTYPE") = If(CDec(ipRow("Amount")) > 0, "CREDIT", "DEBIT")
                ipRow("Memo") = Trim(colValues(2))
                ipRow("Payee") = Trim(colValues(3))

                'Interest
                If colValues(2).Trim.StartsWith("CREDIT INTEREST") Then
                  ipRow("TRNTYPE") = "INT"
                End If
                If colValues(2).Trim.Contains("ANNUAL FEE") OrElse colValues(2).Trim.Contains("FEE EXCESS") Then
                  ipRow("TRNTYPE") = "FEE"
                End If

                'Cheques
                If colValues(2).Trim.StartsWith("CASH CHEQUE") OrElse colValues(2).Trim.StartsWith("CHEQUE WDL") OrElse colValues(2).Trim.StartsWith("CHEQUE DEPOSIT") Then
                  ipRow("TRNTYPE") = "CHECK"
                  ' For "CASH CHEQUE" the payee is the text between the first and second hyphen,
                  ' and the reference is column 3. For the other cheque memos the payee is column
                  ' 3 without "TRANSFER", and the reference is the text after the last hyphen.
                  ipRow("Payee") = If(colValues(2).Trim.StartsWith("CASH CHEQUE"), Trim(colValues(2).Split("-")(1)), CStr(ipRow("Payee")).Replace("TRANSFER", String.Empty).Trim)
                  ipRow("Reference") = If(colValues(2).Trim.StartsWith("CASH CHEQUE"), Trim(colValues(3)), Trim(colValues(2).Split("-").Last))
                ElseIf colValues(2).Trim.StartsWith("TO TRANSFER") OrElse colValues(2).Trim.StartsWith("BY TRANSFER") Then
                  Try
                    ' Set before any parsing, so if the parsing below throws, the row is still
                    ' added as XFER with the fields set so far.
                    ipRow("TRNTYPE") = "XFER"
                    If colValues(2).Trim.StartsWith("TO TRANSFER") Then
                      'Destination
                      If colValues(3).Trim.EndsWith("TRANSFER TO") Then
                        'Second account number
                        Dim secondAccount = (colValues(2).Trim.Split(" ").Where(Function(x) x.Contains("_")).Select(Function(x) x.Trim).FirstOrDefault)
                        ' The reference is column 3 with the trailing "TRANSFER TO" removed. The
                        ' payee then comes from the memo's underscore token if there is one.
                        ipRow("Reference") = Trim(colValues(3).Replace("TRANSFER TO", String.Empty))
                        If IsNothing(secondAccount) Then
                          'Fallback : it's a transfer with no second accountnumber :(
                          Dim secondSplit As String() = colValues(2).Trim.Split(New String() {If(colValues(2).Contains(vbTab), vbTab, "  ")}, StringSplitOptions.None)
                          If secondSplit.Count > 1 Then
                            ipRow("Payee") = secondSplit.Last.Replace("--", String.Empty).Trim
                          Else
                            secondSplit = colValues(2).Trim.Split(New String() {If(colValues(2).Contains(vbTab), vbTab, " ")}, StringSplitOptions.None)
                            ' Keeps the words that come after "TRANSFER-INB" and drops the last
                            ' two. For "TO TRANSFER-INB ACME STORES REF 123" this gives "ACME
                            ' STORES". Positions come from Array.IndexOf, so a repeated word is
                            ' judged by its first place. If "TRANSFER-INB" is absent, IndexOf is
                            ' -1 and every word except the last two is kept.
                            ipRow("Payee") = String.Join(" ", secondSplit.Where(Function(z) Not (New Integer() {secondSplit.Count - 1, secondSplit.Count - 2}).Contains(Array.IndexOf(secondSplit, z)) AndAlso Array.IndexOf(secondSplit, z) > Array.IndexOf(secondSplit, "TRANSFER-INB")).Select(Function(y) y).ToArray).Replace("--", String.Empty)
                          End If
                          If Not IsDBNull(ipRow("Payee")) Then ipRow("Payee") = CStr(ipRow("Payee")).Replace("Payments", String.Empty).Trim
                        Else
                          ' "INB" and the underscore token both become "_", and the regex takes
                          ' the text between the outer underscores. For example, "TO TRANSFER-INB
                          ' ACME LTD AB_12 REF" becomes "TO TRANSFER-_ ACME LTD _ REF", which
                          ' yields "ACME LTD". With no match the payee is empty.
                          match = regex.Match(Trim(colValues(2).Replace("INB", "_").Replace(secondAccount, "_").Replace(secondAccount, "_")))
                          ipRow("Payee") = Trim(match.Groups(0).ToString().Replace("_", String.Empty))
                        End If
                      ElseIf colValues(2).Contains("For") AndAlso colValues(2).Contains("DDR") Then
                        ' The payee is the text after the last "DDR". The reference is the last
                        ' space-separated word of column 3.
                        Dim secondSplit As String() = colValues(2).Split(New String() {"DDR"}, StringSplitOptions.RemoveEmptyEntries)
                        ipRow("Payee") = secondSplit.Last.Replace("--", String.Empty)
                        ipRow("Reference") = colValues(3).Split(" ").Last.Trim
                      ElseIf colValues(3).Contains("/") Then     'FENSANOR has it's own file specification :(
                        ' The payee is the text after the last slash in column 3, and the
                        ' reference is the text before the first slash.
                        ipRow("Payee") = colValues(3).Split("/").Last.Trim
                        ipRow("Reference") = colValues(3).Split("/").First.Trim
                      ElseIf colValues(3).Trim.Contains("TRANSFER TO") Then
                        ' Splits column 3 on a tab, or else on a double space. The last piece
                        ' becomes the payee and the first becomes the reference.
                        Dim secondSplit As String() = colValues(3).Split(New String() {If(colValues(3).Contains(vbTab), vbTab, "  ")}, StringSplitOptions.RemoveEmptyEntries)
                        ipRow("Payee") = secondSplit.Last
                        ipRow("Reference") = secondSplit.First
                      End If
                    ElseIf colValues(2).Trim.StartsWith("BY TRANSFER-NEFT") Then
                      ' The NEFT reference is the text after the last "*".
                      ipRow("Reference") = colValues(2).Trim.Split("*").Last.Replace("--", String.Empty)
                    End If
                  Catch ex As Exception
                    ' Failures in memo parsing are counted, but the row is still added.
                    If Errors.ContainsKey(ex.Message) = True Then
                      Errors(ex.Message) += 1
                    Else
                      Errors.Add(ex.Message, 1)
                    End If
                  End Try
                ElseIf colValues(2).Trim.StartsWith("by debit card") Then
                  Try
                    ipRow("TRNTYPE") = "POS"
                    ' The payee starts at character 32 and the reference is characters 17 to 31. A
                    ' memo shorter than 32 characters throws, and the row keeps column 3 as its
                    ' payee.
                    Dim payee As String = colValues(2).Trim.Substring(32).Trim
                    If payee.Contains("--") Then
                      Dim payeeSplit As String() = payee.Split(New String() {If(colValues(2).Contains(vbTab), vbTab, " ")}, StringSplitOptions.RemoveEmptyEntries)
                      ' Drops the last word, which is the one whose first position is the final
                      ' index.
                      ipRow("Payee") = String.Join(" ", payeeSplit.Where(Function(e) Array.IndexOf(payeeSplit, e) <> payeeSplit.Count - 1).Select(Function(x) x).ToArray)
                    Else
                      ipRow("Payee") = payee.Split(New String() {If(colValues(2).Contains(vbTab), vbTab, "  ")}, StringSplitOptions.None).First.Trim
                      ipRow("Reference") = colValues(2).Trim.Substring(17, 15)
                    End If
                  Catch ex As Exception
                    If Errors.ContainsKey(ex.Message) = True Then
                      Errors(ex.Message) += 1
                    Else
                      Errors.Add(ex.Message, 1)
                    End If
                  End Try
                ElseIf colValues(2).Trim.StartsWith("BULK POSTING") Then
                  Try
                    'BULK POSTING   7-SALARY HEALTH -TGI -MEDI PAY MAR 2020

                    Dim secondSplit As String() = colValues(2).Split(New String() {"  "}, StringSplitOptions.RemoveEmptyEntries)
                    If secondSplit.Count > 1 Then
                      Dim lastSplit As String() = secondSplit.Last.Trim().Split(" ")
                      ipRow("Payee") = String.Join(" ", lastSplit.Where(Function(x) Not (New Integer() {0, 1}).Contains(Array.IndexOf(lastSplit, x))).Select(Function(y) y).ToArray()).Replace("--", String.Empty)
                    Else
                      ' Used when there is no double space: the payee is everything from the first
                      ' hyphen on.
                      ipRow("Payee") = colValues(2).Substring(colValues(2).IndexOf("-")).Replace("--", String.Empty).Trim
                    End If
                  Catch ex As Exception
                    If Errors.ContainsKey(ex.Message) = True Then
                      Errors(ex.Message) += 1
                    Else
                      Errors.Add(ex.Message, 1)
                    End If
                  End Try
                ElseIf colValues(2).Trim.StartsWith("DEBIT-ACHDr") Then
                  Try
                    ' Drops the first word after the prefix.
                    Dim achSplit As String() = colValues(2).Replace("DEBIT-ACHDr", String.Empty).Trim.Split(" ")
                    ipRow("Payee") = String.Join(" ", achSplit.Where(Function(e) Array.IndexOf(achSplit, e) <> 0).Select(Function(x) x).ToArray).Replace("--", String.Empty)
                  Catch ex As Exception
                    If Errors.ContainsKey(ex.Message) = True Then
                      Errors(ex.Message) += 1
                    Else
                      Errors.Add(ex.Message, 1)
                    End If
                  End Try
                ElseIf colValues(2).Trim.StartsWith("DEBIT-ECSDebit") Then
                  Try
                    ' Drops the last word after the prefix.
                    Dim ecsSplit As String() = colValues(2).Replace("DEBIT-ECSDebit", String.Empty).Trim.Split(" ")
                    ipRow("Payee") = String.Join(" ", ecsSplit.Where(Function(e) Array.IndexOf(ecsSplit, e) <> ecsSplit.Count - 1).Select(Function(x) x).ToArray).Replace("--", String.Empty)
                  Catch ex As Exception
                    If Errors.ContainsKey(ex.Message) = True Then
                      Errors(ex.Message) += 1
                    Else
                      Errors.Add(ex.Message, 1)
                    End If
                  End Try

                End If

                'Some will be blank - bug fix
                If Not IsDBNull(ipRow("Payee")) Then
                  ' Collapses runs of whitespace, tabs included, into single spaces.
                  ipRow("Payee") = Regex.Replace(CStr(ipRow("Payee")), "\s+", " ")
                  ipRow("Payee") = CStr(ipRow("Payee")).Trim
                End If
                If Not IsDBNull(ipRow("Reference")) Then
                  ipRow("Reference") = Regex.Replace(CStr(ipRow("Reference")), "\s+", " ")
                  ipRow("Reference") = CStr(ipRow("Reference")).Trim
                End If
                If Not IsDBNull(ipRow("Memo")) Then
                  ipRow("Memo") = Regex.Replace(CStr(ipRow("Memo")), "\s+", " ")
                  ipRow("Memo") = CStr(ipRow("Memo")).Trim
                End If

                ' Parsed after all other fields and before Rows.Add, so an unreadable balance
                ' drops the whole row.
                ipBalance = Decimal.Parse(colValues(6).Trim, NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"))

                ipTable.Rows.Add(ipRow)
                ' Keeps exact distinct payee strings for the payee table step below.
                If Not IsDBNull(ipRow("Payee")) AndAlso Not payeeList.Contains(CStr(ipRow("Payee"))) Then payeeList.Add(CStr(ipRow("Payee")))

              Catch ex As Exception
                If Errors.ContainsKey(ex.Message) = True Then
                  Errors(ex.Message) += 1
                Else
                  Errors.Add(ex.Message, 1)
                End If
              End Try
            Else
              Continue Do
            End If

          Loop
        ElseIf colValues(0).Trim.StartsWith("Account Number") Then
          ipAccount = colValues(1).Trim
        End If
      Loop
    End Using

    ' The caller gets Nothing and only this status text when no row was read.
    If ipTable.Rows.Count = 0 Then
      ipProgressLabel.Text = "ERROR: File does not contain any transactions."
      Return Nothing
    End If

    'Add bank details to ipAccountsTable
    Try
      Dim AccountDetails = ipAccountsTable.NewRow
      ' The order must match the accounts table columns. The account is used for both of the first
      ' two values, and the balance is stored as text.
      AccountDetails.ItemArray = {ipAccount, ipAccount, "Current / Checking", ipCurrency, CStr(ipBalance), 1}
      ipAccountsTable.Rows.Add(AccountDetails)
    Catch ex As Exception
      If Errors.ContainsKey(ex.Message) = True Then
        Errors(ex.Message) += 1
      Else
        Errors.Add(ex.Message, 1)
      End If
    End Try

    If payeeList.Count > 0 Then
      ' Takes at most the first 32 characters after whitespace is collapsed. Two payees that share
      ' those characters become one name.
      Dim pattern2 = ".{0,32}"
      Dim regex2 As New Regex(pattern2)
      For Each pye As String In payeeList
        Try
          If String.IsNullOrEmpty(pye) = True Then
            Continue For
          End If
          Dim payeeName As String = regex2.Match(Regex.Replace(pye.Trim, "\s+", " ")).Value.Trim
          ' Only names not already in the payee table are added, so names kept from earlier loads
          ' are not duplicated.
          If Not (From r In ipPayeeTable.Rows Select CStr(DirectCast(r, DataRow)("NAME"))).ToList.Contains(payeeName) Then
            Dim ipPayRow = ipPayeeTable.NewRow
            ipPayRow("NAME") = payeeName
            ipPayeeTable.Rows.Add(ipPayRow)
          End If
        Catch ex As Exception
          If Errors.ContainsKey(ex.Message) = True Then
            Errors(ex.Message) += 1
          Else
            Errors.Add(ex.Message, 1)
          End If
        End Try
      Next
    End If

    ' Sorts only the default view; the rows stay in file order.
    ipTable.DefaultView.Sort = "Date, FITID ASC"
    ipProgressLabel.Text = "Ready ..."

    If Errors.Count > 0 Then
      Dim SB As New System.Text.StringBuilder
      ' Lists each distinct message once, with how often it occurred.
      Array.ForEach(Errors.Keys.ToArray, Sub(x) SB.Append(x & " (" & Errors(x) & ")" & vbCrLf))
      MessageBox.Show(SB.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
      SB.Length = 0
    End If

    ' Assumes column 1 of the table is Date. The list cannot be empty, because the empty case
    ' returned earlier.
    Dim dateArray As List(Of Date) = (From row In ipTable.Rows Select CDate(DirectCast(row, DataRow)(1))).OrderBy(Function(q) q).ToList
    Return New Dictionary(Of String, Object) From {{"startDate", dateArray.First}, {"endDate", dateArray.Last}, {"acType", "CR"}, {"multiCurrency", False}, {"accountNumber", Nothing}}
  End Function

  ''' <summary>
  ''' For each line, adds the number of comma-split pieces and tab-split pieces. A line with three
  ''' commas and no tabs adds 4 to "cm" and 1 to "tb". Tab wins only with a strictly higher total,
  ''' so a tie gives a comma. The result is returned as Object and converted with CStr by the
  ''' caller.
  ''' </summary>
  Private Shared Function DetectDelimiter(filepath As String)
    Dim delimCount As New Dictionary(Of String, Integer) From {{"cm", 0}, {"tb", 0}}
    Dim rowString As String = Nothing
    Using MyReader As New StreamReader(filepath)
      Do Until MyReader.EndOfStream
        Try
          rowString = MyReader.ReadLine
          delimCount("cm") += rowString.Split(",").Count
          delimCount("tb") += rowString.Split(vbTab).Count
        Catch ex As Exception
        End Try
      Loop
    End Using
    Return If(delimCount("tb") > delimCount("cm"), vbTab, ",")
  End Function
End Class
