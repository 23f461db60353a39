Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' This loader cleans up SGML-style OFX/OFC text into XML, then loads transactions, balances,
''' payees and exchange rates from it.
''' </summary>
Public Class OFXFile : Implements IBasicInterface
    Private ClsTags As SortedDictionary(Of String, String)
	Private SDate As Date = Nothing
	Private EDate As Date = Nothing
	Private BAmt As String = Nothing
	Private DWork As String = Nothing
	Private TextOut As System.Text.StringBuilder = Nothing
	Private CDef As String = Nothing
	Private TBox1 As String = Nothing
	Private TBox2 As String = Nothing
    ' Accounting type
    Private FType As String = "CR"
    Private BALDict As New Dictionary(Of String, Double)
    Private RTDict As New Dictionary(Of String, Double)

#Region "Code"
    ''' <summary>
    ''' This needs the keys table, filePath, currency, accounts, progress, payeeTable and
    ''' FXDictionary in args. It fills the passed tables and rate dictionary, and returns the date
    ''' range, rates and primary currency, or Nothing.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        ' Get the datatable to add this data to
        Dim tbl As DataTable = DirectCast(args("table"), DataTable)
        ' file path to read
        Dim filePath As String = CStr(args("filePath"))
        ' native currency of this file
        Dim nativeCur = CStr(args("currency"))
        ' Accounts datatable bal sheet
        Dim AcBals As DataTable = CType(args("accounts"), DataTable)
        ' Progress indicator
        Dim prog As ToolStripStatusLabel = DirectCast(args("progress"), ToolStripStatusLabel)
        ' Accounts datatable - to use to populate payee table
        Dim Payees As DataTable = DirectCast(args("payeeTable"), DataTable)
        ' FX rates datatable to be populated
        Dim FXRates As Dictionary(Of String, Dictionary(Of DateTime, Decimal)) = DirectCast(args("FXDictionary"), Dictionary(Of String, Dictionary(Of DateTime, Decimal)))
        ' Different msgsets
        Dim MsgDefs As New Dictionary(Of String, String) From {
            {"EMAILMSGSRSV1", "Email Messages"},
            {"INVSTMTMSGSRSV1", "Investment Messages"},
            {"INTERXFERMSGSRSV1", "Interbank transfer Messages"},
            {"WIREXFERMSGSRSV1", "Wire transfer Messages"},
            {"LOANMSGSRSV1", "Loan Messages"},
            {"BILLPAYMSGSRSV1", "Bill Pay Messages"},
            {"SECLISTMSGSRSV1", "Security list Messages"},
            {"PRESDIRMSGSRSV1", "Biller directory Messages"},
            {"PRESDLVMSGSRSV1", "Bill delivery Messages"},
            {"SIGNUPMSGSRSV1", "Enrollment Messages"},
            {"PROFMSGSRSV1", "Profile request Messages"}}

        Dim fText As String = Nothing

        ' Clear the table if columns defs have changed
        tbl.Rows.Clear()
        ' Both tables are emptied before loading, so rows from an earlier load are lost.
        AcBals.Clear()

        ' try to read file that might be locked if another process is already using it
        Try
            ' Any read failure, not only a lock, shows this message. Nothing is returned before
            ' the dialog is shown.
            fText = File.ReadAllText(filePath, Encoding.UTF8)
        Catch ex As System.Exception
            MessageBox.Show("The file is in use by another program. Close the file then try and re-load it.")
            Return Nothing
        End Try

        ' Add and show progress dialog
        If XDialog.Controls.Contains(Xpanel) = False Then
            Xpanel.Controls.AddRange({XLblPanel, XProgress})
            XDialog.Controls.Add(Xpanel)
        End If
        XDialog.Show()

        ' file is Xml so remove unwanted tags and attributes
        Dim opens As New List(Of String), closes As New List(Of String)
        ' Array to hold matches
        Dim matchesArr As Match() = Nothing

        ' Some OFX files have comments that may interfere with parsing. Remove these ...
