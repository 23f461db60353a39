' Loads a QIF text file into the transaction and account DataTables that the host passes in the
' args dictionary, then reports the date range back through IBasicInterface. LoadFile reads the
' file one line at a time and keeps a single look-ahead variable, line. The nobule flag lets an
' inner loop hand a header it has already read back to the outer loop. Bank, cash, card and
' liability sections become queued rows: FillDates supplies their dates and FITIDs, ParseAmount
' supplies their amounts, and the N field sets their transaction types. Other section types are
' only listed in a warning. ParseAmount keeps the culture found by GetCulture in the searchCulture
' field, so the culture guessed from the first amount carries over to later calls on the same
' instance.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class QIFFile : Implements IBasicInterface

    ''' <summary>
    ''' Only ParseDecimal uses these two providers, as fallbacks after the invariant culture fails.
    ''' </summary>
    Private ReadOnly _providerUS As IFormatProvider = CultureInfo.CreateSpecificCulture("en-US")
    Private ReadOnly _providerDE As IFormatProvider = CultureInfo.CreateSpecificCulture("de-DE")
    ''' <summary>
    ''' ParseAmount sets this once from the first amount it sees. It is never reset, so it also
    ''' carries over to later loads on this instance. It stays Nothing, and is searched again, only
    ''' while GetCulture finds no match.
    ''' </summary>
    Private searchCulture As CultureInfo = Nothing
    ''' <summary>
    ''' ParseAmount tries these fixed cultures in this order, after the current UI culture and
    ''' searchCulture.
    ''' </summary>
    Private ReadOnly GBCulture As CultureInfo = New CultureInfo("en-GB")
    Private ReadOnly FRCulture As CultureInfo = New CultureInfo("fr-FR")
    Private ReadOnly DECulture As CultureInfo = New CultureInfo("de-DE")

    ''' <summary>
    ''' Reads the args keys table, filePath, currency, dateFormat, accounts, defAccount, progress
    ''' and payeeTable, and fills the given tables in place. Returns Nothing when no transaction row
    ''' is loaded. Otherwise it returns the earliest and latest transaction dates and a fixed
    ''' account type of "CR".
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim tdt As DataTable = CType(args("table"), DataTable)
        Dim fPath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim dateFormat As String = args("dateFormat")

        Dim accTab As DataTable = CType(args("accounts"), DataTable)
        Dim defAccount As String = args("defAccount")
        ' This label receives the final status text: an error when no rows load, otherwise "Ready
        ' ...".
        Dim sLabel As ToolStripStatusLabel = args("progress")

        Dim balances As Dictionary(Of String, Double) = args("balances")
        Dim payeeTable As DataTable = CType(args("payeeTable"), DataTable)
        ' This is a deferred query, so each Contains call re-reads payeeTable. A payee added
        ' further down during this load is therefore seen, and a payee that repeats in the file is
        ' stored once.
        Dim existingPayees As IEnumerable(Of String) = payeeTable.Rows.Cast(Of DataRow).Select(Function(x) CType(x("NAME"), String))

        Dim nrow As DataRow = Nothing
        Dim acrw As DataRow = Nothing
        ' Both tables are emptied on every load, so nothing from an earlier file remains.
        tdt.Rows.Clear()
        accTab.Rows.Clear()
        Dim line As String = Nothing
        Dim sb As New StringBuilder

        Dim oqitems As New Dictionary(Of String, Object)
        Dim sdate As Date
        ' Counts transactions per exact Date value across the whole load. FillDates uses the count
        ' as the running suffix of each FITID.
        Dim fitid As New Dictionary(Of Date, Integer)
        ' Headers in this map are recognised but their transactions are not loaded. The text
        ' values are what the unsupported-types warning lists. "!Type:Cat" is the exception: its
        ' lines are read for category descriptions.
        Dim actypes As New Dictionary(Of String, String) From {{"!Type:Port", "Investment Portfolio Account"},
                                                               {"!Type:Expence", "Expense Account"},
                                                               {"!Type:Prices", "Investment Prices"},
                                                               {"!Type:Invst", "Investment account"},
                                                               {"!Type:Oth A", "Asset account"},
                                                               {"!Type:Cat", "Category list"},
                                                               {"!Type:Class", "Class list"},
                                                               {"!Type:Memorised", "Memorized transaction list"}}
        ' Headers whose transactions are loaded. Bank maps to "Current / Checking" and Oth L maps
        ' to "Savings / Deposit". Cash, CC and CCard all map to "Credit Card".
        Dim sfdt As String() = {"!Type:Bank", "!Type:Cash", "!Type:CC", "!Type:CCard", "!Type:Oth L"}
        Dim sysdateFmt As String() = CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns("d"c)
        Dim usdateFmt As String() = CultureInfo.GetCultureInfo("en-US").DateTimeFormat.GetAllDateTimePatterns("d"c)
        Dim otherFrmt As String() = {"M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt",
                                    "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                    "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt",
                                    "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                    "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm",
                                    "MM/dd/yy", "MM/dd/yyyy", "M/d/yy", "M/d/yyyy", "d/M/yyyy"}
        ' Holds the part of each unsupported header after the colon, such as "Port" or "Cat". It
        ' is matched against T lines inside !Account blocks.
        Dim knownTypes As String() = actypes.Keys.Select(Function(q) q.Split(":").Last).ToArray
        Dim secFlags As New List(Of String)
        ' True means line holds a header that an inner loop has already read. The outer loop must
        ' process that line again instead of reading a new one (see the end of the main loop).
        Dim nobule As Boolean = False
        ' Collects "date,category,amount" text for split lines whose row could not be built. It is
        ' shown once the file has been read.
        Dim splitTRW As New StringBuilder
        ' Every row built from the file, parent and split alike, waits here. Rows are added to the
        ' table only after the whole file has been read.
        Dim delList As New List(Of DataRow)
        Dim accType As String = Nothing
        ' Maps a category name to its description, taken from the !Type:Cat section. M and L lines
        ' use it to replace a bracketed category with its description.
        Dim cflagc As New Dictionary(Of String, String)
        Dim cflag As String = Nothing
        ' A specific format longer than four characters is saved to settings. Later loads that
        ' pass "Default" still try the saved format first.
        If dateFormat.Length > 4 AndAlso dateFormat <> "Default" Then
            My.Settings.dateFormat = dateFormat
            My.Settings.Save()
        End If
        Dim dateSamples As New List(Of String)
        Dim flipValues As Boolean = False

        ' The question is asked on every load. The flip is applied where a record's Amount is
        ' copied into its row or its split rows, and to opening balances.
        Dim comResult = MessageBox.Show("Some Credit Card QIF files have payments as DEBITS and purchases as CREDITS. " &
                                        "This will result in an incorrect OFX file if you do not flip the values." & vbCr &
                                        "(PS. You can apply the values' flip for Bank files too if need be.)" & vbCr & vbCr &
                                        "Would you like to flip the values?", "Credit Card QIF Values",
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If comResult = DialogResult.Yes Then flipValues = True

        ' Holds the current !Account block's number, balance and type. It also holds
        ' "balancelist", the opening balances keyed 1, 2, … in the order they are found.
        Dim pboj As New Dictionary(Of String, Object) 'StartBalance object

        ' The file is decoded with the 1252 code page encoding.
        Using st As StreamReader = New StreamReader(fPath, System.Text.Encoding.GetEncoding(1252))
            While Not st.EndOfStream
                ' A line handed back by an inner loop is kept; otherwise the next line is read. In
                ' Visual Basic an empty string also compares equal to Nothing here, so an empty
                ' line leads to a fresh read.
                line = If(line = Nothing, st.ReadLine, line)
                If String.IsNullOrEmpty(line) Then Continue While
                ' Clears the hand-back flag; each branch below sets it again when it stops on a
                ' header.
                nobule = False
                If line = Nothing Then Continue While

                If actypes.ContainsKey(line.Trim) Then
                    ' Builds a map from category name to description using N lines followed by a D
                    ' line. A repeated category name keeps its last description. The loop stops at
                    ' the next "!" header.
                    If line.Trim() = "!Type:Cat" Then
                        Do
                            line = st.ReadLine
                            If line.Trim.StartsWith("!") Then nobule = True : Exit Do
                            If line.StartsWith("N") Then
                                cflag = line.Substring(1).Trim
                                line = st.ReadLine
                                If Not IsNothing(line) AndAlso line.StartsWith("D") Then
                                    ' A bare "D" with no text leaves the category without a
                                    ' description.
                                    If line.Trim.Length > 1 Then cflagc(cflag) = line.Substring(1).Trim
                                End If
                            End If
                        Loop Until st.EndOfStream
                    Else
                        ' Records the type for the warning only. The section's lines then reach
                        ' the outer loop, match no branch and are discarded one by one until a
                        ' recognised header appears.
                        If Not secFlags.Contains(actypes(line.Trim)) Then secFlags.Add(actypes(line.Trim))
                    End If
                ElseIf line.Contains("!Account") Then
                    ' Each block starts without the number, balance and type of the block before.
                    ' A section read earlier seeds the account type only when this block has none
                    ' yet.
                    pboj.Remove("number") : pboj.Remove("balance") : pboj.Remove("type")
                    If Not IsNothing(accType) AndAlso Not pboj.ContainsKey("type") Then pboj.Add("type", If(accType = "Current / Checking", "!Type:Bank", If(accType = "Credit Card", "!Type:CCard", "!Type:Oth L")))
                    Do
                        line = st.ReadLine
                        If String.IsNullOrEmpty(line) Then Continue Do
                        If line.Contains("^") Then
                            ' The block's number, if one was given, becomes the account for all
                            ' later transactions. Otherwise the previous account name stays in
                            ' use.
                            defAccount = If(pboj.ContainsKey("number"), pboj("number"), defAccount)
                            ' line is reused to hold the block's type header, or "!Type:Bank" if
                            ' there is none. Setting nobule hands it to the outer loop, which then
                            ' enters the transaction branch as if the file itself held that
                            ' header.
                            line = If(pboj.ContainsKey("type"), pboj("type"), "!Type:Bank")
                            ' An account is added once, matched by the first column. A repeated
                            ' !Account block for the same name adds no second row and ignores its
                            ' balance.
                            If Not accTab.Rows.Cast(Of DataRow).Select(Function(g) CType(g(0), String)).ToList.Contains(defAccount) Then
                                acrw = accTab.NewRow()
                                ' Column order: name, name again, type label, currency, opening
                                ' balance as text (0 when the block gave none), and 1.
                                acrw.ItemArray = {defAccount, defAccount, If(line = "!Type:Bank", "Current / Checking", If(line = "!Type:Oth L", "Savings / Deposit", "Credit Card")), currency, If(pboj.ContainsKey("balance"), CStr(pboj("balance")), CStr(0)), 1}
                                accTab.Rows.Add(acrw)

                            End If
                            nobule = True
                            accType = Nothing
                            Exit Do
                        ElseIf line.StartsWith("D") OrElse line.StartsWith("N") Then
                            ' The first D or N line names the account, with apostrophes removed.
                            ' Later D or N lines in the block are ignored.
                            If Not pboj.ContainsKey("number") Then pboj.Add("number", line.Substring(1).Trim.Replace("'", String.Empty))
                        End If
                        If line.StartsWith("$") OrElse line.StartsWith("B") Then
                            If Not pboj.ContainsKey("balance") Then
                                Try
                                    ' An amount ParseAmount cannot read comes back as 0, so the
                                    ' balance becomes "0".
                                    pboj.Add("balance", CStr(ParseAmount(line.Substring(1).Trim())))
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        If line.StartsWith("T") Then
                            ' A T line with an unsupported type records it and leaves the block.
                            ' nobule stays False, so the rest of the block goes to the outer loop
                            ' and is discarded line by line.
                            If knownTypes.Contains(line.Substring(1).Trim) Then
                                Dim frmr As String = actypes.Keys.Where(Function(q) q.Split(":").Last = line.Substring(1).Trim).Select(Function(g) g).FirstOrDefault
                                If Not secFlags.Contains(actypes(frmr)) Then
                                    secFlags.Add(actypes(frmr))
                                End If
                                nobule = False
                                Exit Do
                            Else
                                ' A supported T line sets the block's type. If the block has
                                ' several, the last one wins.
                                For Each s In sfdt
                                    If line.Substring(1).Trim = s.Split(":").Last Then
                                        If pboj.ContainsKey("type") Then
                                            pboj("type") = s
                                        Else
                                            pboj.Add("type", s)
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Loop Until st.EndOfStream

                ElseIf sfdt.Contains(line.Trim) Then
                    accType = If(line.Trim = "!Type:Bank", "Current / Checking", If(line.Trim = "!Type:Oth L", "Savings / Deposit", "Credit Card"))
                    ' oqc numbers the split lines (S1, S2, …) in the current record, and oac
                    ' numbers its address lines (AD1, AD2, …). Both go back to zero after each
                    ' "^".
                    Dim oqc As Integer = 0
                    Dim oac As Integer = 0
                    While True
                        Try
                            line = st.ReadLine
                            If String.IsNullOrEmpty(line) AndAlso st.EndOfStream Then Exit While
                            If String.IsNullOrEmpty(line) Then
                                Continue While
                            ElseIf actypes.ContainsKey(line.Trim) OrElse line.Contains("!Account") OrElse sfdt.Contains(line.Trim) Then
                                If sfdt.Contains(line.Trim) Then accType = If(line.Trim = "!Type:Bank", "Current / Checking", If(line.Trim = "!Type:Oth L", "Savings / Deposit", "Credit Card"))
                                nobule = True
                                Exit While
                            End If

                            ' "^" closes a record. Its collected fields become one parent row plus
                            ' one row per split.
                            If line = "^" Then
                                Dim ddates As List(Of String)
                                Dim dkeys As List(Of String)
                                ' This note goes into the error text, which is shown only if rows
                                ' later fail to add to the table.
                                If oqitems.Count = 0 Then sb.Append("Invalid QIF transaction context" & vbCrLf)
                                nrow = tdt.NewRow()
                                For Each k In oqitems.Keys
                                    ' The skipped keys are handled separately below. The remaining
                                    ' keys (Date, FITID, Amount, TRNTYPE, Payee, Memo) are copied
                                    ' into columns of the same name, so the table must have those
                                    ' columns. Amount is negated when the user chose to flip.
                                    If {"number"}.Contains(k) OrElse k.StartsWith("AD") OrElse k.StartsWith("S") OrElse k.StartsWith("$") OrElse k.StartsWith("N") Then Continue For
                                    nrow(k) = If(k.Equals("Amount"), CDbl(oqitems(k)) * If(flipValues, -1, 1), oqitems(k))
                                Next
                                nrow("Account") = defAccount

                                If oqitems.ContainsKey("number") AndAlso
                                    (oqitems.ContainsKey("Memo") AndAlso CStr(oqitems("Memo")).Contains("CHQ") OrElse
                                    (oqitems.ContainsKey("Payee") AndAlso CStr(oqitems("Payee")).Contains("CHQ"))) Then nrow("TRNTYPE") = "CHECK"

                                ' The N field decides TRNTYPE and always replaces the provisional
                                ' value set by the T line. For example, N "1042" in a bank section
                                ' gives CHECK with Reference 1042. In a card section the same N
                                ' falls to Case Else and is typed by sign.
                                If oqitems.ContainsKey("N") Then
                                    If IsNumeric(oqitems("N")) AndAlso Not accType.Equals("Credit Card") Then
                                        nrow("TRNTYPE") = "CHECK"
                                    Else
                                        Select Case CStr(oqitems("N"))
                                            Case "AUTO"
                                                ' The sign is read after the flip, so flipping a
                                                ' positive AUTO amount turns DIRECTDEP into PAYMENT.
                                                nrow("TRNTYPE") = If(CDbl(nrow("Amount")) > 0, "DIRECTDEP", "PAYMENT")
                                            Case "DD" 'Direct Debit
                                                nrow("TRNTYPE") = "DIRECTDEBIT"
                                            Case "TXFR" 'Transfer
                                                nrow("TRNTYPE") = "XFER"
                                            Case "Cash Machine"
                                                nrow("TRNTYPE") = "ATM"
                                            Case "SO"
                                                nrow("TRNTYPE") = "REPEATPMT"
                                            Case Else
                                                nrow("TRNTYPE") = If(CDbl(nrow("Amount")) > 0, "CREDIT", "DEBIT")
                                        End Select
                                    End If
                                    nrow("Reference") = oqitems("N")
                                Else
                                    nrow("TRNTYPE") = If(CDbl(nrow("Amount")) > 0, "CREDIT", "DEBIT")
                                End If

                                ' Only records with a non-zero amount are queued. A record with no
                                ' amount or a zero amount produces no parent row.
                                If oqitems.ContainsKey("Amount") AndAlso CDbl(oqitems("Amount")) <> 0 Then delList.Add(nrow)

                                ddates = oqitems.Keys.Where(Function(x) x.StartsWith("AD")).Select(Function(x) x).ToList
                                ' The payee is added once, with runs of whitespace collapsed to
                                ' one space, and only when the record has address lines. The payee
                                ' check uses the same collapsed text.
                                If ddates.Count > 0 AndAlso Not IsDBNull(nrow("Payee")) AndAlso Not existingPayees.Contains(Regex.Replace(nrow("Payee"), "\s+", " ")) Then
                                    Dim ptrw = payeeTable.NewRow
                                    ptrw("NAME") = Regex.Replace(nrow("Payee"), "\s+", " ")
                                    For Each n In ddates
                                        ' Address lines fill columns 2 to 6 by their position in
                                        ' ddates. A sixth or later line would land at column 7 or
                                        ' above, so the loop stops there.
                                        If Array.IndexOf(ddates.ToArray, n) + 2 > 6 Then Exit For
                                        ptrw(Array.IndexOf(ddates.ToArray(), n) + 2) = oqitems(n)
                                    Next
                                    payeeTable.Rows.Add(ptrw)
                                End If

                                nrow.Delete()
                                ' Each split key S1, S2, … pairs with the $1, $2, … amount stored
                                ' under the same number.
                                dkeys = oqitems.Keys.Where(Function(x) x.StartsWith("S")).Select(Function(x) x).ToList
                                For Each k In dkeys
                                    Try
                                        nrow = tdt.NewRow()
                                        For Each s In {"Date", "Payee"}
                                            ' Date and Payee are copied from the most recently
                                            ' queued row, normally the parent. Payee is then
                                            ' replaced by the split's category.
                                            nrow(s) = delList.Last()(s)
                                        Next
                                        nrow("Amount") = CDbl(oqitems(k.Replace("S", "$"))) * If(flipValues, -1, 1)

                                        ' A split's FITID is its parent's FITID plus the key, for
                                        ' example the parent's FITID followed by "_S1". It
                                        ' therefore stays unique within the load as long as the
                                        ' parent's FITID is unique.
                                        nrow("FITID") = CStr(oqitems("FITID")) & "_" & k
                                        If oqitems.ContainsKey("N") Then
                                            If IsNumeric(oqitems("N")) Then
                                                nrow("TRNTYPE") = "CHECK"
                                                nrow("Reference") = oqitems("N")
                                            Else
                                                Select Case CStr(oqitems("N"))
                                                    Case "AUTO"
                                                        nrow("TRNTYPE") = If(CDbl(nrow("Amount")) > 0, "DIRECTDEP", "PAYMENT")
                                                    Case "DD" 'Direct Debit
                                                        nrow("TRNTYPE") = "DIRECTDEBIT"
                                                    Case "TXFR" 'Transfer
                                                        nrow("TRNTYPE") = "XFER"
                                                    Case "Cash Machine"
                                                        nrow("TRNTYPE") = "ATM"
                                                    Case "SO"
                                                        nrow("TRNTYPE") = "REPEATPMT"
                                                    Case Else
                                                        nrow("TRNTYPE") = If(CDbl(nrow("Amount")) > 0, "CREDIT", "DEBIT")
                                                End Select
                                            End If
                                        Else
                                            nrow("TRNTYPE") = If(CDbl(nrow("Amount")) > 0, "CREDIT", "DEBIT")
                                        End If
                                        nrow("Payee") = oqitems(k)
                                        nrow("Memo") = oqitems("Payee")
                                        nrow("Account") = defAccount
                                        ' cb marks split rows. The opening-balance sum leaves them
                                        ' out because the parent already holds their total.
                                        nrow("cb") = True
                                        ' Split rows are queued only when the parent's amount is
                                        ' non-zero.
                                        If CDbl(oqitems.Item("Amount")) <> 0 Then delList.Add(nrow)
                                    Catch ex As Exception
                                        ' Any failure while building a split row is recorded for
                                        ' the message box after loading, and the remaining splits
                                        ' are still tried.
                                        splitTRW.Append(String.Join(",", {oqitems("Date"), oqitems(k), If(oqitems.ContainsKey(k.Replace("S", "$")), oqitems(k.Replace("S", "$")), Nothing)}) & vbCr & vbLf)
                                    End Try
                                Next
                                ' Resets the per-record state before the next record starts.
                                oqc = 0
                                oac = 0
                                oqitems.Clear()
                                nrow.Delete()
                                If st.EndOfStream() Then Exit While
                                Continue While
                            End If

                            ' Empty lines never reach this point, so only a one-character line is
                            ' noted here.
                            If line.Length < 2 Then sb.Append("Invalid QIF item length: " & line & vbCr & vbLf)
                            Select Case CStr(line(0))
                                Case "A"
                                    ' A blank address line is skipped and does not advance the AD
                                    ' numbering.
                                    If String.IsNullOrEmpty(line.Substring(1).Trim) Then Exit Select
                                    oac += 1
                                    oqitems.Add("AD" & oac, line.Substring(1))
                                Case "N"
                                    ' The first N wins. This covers both an N line and an N added
                                    ' earlier from an L or P line.
                                    If oqitems.ContainsKey("N") Then Exit Select
                                    oqitems.Add("N", line.Substring(1).Trim)
                                Case "S"
                                    oqc += 1
                                    ' Each S line takes the next number, and the $ line after it
                                    ' reuses that number. A second $ for the same split fails on
                                    ' Add, and the outer Catch drops that line.
                                    oqitems.Add(line(0) & oqc, line.Substring(1))
                                Case "$"
                                    oqitems.Add(line(0) & oqc, line.Substring(1))
                                Case "M", "L"
                                    ' Bracketed text counts as a category only when its
                                    ' bracket-free form is in cflagc. For example, "L[Groceries]"
                                    ' with a stored description "Food" adds "Food" to the memo.
                                    Dim isCategory As Boolean = line.Contains("[") AndAlso line.Contains("]") AndAlso cflagc.ContainsKey(Regex.Replace(line.Substring(1).Trim, "[\[\]]+", ""))
                                    ' Takes the text before the first tab, with the brackets
                                    ' removed.
                                    Dim lineStr = Regex.Replace(If(line.Substring(1).Trim.Contains(vbTab), line.Substring(1).Trim.Split(vbTab).First, line.Substring(1).Trim), "[\[\]]+", "")
                                    ' The first M or L line sets the memo, and each later one is
                                    ' appended after a space.
                                    If oqitems.ContainsKey("Memo") AndAlso oqitems("Memo").ToString.Length > 0 Then
                                        oqitems("Memo") = oqitems("Memo").ToString & " " & If(isCategory, cflagc(Regex.Replace(line.Substring(1).Trim, "[\[\]]+", "")), lineStr)
                                    ElseIf oqitems.ContainsKey("Memo") Then
                                        oqitems("Memo") = lineStr
                                    Else
                                        oqitems.Add("Memo", If(isCategory, cflagc(Regex.Replace(line.Substring(1).Trim, "[\[\]]+", "")), lineStr))
                                    End If

                                    ' For tab-separated text, the part after the last tab becomes
                                    ' Payee if there is none yet. Otherwise the memo is rewritten
                                    ' as the first part, a tab, then the last part.
                                    If oqitems.ContainsKey("Payee") AndAlso line.Substring(1).Trim.Contains(vbTab) Then
                                        oqitems("Memo") = lineStr & vbTab & line.Substring(1).Trim.Split(vbTab).Last
                                    ElseIf line.Substring(1).Trim.Contains(vbTab) AndAlso Not oqitems.ContainsKey("Payee") Then
                                        oqitems.Add("Payee", Regex.Replace(line.Substring(1).Trim, "[\[\]]+", "").Split(vbTab).Last)
                                    End If
                                    ' An L line containing "Cash ATM" sets N to "Cash Machine",
                                    ' which later yields TRNTYPE "ATM".
                                    If line(0) = "L" AndAlso Not oqitems.ContainsKey("N") Then
                                        If line.Contains("Cash ATM") Then oqitems.Add("N", "Cash Machine")
                                    End If
                                Case "T"
                                    ' A second T line in one record fails on Add and is dropped by
                                    ' the outer Catch.
                                    oqitems.Add("Amount", ParseAmount(line.Substring(1).Trim))
                                    oqitems.Add("TRNTYPE", If(ParseAmount(line.Substring(1).Trim) > 0, "CREDIT", "DEBIT"))
                                Case "P"
                                    ' An opening-balance record must have its T line before this P
                                    ' line, because obal reads Amount from oqitems. The next line
                                    ' must be "L[account]": the text from position 2 with "]"
                                    ' removed becomes the account, for example "Checking". oqitems
                                    ' is then cleared, so this record makes no transaction row.
                                    If {"Solde initial", "Opening Balance"}.Contains(line.Substring(1).Trim) Then
                                        line = st.ReadLine
                                        Select Case line(0).ToString
                                            Case "L"
                                                defAccount = line.Substring(2).Replace("]", String.Empty).Trim
                                                If pboj.ContainsKey("balancelist") Then
                                                    Dim ob = CType(pboj("balancelist"), Dictionary(Of Integer, Dictionary(Of String, Object)))
                                                    ob.Add(ob.Keys.Count + 1, New Dictionary(Of String, Object) From {{"accnt", defAccount}, {"obal", CDbl(oqitems("Amount")) * If(flipValues, -1, 1)}})
                                                Else
                                                    Dim ob = New Dictionary(Of String, Object) From {{"accnt", defAccount}, {"obal", CDbl(oqitems("Amount")) * If(flipValues, -1, 1)}}
                                                    pboj.Add("balancelist", New Dictionary(Of Integer, Dictionary(Of String, Object)) From {{1, ob}})
                                                End If
                                                oqitems.Clear()
                                        End Select
                                    Else
                                        oqitems.Add("Payee", line.Substring(1).Trim)
                                        ' "PXfer" sets N to "TXFR", which later yields TRNTYPE
                                        ' "XFER".
                                        If Not oqitems.ContainsKey("N") AndAlso line.Trim = "PXfer" Then oqitems.Add("N", "TXFR")
                                    End If

                                Case "D"
                                    ' Dates are tried in this order: the format passed in args,
                                    ' the saved format, then the system, fixed and US short
                                    ' patterns with spaces removed, then apostrophe-year forms.
                                    ' The first success calls FillDates. A record whose date never
                                    ' parses gets no Date or FITID.
                                    Dim oHasSlash As Boolean = My.Settings.dateFormat.Contains("'")
                                    Dim dFrmt As String() = If(My.Settings.dateFormat.Trim.Length > 2,
                                                               New String() {If(oHasSlash, My.Settings.dateFormat.Trim.Replace("'", "/"), My.Settings.dateFormat.Trim)},
                                                               sysdateFmt.Union(usdateFmt).Distinct.ToArray)
                                    Dim retvald As Boolean = Date.TryParseExact(If(oHasSlash, line.Substring(1).Trim.Replace("'", "\'"), line.Substring(1).Trim),
                                                                                dFrmt, CultureInfo.InvariantCulture,
                                                                                DateTimeStyles.None, sdate)
                                    ' Re-read for each date so that "Default" means no explicit
                                    ' format, even though the same variable held the raw argument
                                    ' earlier.
                                    dateFormat = If(CStr(args("dateFormat")).Equals("Default"), Nothing, CStr(args("dateFormat")).Trim)
                                    If Not IsNothing(dateFormat) AndAlso Date.TryParseExact(line.Substring(1).Trim, dateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate) Then
                                        FillDates(oqitems, fitid, sdate)
                                    ElseIf My.Settings.dateFormat.Length > 2 AndAlso
                                            Date.TryParseExact(line.Substring(1).Trim, My.Settings.dateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate) Then
                                        FillDates(oqitems, fitid, sdate)
                                    ElseIf My.Settings.dateFormat.Length > 2 AndAlso retvald <> False OrElse (Date.TryParseExact(line.Substring(1).Trim.Replace(" ", String.Empty), sysdateFmt, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate) OrElse
                                            Date.TryParseExact(line.Substring(1).Trim.Replace(" ", String.Empty), otherFrmt, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate) OrElse
                                            Date.TryParseExact(line.Substring(1).Trim.Replace(" ", String.Empty), usdateFmt, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate)) Then
                                        FillDates(oqitems, fitid, sdate)
                                    ElseIf line.Contains("'") Then
                                        Dim utr As String = line.Substring(1).Trim
                                        ' Apostrophe years are normalised. A single-digit year
                                        ' gets a leading 0, spaces are removed, and the apostrophe
                                        ' becomes a slash. For example, month/day'8 becomes
                                        ' month/day/08, which a yy pattern can then read.
                                        utr = If(utr.Contains("'") AndAlso utr.Split("'").Last.Trim.Length = 1,
                                                 utr.Split("'").First() & "'0" & utr.Split("'").Last.Trim,
                                                 utr).Replace(" ", String.Empty).Replace("'"c, "/"c)
                                        Dim oAmpis As Integer = line.IndexOf("'")
                                        Dim alteredd = line.Substring(0, oAmpis) & "/" & line.Substring(oAmpis + 1)
                                        If (Not IsNothing(dateFormat) AndAlso Date.TryParseExact(utr, dateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate) OrElse
                                        Date.TryParseExact(utr, sysdateFmt, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate) OrElse
                                        Date.TryParseExact(utr, otherFrmt, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate) OrElse
                                        Date.TryParseExact(utr, usdateFmt, CultureInfo.InvariantCulture, DateTimeStyles.None, sdate)) Then
                                            FillDates(oqitems, fitid, sdate)
                                        ElseIf Date.TryParseExact(alteredd.Trim.Substring(1), sysdateFmt, CultureInfo.CurrentUICulture, DateTimeStyles.None, sdate) OrElse
                                        Date.TryParseExact(alteredd.Replace(" ", "0"), sysdateFmt, CultureInfo.CurrentUICulture, DateTimeStyles.None, sdate) OrElse
                                        Date.TryParseExact(utr, sysdateFmt, CultureInfo.CurrentUICulture, DateTimeStyles.None, sdate) OrElse
                                        Date.TryParse(If(oAmpis = -1, line.Trim, line.Substring(0, oAmpis) & "/" & line.Substring(oAmpis + 1)).Replace(" ", "0"), sdate) Then
                                            FillDates(oqitems, fitid, sdate)
                                        Else
                                            ' Keeps up to six distinct unparsed date strings to
                                            ' show as samples in the date-format message.
                                            If Not dateSamples.Contains(line.Substring(1).Trim) AndAlso dateSamples.Count < 6 Then dateSamples.Add(line.Substring(1).Trim())
                                        End If
                                    Else
                                        If Not dateSamples.Contains(line.Substring(1).Trim) AndAlso dateSamples.Count < 6 Then dateSamples.Add(line.Substring(1).Trim())
                                    End If

                            End Select
                        Catch ex As Exception
                        End Try
                        ' Checked after every line, so a section that runs to the end of the file
                        ' leaves the loop here with nobule False.
                        If st.EndOfStream Then Exit While
                    End While
                    ' This runs only when the section reached the end of file, because a section
                    ' ended by a header leaves nobule True. Balance is the opening amount plus
                    ' every queued amount for that account, split rows left out as their parent
                    ' holds their total. For example, 100 with rows -30 and 50 gives 120.
                    If pboj.ContainsKey("balancelist") AndAlso Not nobule Then
                        Dim ballist = CType(pboj("balancelist"), Dictionary(Of Integer, Dictionary(Of String, Object)))
                        For Each x In ballist.Keys
                            Try
                                Dim accbal = ballist(x)
                                Dim bal As Double = If(accbal.ContainsKey("obal"), CDbl(accbal("obal")), 0)
                                bal += delList.Where(Function(trw) trw("Account").Equals(accbal("accnt")) AndAlso Not CBool(trw("cb"))).Select(Function(trw) CDbl(trw("Amount"))).Sum()
                                acrw = accTab.NewRow()
                                ' Each opening-balance account gets the type of the section being
                                ' read when the file ended.
                                acrw.ItemArray = {accbal("accnt"), accbal("accnt"), accType, currency, bal, 1}
                                accTab.Rows.Add(acrw)
                            Catch ex As Exception
                            End Try
                        Next
                    ElseIf Not IsNothing(accType) AndAlso Not nobule Then
                        Dim accName As String = Nothing
                        For Each p In delList.Select(Function(ax) CStr(ax("Account"))).Distinct.ToList
                            accName = p
                            If IsNothing((From q In accTab.Rows.Cast(Of Object)() Where CStr(CType(q, DataRow)("Name")) = accName Select CType(q, DataRow)).FirstOrDefault) Then
                                acrw = accTab.NewRow()
                                acrw.ItemArray = {accName, accName, accType, currency, CStr(0), 1}
                                accTab.Rows.Add(acrw)
                            End If
                        Next
                    End If
                End If
                ' A consumed line is dropped so the next pass reads a fresh one. A handed-back
                ' header is kept.
                line = If(nobule, line, Nothing)
            End While
        End Using
        ' Numbers the failed split entries for display, one per line.
        If splitTRW.Length > 0 Then
            Dim bann As String = Nothing
            Array.ForEach(splitTRW.ToString.Split(vbCr), Sub(u) If Not String.IsNullOrEmpty(u) Then _
                              bann &= (Array.IndexOf(splitTRW.ToString.Split(vbCr), u) + 1) & ". " & u & vbCr & vbLf)

            MessageBox.Show("Unable to load the following split transactions:" & vbCr & vbLf & bann)
        End If
        ' Lists each unsupported section type once, in the order it was first seen.
        If secFlags.Count > 0 Then
            MessageBox.Show("The file contains un-supported QIF Account types which have NOT been loaded." & vbCrLf & vbCrLf &
                            String.Join(vbCr & vbLf, secFlags.ToArray()), "Un supported file types.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        If delList.Count > 0 Then
            Dim greyerrors As New Dictionary(Of String, Integer)
            Dim numGreyTrans As Integer = 0
            For Each r As DataRow In delList
                ' Rows with no FITID are the ones whose date never parsed. They are counted and
                ' discarded instead of being added.
                If IsDBNull(r("FITID")) Then
                    numGreyTrans += 1
                    r.Delete()
                Else
                    Try
                        ' Rows that the table rejects are grouped by exception message and
                        ' counted, so each distinct problem appears once with its count.
                        tdt.Rows.Add(r)
                    Catch ex As Exception
                        If greyerrors.ContainsKey(ex.Message) Then
                            greyerrors(ex.Message) += 1
                        Else
                            greyerrors.Add(ex.Message, 1)
                        End If
                    End Try
                End If
            Next
            If numGreyTrans > 0 Then
                ' When every row failed on its date, the accounts are cleared too, so no empty
                ' accounts are left behind.
                If tdt.Rows.Count = 0 Then accTab.Rows.Clear()
                MessageBox.Show("Found " & numGreyTrans & " transactions but unable to parse dates." & vbCrLf &
                                "Select (or enter) a date format to match the one in file and reload the file." &
                                If(dateSamples.Count > 0, vbCr & vbCr & "Sample dates in file:" & vbCr & String.Join(vbCr, dateSamples.ToArray()), Nothing),
                                "Date format error.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf greyerrors.Count > 0 Then
                ' Appended after any notes already in sb, such as invalid record contexts and
                ' short lines.
                Array.ForEach(greyerrors.Keys.ToArray, Sub(x) sb.Append(x & " (" & greyerrors(x) & ")" & vbCr & vbLf))
                MessageBox.Show(sb.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        delList.Clear()
        If tdt.Rows.Count = 0 Then
            sLabel.Text = "ERROR: File does not contain any transactions from Supported Account types."
            Return Nothing
        End If
        ' The sort affects only the default view, not the order of the rows.
        tdt.DefaultView.Sort = "Account, Date, FITID ASC"
        ' Reads column index 1 as the transaction date, so the table must have Date in that
        ' position. The first and last entries give the returned range.
        Dim accDates = tdt.Rows.Cast(Of DataRow)().Select(Function(h) CType(h(1), Date)).OrderBy(Function(q) q).ToList
        sLabel.Text = "Ready ..."
        Return New Dictionary(Of String, Object) From {{"startDate", accDates.First},
                                                       {"endDate", accDates.Last},
                                                       {"acType", "CR"},
                                                       {"multiCurrency", False},
                                                       {"accountNumber", Nothing}}
    End Function

    ''' <summary>
    ''' Stores the record's Date and builds its FITID as "FITID", then the date as yyyyMMdd, then a
    ''' three-digit count of transactions with that exact Date value so far in this load. For
    ''' example, the third record on the same day ends in "003"; a count above 999 gives four
    ''' digits. Both Adds fail if the record already has a date.
    ''' </summary>
    Public Shared Sub FillDates(ByRef ctx As Dictionary(Of String, Object), ByRef fid As Dictionary(Of Date, Integer), tDate As Date)
        ' When the culture's default text ends in "00:00:00", the value is rebuilt from its short
        ' date text. Any other value is stored as it is.
        ctx.Add("Date", If(tDate.ToString.EndsWith("00:00:00"), CType(tDate.ToShortDateString, DateTime), tDate))
        If fid.ContainsKey(tDate) Then
            fid(tDate) += 1
        Else
            fid.Add(tDate, 1)
        End If
        ctx.Add("FITID", "FITID" & Format(CDate(ctx("Date").ToString), "yyyyMMdd") & fid(tDate).ToString("000"))
    End Sub
    ''' <summary>
    ''' Builds the fixed-size, text-only toolbar button the host shows for this loader. The version
    ''' from args is stored in its Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Dim v = New ToolStripButton With {
            .Text = "QIF File",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CType(args("version"), String),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False}
        Return v
    End Function

    ''' <summary>
    ''' Tries the invariant culture first, then en-US and de-DE, then a strict invariant parse. Text
    ''' that none of these accept gives 0, unless IsNumeric accepts it, in which case CDec converts
    ''' it.
    ''' </summary>
    Public Function ParseDecimal(value As String) As Decimal
        Dim dval As Double = 0.0
        If Double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, dval) OrElse Double.TryParse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, dval) Then
            Return CDec(dval)
        ElseIf Double.TryParse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, Me._providerUS, dval) OrElse Double.TryParse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, Me._providerDE, dval) Then
            Return CDec(dval)
        Else
            Try
                Return CDec([Double].Parse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture))
            Catch
                Return If(IsNumeric(value), CDec(value), CDec(0))
            End Try
        End If
    End Function

    ''' <summary>
    ''' Picks the first culture whose decimal separator is the third character from the end, meaning
    ''' an amount with exactly two decimal places. For example, "-45.00" has its last "." at index
    ''' 3, which equals 6 - 3, so the first culture in the chain that uses "." parses it. Other
    ''' amounts fall to Decimal.Parse with the current culture. Any parse failure returns 0.
    ''' </summary>
    Private Function ParseAmount(value As String) As Decimal
        If searchCulture Is Nothing Then searchCulture = GetCulture(value)
        Try
            If value.Trim().LastIndexOf(CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                Return CDec(Decimal.Parse(value.Trim(), CultureInfo.CurrentUICulture))
            ElseIf Not searchCulture Is Nothing AndAlso value.Trim().LastIndexOf(searchCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                Return CDec(Decimal.Parse(value.Trim(), searchCulture))
            ElseIf value.Trim().LastIndexOf(GBCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                Return CDec(Decimal.Parse(value.Trim(), GBCulture))
            ElseIf value.Trim().LastIndexOf(FRCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                Return CDec(Decimal.Parse(value.Trim(), FRCulture))
            ElseIf value.Trim().LastIndexOf(DECulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                Return CDec(Decimal.Parse(value.Trim(), DECulture))
            ElseIf value.Trim().LastIndexOf(CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator) = value.Length - 3 Then
                Return CDec(Decimal.Parse(value.Trim(), CultureInfo.InvariantCulture))
            Else
                Return Decimal.Parse(value.Trim())
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the first culture whose decimal separator matches the third character from the end
    ''' and whose group separator occurs in value. Values shorter than three characters throw, and
    ''' Nothing is returned.
    ''' </summary>
    Private Function GetCulture(value As String) As CultureInfo
        Try
            Return (From x As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures) Where x.NumberFormat.NumberDecimalSeparator.Equals(value.ToCharArray()(value.Length - 3)) AndAlso value.LastIndexOf(x.NumberFormat.NumberGroupSeparator) >= 0 Select x).FirstOrDefault()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
