Option Explicit On
Option Infer On

Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO

Public Class RALVEVO
    Implements IBasicInterface

    Public Structure HeadParse
        Public IsHeader As Boolean
        Public HeadMap As String()
        Public Currency As String
    End Structure

    ''' <summary>
    ''' Fills the parent's transaction and account tables from the CSV and returns the date range
    ''' and account info. Returns Nothing when no known header is found or no row has a non-zero
    ''' amount.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        'args holds the values provided by the parent app for the interface to populate/set
        'the parent app provides these values, but the interface is responsible to provide correct values where possible

        Dim ingDataTable As DataTable = CType(args("table"), DataTable) 'the datatable used by the parent, matching the columns defined by the parent
        Dim filePath As String = CStr(args("filePath")) 'the file path of the CSV file
        Dim currency As String = CStr(args("currency")) 'the parent app provides the selected currency
        Dim accountsTable As DataTable = CType(args("accounts"), DataTable) 'the datatable used by the parent to store retrieved accounts (bankaccounts - as found in the file)
        Dim defAccount As String = CStr(args("defAccount")) 'the parent app provides this value to have a default account
        Dim progress As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel) 'the parent app provides this label, so an interface is able to provide state info
        Dim balances As Dictionary(Of String, Double) = CType(args("balances"), Dictionary(Of String, Double)) 'to hold the closing balance as calculated in the file, if provided
        Dim dict As New Dictionary(Of DateTime, Integer) 'tracks the number of transactions imported for a given date, so if needed a 3-digit transaction number can be added
        Dim dr As DataRow = Nothing 'the row object to add transction data to one by one
        Dim head As String()
        Dim colDate As DateTime 'datevar to store the datetime values in the file in as a DateTime object, in the correct format
        Dim fileErrors As New Dictionary(Of String, Integer) 'any import problems (try-catch) are stored in this dictionary, with the error as text and the total number of occurences in the file as int
        Dim nlFormat = New CultureInfo("nl-NL") 'CultureInfo need to explicitly specified, to make sure decimals are comma separated (doesn't matter for integers)

        ' Both tables are cleared before the header check, so a file without a known header still
        ' empties them.
        ingDataTable.Rows.Clear()
        accountsTable.Rows.Clear()

        'open the file
        Dim datesList As New List(Of Date)
        Dim inputFile As FileStream = File.OpenRead(filePath)
        Dim dp = New FileDelimiterCheck(inputFile)
        Dim headCheck As HeadParse = dp.HeaderCheck
        If headCheck.IsHeader Then
            Dim acBalances As New Dictionary(Of String, Double)
            Dim dateval2 As DateTime
            head = headCheck.HeadMap
            ' The header currency overrides the parent's choice. Layouts without "Bedrag (...)"
            ' leave it Nothing.
            currency = If(IsNothing(headCheck.Currency), currency, headCheck.Currency)
            ' Rows whose map has no Currency field get this value, and rows with one overwrite it.
            ' This runs outside any Try, so the parent table must have a Currency column.
            ingDataTable.Columns("Currency").DefaultValue = currency
            Using reader As New TextFieldParser(filePath)
                reader.HasFieldsEnclosedInQuotes = True
                ' This must run before inputFile.Close, since DetectDelimiter reads that stream.
                ' The parser reads its own handle opened from filePath.
                reader.Delimiters = {dp.DetectDelimiter()}
                'convert the lines (values between delimiters of the CSV file) to the datatable (columns as specified by the parent app)
                inputFile.Close()
                While Not reader.EndOfData
                    Try
                        Dim cells As String() 'the array holding the fields of a line, based on the delimiter setting
                        cells = reader.ReadFields 'reads the current line fields (based on the reader settings) into the array
                        ' Lines whose Date cell does not parse, such as the header line itself,
                        ' are skipped without an error.
                        If head.Contains("Date") AndAlso Not String.IsNullOrEmpty(cells(Array.IndexOf(head, "Date")).Trim) Then
                            If Date.TryParseExact(cells(Array.IndexOf(head, "Date")).Trim, New String() {"dd-MM-yyyy", "d-M-yyyy", "yyyy-M-d", "yyyy-MM-dd", "yyyyMMdd", "yyyyMd"}, Nothing, Globalization.DateTimeStyles.None, colDate) Then
                                dr = ingDataTable.NewRow

                                'add a 3-digit unique number to the date
                                If dict.ContainsKey(colDate) Then
                                    dict(colDate) += 1
                                Else
                                    dict.Add(colDate, 1)
                                End If 'dict element (colDate) handling 
                                ' Example: the third parsed line dated 5 March 2021 gets
                                ' FITID20210305003. D3 only pads, so a 1000th line on one date
                                ' gives four digits.
                                dr("FITID") = $"FITID{Format(colDate, "yyyyMMdd")}{dict(colDate).ToString("D3")}"

                                'FITID END

                                'set the values of the dr (row) object - it will be added to the datatable when ready
                                dr("Date") = colDate
                                'based on the Header, cycle the lines inside the LOOP to fill the dr object (table row) with data
                                For Each item As String In head
                                    Try
                                        ' Fields are handled in HeadMap order. Every map with
                                        ' Balance lists Account first, so the row's account is set
                                        ' when its balance is read. In the statement map Reference
                                        ' comes before SplitMemo1, so Kenmerk is appended to it.
                                        Select Case item
                                            Case "VDate"
                                                If ingDataTable.Columns.Contains("valueDate") Then 'Add valueDate (= second bookingDate)
                                                    If (Date.TryParseExact(cells(Array.IndexOf(head, item)).Trim, New String() {"dd-MM-yyyy", "d-M-yyyy", "yyyyMMdd", "yyyyMd"}, Nothing, Globalization.DateTimeStyles.None, dateval2)) Then
                                                        dr("valueDate") = dateval2
                                                    End If
                                                End If
                                            Case "Reference"
                                                dr("Reference") = $"{If(IsDBNull(dr("Reference")), String.Empty, CStr(dr("Reference")))} {cells(Array.IndexOf(head, item)).Trim}".Trim

                                            Case "SplitMemo", "SplitMemo1"
                                                ' "SplitMemo2" has no Case of its own and is read
                                                ' only here, joined after SplitMemo1.
                                                Dim payload As String = If(item.Equals("SplitMemo"), cells(Array.IndexOf(head, item)).Trim, $"{cells(Array.IndexOf(head, item)).Trim} {If(head.Contains("SplitMemo2"), cells(Array.IndexOf(head, "SplitMemo2")).Trim, String.Empty)}")
                                                Dim splitEntries As Dictionary(Of String, String) = Splitmemo(payload)
                                                If splitEntries.Count > 0 Then
                                                    dr("Reference") = $"{If(IsDBNull(dr("Reference")), String.Empty, CStr(dr("Reference")))} {If(splitEntries.ContainsKey("Kenmerk"), splitEntries("Kenmerk"), String.Empty)}".Trim
                                                    dr("Payee") = If(splitEntries.ContainsKey("Naam"), splitEntries("Naam"), If(head.Contains("Description"), cells(Array.IndexOf(head, "Description")), String.Empty))
                                                    ' Memo takes Omschrijving, or the whole payload
                                                    ' without it. A Reference over 32 characters is
                                                    ' repeated in the memo after "Kenmerk: ".
                                                    dr("Memo") = $"{If(splitEntries.ContainsKey("Omschrijving"), splitEntries("Omschrijving"), payload)} {If(Not IsDBNull(dr("Reference")) AndAlso CStr(dr("Reference")).Length > 32, $"Kenmerk: {CStr(dr("Reference"))}", String.Empty)}"

                                                    If ingDataTable.Columns.Contains("valueDate") AndAlso splitEntries.ContainsKey("Valutadatum") AndAlso (Date.TryParseExact(splitEntries("Valutadatum").Trim, New String() {"dd-MM-yyyy", "d-M-yyyy"}, Nothing, Globalization.DateTimeStyles.None, dateval2)) Then
                                                        dr("valueDate") = dateval2
                                                    End If
                                                Else
                                                    ' No label was found: Payee falls back to the
                                                    ' Description cell, the raw memo cell is appended to
                                                    ' Memo, and a non-empty OtherRef replaces Reference.
                                                    dr("Payee") = If(head.Contains("Description"), cells(Array.IndexOf(head, "Description")), String.Empty)
                                                    dr("Memo") = $"{If(IsDBNull(dr("Memo")), String.Empty, CStr(dr("Memo")))} {cells(Array.IndexOf(head, item))}".Trim

                                                    If Not String.IsNullOrEmpty(cells(Array.IndexOf(head, "OtherRef"))) Then
                                                        dr("Reference") = cells(Array.IndexOf(head, "OtherRef")).Trim
                                                    End If
                                                End If 'if splitmemo-dic.count>0
                                            Case "Amount"
                                                ' nl-NL parsing turns "1.234,56" into 1234.56. The
                                                ' amount is negated only when a DRCRflag column exists
                                                ' and does not read "Bij". A map without DRCRflag keeps
                                                ' the parsed sign.
                                                dr("Amount") = Double.Parse(cells(Array.IndexOf(head, item)).Trim, nlFormat) * If(head.Contains("DRCRflag") AndAlso cells(Array.IndexOf(head, "DRCRflag")).Trim <> "Bij", -1, 1)
                                                dr("TRNTYPE") = If(CType(dr("Amount"), Decimal) > 0, "CREDIT", "DEBIT")
                                            Case "Balance"
                                                ' Only the first balance seen per account is kept.
                                                ' If the row has no Account yet, CStr of DBNull
                                                ' throws and the error is counted.
                                                If Not acBalances.ContainsKey(CStr(dr("Account"))) Then
                                                    acBalances.Add(CStr(dr("Account")), Double.Parse(cells(Array.IndexOf(head, item)).Trim, nlFormat))
                                                End If
                                            Case "Account"
                                                dr("Account") = cells(Array.IndexOf(head, item)).Trim
                                            Case "Currency"
                                                dr("Currency") = cells(Array.IndexOf(head, item)).Trim

                                        End Select
                                    Catch ex1 As Exception
                                        ' Errors are grouped by message. A failing field leaves
                                        ' the rest of the row intact.
                                        If fileErrors.ContainsKey(ex1.Message) Then
                                            fileErrors(ex1.Message) += 1
                                        Else
                                            fileErrors.Add(ex1.Message, 1)
                                        End If
                                    End Try
                                Next item 'cycle all fields of current line; loops in the header, based on index

                                'create a unique transaction number for the transaction: the date followed by three incremental digits
                                dr("FITID") = $"FITID{Format(colDate, "yyyyMMdd")}{dict(colDate).ToString("D3")}"
                                'only rows with an amount are added
                                If Not (CType(dr("Amount"), Decimal) = 0D) Then ingDataTable.Rows.Add(dr)
                            End If 'date could be parsed
                        End If 'line contains a date


                    Catch ex2 As Exception
                        ' A failure here drops the whole line, for example when it has fewer
                        ' fields than the header map indexes.
                        If fileErrors.ContainsKey(ex2.Message) Then
                            fileErrors(ex2.Message) += 1
                        Else
                            fileErrors.Add(ex2.Message, 1)
                        End If
                    End Try
                End While
            End Using
            '
            'post-load processing 
            'when ingDataTable.rows.count=0, no transactions are imported into the datatable
            If ingDataTable.Rows.Count = 0 Then
                progress.Text = "ERROR: File does not contain any transactions."
                Return Nothing
            Else
                ' Only the view is sorted; Rows keep file order.
                ingDataTable.DefaultView.Sort = "Date, FITID ASC"

                'accounts-datatable preparation  -----------------------------             
                If acBalances.Count > 0 Then
                    For Each item In acBalances.Keys
                        Dim drAc As DataRow = accountsTable.NewRow
                        ' Value order must match the parent's account columns.
                        drAc.ItemArray = New Object() {item, item, "Current / Checking", currency, acBalances(item)}
                        accountsTable.Rows.Add(drAc)
                    Next
                Else
                    ' Without a Balance column each account's balance is the sum of its imported
                    ' amounts, e.g. 100 and -30 give 70.
                    For Each item As String In ingDataTable.Rows.Cast(Of DataRow).ToList.Select(Function(w) w("Account")).Distinct
                        Dim drAc As DataRow = accountsTable.NewRow
                        drAc.ItemArray = New Object() {item, item, "Current / Checking", currency, ingDataTable.Rows.Cast(Of DataRow).Where(Function(a) a("Account") = item).Sum(Function(a) CDec(a("Amount")))}
                        accountsTable.Rows.Add(drAc)
                    Next
                End If 'check if the file contains data for the acbalance-field, else the account.sum(amounts) is used

                progress.Text = "Ready ..."

                'confirm the import as successful and show any error(s)
                If fileErrors.Count > 0 Then
                    Dim sb As New StringBuilder
                    Array.ForEach(fileErrors.Keys.ToArray, Sub(x) sb.Append($"{x} ({fileErrors(x)}){Chr(13) & Chr(10)}"))
                    MessageBox.Show(sb.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    sb.Length = 0
                End If

                'set the (return)values for the parent app
                'the return values are the (start-end)dates, the account number and the account type
                datesList = ingDataTable.Rows.Cast(Of DataRow).Where(Function(x) (Not IsDBNull(x("Date")))).Select(Function(x) CDate(x("Date"))).Distinct.ToList
                datesList.Sort()
                Return New Dictionary(Of String, Object) From {
        {"startDate", datesList.First},
        {"endDate", datesList.Last},
        {"acType", "SA"},
        {"multiCurrency", False},
        {"accountNumber", defAccount},
        {"balances", balances}
    }
            End If
        End If 'if dp.hasHeader -- information in the first line of the file can be read

        Return Nothing

    End Function

    ''' <summary>
    ''' args must contain "version"; it is kept in the button's Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {
            .Text = "ING (NL)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args("version")),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False
        }
    End Function

    ''' <summary>
    ''' Breaks a memo into labelled parts: a line break is inserted before the first occurrence of
    ''' each known label, then each "label: value" piece becomes an entry. Text without a colon is
    ''' skipped. "Machtiging ID" and "Incassant ID" lose their space first so they match the labels.
    ''' </summary>
    Public Shared Function Splitmemo(payload As String) As Dictionary(Of String, String)
        Dim output As New Dictionary(Of String, String)

        'preprocessing lines
        payload = payload.Replace("Machtiging ID", "MachtigingID").Replace("Incassant ID", "IncassantID")
        Dim optios As String() = {"Valutadatum:", "IncassantID:", "MachtigingID:", "Kenmerk:", "Omschrijving:", "Naam:"}

        'we find the first instance of each value

        'indexOf finds the position of the item
        'Insert(pos,string) inserts the string at the given position
        For Each item As String In optios
            If payload.Contains(item) Then payload = payload.Insert(payload.IndexOf(item), Chr(13) & Chr(10))
        Next
        For Each item As String In payload.Split(Chr(13))
            Try
                If String.IsNullOrEmpty(item.Trim) OrElse item.Contains(":") = False Then Continue For
                ' Splitting on CR leaves the LF from the inserted CRLF at the start of each piece,
                ' so the untrimmed colon index is one past the trimmed one and the -1 makes up for
                ' it. Example: "\nNaam: Shop" has ':' at 5, the trimmed text cut at 4 gives key
                ' "Naam" and value "Shop". A duplicate key makes Add throw, so the first value is
                ' kept.
                output.Add(item.Trim.Substring(0, (item.IndexOf(":"c)) - 1).Trim, item.Trim.Substring(item.Trim.IndexOf(":"c) + 1).Trim)
            Catch ex As Exception
                'do nothing
            End Try
        Next item
        Return output
    End Function

    ''' <summary>
    ''' Reads the whole stream to guess the delimiter and the header layout. Each check rewinds the
    ''' base stream afterwards.
    ''' </summary>
    Private Class FileDelimiterCheck
        Inherits StreamReader

        Public Sub New(stream As Stream)
            MyBase.New(stream)
        End Sub

        'check CSV delimiter
        Public Function DetectDelimiter() As String
            ' Characters are summed over the whole file, quoted text included, and the highest
            ' total wins.
            Dim differentDelims As New Dictionary(Of String, Integer) From {
                {"cm", 0},
                {"tb", 0},
                {"sc", 0}
            }
            Dim currentLine = ""
            Do While EndOfStream = False
                currentLine = Me.ReadLine()
                differentDelims("cm") += CountCharacter(currentLine, ","c)
                differentDelims("sc") += CountCharacter(currentLine, ";"c)
                differentDelims("tb") += CountCharacter(currentLine, ControlChars.Tab)
            Loop
            ' Rewinds the base stream, and drops what the reader has buffered, so later reads start
            ' at the beginning. A byte order mark is then read again as a U+FEFF character, so it
            ' is skipped: the first line starts with its first cell, as it did on the first read.
            BaseStream.Seek(0, SeekOrigin.Begin)
            DiscardBufferedData()
            If Peek() = &HFEFF Then Read()

            'now determining the kind of delimiter
            Select Case differentDelims.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
                Case "cm"
                    Return ","
                Case "tb"
                    Return ControlChars.Tab
                Case Else
                    Return ";"
            End Select
        End Function 'detect delimiter

        Private Function CountCharacter(value As String, ch As Char) As Integer
            Return value.Count(Function(c As Char) c = ch)
        End Function 'countcharacter

        Public Function HeaderCheck() As HeadParse
            Dim headerRes As New HeadParse With {
                .IsHeader = False,
                .HeadMap = Nothing
            }
            Dim currentLine As String

            'multiple options; the start of the header and based on the number of (known) values in the line the header is defined
            'datum; Bedrag (but not bedrag (EUR)); Valutadatum
            Dim oRef As String() = {"Datum", "Omschrijving", "Rekening", "Rekening naam", "Tegenrekening", "Af Bij", "Bedrag", "Valuta", "Mutatiesoort", "Mededelingen", "Saldo na mutatie"}
            Dim newRef As String() = {"Datum", "Naam / Omschrijving", "Rekening", "Tegenrekening", "Code", "Af Bij", "Bedrag (EUR)", "Mutatiesoort", "Mededelingen", "Saldo na mutatie", "Tag"}
            Dim newRef2 As String() = {"Datum", "Naam / Omschrijving", "Rekening", "Tegenrekening", "Code", "Af Bij", "Bedrag (EUR)", "MutatieSoort", "Mededelingen"}
            Dim stmtRef As String() = {"Valutadatum", "Ref. v/d verrichting", "Beschrijving", "Bedrag v/d verrichting", "Munt", "Datum v. verrichting", "Rekening tegenpartij", "Naam v/d tegenpartij :", "Mededeling 1 :", "Mededeling 2 :"}
            ' DetectDelimiter reads to the end and rewinds, so the scan below starts at the first
            ' line.
            Dim delim = DetectDelimiter()
            Do While EndOfStream = False
                currentLine = ReadLine()

                ' Intersect compares case-sensitively and ignores extra cells, so a line is a
                ' header when it holds every name of one list. The spelling "Mutatiesoort" versus
                ' "MutatieSoort" decides between the two newer layouts. HeadMap is applied by
                ' position, so the columns must still appear in the listed order.
                If currentLine.Trim.Replace(Chr(34), String.Empty).Split(CChar(delim)).Intersect(newRef).Count = newRef.Count Then
                    headerRes.IsHeader = True
                    ' The currency is the three characters after "(", e.g. "Bedrag (EUR)" gives
                    ' "EUR".
                    headerRes.Currency = currentLine.Trim.Replace(Chr(34), String.Empty).Split(CChar(delim)).Where(Function(x) x.StartsWith("Bedrag")).Select(Function(x) x.Substring(x.IndexOf("(") + 1, 3)).FirstOrDefault
                    ' Map names with no Case in LoadFile, such as "Code" and "Tag", are read but
                    ' ignored.
                    headerRes.HeadMap = New String() {"Date", "Description", "Account", "OtherRef", "Code", "DRCRflag", "Amount", "Transaction type", "SplitMemo", "Balance", "Tag"}
                    Exit Do
                ElseIf currentLine.Trim.Replace(Chr(34), String.Empty).Split(CChar(delim)).Intersect(oRef).Count = oRef.Count Then
                    headerRes.IsHeader = True
                    headerRes.Currency = Nothing
                    headerRes.HeadMap = New String() {"Date", "Description", "Account", "Account name", "OtherRef", "DRCRflag", "Amount", "Currency", "Transaction type", "SplitMemo", "Balance"}
                    Exit Do
                ElseIf currentLine.Trim.Replace(Chr(34), String.Empty).Split(CChar(delim)).Intersect(newRef2).Count = newRef2.Count Then
                    headerRes.IsHeader = True
                    headerRes.Currency = currentLine.Trim.Replace(Chr(34), String.Empty).Split(CChar(delim)).Where(Function(x) x.StartsWith("Bedrag")).Select(Function(x) x.Substring(x.IndexOf("(") + 1, 3)).FirstOrDefault
                    headerRes.HeadMap = New String() {"Date", "Description", "Account", "OtherRef", "Code", "DRCRflag", "Amount", "Transaction Type", "SplitMemo"}
                    Exit Do
                ElseIf currentLine.Trim.Replace(Chr(34), String.Empty).Split(CChar(delim)).Intersect(stmtRef).Count = stmtRef.Count Then
                    headerRes.IsHeader = True
                    headerRes.Currency = Nothing
                    headerRes.HeadMap = New String() {"VDate", "Reference", "Description", "Amount", "Currency", "Date", "OtherRef", "Name of the counterparty:", "SplitMemo1", "SplitMemo2"}
                    Exit Do
                End If 'checken op start van de rij

            Loop 'until EndOfStream = true OR a header is found
            BaseStream.Seek(0, SeekOrigin.Begin)

            Return headerRes
        End Function

        ''' <summary>
        ''' Tries every installed encoding with exception fallbacks and collects those for which the
        ''' stream reads to the end. The stream is rewound before each try and at the end. Because
        ''' byte order marks are detected, a BOM can switch the reader to another encoding.
        ''' </summary>
        Public Function EncodingCheck() As List(Of Encoding)
            Dim foundCodes As New List(Of Encoding)
            Dim encodingCheckObject As Encoding
            For Each e In Encoding.GetEncodings
                BaseStream.Seek(0, SeekOrigin.Begin)
                encodingCheckObject = Encoding.GetEncoding(e.Name, New EncoderExceptionFallback, New DecoderExceptionFallback)
                Dim r As StreamReader = New StreamReader(BaseStream, encodingCheckObject, True, 1024)
                Try
                    Do While r.EndOfStream = False
                        r.ReadLine()
                    Loop
                    Dim currentEncoding = r.CurrentEncoding.BodyName 'the encoding checked
                    foundCodes.Add(e.GetEncoding)
                Catch ex As IOException
                    'do nothing
                End Try
            Next
            BaseStream.Seek(0, SeekOrigin.Begin)
            Return foundCodes
        End Function
    End Class

End Class 'class