#Region "Cleanup file"
        UpdateLabel("Removing comments ...")
        ' Comments that contain a '>' do not match this pattern and are left in place.
        Dim comments As MatchCollection = Regex.Matches(fText, "<!--[^>]+-->", RegexOptions.Compiled)
        ' Array to hold matches
        matchesArr = comments.Cast(Of Match).ToArray
        For Each m As Match In comments
            ' Match objects compare by reference, so IndexOf gives the match's position. For
            ' example, the 50th of 200 matches shows 25%.
            XProgress.Value = CInt(Array.IndexOf(matchesArr, m) / comments.Count * 100)
            fText = fText.Replace(m.Value, String.Empty)
        Next
        comments = Nothing

        ' Some OFX don't use \n so remove double spaces
        fText = fText.Replace("  ", Nothing)

        ' get the closed tags and remove trailing lines
        ' (someone may have an element value with \n ... in a narrative or something)
        UpdateLabel("Finding unclosed tags ...")
        ' get open and close tags
        Dim tags As MatchCollection = Regex.Matches(fText, "<[^>]+>", RegexOptions.Compiled)
        ' Array to hold matches
        matchesArr = tags.Cast(Of Match).ToArray
        For Each m As Match In tags
            XProgress.Value = CInt(Array.IndexOf(matchesArr, m) / tags.Count * 100)
            ' Any tag containing '/' counts as a closing tag. Substring(2) below strips the
            ' leading "</".
            If Not m.Value.Contains("/") Then
                ' Open tag
                If Not opens.Contains(m.Value.Substring(1).Replace(">", Nothing).Trim) Then
                    opens.Add(m.Value.Substring(1).Replace(">", Nothing).Trim)
                End If
            End If
            If m.Value.Contains("/") Then
                ' Closed tag
                If Not closes.Contains(m.Value.Substring(2).Replace(">", Nothing).Trim) Then
                    closes.Add(m.Value.Substring(2).Replace(">", Nothing).Trim)
                End If
            End If
        Next
        tags = Nothing

        ' Count number opens and close tags to see if any are unclosed
        If opens.Count <> closes.Count Then
            ' roughly reformat the XML to a standardised format 
            ' Some OFX send out all the tags and values on the same line
            ' They should be identified, closed and put on their own line
            UpdateLabel("Formatting closed tags ...")
            ' Close tags followed by no \r will be identified ...
            Dim closedTags As MatchCollection = Regex.Matches(fText, "</[^>]+>", RegexOptions.Compiled)
            ' Array to hold matches
            matchesArr = closedTags.Cast(Of Match).ToArray

            ' get open and close tags
            For Each m As Match In closedTags
                XProgress.Value = CInt(Array.IndexOf(matchesArr, m) / closedTags.Count * 100)
                Try

                    ' String.Replace changes every occurrence. A closing tag that appears several
                    ' times is prefixed with a line break once for each of its matches.
                    fText = fText.Replace(m.Value, vbCrLf & m.Value)
                Catch ex As Exception
                    ' Add to message dict for later display
                    If MsgDefs.ContainsKey(ex.Message) Then
                        ' MsgDefs values hold counts as strings, so each hit is parsed,
                        ' incremented and stored back.
                        MsgDefs(ex.Message) = CStr(CDbl(MsgDefs(ex.Message)) + 1)
                    Else
                        MsgDefs.Add(ex.Message, CStr(1))
                    End If
                End Try
            Next
            closedTags = Nothing
        End If
