' Reads a bank CSV export into the caller's transaction table and picks one of three layouts from
' the first row: a header naming all eleven bank columns, a six-column GNUCash header, or anything
' else, read by fixed column positions. Each kept row gets a date, amount, transaction type, memo,
' account and an FITID built from the date and a per-day counter shared across the whole file.
' Both tables passed in are cleared first, and only the first layout also fills the accounts
' table. The result carries the date range and an account type, "CR" for the first layout and "CC"
' otherwise, or Nothing when no rows were read. GetButton supplies the toolbar button for this
' importer.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO
Public Class Barclays
    Implements IBasicInterface
    ''' <summary>
    ''' Every args key read below must be present, or the dictionary lookup throws before any
    ''' parsing starts. The returned "balances" entry is the same dictionary passed in.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim dtOFX As DataTable = DirectCast(args("table"), DataTable)
        Dim sfd As String = CStr(args("filePath"))
        Dim sCur As String = CStr(args("currency"))
        Dim dtAccounts As DataTable = DirectCast(args("accounts"), DataTable) '	The Accounts datatable for Multicurrency.
        Dim defAccount As String = CStr(args("defAccount")) '	Useful for multicurrency when only one default account is possible.
        Dim progress As ToolStripStatusLabel = DirectCast(args("progress"), ToolStripStatusLabel)
        Dim balances As Dictionary(Of String, Double) = DirectCast(args("balances"), Dictionary(Of String, Double))
        Dim fileType As New Dictionary(Of String, Integer) From {
                {"Date", 1},
                {"Amount", 3}
            }
        ' Counts transactions per day so that each row on the same date gets the next number. For
        ' example, the third row dated on one day gets the FITID "FITID" + yyyyMMdd + "003".
        Dim fitIDs As New Dictionary(Of DateTime, Integer)
        Dim dr As DataRow = Nothing
        Dim parts As String() = Nothing
        Dim errorList As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim txnDate As Date = DateTime.MinValue
        ' Both tables are emptied, so rows from any earlier import are discarded even if this file
        ' then yields nothing.
        dtOFX.Rows.Clear()
        dtAccounts.Rows.Clear()

        ' Code page 1252 is fixed, so the file is decoded with that encoding whatever encoding it
        ' actually uses. Quoted fields may contain commas.
        Using parser As TextFieldParser = New TextFieldParser(sfd, System.Text.Encoding.GetEncoding(1252))
            parser.HasFieldsEnclosedInQuotes = True
            parser.Delimiters = {","}
            While Not parser.EndOfData
                parts = parser.ReadFields()
                ' Intersect yields distinct names, so reaching 11 means every one of the eleven
                ' headings is present. Columns are then found by name, so their order in the file
                ' does not matter.
                If (parts.Intersect({"ACCOUNT NO", "TYPE", "BANK CODE", "CURR", "ENTRY DATE", "AS AT", "AMOUNT", "TLA CODE", "CHEQUE NO", "STATUS", "DESCRIPTION"}).Count >= 11) Then
                    Dim tranTypes As New Dictionary(Of String, String) From {
                        {"TFR", "XFER"},
                        {"BGC", "DIRECTDEP"},
                        {"DDR", "DIRECTDEBIT"},
                        {"STO", "REPEATPMT"}
                        }
                    ' Keeps the header row so each field below is located with Array.IndexOf on
                    ' its heading name.
                    Dim headings As String() = parts
                    While Not parser.EndOfData
                        '	This is the normal type of import file which is basically an OFX file in CSV format.
                        parts = parser.ReadFields()
                        ' Dates are parsed with the invariant culture, and rows whose entry date
                        ' matches neither format are skipped without being listed as errors.
                        If Date.TryParseExact(parts(Array.IndexOf(headings, "ENTRY DATE")).Trim(), {"d/M/yyyy", "dd/MM/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, txnDate) Then
                            ' Any exception while building a row drops that row and is tallied by
                            ' its message instead of stopping the import.
                            Try
                                If fitIDs.ContainsKey(txnDate) Then
                                    fitIDs(txnDate) += 1
                                Else
                                    fitIDs.Add(txnDate, 1)
                                End If
                                dr = dtOFX.NewRow()
                                dr("Date") = txnDate
                                ' The counter is bumped before the FITID is built, so the first
                                ' row of a day ends in "001".
                                dr("FITID") = "FITID" & Format(txnDate, "yyyyMMdd") & fitIDs(txnDate).ToString("D3")
                                ' An empty CURR field falls back to the currency passed in by the
                                ' caller.
                                dr("Currency") = If(String.IsNullOrEmpty(parts(Array.IndexOf(headings, "CURR")).Trim()), sCur, parts(Array.IndexOf(headings, "CURR")).Trim())
                                ' Amount is stored as text with two decimals, for example "-12.5"
                                ' becomes "-12.50", and is converted back with CDec where a number
                                ' is needed.
                                dr("Amount") = FormatNumber(Decimal.Parse(parts(Array.IndexOf(headings, "AMOUNT")).Trim()), 2)
                                ' Known TLA codes map to OFX types; any other code falls back to
                                ' the sign, so a positive amount is CREDIT and zero or negative is
                                ' DEBIT.
                                dr("TRNTYPE") = If(tranTypes.ContainsKey(parts(Array.IndexOf(headings, "TLA CODE")).Trim()), tranTypes(parts(Array.IndexOf(headings, "TLA CODE")).Trim()), If((CDec(dr("Amount")) > 0), "CREDIT", "DEBIT"))
                                ' Collapses runs of whitespace in the description to single
                                ' spaces.
                                dr.Item("Memo") = Regex.Replace(parts(Array.IndexOf(headings, "DESCRIPTION")).Trim(), "\s+", " ")
                                ' A cheque number overrides the type chosen above and becomes the
                                ' row's reference.
                                If Not String.IsNullOrEmpty(parts(Array.IndexOf(headings, "CHEQUE NO")).Trim()) Then
                                    dr.Item("TRNTYPE") = "CHECK"
                                    dr.Item("Reference") = parts(Array.IndexOf(headings, "CHEQUE NO")).Trim()
                                End If
                                dr.Item("Account") = parts(Array.IndexOf(headings, "ACCOUNT NO")).Trim()
                                ' A non-empty status other than "C" sets the cb flag; an empty
                                ' status or "C" leaves it unset.
                                If Not String.IsNullOrEmpty(parts(Array.IndexOf(headings, "STATUS")).Trim()) Then
                                    If Not parts(Array.IndexOf(headings, "STATUS")).Trim().Equals("C") Then
                                        dr.Item("cb") = True
                                    End If
                                End If
                                dtOFX.Rows.Add(dr)
                            Catch ex As Exception
                                If errorList.ContainsKey(ex.Message) Then
                                    errorList(ex.Message) += 1
                                Else
                                    errorList.Add(ex.Message, 1)
                                End If
                            End Try
                        End If
                    End While
                    ' The inner loop has consumed the whole file, so Continue While ends the outer
                    ' loop as well and control reaches the final Return Nothing. Along the way the
                    ' same error text is set again at the end of the method.
                    If dtOFX.Rows.Count = 0 Then
                        progress.Text = "ERROR: File does not contain any transactions."
                        If errorList.Count > 0 Then
                            Dim sbMessage As StringBuilder = New StringBuilder
                            ' Each distinct error message is listed once with its count in
                            ' brackets, one per line.
                            Array.ForEach(Of String)(
                                errorList.Keys.ToArray,
                                Sub(x)
                                    sbMessage.Append(
                                        x & " (" & errorList(x) & ")" & vbCrLf
                                        )
                                End Sub
                                )
                            MessageBox.Show(sbMessage.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            sbMessage.Length = 0
                        End If
                        Continue While
                    End If

                    ' Sorting the default view changes only the view, not Rows, which is why the
                    ' date range below is sorted separately.
                    dtOFX.DefaultView.Sort = "Date, FITID ASC"
                    ' Holds the distinct account numbers, despite the variable name.
                    Dim currencies As String() = dtOFX.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("Account"))).Distinct().ToArray()
                    Dim currencyList As List(Of String) = Nothing
                    For Each ac As String In currencies
                        currencyList = dtOFX.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Account")).Equals(ac)).Select(Function(x) CStr(x("Currency"))).Distinct().ToList()
                        For Each cur As String In currencyList
                            dr = dtAccounts.NewRow()
                            ' One accounts row is added per account and currency pair, with the
                            ' sum of that pair's amounts as the last value. The array order must
                            ' match the column order of the accounts table.
                            dr.ItemArray = {ac, ac, "Current / Checking", cur, dtOFX.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Account")).Equals(ac) AndAlso CStr(x("Currency")).Equals(cur)).Sum(Function(x) CDec(x("Amount")))}
                            dtAccounts.Rows.Add(dr)
                        Next
                    Next
                    ' Reads the date from column index 1 of each row, so this relies on that
                    ' table's column layout; the sorted list gives the first and last dates.
                    Dim dates As List(Of Date) = dtOFX.Rows.Cast(Of DataRow).Select(Function(x) CDate(x(1))).OrderBy(Function(q) q).ToList()
                    progress.Text = "Ready ..."
                    Return New Dictionary(Of String, Object) From {
                        {"startDate", dates.First()},
                        {"endDate", dates.Last()},
                        {"acType", "CR"},
                        {"multiCurrency", False},
                        {"accountNumber", Nothing},
                        {"balances", balances}
                    }
                ElseIf parts.Intersect({"Number", "Date", "Account", "Amount", "Subcategory", "Memo"}).Count = 6 Then
                    'This is the only way to import when using GNUCash to a file as the GUI cannot change the format at present.
                    While Not parser.EndOfData
                        '	This is the normal type of import file which is basically an OFX file in CSV format.
                        parts = parser.ReadFields()
                        ' Unlike the first layout, these rows have no Try block, so a bad amount
                        ' raises out of LoadFile. Rows with an unparsable date are skipped.
                        If Date.TryParseExact(parts(1), {"d/M/yyyy", "dd/MM/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, txnDate) Then
                            dr = dtOFX.NewRow()
                            dr("Date") = txnDate
                            dr("Amount") = FormatNumber(Decimal.Parse(parts(3).Trim()), 2)
                            ' The subcategories DIRECTDEBIT and PAYMENT are kept as they are, CASH
                            ' becomes ATM, and any other value falls back to the sign of the
                            ' amount.
                            dr("TRNTYPE") = If({"DIRECTDEBIT", "PAYMENT", "CASH"}.Contains(parts(4).Trim()), If(parts(4).Trim() = "CASH", "ATM", parts(4).Trim()), If((CDec(dr("Amount")) > 0), "CREDIT", "DEBIT"))
                            dr.Item("Memo") = parts(5).Trim()
                            ' The payee is the memo text before "REF ", otherwise before the first
                            ' double space, otherwise the whole memo. For example, "CORNER SHOP
                            ' CARD 1234" gives "CORNER SHOP".
                            dr.Item("Payee") = CStr(If(parts(5).Contains("REF "),
                                                parts(5).Substring(0, parts(5).IndexOf("REF ")),
                                                If(parts(5).Contains("  "),
                                                    parts(5).Substring(0, parts(5).IndexOf("  ")).Trim(),
                                                    parts(5)
                                                   )
                                                )
                                      ).Trim()
                            ' Uses the same per-day counter as the other layouts, so the numbering
                            ' runs on across all rows of the file.
                            If fitIDs.ContainsKey(txnDate) Then
                                fitIDs(txnDate) += 1
                            Else
                                fitIDs.Add(txnDate, 1)
                            End If
                            dr("FITID") = "FITID" & Format(txnDate, "yyyyMMdd") & fitIDs(txnDate).ToString("D3")
                            dr.Item("Account") = parts(2).Trim()
                            dtOFX.Rows.Add(dr)
                        End If
                    End While
                Else
                    ' Any other first row is skipped as a header, and the following rows are read
                    ' by the same fixed positions as the GNUCash layout.
                    While Not parser.EndOfData
                        parts = parser.ReadFields()
                        If Date.TryParseExact(parts(1), {"d/M/yyyy", "dd/MM/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, txnDate) Then
                            dr = dtOFX.NewRow()
                            dr("Date") = txnDate
                            dr("Amount") = FormatNumber(Decimal.Parse(parts(3).Trim()), 2)
                            dr("TRNTYPE") = If({"DIRECTDEBIT", "PAYMENT", "CASH"}.Contains(parts(4).Trim()), If(parts(4).Trim() = "CASH", "ATM", parts(4).Trim()), If((CDec(dr("Amount")) > 0), "CREDIT", "DEBIT"))
                            ' The memo is the text from "REF " onward, otherwise from the first
                            ' double space onward, otherwise the subcategory in column 4. For
                            ' example, "CORNER SHOP  CARD 1234" gives "CARD 1234".
                            dr.Item("Memo") = CStr(If(parts(5).Contains("REF "),
                                                    parts(5).Substring(parts(5).IndexOf("REF ")),
                                                    If(parts(5).Contains("  "),
                                                        parts(5).Substring(parts(5).IndexOf("  ")).Trim(),
                                                        parts(4)
                                                       )
                                                    )
                                          ).Trim()
                            dr.Item("Payee") = CStr(If(parts(5).Contains("REF "),
                                                    parts(5).Substring(0, parts(5).IndexOf("REF ")),
                                                    If(parts(5).Contains("  "),
                                                        parts(5).Substring(0, parts(5).IndexOf("  ")).Trim(),
                                                        parts(5)
                                                       )
                                                    )
                                          ).Trim()
                            If fitIDs.ContainsKey(txnDate) Then
                                fitIDs(txnDate) += 1
                            Else
                                fitIDs.Add(txnDate, 1)
                            End If
                            dr("FITID") = "FITID" & Format(txnDate, "yyyyMMdd") & fitIDs(txnDate).ToString("D3")
                            ' An empty Number column fails both tests, so only a non-empty number
                            ' makes the row a cheque with that reference.
                            If Not String.IsNullOrEmpty(parts(0)) OrElse parts(0).Length > 2 Then
                                dr.Item("TRNTYPE") = "CHECK"
                                dr.Item("Reference") = parts(0).Trim()
                            End If
                            dr.Item("Account") = parts(2).Trim()
                            dtOFX.Rows.Add(dr)
                        End If
                    End While
                End If
            End While
            ' This is reached after the GNUCash or fallback loop, or from the first layout once it
            ' has found no rows.
            If dtOFX.Rows.Count = 0 Then
                progress.Text = "ERROR: File does not contain any transactions."
            Else
                dtOFX.DefaultView.Sort = "Date, FITID ASC"
                ' As above, the range comes from column index 1, sorted independently of the view.
                Dim dates As List(Of Date) = dtOFX.Rows.Cast(Of DataRow).Select(Function(x) CDate(x(1))).OrderBy(Function(q) q).ToList()
                progress.Text = "Ready ..."
                ' Error messages are only collected in the first layout, which never returns
                ' through this branch.
                If errorList.Count > 0 Then
                    Dim sbMessage As StringBuilder = New StringBuilder
                    Array.ForEach(Of String)(
                        errorList.Keys.ToArray,
                        Sub(x)
                            sbMessage.Append(
                                x & " (" & errorList(x) & ")" & vbCrLf
                                )
                        End Sub
                        )
                    MessageBox.Show(sbMessage.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    sbMessage.Length = 0
                End If
                ' "CC" is returned for both position-based layouts, while the header-based layout
                ' returns "CR".
                Return New Dictionary(Of String, Object) From {
                    {"startDate", dates.First()},
                    {"endDate", dates.Last()},
                    {"acType", "CC"},
                    {"multiCurrency", False},
                    {"accountNumber", Nothing},
                    {"balances", balances}
                }
            End If
        End Using
        ' Callers receive Nothing whenever no transaction rows were produced.
        Return Nothing
    End Function


    ''' <summary>
    ''' The button's Tag holds the "version" value from args, which must be present.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' With AutoSize off the button keeps the fixed 140 by 35 size; the text colour is
        ' Transparent.
        Dim button As New ToolStripButton() With {
            .Text = "Barclays (UK)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args("version")),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False
        }
        Return button
    End Function

End Class
