' Imports a tab-delimited IIF export into the caller's journal-entry table, then builds an account
' list and a date range from it, as a plug-in behind IBasicInterface. LoadFile walks the file line
' by line. Lines starting with "!" record the column position of each field name. TRNS lines are
' held until ENDTRNS, when the first held line is date-parsed and passed to getRow, which maps its
' fields onto a DataRow and assigns a FITID. Two counters, one per transaction ID and one per
' date, are created for each load and passed into every getRow call so that repeated or missing
' IDs still get distinct FITIDs. Date and row failures are tallied and shown after the read, and
' GetButton builds the toolbar entry.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO

Public Class IIF_File
    Implements IBasicInterface
    'Adds Tab delimited File Support to the JE Tool
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        ' Every key read here must be present in args; a missing key throws KeyNotFoundException
        ' before any table is touched.
        Dim dt As DataTable = args("table")
        Dim fileName As String = args("filePath")
        Dim Currency As String = args("currency")
        Dim acTable As DataTable = args("accounts")
        Dim selDateFormat As String = args("dateFormat")
        Dim defaultAccount As String = args("defAccount")
        Dim iProgress As ToolStripStatusLabel = args("progress")
        Dim Balances As Dictionary(Of String, Double) = args("balances")

        ' Both counters live only for this load and are shared by every getRow call. counterDict
        ' numbers ID-less rows per date, and fileCounterDict numbers repeats of each TRNSID or
        ' SPLID.
        Dim counterDict As Dictionary(Of System.DateTime, Integer) = New Dictionary(Of DateTime, Integer)
        Dim fileCounterDict As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim jeRow As DataRow = Nothing
        Dim trnsLine As String() = Nothing
        Dim currentDate As DateTime = Nothing

        Dim parseErrors = New Dictionary(Of String, Integer)
        Dim rowErrors = New Dictionary(Of String, Integer)

        ' link Type of Data OFX file import to standard QBO/OFX TYPE.
        Dim acTypeDict As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
            {"INT", "INT"},
            {"SAL", "DIRECTDEP"},
            {"BILL", "PAYMENT"}}

        ' With the "Default" format, dates are matched against every general, long and short
        ' pattern of the current culture, so the same file can parse differently under another
        ' culture.
        Dim dateHeaders As New List(Of String)

        'Get list of all date formats
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(c) dateHeaders.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(c).ToList))

        ' Both tables are emptied first, so each load replaces the previous contents instead of
        ' appending to them.
        dt.Rows.Clear()
        acTable.Rows.Clear()

        Dim dateText As String = Nothing
        Dim headersTRNS = New Dictionary(Of String, Integer)
        Dim headersSPL = New Dictionary(Of String, Integer)
        Dim headers = New Dictionary(Of String, Integer)
        ' When False, the next pass reuses the line already held in trnsLine instead of reading a
        ' new one. The account section sets it after reading one line too far.
        Dim incrementReader = True
        Dim acHeaders() As String = Nothing
        Dim JEs As New Dictionary(Of String, String())
        Dim JEsTRNS As New Dictionary(Of Integer, String())
        Dim JEsSPL As New Dictionary(Of Integer, String())

        ' IIF fields are split on tabs only, so a comma inside a name or memo stays in its field.
        Using stReader As New TextFieldParser(fileName, System.Text.Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True,
            .Delimiters = New String() {vbTab}}
            Do While Not stReader.EndOfData
                If incrementReader Then trnsLine = stReader.ReadFields
                incrementReader = True
                ' Blank lines and lines with an empty first field are passed over.
                If Not String.IsNullOrEmpty(trnsLine(0)) Then
                    Select Case trnsLine(0).StartsWith("!")
                        Case True
                            Select Case trnsLine(0).Trim
                                Case "!ACCNT"
                                    ' Maps each header name to its column position, using the
                                    ' first occurrence if a name repeats.
                                    Array.ForEach(trnsLine, Sub(x) headers.Add(x, Array.IndexOf(trnsLine, x)))

                                    Do
                                        acHeaders = stReader.ReadFields
                                        ' "!ENDTRNS" is tested before the general "!" check, so it
                                        ' closes the account section without being replayed as a
                                        ' header.
                                        If acHeaders(0) = "!ENDTRNS" Then Exit Do

                                        ' Any other header line ends the account section. It is
                                        ' kept in trnsLine and handled on the next pass without
                                        ' another read, so the !TRNS or !SPL header that follows
                                        ' still gets recorded.
                                        If acHeaders(0).StartsWith("!") Then
                                            incrementReader = False
                                            trnsLine = acHeaders
                                            Exit Do

                                        ElseIf String.IsNullOrEmpty(acHeaders(0)) Then
                                            Continue Do

                                        End If

                                    Loop

                                Case "!TRNS"
                                    ' The map includes the "!TRNS" marker itself at position 0, so
                                    ' every data column keeps the index it has in the file.
                                    Array.ForEach(trnsLine, Sub(x) headersTRNS.Add(x, Array.IndexOf(trnsLine, x)))

                                Case "!SPL"
                                    Array.ForEach(trnsLine, Sub(x) headersSPL.Add(x, Array.IndexOf(trnsLine, x)))

                            End Select


                        Case False
                            Select Case trnsLine(0).Trim
                                Case "TRNS"
                                    ' Keys count up from 1 after each reset at ENDTRNS, so key 1
                                    ' is always the first TRNS line of the current transaction.
                                    JEsTRNS.Add(JEsTRNS.Count + 1, trnsLine)

                                Case "SPL"
                                    ' SPL lines are skipped without being stored.
                                    Continue Do

                                Case "ENDTRNS"
                                    ' Only the first TRNS line of the block supplies the row; any
                                    ' further TRNS lines before ENDTRNS are dropped at the reset
                                    ' below.
                                    dateText = JEsTRNS(1)(headersTRNS("DATE"))
                                    ' The provider is Nothing, so parsing uses the current
                                    ' culture. A date that fits none of the patterns is counted
                                    ' under its raw text instead of stopping the load.
                                    If Date.TryParseExact(dateText, If(selDateFormat = "Default", dateHeaders.ToArray, {selDateFormat}), Nothing, Globalization.DateTimeStyles.None, currentDate) Then
                                        ' The parsed date is written back into the string field,
                                        ' so getRow receives a normalized value in place of the
                                        ' file's own text.
                                        JEsTRNS(1)(headersTRNS("DATE")) = currentDate
                                        jeRow = dt.NewRow
                                        Try
                                            dt.Rows.Add(getRow(jeRow, JEsTRNS(1), headersTRNS, counterDict, fileCounterDict))
                                        Catch ex As Exception
                                            If ex.Message.Contains("Column 'FITID' is constrained to be unique.") Then
                                                ' A collision is caught only by matching this exact
                                                ' message text. The last three FITID characters are
                                                ' read as a number, incremented and appended without
                                                ' padding, and the row is rebuilt. A second
                                                ' collision here propagates, and any other exception
                                                ' drops the row and is counted for the report below.
                                                jeRow("FITID") = CStr(jeRow("FITID")).Substring(0, CStr(jeRow("FITID")).Length - 3) & (CDec(CStr(jeRow("FITID")).Substring(CStr(jeRow("FITID")).Length - 3)) + 1)
                                                ' getRow sets every field again. A date-built FITID
                                                ' keeps the bumped value because the cell is no
                                                ' longer null. With a non-empty TRNSID, fileDICT is
                                                ' bumped again and the FITID is overwritten with the
                                                ' next suffix instead.
                                                dt.Rows.Add(getRow(jeRow, JEsTRNS(1), headersTRNS, counterDict, fileCounterDict))
                                            ElseIf rowErrors.ContainsKey(ex.Message) Then
                                                rowErrors(ex.Message) += 1
                                            Else
                                                rowErrors.Add(ex.Message, 1)
                                            End If
                                        End Try
                                    Else
                                        If parseErrors.ContainsKey(dateText) Then
                                            parseErrors(dateText) += 1
                                        Else
                                            parseErrors.Add(dateText, 1)
                                        End If
                                    End If

                                    For Each spl In JEsSPL.Keys
                                        dateText = JEsSPL(spl)(headersSPL("DATE"))
                                        If Date.TryParseExact(dateText, If(selDateFormat = "Default", dateHeaders.ToArray, {selDateFormat}), Nothing, Globalization.DateTimeStyles.None, currentDate) Then
                                            JEsSPL(spl)(headersSPL("DATE")) = currentDate
                                            jeRow = dt.NewRow
                                            Try
                                                dt.Rows.Add(getRow(jeRow, JEsSPL(spl), headersSPL, counterDict, fileCounterDict))
                                            Catch ex As Exception
                                                If ex.Message.Contains("Column 'FITID' is constrained to be unique.") Then
                                                    jeRow("FITID") = CStr(jeRow("FITID")).Substring(0, CStr(jeRow("FITID")).Length - 3) & (CDec(CStr(jeRow("FITID")).Substring(CStr(jeRow("FITID")).Length - 3)) + 1)
                                                    dt.Rows.Add(getRow(jeRow, JEsSPL(spl), headersSPL, counterDict, fileCounterDict))
                                                End If
                                            End Try
                                        Else
                                            If parseErrors.ContainsKey(dateText) Then
                                                parseErrors(dateText) += 1
                                            Else
                                                parseErrors.Add(dateText, 1)
                                            End If
                                        End If
                                    Next

                                    ' Clearing both buffers after each ENDTRNS keeps one
                                    ' transaction's lines from leaking into the next.
                                    JEsTRNS.Clear()
                                    JEsSPL.Clear()

                            End Select
                    End Select

                End If
            Loop

            If parseErrors.Count > 0 Then
                ' The count is the sum over all failed texts. Only the first five distinct
                ' unparsed texts are shown as samples.
                MessageBox.Show("Could not parse dates in " & parseErrors.Values.Select(Function(x) x).Sum & " transactions." & vbNewLine & vbNewLine & "Please select / enter a date format from the dropdown above the script stack before re-loading the file." & vbNewLine & vbNewLine & "Sample dates that could not be parsed:" & vbNewLine & vbNewLine & String.Join(", ", parseErrors.Keys.Select(Function(x) x).Take(5)), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            ' Transactions dropped while building their row are reported by message and count,
            ' whether or not other rows loaded.
            If rowErrors.Count > 0 Then
                MessageBox.Show(String.Join(vbNewLine, rowErrors.Keys.Select(Function(x) x & " (" & rowErrors(x) & ")")), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            ' Returning Nothing after setting the status text is how an empty result is signalled,
            ' and the account list is left empty.
            If dt.Rows.Count = 0 Then
                iProgress.Text = "ERROR: File does not contain any transactions."
                Return Nothing
            End If

            ' Each load adds a zero balance for the currency, and that balance becomes the opening
            ' balance of every account row built below.
            Balances.Add(Currency, 0)

            ' Reads the table's second column as dates in ascending order. Its first and last
            ' entries become the returned start and end dates.
            Dim sortedSourceDT As List(Of DateTime) = (From x In dt Select q = CDate(x(1)) Order By q).ToList
            dt.DefaultView.Sort = "Date, FITID ASC"

            Dim acRow As DataRow = Nothing

            ' One account row is made per distinct Account value, and the name fills both of the
            ' first two fields.
            For Each account In (From q As DataRow In dt.Rows Select CStr(q("Account"))).ToList.Distinct
                acRow = acTable.NewRow
                acRow.ItemArray = New Object() {account, account, "Current / Checking", Currency, Balances(Currency)}
                acTable.Rows.Add(acRow)
            Next

            iProgress.Text = "Ready ..."
            ' The result always reports a single-currency "CR" account and uses the passed default
            ' as the account number.
            Return New Dictionary(Of String, Object) From {
                    {"startDate", sortedSourceDT.First},
                    {"endDate", sortedSourceDT.Last},
                    {"acType", "CR"},
                    {"multiCurrency", False},
                {"accountNumber", defaultAccount},
                {"balances", Balances}}
        End Using
    End Function

    ''' <summary>
    ''' Fills drow from one tab-split line, using dict to find each field by header name. Optional
    ''' fields are bounds-checked against the line length because trailing empty fields may be
    ''' absent. A TRNSID, or failing that an SPLID, becomes the FITID, with a numbered suffix on
    ''' repeats. With no ID, a per-day counter builds it from the date.
    ''' </summary>
    Public Function getRow(drow As DataRow, values As String(), dict As Dictionary(Of String, Integer), FIDict As Dictionary(Of DateTime, Integer), fileDICT As Dictionary(Of String, Integer)) As DataRow
        drow("Date") = values(dict("DATE"))
        ' IIF amounts use a "." decimal point whatever the culture. Double.Parse throws on a blank
        ' or malformed amount, which the caller's Try turns into a skipped, reported row.
        drow("Amount") = Double.Parse(values(dict("AMOUNT")), CultureInfo.InvariantCulture)
        ' Memo falls back to NAME and then to an empty string, so it is never DBNull after this
        ' line.
        drow("Memo") = If(dict.ContainsKey("MEMO") AndAlso dict("MEMO") < values.Length, values(dict("MEMO")), If(dict.ContainsKey("NAME") AndAlso dict("NAME") < values.Length, values(dict("NAME")), String.Empty))
        drow("Payee") = If(dict.ContainsKey("NAME") AndAlso dict("NAME") < values.Length, values(dict("NAME")), String.Empty)
        drow("Account") = If(dict.ContainsKey("ACCNT") AndAlso dict("ACCNT") < values.Length, values(dict("ACCNT")), String.Empty)
        ' CHECK and DEPOSIT keep a type, and anything else is typed by sign. A zero amount counts
        ' as DEBIT.
        drow("TRNTYPE") = If(dict.ContainsKey("TRNSTYPE") AndAlso dict("TRNSTYPE") < values.Length, If(values(dict("TRNSTYPE")) = "CHECK", "CHECK", If(values(dict("TRNSTYPE")) = "DEPOSIT", "DEP", If(drow("Amount") > 0, "CREDIT", "DEBIT"))), If(drow("Amount") > 0, "CREDIT", "DEBIT"))

        ' A payee containing "check" in any case supplies its last space-separated word as the
        ' Reference, for example "Check 1042" gives "1042".
        If Not IsDBNull(drow("Payee")) AndAlso CStr(drow("Payee")).ToLower.Contains("check") Then drow("Reference") = CStr(drow("Payee")).Split(" ").Last.Trim

        ' A CHECK with no check number in the payee is retyped: a memo starting with "POS" becomes
        ' POS, and any other memo is typed by sign.
        If IsDBNull(drow("Reference")) AndAlso CStr(drow("TRNTYPE")).Equals("CHECK") Then
            drow("TRNTYPE") = If(IsDBNull(drow("Memo")), If(CDec(drow("Amount")) > 0, "CREDIT", "DEBIT"), If(CStr(drow("Memo")).StartsWith("POS"), "POS", If(CDec(drow("Amount")) > 0, "CREDIT", "DEBIT")))
        End If

        If dict.ContainsKey("TRNSID") OrElse dict.ContainsKey("SPLID") Then
            Dim key As String = If(dict.ContainsKey("TRNSID"), "TRNSID", "SPLID")

            ' The ID field has no length check, unlike the fields above. A line too short to reach
            ' it throws, and the caller records that row as an error.
            If Not String.IsNullOrEmpty(values(dict(key)).Trim) Then
                If fileDICT.ContainsKey(values(dict(key)).Trim) Then
                    ' fileDICT is keyed by the ID. The first occurrence keeps the bare ID, the
                    ' second gets "_002" and the third "_003".
                    fileDICT(values(dict(key)).Trim) += 1
                    drow("FITID") = values(dict(key)).Trim & "_" & fileDICT(values(dict(key)).Trim).ToString("D3")
                Else
                    fileDICT.Add(values(dict(key)).Trim, 1)
                    drow("FITID") = values(dict(key)).Trim
                End If
            End If

        End If
        ' FIDict is keyed by the row's date, so the third ID-less row on one day gets "FITID", the
        ' date as yyyyMMdd, then "003".
        If IsDBNull(drow("FITID")) Then
            If FIDict.ContainsKey(drow("Date")) Then
                FIDict(drow("Date")) += 1
            Else
                FIDict.Add(drow("Date"), 1)
            End If
            drow("FITID") = "FITID" & Format(CDate(drow("Date")), "yyyyMMdd") & FIDict(drow("Date")).ToString("D3")
        End If
        Return drow
    End Function

    ''' <summary>
    ''' Builds a text-only toolbar button and stores the "version" argument as its Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Dim newButton As ToolStripButton = New ToolStripButton()
        With newButton
            newButton.Text = "IIF File"
            newButton.DisplayStyle = ToolStripItemDisplayStyle.Text
            newButton.Tag = CStr(args("version"))
            newButton.Size = New Size(140, 35)
            ' AutoSize is off so that the fixed 140 by 35 size is kept instead of fitting the
            ' text.
            newButton.AutoSize = False
            newButton.ForeColor = Color.Transparent
            newButton.AutoToolTip = False
        End With
        Return newButton
    End Function
End Class

''' <summary>
''' Contract that IIF_File fulfils. Both members take loosely typed dictionaries, so implementer and
''' caller must agree on the key names and value types.
''' </summary>
Public Interface IBasicInterface
    '     *****************Shared Interface Methods *****************
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton
End Interface