#End Region

        ' Next, if any open tags are not closed we will remove the trailing lines
        ' as above. eg <TAG>value\r\n</TAG> will be changed to <TAG>value</TAG>
        For Each tag As String In opens
            XProgress.Value = CInt(Array.IndexOf(opens.ToArray, tag) / opens.Count * 100)
            ' Only tags that never appear in closed form are rewritten.
            If Not closes.Contains(tag) Then ' The tag is not closed
                ' 1. Remove any trailing lines/formatting in the open tag
                UpdateLabel("Removing trailing lines ...")
                ' The last group matches a line break, so the match ends on a line break. The
                ' replacement trims the match and appends
                ' the closing tag and CRLF, so "<TRNAMT>-10.00" plus a line break becomes
                ' "<TRNAMT>-10.00</TRNAMT>" followed by CRLF.
                Dim tagWGarbage As MatchCollection = Regex.Matches(fText, "<" & tag & ">([^>]*)(\r\n|\r|\n)", RegexOptions.Compiled)
                ' Array to hold matches
                matchesArr = tagWGarbage.Cast(Of Match).ToArray
                For Each m As Match In tagWGarbage
                    XProgress.Value = CInt(Array.IndexOf(matchesArr, m) / tagWGarbage.Count * 100)
                    fText = fText.Replace(m.Value, vbCrLf & m.Value.Trim & "</" & tag & ">" & vbCrLf)
                Next
                tagWGarbage = Nothing

                ' 2. Add a closing tag
                ' the above changes <TAG>value</TAG> to <TAG>value</TAG>\r\n - 
                ' Open tag: <TAG> means that the following \r\n has already been removed
                ' This means that the first \r\n after the opening tag will mark the end.
                UpdateLabel("Adding closing tags ...")
                ' This finds a tag that is never closed, its value, and the '<' plus first letter
                ' of the next tag. The replacement drops that letter, closes the tag, and puts the
                ' letter back on a new line. For example "<NAME>Shop<MEMO" becomes CRLF
                ' "<NAME>Shop</NAME>" CRLF "<MEMO".
                Dim missingCloseTags As MatchCollection = Regex.Matches(fText, "<" & tag & ">([^>]*)<[A-Za-z]", RegexOptions.Compiled)
                ' Array to hold matches
                matchesArr = missingCloseTags.Cast(Of Match).ToArray
                For Each m As Match In missingCloseTags
                    XProgress.Value = CInt(Array.IndexOf(matchesArr, m) / missingCloseTags.Count * 100)
                    fText = fText.Replace(m.Value, vbCrLf & m.Value.Substring(0, m.Value.Length - 1) & "/" & tag & ">" & vbCrLf & "<" & m.Value.Last)
                Next
                missingCloseTags = Nothing
            End If
        Next
        opens = Nothing
        closes = Nothing

        matchesArr = Nothing

        Dim tagCount As Integer = 0
        Dim xLock As New Object
        Dim svgs As Boolean = False
        Dim atPref As String = Nothing
        Dim foundZeroVals As Boolean = False
        Dim aggregator As DataRow = Nothing
        Dim unsupportedMsgs As New List(Of String)
        Dim accountID As String = Nothing
        Dim tx As Integer = 1 ' Sequence to assign to duplicate fitIDs

        ' Any exception here stops all further parsing. Rows added so far stay in the tables.
        Try
            ' OFC or OFX
            ' This is a hack for VISA OFC files because some will have incompatible messagesets
            Dim isOFc As Boolean = False
            If fText.Contains("<OFC>") Then
                fText = fText.Replace("<OFC>", "<OFX>")
                fText = fText.Replace("</OFC>", "</OFX>")
                ' And escape all other non-converted ampersands
                fText = Regex.Replace(fText, "(?<=<[^>]*>[^>]*)&(?!\w*;)", "&amp;", RegexOptions.Compiled)
                isOFc = True
            End If

            ' Global defs
            Dim TrnTypes As New Dictionary(Of Integer, String) From {
            {0, "CREDIT"},
            {1, "DEBIT"},
            {11, "DIRECTDEBIT"}
            }

            ' Convert text to Xml
            Dim ofx As XElement = XElement.Parse(If(isOFc, fText, fText.Substring(fText.IndexOf(If(fText.Contains("<OFX>"), "<OFX>", "<OFX"))).Trim))

            ' Check for credit card and banking / bank statements
            ' They may be in same file!
            Dim bt() As String = {"CREDITCARDMSGSRSV1", "BANKMSGSRSV1", "ACCTSTMT"}
            Dim typesFound As Integer = bt.Intersect(ofx.Descendants().Select(Function(pro) pro.Name.LocalName).ToArray).Count
            If typesFound > 0 Then
                Dim msgs As List(Of XElement) = (From el In ofx.Descendants() Where {"CREDITCARDMSGSRSV1", "BANKMSGSRSV1", "ACCTSTMT"}.Contains(el.Name.LocalName) Select el).ToList
                Dim firstRow As DataRow = Nothing
                ' DateTime format used to parse the dates
                Dim dtFormat As String = "yyyyMMdd"
                Dim dateStr As String = Nothing
                For Each msg In msgs
                    ' account Id must be unique so if no acid is found then
                    ' a placeholder number is used
                    accountID = If(IsNothing(msg...<ACCTID>.Value.ToString.Trim), "1234567890", msg...<ACCTID>.Value.ToString.Trim)
                    ' nativeCur is overwritten by each statement's CURDEF. The value returned as
                    ' "priCur" therefore comes from the last statement read.
                    nativeCur = If(IsNothing(msg...<CURDEF>.Value), nativeCur, msg...<CURDEF>.Value.ToString.Trim)
                    ' NOTE: if a/c number is too long the account match will fail
                    ' So if we know it is longer than say 22 chars, just pick the first 22 ...
                    If accountID.Length > 22 Then
                        ' Only the first 22 characters of the account number are kept. For
                        ' example, a 25-digit ID keeps its first 22 digits.
                        accountID = accountID.Substring(0, 22)
                    End If
                    ' check if a/c is a savings a/c
                    svgs = If(IsNothing(msg...<ACCTTYPE>.Value), False, If(msg...<ACCTTYPE>.Count > 0, If(msg...<ACCTTYPE>.Value = "SAVINGS", True, False), False))
                    ' atPref = agreed pref for CB only as savings are all DPST (no CHK)
                    atPref = If(msg.Name.LocalName = "BANKMSGSRSV1", If(svgs, "Savings / Deposit", "Current / Checking"), "Credit Card")
                    If isOFc Then
                        ' For OFC, ACTTYPE "0" is checking and "1" is credit card. Any other value
                        ' is treated as savings.
                        atPref = If(msg...<ACTTYPE>.Value = "0", "Current / Checking", If(msg...<ACTTYPE>.Value = "1", "Credit Card", "Savings / Deposit"))
                    End If
                    ' store and use the statement date of this account id
                    Dim dateMatch As String = Nothing
                    Dim idxProg As Integer = 0
                    ' OFC transactions sit under STMTRS, while OFX transactions sit under
                    ' BANKTRANLIST.
                    Dim trns As List(Of XElement) = (From el In If(isOFc, msg...<STMTRS>.Descendants(), msg...<BANKTRANLIST>.Descendants()) Where el.Name.LocalName = "STMTTRN" Select el).ToList
                    Dim Trn As XElement
                    For Each Trn In trns
                        ' The index is 1-based so the last transaction shows 100%.
                        idxProg = Array.IndexOf(trns.ToArray, Trn) + 1
                        UpdateLabel($"Loading {trns.Count} tx{If(trns.Count = 1, String.Empty, "s")} for a/c: {accountID}")
                        XProgress.Value = CInt((idxProg / trns.Count) * 100)

                        ' Make new row
                        dateStr = Trn...<DTPOSTED>.Value.Trim
                        firstRow = tbl.NewRow
                        ' Convert every occurence of [+6:...]
                        ' where offset value must be followed by a colon, e.g. [-5] -> .NET doesn't like that!
                        dateMatch = Regex.Match(dateStr, "\[(.*)\]").Value
                        If Not String.IsNullOrEmpty(dateMatch) Then
                            ' Remove formatting & punctuation
                            Dim tmp As String = dateMatch.Replace("[", Nothing).Replace("]", Nothing).Replace(":", Nothing)
                            ' Keep only digits and signs of the time offset
                            tmp = String.Join(Nothing, tmp.ToCharArray.Where(Function(q) IsNumeric(q) OrElse {"-", "+"}.Contains(q)).Select(Function(q) q).ToArray)
                            ' Now check if GMT offset formatted correctly ...
                            If tmp.Length <= 4 Then
                                Dim tmpD As Double = CDbl(tmp)
                                ' reformat the offset to nn.nn
                                tmp = tmpD.ToString("00.00").Replace(".", Nothing)
                            End If

                            Dim offNext As String = If(dateStr.Length >= 14, If(dateStr.Contains("."), "HHmmss.fff", "HHmmss"), Nothing)
                            dtFormat = "yyyyMMdd" & offNext & "[z]"
                        Else
                            ' An 8-character value is a date only. A value of 14 or more
                            ' characters includes seconds, with ".fff" if it has a dot. Anything
                            ' else, such as "201903042200", is read as yyyyMMddHHmm.
                            Dim offNext As String = If(dateStr.Length = 8, Nothing, If(dateStr.Length >= 14, If(dateStr.Contains("."), "HHmmss.fff", "HHmmss"), "HHmm"))
                            dtFormat = "yyyyMMdd" & offNext
                        End If
                        Try
                            Dim dateOut As Date = Nothing
                            ' When an offset bracket is present, the value is parsed to UTC and
                            ' then converted to local time. Without one it is taken as local time.
                            ' The retry swaps "z" for "zzz" because only the two-digit hour offset
                            ' form parses.
                            If Date.TryParseExact(dateStr, dtFormat, CultureInfo.CurrentCulture, If(String.IsNullOrEmpty(dateMatch), DateTimeStyles.AssumeLocal, DateTimeStyles.AdjustToUniversal), dateOut) OrElse Date.TryParseExact(dateStr,
                                                                                                                                                                                                                    dtFormat.Replace("z", "zzz"), ' for some reason I can t parse to single offset hour value - only 2 digit hours parse correctly
                                                                                                                                                                                                                    CultureInfo.CurrentCulture,
                                                                                                                                                                                                                    If(String.IsNullOrEmpty(dateMatch), DateTimeStyles.AssumeLocal, DateTimeStyles.AdjustToUniversal),
                                                                                                                                                                                                                    dateOut) Then
                                firstRow("Date") = dateOut.ToLocalTime()
                            ElseIf Not String.IsNullOrEmpty(dateStr) Then
                                ' Take the date part only (and the time if present)
                                firstRow("Date") = Date.ParseExact(dateStr.Substring(0, If(dateStr.Length > 14, 14, 8)), If(dateStr.Length > 14, "yyyyMMddHHmmss", "yyyyMMdd"), Nothing)
                            Else
                                firstRow("Date") = Date.ParseExact(dateStr, dtFormat, CultureInfo.CurrentCulture, If(String.IsNullOrEmpty(dateMatch), DateTimeStyles.AssumeLocal, DateTimeStyles.AdjustToUniversal)).ToLocalTime()
                            End If
                        Catch ex2 As Exception
                            ' In some cases dates with local hours not containing gmt offset may be entered
                            ' Ex: Date = 20211004083015 however with the date posted value being the foll ex:
                            ' <DTPOSTED>[-5:EST]20211004083015
                            ' In such cases an error will be thrown so we strip the time values and try again
                            If String.IsNullOrEmpty(dateMatch) OrElse Not String.IsNullOrEmpty(dateStr) Then
                                ' Some transactions can have the time HHmm appended to the date: value e.g.:
                                ' <DTPOSTED>20190304220000.000[2:EET]</DTPOSTED>
                                ' If not then just slice off any trash after the date part, e.g.:
                                ' <DTPOSTED>201808230200[0:GMT]</DTPOSTED>
                                firstRow("Date") = Date.ParseExact(dateStr.Substring(0, If(dateStr.Length > 14, 14, 8)),
                                                               If(dateStr.Length > 14, "yyyyMMddHHmmss", "yyyyMMdd"), Nothing)
                            End If
                        End Try

                        ' Check if entry has valuedate
                        If tbl.Columns.Contains("valueDate") AndAlso
                    Not IsNothing(Trn.Element("DTAVAIL")) Then
                            ' Only a direct DTAVAIL child is checked. Its date part is read
                            ' as yyyyMMdd, like DTPOSTED's fallback.
                            firstRow("valueDate") = Date.ParseExact(Trn...<DTAVAIL>.Value.Trim.Substring(0, 8), "yyyyMMdd", Nothing)
                        End If
                        firstRow("FITID") = Trn...<FITID>.Value.Trim.ToString
                        ' An amount that fails every parse comes back as 0, so the row is counted
                        ' under "Zero values" below rather than being added.
                        firstRow("Amount") = ParseDecimal(Trn...<TRNAMT>.Value.Trim)
                        ' TRNTYPE
                        ' Some files have provided a numeric trnType
                        If IsNumeric(Trn...<TRNTYPE>.Value) Then
                            ' Please ensure TrnTypes contains all numeric TRNTYPEs used by your OFX file ... 
                            firstRow("TRNTYPE") = If(TrnTypes.ContainsKey(CInt(Trn...<TRNTYPE>.Value)), TrnTypes.Item(CInt(Trn...<TRNTYPE>.Value)), If(CDbl(Trn...<TRNTYPE>.Value) > 0, "CREDIT", "DEBIT"))
                        ElseIf IsNothing(Trn...<TRNTYPE>.Value) Then
                            ' With no TRNTYPE at all, the type comes from the sign of the parsed
                            ' amount.
                            firstRow("TRNTYPE") = If(CDbl(firstRow("Amount")) > 0, "CREDIT", "DEBIT")
                        Else
                            firstRow("TRNTYPE") = Trn...<TRNTYPE>.Value.Trim.ToString
                        End If

                        firstRow("Account") = accountID
                        firstRow("Currency") = If(msg...<CURDEF>.Count > 0, msg...<CURDEF>.Value.Trim, nativeCur)
                        If Trn...<MEMO>.Count > 0 Then
                            firstRow("Memo") = Trn...<MEMO>.Value.Trim
                        End If
                        If Trn...<NAME>.Count > 0 Then
                            firstRow("Payee") = Trn...<NAME>.Value.Trim
                        End If
                        If Trn...<CHECKNUM>.Count > 0 Then
                            firstRow("Reference") = Trn...<CHECKNUM>.Value.Trim
                        End If
                        ' When both CHECKNUM and REFNUM exist, REFNUM overwrites the Reference.
                        If Trn...<REFNUM>.Count > 0 Then
                            firstRow("Reference") = Trn...<REFNUM>.Value.Trim
                        End If

                        ' Check multi currency
                        If Trn...<CURRENCY>.Count > 0 Then
                            ' A per-transaction CURRENCY block overrides the statement currency.
                            ' Its CURRATE becomes the row's rate.
                            firstRow("Currency") = Trn...<CURRENCY>...<CURSYM>.Value.Trim
                        End If
                        If Trn...<CURRENCY>.Count > 0 Then
                            firstRow("Rate") = ParseDecimal(Trn...<CURRENCY>...<CURRATE>.Value.Trim)
                        End If

                        ' Add a new payee to the payees table if it does not exist already ...
                        If Trn...<PAYEE>.Count > 0 Then
                            ' A missing PAYEE sub-element makes .Value Nothing and .Trim throw.
                            ' The empty catch then skips this payee, and no partial row is added
                            ' because Rows.Add is the last step.
                            Try
                                ' Existing payees
                                Dim exPayess As List(Of String) = (From p In Payees.Rows Select CStr(CType(p, DataRow)("NAME"))).ToList
                                Dim payeeName As String = Regex.Replace(Trn...<PAYEE>...<NAME>.Value.Trim, "\s+", " ")
                                If Not exPayess.Contains(payeeName) Then
                                    Dim row As DataRow = Payees.NewRow
                                    row("NAME") = payeeName
                                    row("ADDR1") = Regex.Replace(Trn...<PAYEE>...<ADDR1>.Value.Trim, "\s+", " ")
                                    row("CITY") = Regex.Replace(Trn...<PAYEE>...<CITY>.Value.Trim, "\s+", " ")
                                    row("STATE") = Regex.Replace(Trn...<PAYEE>...<STATE>.Value.Trim, "\s+", " ")
                                    row("POSTALCODE") = Regex.Replace(Trn...<PAYEE>...<POSTALCODE>.Value.Trim, "\s+", " ")
                                    row("PHONE") = Regex.Replace(Trn...<PAYEE>...<PHONE>.Value.Trim, "\s+", " ")
                                    Payees.Rows.Add(row)
                                End If
                            Catch ex As System.Exception
                            End Try
                        End If

                        ' Add transaction to table
                        If Convert.ToDouble(CDec(firstRow("Amount"))) > 0 OrElse Convert.ToDouble(CDec(firstRow("Amount"))) < 0 Then ' exclude zero values; these amounts are not relevant to a/c value
                            Try
                                ' fitIDs must be unique for each account
                                tbl.Rows.Add(firstRow)
                            Catch ex As Exception
                                ' Try to find duplicates - create a count and renumber the fitIDs 
                                Try
                                    ' Apparently the file contains two identical transactions
                                    Dim checkrows = (From r In tbl.Rows Where CStr(CType(r, DataRow)("FITID")).Equals(CStr(firstRow("FITID"))) Select r)
                                    If checkrows.ToArray.Count > 0 Then
                                        ' This gives a repeated FITID a suffix. For example, "ABC"
                                        ' becomes "ABC_DUP001". The counter is shared by every
                                        ' account in the file and is not reset per account.
                                        firstRow("FITID") = CStr(firstRow("FITID")) & "_DUP" & tx.ToString("D3")
                                        ' The cb column marks the renamed duplicate so it can be
                                        ' selected later.
                                        firstRow("cb") = True ' used to select dup transactions
                                        tbl.Rows.Add(firstRow)
                                        tx += 1
                                    Else
                                        ' No idea how to fix this so just let it go
                                        If MsgDefs.ContainsKey(ex.Message) Then
                                            MsgDefs(ex.Message) = CStr(CInt(MsgDefs(ex.Message)) + 1)
                                        Else
                                            MsgDefs.Add(ex.Message, CStr(1))
                                        End If
                                    End If
                                Catch ex2 As Exception
                                    If MsgDefs.ContainsKey(ex2.Message) Then
                                        MsgDefs(ex2.Message) = CStr(CInt(MsgDefs(ex2.Message)) + 1)
                                    Else
                                        MsgDefs.Add(ex2.Message, CStr(1))
                                    End If
                                End Try
                            End Try
                        Else
                            ' Just count
                            If MsgDefs.ContainsKey("Zero values") Then
                                MsgDefs("Zero values") = CStr(CInt(MsgDefs("Zero values")) + 1)
                            Else
                                MsgDefs.Add("Zero values", CStr(1))
                            End If

                        End If


                        ' if this is a multi-currency transaction then keep its rate
                        Try
                            ' Transactions in the statement currency need no rate, so the rate
                            ' update is skipped.
                            If CStr(firstRow("Currency")) = If(msg...<CURDEF>.Count > 0, msg...<CURDEF>.Value.Trim, nativeCur) Then Continue For
                            If Trn...<CURRENCY>.Count > 0 Then
                                ' This flag is returned as "multiCurrency".
                                If foundZeroVals = False Then foundZeroVals = True
                                SyncLock xLock
                                    FXUpdate(CDec(firstRow("Rate")),
                                         CStr(firstRow("Currency")),
                                         CDate(firstRow("Date")),
                                         FXRates)
                                End SyncLock
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' balance list
                    If msg...<BALLIST>.Descendants().Count > 0 Then
                        ' Fix for balance list in case of multi-currency accounts
                        Dim allBal As Decimal = 0
                        Dim curBal As Decimal = 0
                        Dim mCur As String = Nothing
                        Dim bdt As Date = Nothing
                        For Each bal As XElement In (From el In msg...<BALLIST>.Descendants() Where el.Name.LocalName = "BAL" Select el).ToList
                            mCur = bal...<CURRENCY>...<CURSYM>.Value?.Trim
                            allBal = ParseDecimal(bal...<VALUE>.Value)
                            ' A balance with no CURRATE is stored with a rate of 0.
                            curBal = If(IsNothing(bal...<CURRENCY>...<CURRATE>.Value), Decimal.Zero, ParseDecimal(bal...<CURRENCY>...<CURRATE>.Value))
                            aggregator = AcBals.NewRow
                            ' The items are, in order: account ID twice, account type, currency,
                            ' balance and rate.
                            aggregator.ItemArray = {accountID, accountID, atPref, If(IsNothing(mCur), msg...<CURDEF>.Value, mCur), allBal, curBal}
                            AcBals.Rows.Add(aggregator)

                            ' Update daily value for cur
                            dateStr = bal...<DTASOF>.Value.Trim
                            If Not String.IsNullOrEmpty(Regex.Match(dateStr, "\[(.*)\]").Value) Then
                                ' This takes the hour between '[' and the first ':'. For
                                ' "[-5:EST]" that is -5, which formats as "-05.00" and then
                                ' becomes "-05:00", the form "zzz" expects.
                                Dim offHr As Double = CDbl(Regex.Matches(dateStr, "\[(.*?)\:")(0).Value.Replace("[", Nothing).Replace(":", Nothing))
                                Dim offHrStr As String = offHr.ToString("00.00").Replace(".", ":")
                                dtFormat = "yyyyMMdd" & If(dateStr.Length >= 14, If(dateStr.Contains("."), "HHmmss.fff", "HHmmss"), Nothing) & "zzz"
                                ' The bracket section is replaced by the formatted offset. For
                                ' example "20211004083015[-5:EST]" becomes "20211004083015-05:00".
                                dateStr = dateStr.Split("["c).First & offHrStr
                            Else
                                dtFormat = "yyyyMMdd" & If(dateStr.Length = 8, Nothing, If(dateStr.Length >= 14, If(dateStr.Contains("."), "HHmmss.fff", "HHmmss"), "HHmm"))
                            End If
                            Try
                                bdt = DateTime.ParseExact(dateStr, dtFormat, Nothing)
                            Catch ex As Exception
                                ' fall back to the date part only
                                bdt = DateTime.ParseExact(dateStr.Substring(0, 8), "yyyyMMdd", Nothing)
                            End Try

                            ' FX rate records must be datestamped with the balance date presented
                            If Not IsNothing(mCur) AndAlso Not msg...<CURDEF>.Value.Trim = mCur Then
                                SyncLock xLock
                                    FXUpdate(If(curBal = Decimal.Zero, Decimal.One, curBal),
                                         mCur & msg...<CURDEF>.Value.Trim,
                                                bdt,
                                                FXRates)

                                End SyncLock
                            End If


                        Next
                    Else
                        aggregator = AcBals.NewRow
                        ' Balance value is held in LEDGER in OFC files or in LEDGERBAL in OFX files ...
                        Dim bal As Decimal = ParseDecimal(If(isOFc, msg...<LEDGER>.Value, msg...<LEDGERBAL>...<BALAMT>.Value.Trim))
                        ' There are only five items here, so the rate column keeps its default.
                        aggregator.ItemArray = {accountID, accountID, atPref, If(isOFc, nativeCur, msg...<CURDEF>.Value.Trim), bal}
                        AcBals.Rows.Add(aggregator)
                    End If
                Next
            End If

            ' Now check any other msgsets ...
            ' Get the msgs that are not supported and report them
            Dim msgTypes As String() = MsgDefs.Keys.ToArray
            ' MsgDefs also holds exception messages and "Zero values" by this point. Only keys
            ' equal to an element name in the file are counted.
            Dim typesNOTFound As Integer = msgTypes.Intersect(ofx.Descendants().Select(Function(pro As XElement) pro.Name.LocalName).ToArray).Count
            If typesNOTFound > 0 Then
                ' Create a list of the msgsets not supported
                For Each msgVal As String In MsgDefs.Keys.ToArray.Intersect(ofx.Descendants().Select(Function(pro As XElement) pro.Name.LocalName).ToArray)
                    unsupportedMsgs.Add(MsgDefs.Item(msgVal) & " (" & msgVal & ")")
                Next
            Else
                ' The zero-value notice appears only when no unsupported message set was found.
                If MsgDefs.ContainsKey("Zero values") Then
                    MessageBox.Show(String.Join(": ", "Zero Values not loaded", MsgDefs("Zero values")), "Zero value transactions.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

        Catch ex As Exception
            If MsgDefs.ContainsKey(ex.Message) Then
                MsgDefs(ex.Message) = CStr(CDbl(MsgDefs(ex.Message)) + 1)
            Else
                MsgDefs.Add(ex.Message, CStr(1))
            End If
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace, "Error parsing OFX file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        fText = Nothing
        XDialog.Close()
        ' Points up a msgset that may contain data but is not supported
        If unsupportedMsgs.Count > 0 Then
            MessageBox.Show(CStr(If(tbl.Rows.Count > 0,
                                "The selected file contains un-supported OFX message-sets for the following:",
                                "The selected file does NOT contain any supported message sets." & vbCrLf &
                                "The following account type(s) are not supported.")) &
                            vbCrLf & vbCrLf &
                            String.Join(vbCrLf, unsupportedMsgs), "Un-Supported message sets.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        If tbl.Rows.Count = 0 AndAlso unsupportedMsgs.Count = 0 Then
            ' File did not contain any transactions!!
            MessageBox.Show("Error processing " & tagCount & " transactions.", "File does not contain any transactions.")
        Else
            ' Check date range ...
            prog.Text = "Ready ... "
            tbl.DefaultView.Sort = "Date, FITID ASC"
            ' Column index 1 is read as the date. After ordering, the first and last entries give
            ' the start and end dates.
            Dim dates As List(Of Date) = (From x In tbl.Rows Select y = CDate(CType(x, DataRow)(1)) Order By y).ToList

            ' Create dummy startDate and EndDate if none available ...
            If dates.Count = 0 Then dates.Add(DateTime.Now)

            ' Return data
            Return New Dictionary(Of String, Object) From {
                {"startDate", dates.First},
                {"endDate", dates.Last},
                {"rates", FXRates},
                {"acType", "CR"},
                {"multiCurrency", foundZeroVals},
                {"accountNumber", Nothing},
                {"priCur", nativeCur}
            }
        End If

        ' Nothing is returned when no rows were loaded and no unsupported message set was found.
        Return Nothing
    End Function

    ''' <summary>
    ''' args must contain "version"; it is stored in the button's Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {.Text = "OFX File", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function
    ''' <summary>
    ''' Parsing is tried with the current UI culture, then en-US, then de-DE, then the invariant
    ''' culture. The first success wins, so under an en-US UI "1.234" gives 1.234 and never reaches
    ''' de-DE. "12,50" fails en-US and gives 12.50 under de-DE. Thousands separators are not
    ''' allowed, so "1,234.56" fails every attempt and returns 0.
    ''' </summary>
    Public Function ParseDecimal(value As String) As Decimal
        ' parse values here ...
        Dim dOut As Decimal = Nothing
        If Decimal.TryParse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.CurrentUICulture, dOut) Then
            Return dOut
        ElseIf Decimal.TryParse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, _providerUS, dOut) OrElse
            Decimal.TryParse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, _providerDE, dOut) Then
            Return dOut
        Else
            Try
                Return Decimal.Parse(value, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    Private ReadOnly _providerUS As IFormatProvider = CultureInfo.CreateSpecificCulture("en-US")
    Private ReadOnly _providerDE As IFormatProvider = CultureInfo.CreateSpecificCulture("de-DE")

	''' <summary>
	''' Only one rate is kept per key: the one with the latest date. A rate dated on or before the
	''' stored one is ignored. For example, a 1 March rate replaces a 28 February one, but not the
	''' reverse.
	''' </summary>
	Private Sub FXUpdate(curRate As Decimal, curSym As String, xRow As Date, FXDict As Dictionary(Of String, Dictionary(Of DateTime, Decimal)))
		If FXDict.ContainsKey(curSym) Then
			' Each inner dictionary only ever holds one entry, so First is that entry's date.
			If FXDict(curSym).Keys.First.ToOADate < xRow.ToOADate Then
				FXDict.Remove(curSym)
				FXDict.Add(curSym, New Dictionary(Of DateTime, Decimal) From {{xRow, curRate}})
			End If
		Else
			FXDict.Add(curSym, New Dictionary(Of DateTime, Decimal) From {{xRow, curRate}})
		End If
    End Sub
#End Region

#Region "XDIALOG"
    Private WithEvents Xpanel As New Panel With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle,
        .BackColor = Color.Transparent, .Padding = New Padding(10)}
    Private WithEvents XDialog As New Form With {
           .TopMost = False,
           .Width = 545,
           .Height = 130,
           .ShowIcon = False,
           .ShowInTaskbar = False,
           .StartPosition = FormStartPosition.CenterScreen,
           .FormBorderStyle = FormBorderStyle.None
       }
    Private WithEvents XLblPanel As New Panel With {
        .Dock = DockStyle.Top,
        .Height = CInt(Xpanel.Height * 0.85),
        .Parent = Xpanel}
    Private WithEvents XLabel As New Label With {
        .TextAlign = ContentAlignment.MiddleCenter,
        .BackColor = Color.Transparent,
        .Font = New Font("Tahoma", 15),
        .ForeColor = Color.Black,
        .Parent = XLblPanel,
        .Dock = DockStyle.Fill
        }
    Private WithEvents XProgress As New ProgressBar With {
        .BackColor = Color.SaddleBrown,
        .Maximum = 100,
        .Parent = Xpanel,
        .Height = CInt(.Height * 0.75),
        .Dock = DockStyle.Bottom,
        .Location = New Point(CInt((545 - .Width) / 2), 80)}

    Private Sub UpdateLabel(text As String)
        XLabel.Text = text
        ' Update forces a repaint because the loading loops run on the UI thread without
        ' processing messages.
        XLabel.Update()
    End Sub

    Private Sub Xform(sender As Object, e As PaintEventArgs) Handles XDialog.Paint
        Try
            Using br As New HatchBrush(HatchStyle.Percent70, Color.SaddleBrown, Color.SandyBrown)
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                e.Graphics.FillRectangle(br, 0, 0, DirectCast(sender, Form).Width, DirectCast(sender, Form).Height)
            End Using
        Catch ex As Exception
        End Try

    End Sub

    Private Sub XLblPanel_Paint(sender As Object, e As PaintEventArgs) Handles XLblPanel.Paint
        Try
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            Dim topCol As Color = Color.Khaki
            Dim BotCol As Color = Color.SaddleBrown
            Dim GradeBrush As New LinearGradientBrush(New Rectangle(New Point(0, 0), DirectCast(sender, Panel).Size), topCol, BotCol, LinearGradientMode.Vertical)
            e.Graphics.FillRectangle(GradeBrush, New Rectangle(New Point(0, 0), DirectCast(sender, Panel).Size))
            GradeBrush.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New()
        ClsTags = New SortedDictionary(Of String, String) From {
      {"<CODE>", "</CODE>"},
      {"<SEVERITY>", "</SEVERITY>"},
      {"<MESSAGE>", "</MESSAGE>"},
      {"<DTSERVER>", "</DTSERVER>"},
      {"<USERKEY>", "</USERKEY>"},
      {"<LANGUAGE>", "</LANGUAGE>"},
      {"<INTU.BID>", "</INTU.BID>"},
      {"<INTU.USERID>", "</INTU.USERID>"},
      {"<TRNUID>", "</TRNUID>"},
      {"<CURDEF>", "</CURDEF>"},
      {"<ACCTID>", "</ACCTID>"},
      {"<DTSTART>", "</DTSTART>"},
      {"<DTEND>", "</DTEND>"},
      {"<TRNTYPE>", "</TRNTYPE>"},
      {"<DTPOSTED>", "</DTPOSTED>"},
      {"<TRNAMT>", "</TRNAMT>"},
      {"<FITID>", "</FITID>"},
      {"<NAME>", "</NAME>"},
      {"<MEMO>", "</MEMO>"},
      {"<BALAMT>", "</BALAMT>"},
      {"<DTASOF>", "</DTASOF>"},
      {"<DTUSER>", "</DTUSER>"},
      {"<ADDR1>", "</ADDR1>"},
      {"<CITY>", "</CITY>"},
      {"<STATE>", "</STATE>"},
      {"<POSTALCODE>", "</POSTALCODE>"},
      {"<PHONE>", "</PHONE>"},
      {"<COUNTRY>", "</COUNTRY>"},
      {"<ADDR2>", "</ADDR2>"},
      {"<ADDR3>", "</ADDR3>"},
      {"EXTDPMT>", "</EXTDPMT>"},
      {"<EXTDPMTFOR>", "</EXTDPMTFOR>"},
      {"<EXTDPMTCHK>", "</EXTDPMTCHK>"},
      {"<EXTDPMTDSC>", "</EXTDPMTDSC>"},
      {"<EXTDPMTINV>", "</EXTDPMTINV>"},
      {"<INVOICE>", "</INVOICE>"},
      {"<INVNO>", "</INVNO>"},
      {"<INVTOTALAMT>", "</INVTOTALAMT>"},
      {"<INVPAIDAMT>", "</INVPAIDAMT>"},
      {"<INVDATE>", "</INVDATE>"},
      {"<INVDESC>", "</INVDESC>"},
      {"<DISCOUNT>", "</DISCOUNT>"},
      {"<DSCRATE>", "</DSCRATE>"},
      {"<DSCAMT>", "</DSCAMT>"},
      {"<DSCDATE>", "</DSCDATE>"},
      {"<DSCDESC>", "</DSCDESC>"},
      {"<ADJUSTMENT>", "</ADJUSTMENT>"},
      {"<LINEITEM>", "</LINEITEM>"},
      {"<BANKID>", "</BANKID>"},
      {"<ACCTTYPE>", "</ACCTTYPE>"},
      {"<CHECKNUM>", "</CHECKNUM>"},
      {"<REFNUM>", "</REFNUM>"},
      {"<DTPROFUP>", "</DTPROFUP>"},
      {"<ORG>", "</ORG>"},
      {"<FID>", "</FID>"},
      {"<BROKERID>", "</BROKERID>"},
      {"<DTTRADE>", "</DTTRADE>"},
      {"<UNIQUEID>", "</UNIQUEID>"},
      {"<UNIQUEIDTYPE>", "</UNIQUEIDTYPE>"},
      {"<UNITS>", "</UNITS>"},
      {"<UNITPRICE>", "</UNITPRICE>"},
      {"<FEES>", "</FEES>"},
      {"<TOTAL>", "</TOTAL>"},
      {"<SUBACCTSEC>", "</SUBACCTSEC>"},
      {"<SUBACCTFUND>", "</SUBACCTFUND>"},
      {"<SELLTYPE>", "</SELLTYPE>"},
      {"<BUYTYPE>", "</BUYTYPE>"},
      {"<HELDINACCT>", "</HELDINACCT>"},
      {"<POSTYPE>", "</POSTYPE>"},
      {"<MKTVAL>", "</MKTVAL>"},
      {"<DTPRICEASOF>", "</DTPRICEASOF>"},
      {"<AVAILCASH>", "</AVAILCASH>"},
      {"<MARGINBALANCE>", "</MARGINBALANCE>"},
      {"<SHORTBALANCE>", "</SHORTBALANCE>"},
      {"<BUYPOWER>", "</BUYPOWER>"},
      {"<DESC>", "</DESC>"},
      {"<BALTYPE>", "</BALTYPE>"},
      {"<VALUE>", "</VALUE>"},
      {"<SECNAME>", "</SECNAME>"},
      {"<TICKER>", "</TICKER>"},
      {"<MKTGINFO>", "</MKTGINFO>"}
    }
    End Sub

#End Region

End Class
