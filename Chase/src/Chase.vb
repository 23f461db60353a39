' Reads a comma-separated bank export into the caller's transaction table and picks the layout
' from the first row. The layouts are a card export with a Card column, a card export without it,
' a Status/Debit/Credit/Member Name export, or, failing those, an account export whose first row
' is not treated as data. Each parsed row gets a date, account, per-day FITID, memo, payee, signed
' amount and type, and a row that throws is dropped silently. Afterwards one account row is added
' per distinct account, and the date range and account type are returned. GetButton supplies the
' toolbar entry, and AddPayess appends capped, unique names to a payee table.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Windows.Forms

Public Class Chase
    Implements IBasicInterface

    ''' <summary>
    ''' Match on this pattern returns at most the first 32 characters of a string, stopping at a
    ''' line break, and is used to cap payee names.
    ''' </summary>
    Private limit_32 As New System.Text.RegularExpressions.Regex(".{0,32}")

    ''' <summary>
    ''' Reads its inputs by key from args, and a missing key throws before anything is cleared. Both
    ''' the transaction and account tables are emptied first, so a failed load leaves them empty.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim thetable = CType(args.Item("table"), DataTable)
        Dim filePath As String = args.Item("filePath")
        Dim currency As String = args.Item("currency")
        Dim accounts = CType(args.Item("accounts"), DataTable)
        Dim defAccount As String = args.Item("defAccount")
        Dim progress = CType(args.Item("progress"), ToolStripStatusLabel)
        ' Counts rows per date so each FITID is unique within one file: the third row on the same
        ' day gets "FITID", then yyyyMMdd, then "003".
        Dim fitids As New Dictionary(Of Date, Integer)
        Dim payesstable = CType(args.Item("payeeTable"), DataTable)
        Dim balances = CType(args.Item("balances"), Dictionary(Of String, Double))
        thetable.Rows.Clear()
        accounts.Rows.Clear()
        Dim line As String() = Nothing
        Dim row As DataRow = Nothing
        Dim parsedDate As Date = Nothing
        Dim msgs As New Dictionary(Of String, Integer)
        Dim previousDate As Integer = 0
        ' This sentinel means no running balance has been read yet; it is also the balance
        ' reported if the account layout never yields a numeric one.
        Dim previousBalance As Decimal = -9999999999D
        ' True for the three header layouts, which then get type "Credit Card", return "CC", and
        ' take their balance as the sum of amounts.
        Dim hasHeader As Boolean = False
        Using reader As New FileIO.TextFieldParser(filePath, System.Text.Encoding.UTF8)
            reader.HasFieldsEnclosedInQuotes = True
            reader.Delimiters = New String() {","}
            line = reader.ReadFields()
            ' Intersect keeps distinct shared names, so 8 means every listed column is present, in
            ' any order. This check must precede the next one, whose six names are a subset of
            ' these.
            If line.Intersect({"Card", "Transaction Date", "Post Date", "Description", "Category",
                "Type", "Amount", "Memo"}).Count = 8 Then
                hasHeader = True
                While Not reader.EndOfData
                    line = reader.ReadFields
                    ' Rows whose date cell does not parse, such as blank or trailer lines, are
                    ' skipped. The "/" in the format is a slash whatever the current culture.
                    If Date.TryParseExact(line(2).Trim, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                        Try
                            If fitids.ContainsKey(parsedDate) Then
                                fitids(parsedDate) += 1
                            Else
                                fitids.Add(parsedDate, 1)
                            End If
                            row = thetable.NewRow()
                            row("Date") = parsedDate
                            ' Short card numbers are masked to ten characters, so "1234" becomes
                            ' "******1234", while longer values are kept unchanged.
                            row("Account") = line(0).Trim.PadLeft(10, "*")
                            row("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & fitids(parsedDate).ToString("D3")
                            ' Uses the Memo column when it is not blank, otherwise joins the
                            ' non-blank description, category and type with " - ".
                            row("Memo") = If(Not String.IsNullOrEmpty(line(7).Trim), line(7).Trim, String.Join(" - ", {line(3).Trim, line(4).Trim, line(5).Trim}.Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) x).ToArray))
                            row("Payee") = line(3).Trim
                            ' The file's sign is inverted, so "-25.00" is stored as 25.00 and
                            ' typed CREDIT unless Type is "Fee". The en-US culture accepts
                            ' "1,234.56".
                            row("Amount") = Decimal.Parse(line(6).Trim, CultureInfo.GetCultureInfo("en-US")) * -1D
                            row("TRNTYPE") = If(line(5).Trim.Equals("Fee"), "FEE", If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT"))
                            thetable.Rows.Add(row)
                        Catch ex As Exception

                        End Try
                    End If
                End While
                ' Leaving the Using block by GoTo still disposes the parser.
                GoTo doneReading
            End If
            If line.Intersect({"Transaction Date", "Post Date", "Description", "Category",
                "Type", "Amount"}).Count = 6 Then
                Dim fName = IO.Path.GetFileName(filePath)
                ' A name such as "Chase1234_Activity.csv" yields "1234", padded to "******1234".
                ' Otherwise the passed default account is kept.
                If fName.StartsWith("Chase") AndAlso fName.Contains("_") AndAlso
                    IsNumeric(fName.Split("_").First.Replace("Chase", String.Empty).Trim) Then
                    defAccount = fName.Split("_").First.Replace("Chase", String.Empty).Trim.PadLeft(10, "*")
                End If
                hasHeader = True
                While Not reader.EndOfData
                    line = reader.ReadFields
                    If Date.TryParseExact(line(1).Trim, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                        Try
                            If fitids.ContainsKey(parsedDate) Then
                                fitids(parsedDate) += 1
                            Else
                                fitids.Add(parsedDate, 1)
                            End If
                            row = thetable.NewRow()
                            row("Date") = parsedDate
                            row("Account") = defAccount
                            row("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & fitids(parsedDate).ToString("D3")
                            row("Memo") = String.Join(" - ", {line(2).Trim, line(3).Trim, line(4).Trim}.
                                                    Where(Function(x) Not String.IsNullOrEmpty(x)).Select(Function(x) x).ToArray)
                            row("Payee") = line(2).Trim
                            row("Amount") = Decimal.Parse(line(5).Trim, CultureInfo.GetCultureInfo("en-US")) * -1D
                            row("TRNTYPE") = If(line(4).Trim.Equals("Fee"), "FEE", If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT"))
                            thetable.Rows.Add(row)
                        Catch ex As Exception

                        End Try
                    End If
                End While
                GoTo doneReading
            End If
            ' In this layout amounts are not negated: the Debit column is used, or Credit when
            ' Debit is blank.
            If line.Intersect({"Status", "Date", "Description", "Debit", "Credit", "Member Name"}).Count = 6 Then
                hasHeader = True
                While Not reader.EndOfData
                    line = reader.ReadFields
                    If Date.TryParseExact(line(1).Trim, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                        Try
                            If fitids.ContainsKey(parsedDate) Then
                                fitids(parsedDate) += 1
                            Else
                                fitids.Add(parsedDate, 1)
                            End If
                            row = thetable.NewRow()
                            row("Date") = parsedDate
                            row("Account") = defAccount
                            row("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & fitids(parsedDate).ToString("D3")
                            ' The Member Name value is stored only when the row has exactly six
                            ' fields.
                            If line.Count = 6 Then
                                row("reference") = line(5).Trim
                            End If
                            ' With Debit blank and Credit "50.00", the amount is 50.00 and the
                            ' type is CREDIT.
                            row("Amount") = Decimal.Parse(line(If(String.IsNullOrEmpty(line(3).Trim), 4, 3)).Trim, CultureInfo.GetCultureInfo("en-US"))
                            row("TRNTYPE") = If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT")
                            ' Memo is the description either way; a payee is set only for
                            ' non-negative amounts.
                            If CDbl(row("Amount")) < 0.0 Then
                                row("Memo") = line(2).Trim
                            Else
                                row("Memo") = line(2).Trim
                                ' The payee is the description cut before "#" or "NAME:", so
                                ' "STORE #42" becomes "STORE".
                                row("Payee") = If(line(2).Trim.Contains("#"), line(2).Split("#").First.Trim, If(line(2).Trim.Contains("NAME:"), line(2).Split({"NAME:"}, StringSplitOptions.None).First.Trim, line(2).Trim))
                            End If
                            thetable.Rows.Add(row)
                        Catch ex As Exception

                        End Try
                    End If
                End While
                GoTo doneReading
            End If
            ' Account layout: column 0 is the kind, 1 the date, 2 the description, 3 the signed
            ' amount, 5 the running balance and 6 a reference.
            While Not reader.EndOfData
                line = reader.ReadFields
                If Date.TryParseExact(line(1).Trim, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                    Try
                        If fitids.ContainsKey(parsedDate) Then
                            fitids(parsedDate) += 1
                        Else
                            fitids.Add(parsedDate, 1)
                        End If
                        row = thetable.NewRow()
                        row("Date") = parsedDate
                        row("Account") = defAccount
                        row("FITID") = "FITID" & Format(parsedDate, "yyyyMMdd") & fitids(parsedDate).ToString("D3")
                        row("Memo") = line(2).Trim
                        row("Payee") = line(2).Trim
                        row("Amount") = Decimal.Parse(line(3).Trim, CultureInfo.GetCultureInfo("en-US"))
                        ' A kind of "CHECK" overrides the sign-based type.
                        row("TRNTYPE") = If(line(0).Trim.Equals("CHECK"), "CHECK", If(CDec(row("Amount")) > 0, "CREDIT", "DEBIT"))
                        If line.Count > 6 Then
                            row("Reference") = line(6).Trim
                        End If
                        If line.Count >= 4 Then
                            If IsNumeric(line(5).Trim) Then
                                ' The balance is taken from the first row with a numeric balance,
                                ' and afterwards only from a row dated later than the row before
                                ' it. In a file listed newest first, the first row's balance is
                                ' therefore kept.
                                If previousBalance = -9999999999D OrElse parsedDate.ToOADate > previousDate Then
                                    previousBalance = Decimal.Parse(line(5).Trim, CultureInfo.GetCultureInfo("en-US"))
                                End If
                            End If
                        End If
                        ' This is updated for every parsed row, even one without a balance, so the
                        ' comparison is always against the immediately preceding row. A date-only
                        ' value's OLE Automation number is whole.
                        previousDate = CInt(parsedDate.ToOADate)
                        thetable.Rows.Add(row)
                    Catch ex As Exception

                    End Try
                End If
            End While
        End Using
doneReading:
        ' A file with no parsable rows reports an error on the status label and returns Nothing
        ' instead of a result dictionary.
        If thetable.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        Else
            ' A card export listing several cards produces one account row per masked number.
            Dim accountNames = thetable.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("Account"))).ToList.Distinct.ToArray
            For count As Integer = 0 To accountNames.Length - 1
                Dim acname = accountNames(count)
                Dim newrow = accounts.NewRow
                ' The column order is name, name again, account type, currency, opening balance
                ' and 1. Header layouts sum that account's amounts, and the account layout uses
                ' the tracked balance.
                newrow.ItemArray = New Object() {acname,
                                                 acname,
                                                 If(hasHeader, "Credit Card", "Current / Checking"),
                                                 currency,
                                                 If(Not hasHeader, CDbl(previousBalance), thetable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Account")).Equals(acname)).Sum(Function(x) CDbl(x("Amount")))),
                                                 1}
                accounts.Rows.Add(newrow)
            Next
            ' Only the default view is sorted; the Rows collection keeps file order.
            thetable.DefaultView.Sort = "Date, FITID ASC"
            progress.Text = "Ready ..."
            If msgs.Count > 0 Then
                Dim sbMessages As New StringBuilder
                Array.ForEach(msgs.Keys.ToArray,
                              Sub(x)
                                  ' Each message is listed with its occurrence count in
                                  ' parentheses.
                                  sbMessages.Append(x & " (" & msgs(x) & ")" & vbNewLine)
                              End Sub)
                MessageBox.Show(sbMessages.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                sbMessages.Length = 0
            End If
            ' Reads the column at index 1 as the date, so the table's second column must hold
            ' dates. The sorted first and last values give the returned range.
            Dim sorted_list = thetable.Rows.Cast(Of DataRow).Select(Function(x) CDate(x(1))).OrderBy(Function(q) q).ToList
            ' Rows filled here never set Currency, so DBNull is filtered out and the table must
            ' still define that column.
            Dim currencies = thetable.Rows.Cast(Of DataRow).Where(Function(x) Not IsDBNull(x("Currency"))) _
                .Select(Function(x) CStr(x("Currency"))).ToList.Distinct.ToArray

            ' acType is "CC" for the header layouts and "CR" for the account layout; no account
            ' number is returned.
            Return New Dictionary(Of String, Object) From {{"startDate", sorted_list.First},
                                                    {"endDate", sorted_list.Last},
                                                    {"acType", If(hasHeader, "CC", "CR")},
                                                    {"multiCurrency", currencies.Length > 1},
                                                    {"priCur", currency},
                                                    {"accountNumber", Nothing}
                            }
        End If
    End Function

    ''' <summary>
    ''' The caller's "version" value is carried in Tag. AutoSize is off so the fixed 140 by 35 size
    ''' holds.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {.Text = "Chase Bank (US)",
                                             .DisplayStyle = ToolStripItemDisplayStyle.Text,
                                             .Tag = CStr(args.Item("version")),
                                             .Size = New Size(140, 35),
                                             .AutoSize = False,
                                             .ForeColor = Color.Transparent,
                                             .AutoToolTip = False
                                         }
    End Function

    ''' <summary>
    ''' Skips names already in the NAME column or earlier in the list. The Finally block records a
    ''' name even when adding its row fails, so that name is not retried in the same call.
    ''' </summary>
    Private Sub AddPayess(names As String(), ByRef thetable As DataTable)
        Dim existing = thetable.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("NAME"))).ToList
        For Each name In names
            Try
                If existing.Contains(name) Then
                    Continue For
                End If
                Dim x = thetable.NewRow
                x("NAME") = limit_32.Match(name.Trim).Value
                thetable.Rows.Add(x)
            Catch ex As Exception
            Finally
                existing.Add(name)
            End Try
        Next
    End Sub

End Class
