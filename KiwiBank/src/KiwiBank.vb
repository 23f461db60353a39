' Imports a comma-delimited bank export into the host's transaction and account tables. LoadFile
' opens the file, reads rows until one matches a known header, then hands the same parser to
' ProcessCC or ProcessCurrent, which read all remaining rows. Each processor fills the transaction
' table with dated, signed rows that each carry a per-day FITID, then adds one holder row per
' account. Row failures from all three methods are counted by exception message in one shared
' dictionary, which LoadFile reports at the end.
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms

Public Class KiwiBank
    Implements IBasicInterface

    ''' <summary>
    ''' Reads every remaining row of the card export. A row becomes a transaction only if its first
    ''' field parses as a date and its amount is non-zero. Rows with an unparsable date are skipped
    ''' without an error; rows that throw, such as those with fewer than four fields, are counted in
    ''' errList and skipped. After the last row, one holder row per distinct account goes into
    ''' accountsTable.
    ''' </summary>
    Private Sub ProcessCC(PriCurrency As String, sr As FileIO.TextFieldParser, FXTable As DataTable, accountsTable As DataTable, errList As Dictionary(Of String, Integer))
        Dim NewRow As DataRow
        Dim Arr() As String
        ' Counts rows per date so that each row on the same day gets its own sequence number in
        ' its FITID.
        Dim DateDict As New Dictionary(Of DateTime, Integer)
        Dim dt As DateTime
        Dim acct As String
        While Not sr.EndOfData
            Try
                Arr = sr.ReadFields()

                ' Date,Description,Card,Amount
                If DateTime.TryParse(Arr(0).Trim(), dt) OrElse _
                   DateTime.TryParseExact(Arr(0).Trim(), {"yyyy-M-d", "yyyy-M-dd"}, Nothing, DateTimeStyles.None, dt) Then

                    ' Check for fitid
                    If DateDict.ContainsKey(dt) Then
                        DateDict(dt) = DateDict(dt) + 1
                    Else
                        DateDict.Add(dt, 1)
                    End If

                    NewRow = FXTable.NewRow
                    NewRow("Date") = dt
                    ' FITID is "FITID", then the date as yyyyMMdd, then the day's count padded to
                    ' three digits, so the third row on a day ends in 003. The counter also rises
                    ' for zero-amount rows that are dropped below.
                    NewRow("FITID") = String.Format("FITID{0}{1:D3}", Format(dt, "yyyyMMdd"), DateDict(dt))
                    NewRow("Memo") = Arr(1).Trim()

                    ' Card numbers shorter than nine characters are left-padded with asterisks, so
                    ' "1234" becomes "*****1234"; longer ones are kept unchanged.
                    NewRow("Account") = Arr(2).Trim().PadLeft(9, "*"c)

                    ' If it uses , as the decimal separator (a comma and no point), it's fr-CA. Otherwise, en-CA
                    NewRow("Amount") = Decimal.Parse(Arr(3).Trim(), NumberStyles.Currency, New Globalization.CultureInfo(If(Arr(3).Contains(",") AndAlso Not Arr(3).Contains("."), "fr-CA", "en-CA")))
                    ' The amount above is parsed by its separators: "-1,5" has a comma and no
                    ' point, so fr-CA reads it as -1.5, while "1,234.50" is read with en-CA as
                    ' 1234.50. Positive amounts are credits and negative ones debits; zero is
                    ' never added.
                    NewRow("TRNTYPE") = If(CType(NewRow("Amount"), Decimal) > Decimal.Zero, "CREDIT", "DEBIT")

                    If CType(NewRow("Amount"), Decimal) <> Decimal.Zero Then
                        FXTable.Rows.Add(NewRow)
                    End If
                End If
            Catch ex As Exception
                If errList.ContainsKey(ex.Message) Then
                    errList(ex.Message) = errList(ex.Message) + 1
                Else
                    errList.Add(ex.Message, 1)
                End If
            End Try
        End While

        ' Create holders
        If FXTable.Rows.Count > 0 Then
            ' Each distinct non-null account gets one holder whose balance is the sum of its kept
            ' amounts, for example 12.50 and -40.00 giving -27.50.
            For Each acct In (From x In FXTable.Rows.Cast(Of DataRow)()
                              Where Not IsDBNull(x("Account"))
                              Select CStr(x("Account"))).Distinct.ToArray()

                Dim valAcct = acct
                Try
                    Dim Amount = (From x In FXTable.Rows.Cast(Of DataRow)()
                                  Where Not IsDBNull(x("Account")) AndAlso CStr(x("Account")).Equals(valAcct)
                                  Select CDec(x("Amount"))).Sum

                    NewRow = accountsTable.NewRow()
                    ' Values are positional: the account twice, the fixed type text, the primary
                    ' currency, the sum and 1, so their order must match the columns of
                    ' accountsTable.
                    NewRow.ItemArray = New Object() {valAcct, valAcct, "Credit Card", PriCurrency, Amount, 1}

                    accountsTable.Rows.Add(NewRow)
                Catch ex As Exception
                    If errList.ContainsKey(ex.Message) Then
                        errList(ex.Message) = errList(ex.Message) + 1
                    Else
                        errList.Add(ex.Message, 1)
                    End If
                End Try
            Next
        End If
    End Sub


    ''' <summary>
    ''' Reads every remaining row of the account export by fixed field positions: 0 account, 1 date,
    ''' 3 memo, 6 or 7 reference, 8 payee, 13 amount, 14 balance. Transactions are built as in
    ''' ProcessCC, but holders take their balance from the file instead of summing amounts.
    ''' </summary>
    Public Sub ProcessCurrent(PriCurrency As String, sr As FileIO.TextFieldParser, FXTable As DataTable, accountsTable As DataTable, errList As Dictionary(Of String, Integer))
        Dim NewRow As DataRow
        Dim Arr() As String
        Dim DateDict As New Dictionary(Of DateTime, Integer)
        Dim dt As DateTime
        Dim acct As String
        ' Holds, per account, the balance from the last row in file order whose balance field
        ' parses.
        Dim BalDict As New Dictionary(Of String, Decimal)
        Dim tempDec As Decimal
        While Not sr.EndOfData
            Try
                Arr = sr.ReadFields()
                ' Only the exact patterns are accepted here; a row whose date does not match is
                ' skipped without an error.
                If DateTime.TryParseExact(Arr(1).Trim(), {"yyyy-M-d", "yyyy-M-dd"}, Nothing, DateTimeStyles.None, dt) Then

                    ' Check for fitid
                    If DateDict.ContainsKey(dt) Then
                        DateDict(dt) = DateDict(dt) + 1
                    Else
                        DateDict.Add(dt, 1)
                    End If

                    NewRow = FXTable.NewRow
                    NewRow("Date") = dt
                    NewRow("FITID") = String.Format("FITID{0}{1:D3}", Format(dt, "yyyyMMdd"), DateDict(dt))
                    NewRow("Memo") = Arr(3).Trim()
                    NewRow("Payee") = Arr(8).Trim()

                    ' REF # either Arr(6) or Arr(7)
                    If Not String.IsNullOrEmpty(Arr(6).Trim()) Then
                        NewRow("Reference") = Arr(6).Trim()
                    End If
                    If String.IsNullOrEmpty(Arr(6).Trim()) AndAlso Not String.IsNullOrEmpty(Arr(7).Trim()) Then
                        NewRow("Reference") = Arr(7).Trim()
                    End If

                    NewRow("Account") = Arr(0).Trim()

                    ' If it uses , as the decimal separator (a comma and no point), it's fr-CA. Otherwise, en-CA
                    NewRow("Amount") = Decimal.Parse(Arr(13).Trim(), NumberStyles.Currency, New Globalization.CultureInfo(If(Arr(13).Contains(",") AndAlso Not Arr(13).Contains("."), "fr-CA", "en-CA")))
                    NewRow("TRNTYPE") = If(CType(NewRow("Amount"), Decimal) > Decimal.Zero, "CREDIT", "DEBIT")

                    If CType(NewRow("Amount"), Decimal) <> Decimal.Zero Then
                        FXTable.Rows.Add(NewRow)
                    End If

                    ' This parse uses the current culture. A blank or unparsable balance keeps the
                    ' account's earlier value, and the balance is recorded even when the row's
                    ' amount was zero.
                    If Decimal.TryParse(Arr(14).Trim(), tempDec) Then
                        If BalDict.ContainsKey(Arr(0).Trim()) Then
                            BalDict(Arr(0).Trim()) = tempDec
                        Else
                            BalDict.Add(Arr(0).Trim(), tempDec)
                        End If
                    End If

                End If
            Catch ex As Exception
                If errList.ContainsKey(ex.Message) Then
                    errList(ex.Message) = errList(ex.Message) + 1
                Else
                    errList.Add(ex.Message, 1)
                End If
            End Try
        End While

        ' Create holders
        If FXTable.Rows.Count > 0 Then
            Dim acctList = (From x In FXTable.Rows.Cast(Of DataRow)()
                            Where Not IsDBNull(x("Account"))
                            Select CStr(x("Account"))).Distinct.ToArray()

            ' Holders come from BalDict, so an account appears only if one of its rows had a
            ' parsable balance, and only when at least one transaction was kept overall.
            For Each acct In BalDict.Keys
                Try
                    NewRow = accountsTable.NewRow()
                    ' Same positional layout as the card holders, but with the file's last balance
                    ' instead of a sum.
                    NewRow.ItemArray = New Object() {acct, acct, "Checking", PriCurrency, BalDict(acct), 1}

                    accountsTable.Rows.Add(NewRow)
                Catch ex As Exception
                    If errList.ContainsKey(ex.Message) Then
                        errList(ex.Message) = errList(ex.Message) + 1
                    Else
                        errList.Add(ex.Message, 1)
                    End If
                End Try
            Next
        End If
    End Sub


    ''' <summary>
    ''' Expects args to hold table, filePath, currency, accounts, defAccount, progress and
    ''' payeeTable; a missing key throws before the file is opened. Returns a summary when at least
    ''' one transaction loaded, otherwise Nothing after updating the label and showing any errors.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim accountsTable As DataTable = DirectCast(args("table"), DataTable)
        Dim filePath As String = CStr(args("filePath"))
        Dim PriCurrency As String = CStr(args("currency"))
        Dim sumTable = DirectCast(args("accounts"), DataTable)
        Dim defAccount = CStr(args("defAccount"))
        Dim ProgLabel As ToolStripStatusLabel = DirectCast(args("progress"), ToolStripStatusLabel)

        Dim FITDICT As New Dictionary(Of DateTime, Integer)

        Dim payeeTable As DataTable = DirectCast(args("payeeTable"), DataTable)

        ' Both tables are emptied first, so each load replaces earlier results instead of
        ' appending.
        accountsTable.Rows.Clear()

        sumTable.Rows.Clear()

        ' Error list and count
        Dim errorList As New Dictionary(Of String, Integer)

        Dim strgName As DateTime = DateTime.MinValue

        ' Open parser
        Using sr As New FileIO.TextFieldParser(filePath, Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = New String() {","}}
            Dim Arr As String()
            ' Rows are read only until a header is recognised; the chosen processor then reads the
            ' rest of the parser, so this loop ends right after. Earlier rows matching neither
            ' header are skipped.
            While Not sr.EndOfData
                Try
                    Arr = sr.ReadFields()

                    ' How to figure out which kind of file this is ...
                    If Arr.Intersect(New String() {"Date", "Description", "Card", "Amount"}).Count = 4 Then
                        ' The transaction table (args "table") is passed as FXTable and the
                        ' "accounts" table as the processor's accountsTable.
                        ProcessCC(PriCurrency, sr, accountsTable, sumTable, errorList)
                    ElseIf Arr.Intersect(New String() {"Account number", "Effective Date", "Transaction Date", "Description", "Transaction Code", "Particulars", "Code", "Reference", "Other Party Name", "Other Party Account Number", "Other Party Particulars", "Other Party Code", "Other Party Reference", "Amount", "Balance"}).Count = 15 Then
                        ProcessCurrent(PriCurrency, sr, accountsTable, sumTable, errorList)
                    End If
                Catch ex As Exception
                    If errorList.ContainsKey(ex.Message) Then
                        errorList(ex.Message) = errorList(ex.Message) + 1
                    Else
                        errorList.Add(ex.Message, 1)
                    End If
                End Try
            End While
        End Using

        ' With no transactions the label tells apart caught errors from a file with no recognised
        ' rows.
        If accountsTable.Rows.Count = 0 Then
            ProgLabel.Text = String.Format("ERROR: {0}", If(errorList.Count > 0, "Errors encountered loading file", "File does not contain any transactions."))

            If errorList.Count > 0 Then
                Dim stBld As New StringBuilder
                Array.ForEach(errorList.Keys.ToArray(),
                              Sub(x)
                                  stBld.Append(x & " (" & errorList(x) & ")" & vbCrLf)
                              End Sub)
                ' Each distinct message is listed once with its count in brackets.
                MessageBox.Show(stBld.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                stBld.Length = 0
            End If
        Else
            accountsTable.DefaultView.Sort = "Date, FITID ASC"
            ProgLabel.Text = "Ready ..."

            ' Partial failures still return results, but the listed messages are shown with an
            ' error icon.
            If errorList.Count > 0 Then
                Dim stBld As New StringBuilder
                Array.ForEach(errorList.Keys.ToArray(),
                              Sub(x)
                                  stBld.Append(x & " (" & errorList(x) & ")" & vbCrLf)
                              End Sub)
                MessageBox.Show(stBld.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                stBld.Length = 0
            End If

            ' The column at index 1 of every transaction row is converted to a date and sorted;
            ' the first and last entries give the returned range. The list has at least one entry
            ' because rows exist here.
            Dim startDate = (From x In accountsTable.Rows.Cast(Of Object)() Select q = CDate(DirectCast(x, DataRow)(1)) Order By q).ToList()

            ' Only non-null Currency values count; more than one distinct value sets
            ' multiCurrency.
            Dim existsCurr = (From x In accountsTable.Rows.Cast(Of Object)()
                              Where Not IsDBNull(DirectCast(x, DataRow)("Currency"))
                              Select CStr(DirectCast(x, DataRow)("Currency"))).ToList().Distinct().ToArray()

            Return New Dictionary(Of String, Object) From {{"startDate", startDate.First()}, {"endDate", startDate.Last()}, {"acType", "CR"}, {"multiCurrency", (existsCurr.Count() > 1)}, {"priCur", PriCurrency}, {"accountNumber", Nothing}}
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' args must hold version, which becomes the button's Tag. AutoSize is off so the fixed 140 by
    ''' 35 size is kept.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton() With {
            .Text = "KiwiBank (NZ)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args("version")),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False
        }
    End Function

End Class
