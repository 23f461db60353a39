' Imports a payment processor's IIF or CSV export into the caller's transaction table and reports
' one checking account built from the loaded rows. GetButton starts the background worker that
' writes the licence string into settings. LoadFile shows the file dialog, hands the file to
' LoadIIF or LoadCSV by extension, applies the trial check, sums the loaded amounts into an
' account row and returns the date range and account details. Both loaders append rows to FXTable
' and count failed rows in errList by message, which LoadFile then shows in one warning box.
' LoadIIF also ties each XFER payout to earlier rows whose amounts add up to it, through
' GetAggregate and MatchTrfs. LoadFile must set PriCurrency and dateFormat before either loader
' runs.
Imports System.Globalization, System.IO.File, System.Text.RegularExpressions, System.ComponentModel, System.IO, System.Net, System.Text

''' <summary>
''' One instance keeps the borrowed table, the error counts and the date patterns between GetButton
''' and LoadFile.
''' </summary>
Public Class Stripe
    Implements IBasicInterface

    Public ownDialog As Boolean = True
    ''' <summary>
    ''' Taken from the caller's args in LoadFile. It is cleared and refilled on each load, and both
    ''' loaders write into it directly using the columns Date, Account, Currency, FITID, Amount,
    ''' TRNTYPE, Payee, Memo and Reference.
    ''' </summary>
    Private FXTable As DataTable
    ''' <summary>
    ''' Maps an exception message to the number of rows that failed with it. In LoadIIF the message
    ''' carries a suffix naming the catch site. LoadFile lists each entry as 'message (count)'.
    ''' </summary>
    Private errList As New Dictionary(Of String, Integer)
    Private PriCurrency As String
    ''' <summary>
    ''' Extra patterns for TryParseExact, unioned with each loader's own fixed patterns. It holds
    ''' either every short date pattern of the current culture or the single format the caller
    ''' passed.
    ''' </summary>
    Private dateFormat() As String

    ''' <summary>
    ''' Reports progress but cannot be cancelled. Its reported string reaches My.Settings.licstring
    ''' through ProgressChanged, and RunWorkerCompleted saves the settings.
    ''' </summary>
    Private WithEvents Worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = False}

    ''' <summary>
    ''' Prepares settings, starts the licence worker and returns the toolbar button. args must
    ''' contain a 'version' key, whose value becomes the button's Tag.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton

        ' An empty NewSetting means settings have not yet been upgraded. Upgrade copies values
        ' from a previous application version. The flag is set to Done in Finally, so a throwing
        ' Upgrade is not retried while the flag holds.
        If String.IsNullOrEmpty(My.Settings.NewSetting) Then
            Try
                My.Settings.Upgrade()
            Catch ex As Exception

            Finally
                My.Settings.NewSetting = "Done"
            End Try
        End If

        ' DayCheck stores the first day this runs, as an OLE Automation date string. LoadFile
        ' measures the trial period from it.
        If String.IsNullOrEmpty(My.Settings.DayCheck) Then
            My.Settings.DayCheck = CStr(Date.Today.ToOADate)
        End If

        ' Pauses for 3 seconds if the worker has not yet finished, before the button is handed
        ' back.
        Worker.RunWorkerAsync()
        If Worker.IsBusy Then
            Threading.Thread.Sleep(3000)
        End If

        Return New ToolStripButton With {.Text = "Stripe", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")),
            .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Expects the args keys table, currency, accounts, defAccount, progress, balances and
    ''' dateFormat. Returns a dictionary holding only clearStatus on cancel or expired trial,
    ''' Nothing when no rows were loaded, and otherwise the account summary.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        FXTable = CType(args("table"), DataTable)
        PriCurrency = CStr(args("currency"))
        Dim acTable As DataTable = CType(args("accounts"), DataTable)
        Dim tbAcc As String = CStr(args("defAccount"))
        Dim prog As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel)
        Dim cashBalance As Dictionary(Of String, Double) = CType(args("balances"), Dictionary(Of String, Double))

        ' date format
        Dim dateFormats As String() = DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns("d"c)
        Dim dFormats As String() = dateFormats.Select(Function(x) x).ToArray
        ' 'Default' accepts every short date pattern of the current culture. Any other value is
        ' used as the only extra pattern.
        dateFormat = If(CStr(args("dateFormat")).Equals("Default"), dFormats, {CStr(args("dateFormat"))})

        Dim ofd As New OpenFileDialog With {.Title = "Open Stripe CSV and IIF files", .Filter = "Stripe CSV and IIF Files (*.csv,*.iif)|*.csv;*.iif"}
        Using ofd
            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' Both tables are emptied first, so each call replaces the previous file's rows
                ' instead of adding to them.
                FXTable.Rows.Clear()
                acTable.Rows.Clear()
                ' Any extension other than .csv, compared after lower-casing, goes to the IIF
                ' parser.
                If Not ofd.FileName.ToLower.EndsWith(".csv") Then
                    LoadIIF(ofd.FileName)
                Else
                    LoadCSV(ofd.FileName)
                End If
            Else
                Return New Dictionary(Of String, Object) From {{"clearStatus", "Ready ..."}}
            End If
        End Using

        ' Also reached after a whole-file failure in a loader, because those failures are shown or
        ' counted without adding rows.
        If FXTable.Rows.Count = 0 Then
            prog.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        ' Gives the worker started by the loader up to 1.5 seconds more before licstring is read
        ' below.
        If Worker.IsBusy Then Threading.Thread.Sleep(1500)

        ' excelfiles stores the last day the trial check ran. The check and its message boxes
        ' therefore happen at most once per calendar day.
        If String.IsNullOrEmpty(My.Settings.excelfiles) OrElse CDbl(My.Settings.excelfiles) <> Date.Today.ToOADate Then
            My.Settings.excelfiles = CStr(Date.Today.ToOADate)
            My.Settings.Save()

            If {"Personal", "Un Licensed"}.Contains(My.Settings.licstring) Then
                Dim appIn As New DirectoryInfo(My.Application.Info.DirectoryPath)
                ' The creation time of the application directory, as an OA date.
                Dim lastWrote As Double = appIn.CreationTime.ToOADate

                ' The trial ends once more than 30 days have passed since DayCheck. For example,
                ' DayCheck 45000 and today 45031 gives 31 > 30. Expiry clears the loaded rows and
                ' returns only clearStatus, so the caller receives no data.
                If Date.Today.ToOADate - CDbl(My.Settings.DayCheck) > 30 OrElse (Date.Today.ToOADate - CDbl(My.Settings.DayCheck) > 60 AndAlso Date.Today.ToOADate - lastWrote > 30) Then
                    MessageBox.Show("Trial period for the Stripe script has expired." & vbNewLine &
                                    "You require a  Business license after the expiration of the trial period to continue using this script.",
                                    "License Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    FXTable.Rows.Clear()
                    Return New Dictionary(Of String, Object) From {{"clearStatus", "Ready ..."}}
                End If

                ' Within the trial only a reminder appears, and loading continues.
                MessageBox.Show("The Stripe script requires a " & "Business" & " license when the trial period expires.", "Script trial", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If

        ' The second column of every row is converted with CDate. The sorted list supplies the
        ' earliest and latest dates, returned as startDate and endDate.
        Dim transDates As List(Of Date) = (From x In FXTable Select CDate(x(1))).OrderBy(Function(x) x).ToList
        ' Sorting the default view by date, then FITID, orders what the caller displays without
        ' moving the rows themselves.
        FXTable.DefaultView.Sort = "Date, FITID ASC"

        ' populate account for stripe
        Dim fxCur As String = (From x As DataRow In FXTable Where Not IsDBNull(x("Currency")) Select CStr(x("Currency"))).FirstOrDefault
        Dim amt As Decimal = (From x As DataRow In FXTable Where Not IsDBNull(x("Amount")) Select CDec(x("Amount"))).Sum

        Dim NR = acTable.NewRow
        ' The ItemArray order must match acTable's columns: defAccount fills the first two, then
        ' come the account type, the currency and the summed amount.
        NR.ItemArray = {tbAcc, tbAcc, "Current / Checking", fxCur, amt}
        acTable.Rows.Add(NR)

        prog.Text = "Ready ..."

        ' Each distinct failure appears once with its count, for example 'Input string was not in
        ' a correct format. 4th (3)'.
        If errList.Count > 0 Then
            Dim sb As New StringBuilder
            Array.ForEach(errList.Keys.ToArray, Sub(x) sb.Append(x & " (" & errList(x) & ")" & vbNewLine))
            MessageBox.Show(sb.ToString, "Error(s) loading file.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            sb.Length = 0
        End If

        MessageBox.Show("No balances in file" & vbNewLine & "Balance shown is the net of all transactions in file.", "Balance Notification", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' multiCurrency is always False, and balances is returned exactly as it arrived in args.
        Return New Dictionary(Of String, Object) From {{"startDate", transDates.First},
                                                       {"endDate", transDates.Last},
                                                       {"acType", "Current / Checking"},
                                                       {"multiCurrency", False},
                                                       {"accountNumber", tbAcc},
                                                       {"balances", cashBalance},
                                                       {"priCur", PriCurrency}}
    End Function

    ''' <summary>
    ''' Groups the lines into TRNS…ENDTRNS blocks and turns each block into one or more FXTable rows
    ''' according to TRNSTYPE. It then links XFER rows to the earlier rows they pay out.
    ''' </summary>
    Private Sub LoadIIF(filepath As String)
        Dim iifFile As String() = Nothing
        Dim splHdrs As String() = Nothing
        Dim newAccHdr As String() = Nothing
        Dim hdrs As String() = Nothing
        Dim FXRow As DataRow = Nothing
        Dim ddt As DateTime = Nothing
        ' Every row built here gets this fixed Account value.
        Dim actSim As String = "1234567890"
        ' Blocks keyed in the order they are found. Each block holds its TRNS and SPL lines but
        ' not its ENDTRNS line.
        Dim hTrans As New Dictionary(Of Integer, List(Of String))
        Worker.RunWorkerAsync()

        Try
            iifFile = ReadAllLines(filepath)

            Dim newTrns As Boolean = False
            Dim hTr As List(Of String) = Nothing
            ' Position of the first line starting with TRNS, so header lines before it are
            ' skipped. '!TRNS' does not match because of its leading '!'. If no line matches, this
            ' is 0 and every line is grouped.
            Dim firstTrns As Integer = (From s In iifFile Where s.StartsWith("TRNS") Select Array.IndexOf(iifFile, s)).FirstOrDefault

            For Each line As String In iifFile
                If Array.IndexOf(iifFile, line) >= firstTrns Then
                    ' A new block opens on the first line after ENDTRNS. The previous block is
                    ' stored only at that moment.
                    If Not newTrns Then
                        If Not IsNothing(hTr) Then
                            hTrans.Add(hTrans.Count, hTr)
                        End If
                        newTrns = True
                        hTr = New List(Of String)
                    End If
                    If line.StartsWith("ENDTRNS") Then
                        newTrns = False
                    Else
                        hTr.Add(line)
                    End If
                End If
            Next

            ' Stores the final block when the file ends after its ENDTRNS. A block still open at
            ' end of file is not stored.
            If Not newTrns AndAlso Not IsNothing(hTr) Then
                hTrans.Add(hTrans.Count, hTr)
            End If

            ' get SPL header
            Dim sLine As String = (From x In iifFile Where x.Trim.StartsWith("!SPL") Select x).FirstOrDefault
            ' SPL column names, split on tabs and used to index fee lines. Without a !SPL line,
            ' sLine is Nothing and the Split throws into the catch below.
            splHdrs = sLine.Split(vbTab)

            ' get TRNS header
            Dim tLine As String = (From x In iifFile Where x.Trim.StartsWith("!TRNS") Select x).FirstOrDefault
            ' TRNS column names. If DATE is the fourth name, spls(3) holds each block's date.
            hdrs = tLine.Split(vbTab)

            newAccHdr = (From x In iifFile Where x.Trim.StartsWith("ACCNT") Select x).ToArray
            Dim acHd = newAccHdr.ToArray.ToDictionary(Function(acType) Array.IndexOf(newAccHdr, acType), Function(acType) acType.Replace("ACCNT", String.Empty).Trim.Split(vbTab).ToList)
            newAccHdr = Nothing

        Catch ex As Exception
            ' Any failure while reading, grouping or finding headers stops the whole import after
            ' one message, leaving FXTable empty.
            MessageBox.Show("Unable to load IIF file with error:" & vbNewLine & ex.Message, "Error loading Stripe IIF file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Counts the blocks on each date, to number the generated FITIDs within a day.
        Dim validDates As New Dictionary(Of DateTime, Integer)
        Dim spls As String() = Nothing
        Dim xFerName As String = Nothing
        Dim XferFIT As String = Nothing
        Dim XferMemo As String = Nothing

        For Each tList In hTrans.Values
            Try
                ' Each block's first TRNS line drives its rows. A block without a TRNS line throws
                ' here and is counted under '6th'.
                spls = (From s In tList Where s.StartsWith("TRNS") Select s).FirstOrDefault.Split(vbTab)

                ' The date must match one pattern exactly under the invariant culture. A block
                ' whose date fails is skipped without any error recorded.
                If DateTime.TryParseExact(spls(Array.IndexOf(hdrs, "DATE")).Trim,
                                          {"M/dd/yyyy", "M/d/yyyy"}.Union(dateFormat).ToArray,
                                          Globalization.CultureInfo.InvariantCulture, DateTimeStyles.None, ddt) Then

                    If validDates.ContainsKey(ddt) Then
                        validDates(ddt) += 1
                    Else
                        validDates.Add(ddt, 1)
                    End If

                    ' The FITID is the MEMO text after the last ':' and before the first '|', so
                    ' 'Payment: ab12 | Customer' gives 'ab12'. Without a MEMO column or value it
                    ' is 'FITID', then the date as yyyyMMdd, then the day's count in three digits,
                    ' so the second block that day ends in 002.
                    XferFIT = If(Not hdrs.Contains("MEMO") OrElse spls.Length <= Array.IndexOf(hdrs, "MEMO"),
                                 "FITID" & Format(ddt, "yyyyMMdd") & validDates.Item(ddt).ToString("D3"),
                                 spls(Array.IndexOf(hdrs, "MEMO")).Split(":").Last.Split("|").First.Trim)
                    ' Removes the refund wording so a refund keeps its charge's id text. The FITID
                    ' below then gets '_ref' appended to tell the two apart.
                    XferFIT = XferFIT.Replace("Refund of charge", String.Empty).Trim

                    FXRow = FXTable.NewRow
                    FXRow("Date") = ddt
                    FXRow("Account") = actSim
                    FXRow("Currency") = PriCurrency
                    FXRow("FITID") = String.Format("{0}{1}", XferFIT, If(hdrs.Contains("MEMO") AndAlso spls.Length > Array.IndexOf(hdrs, "MEMO") AndAlso spls(Array.IndexOf(hdrs, "MEMO")).Contains("Refund"), "_ref", Nothing))
                    ' IIF amounts are parsed as en-US and negated, so a -50.00 line becomes 50.00
                    ' in FXTable. A parse failure here is counted under '6th'.
                    FXRow("Amount") = Decimal.Parse(spls(Array.IndexOf(hdrs, "AMOUNT")), New CultureInfo("en-US")) * -1
                    Select Case spls(Array.IndexOf(hdrs, "TRNSTYPE"))
                        ' DEPOSIT blocks become XFER rows, the candidates for matching below. The
                        ' payee is the MEMO text after the last '|', or else a fixed transfer
                        ' label.
                        Case "DEPOSIT"
                            Try
                                FXRow("TRNTYPE") = "XFER"
                                FXRow("Payee") = If(hdrs.Contains("NAME") AndAlso hdrs.Contains("MEMO") AndAlso spls.Length > Array.IndexOf(hdrs, "MEMO") AndAlso spls(Array.IndexOf(hdrs, "MEMO")).Contains("|"),
                                                    spls(Array.IndexOf(hdrs, "MEMO")).Split("|").Last.Trim, "STRIPE TRANSFER")
                                FXTable.Rows.Add(FXRow)

                            Catch ex As Exception
                                ' Each key carries a suffix naming its catch site, so equal
                                ' messages from different steps are counted separately.
                                If errList.ContainsKey(String.Format("{0} 1st", ex.Message)) Then
                                    errList(String.Format("{0} 1st", ex.Message)) += 1
                                Else
                                    errList.Add(String.Format("{0} 1st", ex.Message), 1)
                                End If
                            End Try

                            ' Moves to the next block. SPL lines in a DEPOSIT block are not used.
                            Continue For
                        ' GENERAL JOURNAL blocks give one row typed by sign, plus at most one FEE
                        ' row taken from the first SPL line that mentions processing fees.
                        Case "GENERAL JOURNAL"
                            Try
                                xFerName = If(hdrs.Contains("NAME") AndAlso spls.Length >= Array.IndexOf(hdrs, "NAME"), spls(Array.IndexOf(hdrs, "NAME")).Trim, Nothing)
                                FXRow("Payee") = xFerName

                                XferMemo = If(hdrs.Contains("MEMO") AndAlso spls.Length > Array.IndexOf(hdrs, "MEMO"), spls(Array.IndexOf(hdrs, "MEMO")).Trim, Nothing)
                                ' The memo joins the MEMO text after '|', the ACCNT value and the
                                ' name. For example, 'Customer', 'Income' and 'X' give 'Customer
                                ' Income - X'.
                                FXRow("Memo") = String.Format("{0} {1} - {2}", If(XferMemo IsNot Nothing AndAlso XferMemo.Contains("|"), XferMemo.Split("|").Last.Trim, Nothing),
                                                                               If(hdrs.Contains("ACCNT"), spls(Array.IndexOf(hdrs, "ACCNT")).Trim, Nothing),
                                                                               xFerName)
                                ' The sign is read after the negation above, and zero counts as
                                ' DEBIT.
                                FXRow("TRNTYPE") = If(CDec(FXRow("Amount")) > 0, "CREDIT", "DEBIT")
                                FXTable.Rows.Add(FXRow)
                            Catch ex As Exception
                                If errList.ContainsKey(String.Format("{0} 2nd", ex.Message)) Then
                                    errList(String.Format("{0} 2nd", ex.Message)) += 1
                                Else
                                    errList.Add(String.Format("{0} 2nd", ex.Message), 1)
                                End If
                            End Try

                            ' Add fees
                            spls = (From s In tList Where s.StartsWith("SPL") AndAlso s.Contains("Stripe Payment Processing Fees") Select s).FirstOrDefault?.Split(vbTab)
                            ' The ?. leaves spls as Nothing when there is no fee line, so the
                            ' block ends without a fee row.
                            If IsNothing(spls) Then
                                Continue For
                            End If

                            Try
                                ' A fee row reuses the block's XferFIT with '_fee', or '_fref'
                                ' when the SPL memo mentions a refund, so its id differs from the
                                ' main row's.
                                FXRow = FXTable.NewRow
                                FXRow("Date") = ddt
                                FXRow("Account") = actSim
                                FXRow("TRNTYPE") = "FEE"
                                FXRow("Currency") = PriCurrency
                                FXRow("FITID") = String.Format("{0}_{1}", XferFIT, If(spls(Array.IndexOf(splHdrs, "MEMO")).Contains("Refund"), "fref", "fee"))
                                FXRow("Amount") = Decimal.Parse(spls(Array.IndexOf(splHdrs, "AMOUNT")), New CultureInfo("en-US")) * -1
                                FXRow("Memo") = spls(Array.IndexOf(splHdrs, "MEMO"))
                                FXTable.Rows.Add(FXRow)

                            Catch ex As Exception
                                If errList.ContainsKey(String.Format("{0} 3rd", ex.Message)) Then
                                    errList(String.Format("{0} 3rd", ex.Message)) += 1
                                Else
                                    errList.Add(String.Format("{0} 3rd", ex.Message), 1)
                                End If
                            End Try

                            Continue For

                        ' For other types, the payee comes from the NAME column or else the MEMO
                        ' text after '|'. The memo comes from ACCNT or else NAME.
                        Case Else
                            Try
                                FXRow("TRNTYPE") = If(CDec(FXRow("Amount")) > 0, "CREDIT", "DEBIT")
                                FXRow("Payee") = If(hdrs.Contains("NAME"), spls(Array.IndexOf(hdrs, "NAME")),
                                                    If(hdrs.Contains("MEMO") AndAlso spls.Length > Array.IndexOf(hdrs, "MEMO") AndAlso spls(Array.IndexOf(hdrs, "MEMO")).Contains("|"), spls(Array.IndexOf(hdrs, "MEMO")).Split("|").Last.Trim, Nothing))
                                FXRow("Memo") = If(hdrs.Contains("ACCNT"), spls(Array.IndexOf(hdrs, "ACCNT")), If(hdrs.Contains("NAME"), spls(Array.IndexOf(hdrs, "NAME")), Nothing))
                                FXTable.Rows.Add(FXRow)

                            Catch ex As Exception
                                If errList.ContainsKey(String.Format("{0} 4th", ex.Message)) Then
                                    errList(String.Format("{0} 4th", ex.Message)) += 1
                                Else
                                    errList.Add(String.Format("{0} 4th", ex.Message), 1)
                                End If
                            End Try

                            ' add additional fees associated with a transaction, on the main debit line, instead of the credit (main payee) line
                            If tList.Count > 2 Then
                                Try
                                    ' Takes the block's first non-TRNS line, which is its first
                                    ' SPL line. Its amount is negated and booked as a FEE row with
                                    ' the suffix '_oth'. Only blocks of more than two lines get
                                    ' this row.
                                    spls = (From s In tList Where Not s.StartsWith("TRNS") Select s).FirstOrDefault.Split(vbTab)

                                    FXRow = FXTable.NewRow
                                    FXRow("Date") = ddt
                                    FXRow("Account") = actSim
                                    FXRow("TRNTYPE") = "FEE"
                                    FXRow("Currency") = PriCurrency
                                    FXRow("FITID") = String.Format("{0}_oth", XferFIT)
                                    FXRow("Amount") = Decimal.Parse(spls(Array.IndexOf(splHdrs, "AMOUNT")), New CultureInfo("en-US")) * -1
                                    FXRow("Memo") = If(splHdrs.Contains("MEMO"), spls(Array.IndexOf(splHdrs, "MEMO")), Nothing)
                                    FXTable.Rows.Add(FXRow)

                                Catch ex As Exception
                                    If errList.ContainsKey(String.Format("{0} 5th", ex.Message)) Then
                                        errList(String.Format("{0} 5th", ex.Message)) += 1
                                    Else
                                        errList.Add(String.Format("{0} 5th", ex.Message), 1)
                                    End If
                                End Try
                            End If
                    End Select
                End If

            Catch ex As Exception
                ' Catches what escapes the inner handlers, such as a missing TRNS line, a missing
                ' TRNSTYPE column or an unparseable AMOUNT.
                If errList.ContainsKey(String.Format("{0} 6th", ex.Message)) Then
                    errList(String.Format("{0} 6th", ex.Message)) += 1
                Else
                    errList.Add(String.Format("{0} 6th", ex.Message), 1)
                End If
            End Try

        Next

        ' Snapshot of the payout rows, taken before matching.
        Dim xfers() As DataRow = (From x As DataRow In FXTable Where CStr(x("TRNTYPE")).Equals("XFER")).ToArray
        Dim matched As Boolean = False
        Dim tgtRows() As DataRow = Nothing
        Dim lastMatchDate As DateTime = DateTime.MinValue
        ' FITIDs already tied to a payout. Later searches exclude them, so each row joins at most
        ' one payout.
        Dim matchedIDs As New List(Of String)

        For Each xFer As DataRow In xfers
            ' The first pass checks single days from 9 down to 4 days before the payout. It takes
            ' the first day whose unmatched non-transfer rows sum, in absolute value, to the
            ' payout's absolute amount. For example, a payout of 150 matches rows of -100 and -50
            ' dated seven days earlier.
            For days As Integer = 9 To 4 Step -1
                Try
                    lastMatchDate = CDate(xFer("Date")).AddDays(days * -1)
                    tgtRows = (From x In FXTable Where Not matchedIDs.Contains(x("FITID").ToString) AndAlso Not CStr(x("TRNTYPE")).Equals("XFER") AndAlso CDate(x("Date")).ToOADate = lastMatchDate.ToOADate).ToArray
                    ' A day with no candidates sums to 0, so it matches only a zero payout.
                    If Math.Abs(tgtRows.Sum(Function(x1) CDec(x1("Amount")))).Equals(Math.Abs(CDec(xFer("Amount")))) Then
                        MatchTrfs(tgtRows, xFer, matchedIDs)
                        matched = True
                        Exit For
                    End If

                Catch ex As Exception
                    If errList.ContainsKey(String.Format("{0} 1st Match", ex.Message)) Then
                        errList(String.Format("{0} 1st Match", ex.Message)) += 1
                    Else
                        errList.Add(String.Format("{0} 1st Match", ex.Message), 1)
                    End If
                End Try
            Next

            ' The second pass runs when no whole day fits. For days 3 through 9 before the payout,
            ' it tries subsets of that day's rows, smallest size first.
            If Not matched Then
                For days As Integer = 3 To 9
                    Try
                        lastMatchDate = CDate(xFer("Date")).AddDays(days * -1)
                        tgtRows = (From x In FXTable Where Not matchedIDs.Contains(x("FITID").ToString) AndAlso Not CStr(x("TRNTYPE")).Equals("XFER") AndAlso CDate(x("Date")).ToOADate = lastMatchDate.ToOADate).ToArray

                        ' Encodes each candidate as 'FITID^Amount' so GetAggregate can sum the
                        ' amounts and then recover the ids.
                        Dim rowsToMatch() As String = (From x As DataRow In tgtRows Select String.Format("{0}^{1}", CStr(x("FITID")), CStr(x("Amount")))).ToArray

                        ' Subsets are tried only when a day has at least three candidates.
                        If rowsToMatch.Count > 2 Then
                            ' The subset size runs from 2 up to all rows. Four rows give 6 pairs,
                            ' 4 triples and 1 full set.
                            For nX As Integer = 2 To rowsToMatch.Count
                                Try
                                    Dim subListRows As List(Of IList(Of String)) = (New Combinatorics.Collections.Combinations(Of String)(rowsToMatch, nX, Combinatorics.Collections.GenerateOption.WithoutRepetition)).ToList
                                    Dim trgt As List(Of String()) = GetAggregate(Math.Abs(CDec(xFer("Amount"))), subListRows)
                                    ' A size is accepted only when exactly one subset hits the
                                    ' amount. If two subsets tie, the next size is tried.
                                    If trgt.Count = 1 Then
                                        ' Rows are picked back by whether their FITID is in the
                                        ' chosen subset's id array.
                                        tgtRows = (From z As DataRow In tgtRows Where trgt.First.Contains(CStr(z("FITID"))) Select z).ToArray
                                        MatchTrfs(tgtRows, xFer, matchedIDs)
                                        matched = True
                                        Exit For
                                    End If

                                Catch ex As Exception
                                    If errList.ContainsKey(String.Format("{0} 2nd Match", ex.Message)) Then
                                        errList(String.Format("{0} 2nd Match", ex.Message)) += 1
                                    Else
                                        errList.Add(String.Format("{0} 2nd Match", ex.Message), 1)
                                    End If
                                End Try
                            Next

                            ' Ends the day loop once a subset has matched.
                            If matched Then Exit For
                        End If

                    Catch ex As Exception
                        If errList.ContainsKey(String.Format("{0} 3rd Match", ex.Message)) Then
                            errList(String.Format("{0} 3rd Match", ex.Message)) += 1
                        Else
                            errList.Add(String.Format("{0} 3rd Match", ex.Message), 1)
                        End If
                    End Try
                Next

                ' Reset for the next payout in both branches.
                matched = False
            Else
                matched = False
            End If
        Next
    End Sub

#Region "Background Worker"

    Private Sub NewLicWork(sender As Object, e As DoWorkEventArgs) Handles Worker.DoWork
        ' No business licence can be verified here, so the trial stays in force.
        Worker.ReportProgress(0, "Un Licensed")
    End Sub

    ''' <summary>
    ''' Stores the reported string as licstring, which LoadFile's trial check reads.
    ''' </summary>
    Private Sub NewLicProgress(sender As Object, e As ProgressChangedEventArgs) Handles Worker.ProgressChanged
        My.Settings.licstring = CStr(e.UserState)
    End Sub

    ''' <summary>
    ''' Persists licstring and the other settings once DoWork has finished.
    ''' </summary>
    Private Sub NewLicCompleted() Handles Worker.RunWorkerCompleted
        My.Settings.Save()
    End Sub

#End Region

#Region "Parse for matching"

    ''' <summary>
    ''' Returns the id arrays of every subset whose amounts sum, in absolute value, to target. With
    ''' target 80, subsets {a^-50, b^-30} and {a^-50, c^-20} return only {a, b}. Amounts are parsed
    ''' in the current culture, the same culture CStr used to write them.
    ''' </summary>
    Public Shared Function GetAggregate(ByVal target As Decimal, ByVal newSubSet As List(Of IList(Of String))) As List(Of String())
        Dim q As New List(Of String())
        For Each lst As List(Of String) In newSubSet
            If Math.Abs(lst.Sum(Function(x) Decimal.Parse(x.ToString.Split("^").Last))) = target Then q.Add(lst.Select(Function(z) z.ToString.Split("^").First).ToArray)
        Next
        Return q
    End Function

    ''' <summary>
    ''' Records each target FITID and stamps the target row with the payout date, then writes a
    ''' summary onto the payout row. AcceptChanges commits each edit, so the rows no longer count as
    ''' modified.
    ''' </summary>
    Private Sub MatchTrfs(targetRows() As DataRow, xfer As DataRow, matchedIDs As List(Of String))
        For Each tRow As DataRow In targetRows
            matchedIDs.Add(CStr(tRow("FITID")))
            With tRow
                .BeginEdit()
                .Item("Reference") = String.Format("Transfer: {0}", CDate(xfer("Date")).ToShortDateString)
                .EndEdit()
                .AcceptChanges()
            End With
        Next

        With xfer
            .BeginEdit()
            ' Shows half the number of target rows, so 4 rows give 'Matched 2'.
            .Item("Reference") = String.Format("Matched {0}", targetRows.Count / 2)
            ' Lists the distinct 'payee date' pairs of the non-fee rows, using 'Tx(s) dated' where
            ' the payee is null.
            .Item("Memo") = String.Format("Transfer matched to: {0}", String.Join(", ", (From x In targetRows Where Not CStr(x("TRNTYPE")).Equals("FEE") Select String.Format("{0} {1}", If(IsDBNull(x("Payee")), "Tx(s) dated", CStr(x("Payee"))), CDate(x("Date")).ToShortDateString)).Distinct.ToArray))
            .EndEdit()
            .AcceptChanges()
        End With
    End Sub

#End Region

#Region "CSV load"

    ''' <summary>
    ''' Reads one of two CSV layouts, chosen by the header line. One layout starts with a Date
    ''' column. The other needs every header name to appear in csvHead.
    ''' </summary>
    Private Sub LoadCSV(filePath As String)
        Worker.RunWorkerAsync()
        ' Known column names of the second layout. A file whose header contains any name outside
        ' this list loads no rows.
        Dim csvHead As String = ("id,Type,Source,Amount,Fee,Destination Platform Fee,Destination Platform Fee Currency,Net,Currency,Created (UTC),Available On (UTC),Description,Customer Facing Amount,Customer Facing Currency,Transfer,Transfer Date (UTC),Transfer Group,customer_name (metadata),customer_email (metadata),order_id (metadata),site_url (metadata),payment_type (metadata),save_payment_method (metadata)")
        Dim textLine As String() = Nothing
        Dim FXRow As DataRow = Nothing
        Dim ddt As Date = Nothing
        Dim actSim As String = "1234567890"
        ' Initial index map. Both layouts replace it before any rows are read.
        Dim csvHdr As New Dictionary(Of String, Integer) From {{"Date", 0},
                   {"FITID", 0},
                   {"Currency", 4},
                   {"Memo", 1},
                   {"Amount", 5},
                   {"Fee", 6},
                   {"Balance", 4},
                   {"ChargeGross", 0},
                   {"ChargeFees", 0}}

        ' Decodes with code page 1252, allows quoted fields and splits on commas.
        Using CsvReader As New FileIO.TextFieldParser(filePath, Encoding.GetEncoding(1252))
            CsvReader.HasFieldsEnclosedInQuotes = True
            CsvReader.Delimiters = New String() {","}

            Try
                textLine = CsvReader.ReadFields()

                Dim csvHeader As String() = csvHead.Split(",")

                If textLine(0).Trim.Equals("Date") Then
                    ' Column indexes are keyed by header names with spaces removed, so rows need
                    ' the columns ID, Amount, Currency, Description, Status, ChargeGross and
                    ' ChargeFees. A repeated header makes ToDictionary throw, failing the whole
                    ' file.
                    csvHdr = textLine.ToDictionary(Function(hds) hds.Replace(" ", String.Empty), Function(hds) Array.IndexOf(textLine, hds))

                    While Not CsvReader.EndOfData

                        Try
                            textLine = CsvReader.ReadFields()

                            ' Rows whose first field is not a date in one of these patterns are
                            ' skipped without any error.
                            If DateTime.TryParseExact(textLine(0),
                                          {"M/dd/yyyy h:mm", "M/d/yyyy h:mm"}.Union(dateFormat).ToArray,
                                          Globalization.CultureInfo.InvariantCulture, DateTimeStyles.None, ddt) Then

                                FXRow = FXTable.NewRow
                                FXRow("Date") = ddt
                                FXRow("FITID") = textLine(csvHdr("ID"))
                                ' Each row yields an XFER row with Amount negated, a CREDIT row
                                ' with ChargeGross as it stands, and a FEE row with ChargeFees
                                ' negated when that is non-zero. For example, Amount 97, gross 100
                                ' and fees 3 give -97, 100 and -3, which net to 0.
                                FXRow("Amount") = Decimal.Parse(textLine(csvHdr("Amount"))) * (-1)
                                FXRow("Account") = actSim
                                FXRow("Currency") = textLine(csvHdr("Currency")).Trim.ToUpper
                                FXRow("TRNTYPE") = "XFER"
                                FXRow("Memo") = textLine(csvHdr("Description"))
                                FXRow("Reference") = textLine(csvHdr("Status"))
                                FXTable.Rows.Add(FXRow)

                                ' load associated fees
                                FXRow = FXTable.NewRow
                                FXRow("Date") = ddt
                                FXRow("FITID") = String.Format("{0}_gross", textLine(csvHdr("ID")))
                                FXRow("Amount") = Decimal.Parse(textLine(csvHdr("ChargeGross")))
                                FXRow("Account") = actSim
                                FXRow("Currency") = textLine(csvHdr("Currency")).Trim.ToUpper
                                FXRow("TRNTYPE") = "CREDIT"
                                FXRow("Memo") = String.Format("Gross receipts for transaction {0}", textLine(csvHdr("ID")))
                                FXRow("Reference") = textLine(csvHdr("Status"))
                                FXTable.Rows.Add(FXRow)

                                If Not Decimal.Parse(textLine(csvHdr("ChargeFees"))) = 0 Then
                                    FXRow = FXTable.NewRow
                                    FXRow("Date") = ddt
                                    FXRow("FITID") = String.Format("{0}_fee", textLine(csvHdr("ID")))
                                    FXRow("Amount") = Decimal.Parse(textLine(csvHdr("ChargeFees"))) * (-1)
                                    FXRow("Account") = actSim
                                    FXRow("Currency") = textLine(csvHdr("Currency")).Trim.ToUpper
                                    FXRow("TRNTYPE") = "FEE"
                                    FXRow("Memo") = String.Format("Fees for transaction {0}", textLine(csvHdr("ID")).Trim)
                                    FXRow("Reference") = textLine(csvHdr("Status"))
                                    FXTable.Rows.Add(FXRow)
                                End If
                            End If

                        Catch ex As Exception
                            ' A failure stops the rest of that row, but rows already added for it
                            ' stay in the table.
                            If errList.ContainsKey(ex.Message) Then
                                errList(ex.Message) += 1
                            Else
                                errList.Add(ex.Message, 1)
                            End If

                        End Try
                    End While
                Else
                    ' Any header field not in csvHead means no rows and no error. Column indexes
                    ' come from the file's own header line.
                    If textLine.Intersect(csvHeader).Count = textLine.Length Then
                        ' Indexes are found by exact header name, and absent columns are left out.
                        ' Rows need Date, FITID, Amount, Currency and Description, or every row
                        ' fails with a counted error.
                        csvHdr.Clear()
                        Dim cIn = New CultureInfo("en-US")
                        ' Receives each row's parsed fee.
                        Dim feeAmt As Double = 0

                        If textLine.Contains("Created (UTC)") Then
                            csvHdr.Add("Date", (From t In textLine Where t.Equals("Created (UTC)") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("Available On (UTC)") Then
                            csvHdr.Add("aDate", (From t In textLine Where t.Equals("Available On (UTC)") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("id") Then
                            csvHdr.Add("FITID", (From t In textLine Where t.Equals("id") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("Description") Then
                            csvHdr.Add("Description", (From t In textLine Where t.Equals("Description") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("Amount") Then
                            csvHdr.Add("Amount", (From t In textLine Where t.Equals("Amount") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("Currency") Then
                            csvHdr.Add("Currency", (From t In textLine Where t.Equals("Currency") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("Fee") Then
                            csvHdr.Add("Fee", (From t In textLine Where t.Equals("Fee") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("Type") Then
                            csvHdr.Add("Type", (From t In textLine Where t.Equals("Type") Select Array.IndexOf(textLine, t)).First)
                        End If
                        If textLine.Contains("customer_name (metadata)") Then
                            csvHdr.Add("Payee", (From t In textLine Where t.Equals("customer_name (metadata)") Select Array.IndexOf(textLine, t)).First)
                        End If

                        While Not CsvReader.EndOfData
                            Try
                                textLine = CsvReader.ReadFields()

                                ' Created (UTC) values must match year-first patterns with 24-hour
                                ' time, or one of the extra patterns.
                                If DateTime.TryParseExact(textLine(csvHdr("Date")).Trim,
                                            {"yyyy-M-d H:mm", "yyyy-M-dd H:mm"}.Union(dateFormat).ToArray,
                                            Globalization.CultureInfo.InvariantCulture, DateTimeStyles.None, ddt) Then

                                    FXRow = FXTable.NewRow
                                    FXRow("Date") = ddt
                                    FXRow("FITID") = textLine(csvHdr("FITID"))
                                    ' Parsed as en-US with NumberStyles.Any, keeping the sign. A
                                    ' positive amount becomes CREDIT, and zero or negative becomes
                                    ' DEBIT.
                                    FXRow("Amount") = Double.Parse(textLine(csvHdr("Amount")), Globalization.NumberStyles.Any, cIn)
                                    FXRow("Account") = actSim
                                    FXRow("Currency") = textLine(csvHdr("Currency")).Trim.ToUpper
                                    FXRow("TRNTYPE") = If(CDbl(FXRow("Amount")) > 0, "CREDIT", "DEBIT")
                                    FXRow("Memo") = textLine(csvHdr("Description"))
                                    FXRow("Payee") = If(csvHdr.ContainsKey("Payee"), textLine(csvHdr("Payee")), Nothing)
                                    FXTable.Rows.Add(FXRow)

                                    ' get fee
                                    If csvHdr.ContainsKey("Fee") AndAlso Double.TryParse(textLine(csvHdr("Fee")), Globalization.NumberStyles.Any, cIn, feeAmt) AndAlso Math.Abs(feeAmt) > 0 Then
                                        FXRow = FXTable.NewRow
                                        FXRow("Date") = ddt
                                        FXRow("FITID") = String.Format("{0}_FEE", textLine(csvHdr("FITID")))
                                        FXRow("Amount") = feeAmt * (-1)
                                        FXRow("Account") = actSim
                                        FXRow("Currency") = textLine(csvHdr("Currency")).Trim.ToUpper
                                        FXRow("TRNTYPE") = "FEE"
                                        FXRow("Memo") = String.Format("{0} Fee", textLine(csvHdr("Description")))
                                        ' Without a Payee column this becomes just ' Fee'.
                                        FXRow("Payee") = String.Format("{0} Fee", If(csvHdr.ContainsKey("Payee"), textLine(csvHdr("Payee")), Nothing))
                                        FXTable.Rows.Add(FXRow)
                                    End If
                                End If
                            Catch ex As Exception
                                If errList.ContainsKey(ex.Message) Then
                                    errList(ex.Message) += 1
                                Else
                                    errList.Add(ex.Message, 1)
                                End If
                            End Try
                        End While
                    End If
                End If
            Catch ex As Exception
                ' Failures outside row reading, such as an unreadable header, are counted the same
                ' way and end the load.
                If errList.ContainsKey(ex.Message) Then
                    errList(ex.Message) += 1
                Else
                    errList.Add(ex.Message, 1)
                End If
            End Try
        End Using
    End Sub

#End Region
End Class
