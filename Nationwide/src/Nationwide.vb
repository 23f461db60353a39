' Reads a bank statement exported as comma-separated text into caller-supplied DataTables:
' transactions, a single account row and payees collected from direct debits. LoadFile scans rows
' until it recognises one of several header layouts, which fixes the account type, account number
' and opening balance. It then chooses a map from logical field names to column indexes and turns
' every later row that starts with a date into a transaction row. Each transaction row gets a
' per-day FITID, a TRNTYPE guessed from its memo text, and a signed amount cleaned by
' StripOutCharType, while cXML filters the text fields. Per-row failures are counted by message
' and shown once at the end, and are also appended to a log file when debugging is requested.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Implements IBasicInterface. The two debug fields are instance state and are reset at the start
''' of every LoadFile call, so one instance should not load two files at once.
''' </summary>
Public Class Nationwide
    Implements IBasicInterface
    Private DebugFlag As Boolean = False
    ''' <summary>
    ''' Despite the name, this holds the full path of the log file, not of a folder.
    ''' </summary>
    Private DebugLogFolder As String
    ''' <summary>
    ''' Characters that cXML removes outright instead of escaping them.
    ''' </summary>
    Private Shared ReadOnly Entities As New List(Of String) From {
        """",
        "&",
        "'",
        "<",
        ">"
    }

    ''' <summary>
    ''' Expects the keys "table", "filePath", "currency", "accounts", "progress" and "payeeTable",
    ''' and optionally "debug". Both the transaction and account tables are emptied before parsing.
    ''' On failure it returns Nothing and leaves the reason in the progress label.
    ''' </summary>
    Public Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim mytable As DataTable = args.Item("table")
        Dim filePath As String = args.Item("filePath")
        Dim _Currency As String = args.Item("currency")
        Dim accounts As DataTable = args.Item("accounts")
        Dim progress As ToolStripStatusLabel = args.Item("progress")
        Dim dateHash As New Dictionary(Of Date, Integer)
        Dim payeeTable As DataTable = args.Item("payeeTable")
        mytable.Rows.Clear()
        accounts.Rows.Clear()
        Dim row() As String = Nothing
        Dim TxDate As Date = Nothing
        Dim ErrorCount As New Dictionary(Of String, Integer)
        ' Remains the account number when the only header found is the bare column-title row,
        ' which names no account.
        Dim accountnumber As String = "1234567890"
        Dim Payees As New List(Of String)
        Dim FITIDCounter As Integer
        ' This value marks "no balance known yet". The Balance column replaces it only while it
        ' still equals this mark, so a header balance always takes precedence. If neither a header
        ' nor a Balance column supplies a balance, the mark itself is written to the account row.
        Dim balancesnapshot As Decimal = -9999999999D

        If String.IsNullOrEmpty(filePath.Trim()) OrElse Not File.Exists(filePath.Trim()) Then
            progress.Text = $"ERROR: {If(String.IsNullOrEmpty(filePath.Trim()), "Empty file path provided.", $"File not found: {filePath}")}"
            Return Nothing
        End If

        Try
            ' Logging is switched on only when the value of "debug" is exactly "T".
            DebugFlag = (args.ContainsKey("debug") AndAlso CStr(args.Item("debug")).Equals("T"))
            ' The log file sits in a fixed subfolder of the machine-wide application data folder
            ' and is named after the runtime class name.
            Dim logDirectory As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "iCreateOFX Logs")
            If Not IO.Directory.Exists(logDirectory) Then IO.Directory.CreateDirectory(logDirectory)
            DebugLogFolder = IO.Path.Combine(logDirectory, $"{Me.GetType.Name}.txt")
        Catch ex As Exception
            ' A failure to prepare logging does not stop the load. It is reported only when a
            ' debugger is attached.
            If Debugger.IsAttached Then Console.WriteLine($"{Date.Now.ToLongDateString} - Error initiating debug logging - {ex.Message}")
        End Try

        Dim AcType As String = "CHECKING"
        Dim validFile As Boolean = False
        ' The file is decoded as Windows-1252, so "£" and similar characters read correctly.
        ' Quoted fields may contain commas.
        Using oCSV As New TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = New String() {","}}
            ' Once any header marks the file valid, the inner loop further down reads to the end
            ' of the file. In practice this outer loop therefore handles only the rows before the
            ' transactions start.
            While Not oCSV.EndOfData
                row = oCSV.ReadFields()
                If Not IsNothing(row(0)) AndAlso Not String.IsNullOrEmpty(row(0)) Then
                    Try
                        ' First header layout: account number taken from the second cell, with the
                        ' type chosen from the row text. The code then reads forward to the row
                        ' whose text before its first colon mentions "account balance". For
                        ' example, cells "Account balance:" and "£1,234.56" join to "Account
                        ' balance:£1,234.56", and the part after the colon becomes 1234.56.
                        If row(0).ToLower.Contains("account name") OrElse String.Join(String.Empty, row).StartsWith("FlexAccount") Then
                            accountnumber = row(1).Replace("""", String.Empty)
                            AcType = If(String.Join(vbTab, row).ToLower.Contains("credit card account"), "CREDITCARD", "CHECKING")
                            Do : row = oCSV.ReadFields()
                            Loop Until Not String.IsNullOrEmpty(String.Join(String.Empty, row).Trim) AndAlso
                            Split(String.Join(String.Empty, row), ":").First.ToLower.Contains("account balance")
                            balancesnapshot = StripOutCharType(String.Join(String.Empty, row).Split(":")(1))
                            validFile = True
                        End If
                    Catch ex As Exception
                        If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{Date.Now.ToLongDateString} - Parsing header 1 - {ex.Message} => {ex.StackTrace}{vbNewLine}")
                    End Try

                    Try
                        ' Second header layout: an eight-cell credit-card row whose seventh cell
                        ' is "Account Balance". Rows with fewer than seven cells throw on row(6)
                        ' before the count is checked. That exception is caught, so such rows only
                        ' produce a debug log entry.
                        If row(6).ToString = "Account Balance" AndAlso row.Count = 8 Then
                            AcType = "CREDITCARD"
                            accountnumber = "*****9999"
                            balancesnapshot = StripOutCharType(row.Last)
                            validFile = True
                        End If
                    Catch ex As Exception
                        If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{Date.Now.ToLongDateString} - Parsing header 2 - {ex.Message} => {ex.StackTrace}{vbNewLine}")
                    End Try

                    Try
                        ' Third header layout, "Full Statement". The rows that follow are scanned,
                        ' and one whose label before the colon is exactly "Account" gives a
                        ' savings account and takes its number from after the last colon. The row
                        ' labelled "Account Balance" ends the scan and supplies the balance from
                        ' its last colon segment.
                        If String.Join(String.Empty, row).Trim(" ") = "Full Statement" Then
                            Do : row = oCSV.ReadFields()
                                If Not String.IsNullOrEmpty(String.Join(String.Empty, row).Trim) AndAlso
                                   String.Join(String.Empty, row).Split(":").First.Contains("Account") Then
                                    Select Case String.Join(String.Empty, row).Split(":")(0).ToString.Trim.Replace("""", String.Empty)
                                        Case "Account"
                                            AcType = "SAVINGS"
                                            accountnumber = String.Join(String.Empty, row).Split(":").Last
                                        Case "Account Balance"
                                            Exit Do
                                    End Select
                                End If
                            Loop
                            balancesnapshot = StripOutCharType(String.Join(String.Empty, row).Split(":").Last)
                            validFile = True
                        End If
                    Catch ex As Exception
                        If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{Date.Now.ToLongDateString} - Parsing header 3 - {ex.Message} => {ex.StackTrace}{vbNewLine}")
                    End Try

                    ' A row holding all six column titles marks the file valid even without an
                    ' account header. Intersect is set-based, so neither column order nor repeated
                    ' cells affect the count.
                    If (row.Intersect({"Date", "Transaction type", "Description", "Paid out", "Paid in", "Balance"}).Count = 6) Then validFile = True

                    If validFile Then
                        ' Only the last 22 characters are kept; for example, a 30-character number
                        ' keeps characters 9 to 30.
                        If accountnumber.Length > 0 AndAlso accountnumber.Length > 22 Then accountnumber = accountnumber.Substring(accountnumber.Length - 22)
                        ' Every new transaction row inherits this account value. A masked number
                        ' keeps only the part from its first "*", so "Card ****1234" becomes
                        ' "****1234".
                        mytable.Columns.Item("Account").DefaultValue = If(accountnumber.Contains("***"), accountnumber.Substring(accountnumber.IndexOf("*")), accountnumber)
                        ' Maps logical fields to column indexes. Fields are handled in the order
                        ' they were added, so MEMO is always processed before the amount columns
                        ' and has already set tx_Type when TRNTYPE is chosen.
                        Dim tableDefinition As Dictionary(Of String, Integer) = Nothing
                        Select Case AcType
                            Case "CHECKING"
                                Dim txTitles As String() = {"Date", "Transactions", "Location", "Paid out", "Paid in"}
                                Dim txTitles2 As String() = {"Date", "Transaction type", "Description", "Paid out", "Paid in", "Balance"}
                                Dim txTitles3 As String() = {"Date", "Transactions", "Debits", "Credits", "Balance"}
                                ' The current row is already the column-title row, so the map is
                                ' chosen from its titles and transactions start on the next row.
                                If (row(0).Trim = "Date") Then
                                    If row.Intersect(txTitles2).Count = 6 OrElse
                                       row.Intersect(txTitles3).Count = 5 Then
                                        AcType = "CHECKING"
                                        ' The six-title layout also maps Balance and a separate
                                        ' Details column. The five-title debit/credit layout uses
                                        ' a four-entry map whose second column feeds MEMO.
                                        tableDefinition = If(row.Intersect(txTitles2).Count <> 6,
                                            New Dictionary(Of String, Integer) From {
                                                {"Date", 0},
                                                {"MEMO", 1},
                                                {"Amount (Debit)", 2},
                                                {"Amount (Credit)", 3}
                                            },
                                            New Dictionary(Of String, Integer) From {
                                                {"Date", 0},
                                                {"MEMO", 1},
                                                {"Details", 2},
                                                {"Amount (Debit)", 3},
                                                {"Amount (Credit)", 4},
                                                {"Balance", 5}
                                            })

                                    ElseIf row.Intersect(txTitles).Count = 5 Then
                                        ' "Transactions, Location" layout: the Transactions text
                                        ' goes to MEMO, Location becomes Details (Payee), "Paid
                                        ' out" is the debit and "Paid in" the credit.
                                        AcType = "CREDITCARD"
                                        tableDefinition = New Dictionary(Of String, Integer) From {
                                            {"Date", 0},
                                            {"Details", 2},
                                            {"MEMO", 1},
                                            {"Amount (Credit)", 4},
                                            {"Amount (Debit)", 3}
                                            }
                                    Else
                                        ' Unrecognised titles fall back to treating column 1 as
                                        ' Details. MEMO is then filled from Details and tx_Type
                                        ' stays empty.
                                        tableDefinition = New Dictionary(Of String, Integer) From {
                                            {"Date", 0},
                                            {"Details", 1},
                                            {"Amount (Debit)", 2},
                                            {"Amount (Credit)", 3}
                                        }
                                    End If
                                    ' Leaves the Select with the title row consumed, so the
                                    ' transaction loop begins with the first data row.
                                    Exit Select
                                Else
                                    ' A header block came first, so rows are skipped until the
                                    ' column-title row whose first cell (quotes removed) is
                                    ' "Date". If none exists, the file is exhausted and no
                                    ' transactions are read.
                                    While Not oCSV.EndOfData
                                        Dim rowCells() As String = oCSV.ReadFields
                                        If (rowCells(0).ToString.Trim.Replace("""", String.Empty) = "Date") Then
                                            If rowCells.Intersect(txTitles).Count = 5 Then
                                                AcType = "CREDITCARD"
                                                ' The same credit-card titles as above, but here
                                                ' column 1 is Details and column 2 is MEMO.
                                                tableDefinition = New Dictionary(Of String, Integer) From {
                                                    {"Date", 0},
                                                    {"Details", 1},
                                                    {"MEMO", 2},
                                                    {"Amount (Credit)", 4},
                                                    {"Amount (Debit)", 3}
                                                }
                                            ElseIf rowCells.Intersect(txTitles2).Count = 6 OrElse
                                                   rowCells.Intersect(txTitles3).Count = 5 Then
                                                ' Chooses the five-entry map with Details when all
                                                ' six titles are present, otherwise the four-entry
                                                ' debit/credit map. Neither variant maps Balance.
                                                tableDefinition = If((rowCells.Intersect(txTitles2).Count <> 6),
                    New Dictionary(Of String, Integer) From {
                        {"Date", 0},
                        {"MEMO", 1},
                        {"Amount (Debit)", 2},
                        {"Amount (Credit)", 3}
                    },
                    New Dictionary(Of String, Integer) From {
                        {"Date", 0},
                        {"MEMO", 1},
                        {"Details", 2},
                        {"Amount (Debit)", 3},
                        {"Amount (Credit)", 4}
                    })
                                            Else
                                                tableDefinition = New Dictionary(Of String, Integer) From {
                                                    {"Date", 0},
                                                    {"Details", 1},
                                                    {"Amount (Debit)", 2},
                                                    {"Amount (Credit)", 3}
                                                }
                                            End If
                                            Exit While
                                        End If
                                    End While
                                End If
                            ' Savings statements list the credit column before the debit column.
                            ' With no MEMO entry, the memo comes from Details and TRNTYPE stays
                            ' plain CREDIT or DEBIT.
                            Case "SAVINGS"
                                tableDefinition = New Dictionary(Of String, Integer) From {
                                    {"Date", 0},
                                    {"Details", 1},
                                    {"Amount (Credit)", 2},
                                    {"Amount (Debit)", 3}
                                }
                            ' Used when a credit-card header was found. No title row is searched
                            ' for, because the date test below skips non-transaction rows anyway.
                            Case "CREDITCARD"
                                tableDefinition = New Dictionary(Of String, Integer) From {
                                    {"Date", 0},
                                    {"Details", 1},
                                    {"MEMO", 2},
                                    {"Amount (Credit)", 4},
                                    {"Amount (Debit)", 3}
                                }
                        End Select
                        Dim txCount As Integer = 1
                        Dim PaymentType As String = Nothing
                        ' Counts transactions per day, keyed by the yyyyMMdd date as an integer,
                        ' so that each row gets a unique FITID.
                        Dim dateHashfail As New Dictionary(Of Integer, Integer)
                        While Not oCSV.EndOfData
                            Dim oRecord As DataRow
                            Dim tx_Type As String = String.Empty
                            row = oCSV.ReadFields
                            ' Title, blank and footer rows are dropped because their first cell is
                            ' not a date. Every map puts Date at index 0.
                            If row(0) = "" OrElse Not IsDate(row(0)) Then Continue While
                            oRecord = mytable.NewRow
                            For Each kvp In tableDefinition
                                ' Each field is guarded on its own, so a bad cell loses only that
                                ' field and the rest of the row is still filled.
                                Try
                                    Select Case kvp.Key.ToString
                                        Case "Date"
                                            ' FITID is the date as yyyyMMdd followed by that day's
                                            ' running count padded to three digits. For example,
                                            ' the third row on a given day ends in "003".
                                            Dim datekey As String = Format(CDate(row(kvp.Value)), "yyyyMMdd")
                                            oRecord.Item("Date") = CDate(row(kvp.Value))
                                            Dim currentDateList As Integer = 0
                                            If dateHashfail.ContainsKey(CInt(datekey)) Then
                                                dateHashfail.TryGetValue(CInt(datekey), currentDateList)
                                                dateHashfail.Item(CInt(datekey)) = currentDateList + 1
                                                oRecord.Item("FITID") = Format(CDate(row(kvp.Value)), "yyyyMMdd") & (currentDateList + 1).ToString("D3")
                                            Else
                                                dateHashfail.Add(CInt(datekey), 1)
                                                oRecord.Item("FITID") = Format(CDate(row(kvp.Value)), "yyyyMMdd") & (1).ToString("D3")
                                            End If

                                        Case "Details"
                                            oRecord.Item("Payee") = cXML(row(kvp.Value))
                                            ' Details seeds MEMO only while it is empty. For maps
                                            ' where MEMO comes later, the MEMO column overwrites
                                            ' it whenever it is not blank.
                                            If String.IsNullOrEmpty(oRecord.Item("MEMO").ToString.Trim) Then oRecord.Item("MEMO") = cXML(row(kvp.Value).ToString.Trim)
                                        Case "MEMO"
                                            ' A blank memo column keeps the Details-derived memo
                                            ' and leaves tx_Type empty.
                                            If (String.IsNullOrEmpty(row(kvp.Value).ToString.Trim)) Then Continue For
                                            oRecord.Item("MEMO") = cXML(row(kvp.Value).ToString.Trim)
                                            ' The first matching case wins, so order matters.
                                            ' "visa cash" must be tested before "visa" so that
                                            ' cash withdrawals become ATM rather than POS. Most
                                            ' tests lower-case the text, but "Payment to", "Cheque
                                            ' deposit", "fee" and the two Non-UK fee names are
                                            ' compared case-sensitively.
                                            Select Case True
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("transfer")
                                                    tx_Type = "XFER"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("direct debit")
                                                    tx_Type = "DIRECTDEBIT"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("bank credit")
                                                    tx_Type = "DIRECTDEP"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("interest")
                                                    tx_Type = "INT"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("cash machine wdl")
                                                    tx_Type = "ATM"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("visa cash")
                                                    tx_Type = "ATM"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("visa")
                                                    tx_Type = "POS"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("standing order")
                                                    tx_Type = "REPEATPMT"
                                                Case {"Non-UK commission fee", "Non-UK cash wdl fee"}.Contains(row(kvp.Value).ToString.Trim)
                                                    tx_Type = "FEE"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).Equals("cheque")
                                                    tx_Type = "CHECK"
                                                Case row(kvp.Value).ToString.Trim.StartsWith("Payment to")
                                                    tx_Type = "PAYMENT"
                                                Case row(kvp.Value).ToString.Trim.StartsWith("Cheque deposit")
                                                    tx_Type = "DEP"
                                                Case row(kvp.Value).ToString.Trim.Contains("fee")
                                                    tx_Type = "FEE"
                                                Case cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("atm deposit") OrElse cXML(row(kvp.Value).ToString.ToLower.Trim).StartsWith("atm withdrawal")
                                                    tx_Type = "ATM"
                                            End Select
                                            ' Applies only to the four-entry maps. Their combined
                                            ' memo text is split into words, and the words after
                                            ' the first two become the Payee (direct debit) or
                                            ' Reference (direct deposit). For example, "Direct
                                            ' debit GAS SUPPLIER" gives "GAS SUPPLIER". IndexOf
                                            ' finds the first occurrence, so a later word equal to
                                            ' one of the first two is dropped too.
                                            If tableDefinition.Count = 4 Then
                                                If tx_Type = "DIRECTDEBIT" OrElse tx_Type = "DIRECTDEP" Then
                                                    oRecord.Item(If(tx_Type.Equals("DIRECTDEP"), "Reference", "Payee")) =
                                                             String.Join(" ",
                                                                    (CStr(oRecord.Item("MEMO")).Split(" ").Where(Function(x) Array.IndexOf(CStr(oRecord.Item("MEMO")).Split(" "), x) > 1) _
                                                                   ).Select(Function(x) x).ToArray)
                                                    ' Skips the cheque test below for direct debits and
                                                    ' deposits.
                                                    Continue For
                                                End If
                                                ' A memo starting with "cheque" whose last word is
                                                ' numeric once dots are removed becomes CHECK with
                                                ' that number as Reference. For example, "Cheque
                                                ' 000123." gives "000123".
                                                If CType(oRecord("Memo"), String).ToLower.StartsWith("cheque") AndAlso
                                                   IsNumeric(CType(oRecord("Memo"), String).Split(" ").Last.Replace(".", Nothing)) Then
                                                    tx_Type = "CHECK"
                                                    oRecord.Item("Reference") = CType(oRecord("Memo"), String).Split(" ").Last.Replace(".", Nothing)
                                                End If
                                            End If
                                        ' StripOutCharType returns Nothing for a cell with no
                                        ' digits, which VB's "=" treats as equal to "", so such
                                        ' empty credits are skipped. The number is reformatted to
                                        ' two decimals without digit grouping: "1,234.5" becomes
                                        ' "1234.50". Parse failures are ignored silently and leave
                                        ' Amount empty.
                                        Case "Amount (Credit)"
                                            Try
                                                Dim sValue As String = StripOutCharType(row(kvp.Value))
                                                If sValue = "" Then Continue For
                                                oRecord.Item("TRNTYPE") = If(String.IsNullOrEmpty(tx_Type), "CREDIT", tx_Type)
                                                sValue = FormatNumber(Decimal.Parse(sValue), 2, TriState.False, TriState.False, TriState.False) ' replace th parenthesis with minus
                                                oRecord.Item("Amount") = sValue
                                            Catch ex As Exception
                                            End Try
                                        ' Same cleaning as credits, with the result negated by a
                                        ' leading "-", so "12.3" becomes "-12.30". If a row has
                                        ' both a debit and a credit, the field later in the map
                                        ' sets the final Amount and TRNTYPE.
                                        Case "Amount (Debit)"
                                            Try
                                                Dim stringValue As String = StripOutCharType(row(kvp.Value))
                                                If stringValue = "" Then Continue For
                                                oRecord.Item("TRNTYPE") = If(String.IsNullOrEmpty(tx_Type), "DEBIT", tx_Type)
                                                stringValue = FormatNumber(Decimal.Parse(stringValue), 2, TriState.False, TriState.False, TriState.False) ' replace th parenthesis with minus
                                                oRecord.Item("Amount") = "-" & stringValue
                                            Catch ex As Exception
                                            End Try
                                        ' Only the first transaction row with a Balance can set
                                        ' the account balance, and only when no header provided
                                        ' one.
                                        Case "Balance"
                                            Try
                                                If balancesnapshot = -9999999999D Then balancesnapshot = CDec(FormatNumber(Decimal.Parse(StripOutCharType(row(kvp.Value))), 2, TriState.False, TriState.False, TriState.False))
                                            Catch ex As Exception
                                            End Try
                                    End Select
                                Catch ex As Exception
                                    If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{Date.Now.ToLongDateString} - Parsing transactions - {ex.Message} => {ex.StackTrace}{vbNewLine}")
                                End Try
                            Next
                            txCount += 1
                            Try
                                ' The row is added before post-processing, so a failure below
                                ' still keeps the transaction. A row with no amount is set to 0
                                ' and DEBIT; both assignments are covered by the single-line If.
                                mytable.Rows.Add(oRecord)
                                If IsDBNull(oRecord.Item("Amount")) Then oRecord.Item("Amount") = 0.0 : oRecord.Item("TRNTYPE") = "DEBIT"
                                Select Case tx_Type
                                    Case "CHECK"
                                        ' A cheque whose number was not parsed from the memo uses
                                        ' the payee text as its Reference.
                                        If Not IsDBNull(oRecord.Item("Reference")) Then Exit Select
                                        oRecord.Item("Reference") = oRecord.Item("Payee")
                                    Case "POS"
                                        ' For card payments, Memo and Payee are swapped. When the
                                        ' new payee text exceeds 32 characters, it is reduced to
                                        ' the words that also appear in the new memo.
                                        PaymentType = If(IsDBNull(oRecord.Item("Memo")), Nothing, CStr(oRecord.Item("Memo")))
                                        oRecord.Item("Memo") = oRecord.Item("Payee")
                                        oRecord.Item("Payee") = PaymentType
                                        If PaymentType.Length > 32 AndAlso Not IsDBNull(oRecord.Item("Memo")) Then
                                            oRecord.Item("Payee") = String.Join(" ", (PaymentType.Split(" ").Where(Function(x) CStr(oRecord.Item("Memo")).Split(" ").Contains(x))).Select(Function(x) x).ToArray)
                                        End If
                                    Case "DIRECTDEBIT"
                                        ' Each distinct direct-debit payee is collected once for
                                        ' the payee table.
                                        If Not IsDBNull(oRecord.Item("Payee")) AndAlso Not Payees.Contains(CStr(oRecord.Item("Payee"))) Then Payees.Add(CStr(oRecord.Item("Payee")))
                                    Case "DIRECTDEP"
                                        oRecord.Item("Payee") = If(IsDBNull(oRecord.Item("Payee")), Nothing, CStr(oRecord.Item("Payee")).Replace("Bank credit", String.Empty).Trim)
                                End Select
                            Catch ex As Exception
                                ' Errors are grouped by message text, so the final summary shows
                                ' each distinct message with a count.
                                If ErrorCount.ContainsKey(ex.Message) Then
                                    ErrorCount.Item(ex.Message) += 1
                                Else
                                    ErrorCount.Add(ex.Message, 1)
                                End If
                                If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{Date.Now.ToLongDateString} - Adding tx to table and setting TRNTYPE - {ex.Message} => {ex.StackTrace}{vbNewLine}")
                            End Try
                        End While
                    End If
                End If
            End While
        End Using

        ' Any row added, even one with a zero amount, counts as a transaction here.
        If mytable.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If
        ''ENTER ACCOUNTS HERE

        Try
            Dim myRow As DataRow = accounts.NewRow
            If accountnumber.Contains("***") Then accountnumber = accountnumber.Substring(accountnumber.IndexOf("*"))
            ' The ItemArray must match the accounts table's column count and order. The account
            ' number fills both of the first two columns, and the balance is stored as text.
            myRow.ItemArray = {accountnumber, accountnumber, "Current / Checking", _Currency, CStr(balancesnapshot), 1}
            accounts.Rows.Add(myRow)
        Catch ex As Exception
            If ErrorCount.ContainsKey(ex.Message) Then
                ErrorCount.Item(ex.Message) += 1
            Else
                ErrorCount.Add(ex.Message, 1)
            End If
            If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{Date.Now.ToLongDateString} - Adding account to accounts table - {ex.Message} => {ex.StackTrace}{vbNewLine}")
        End Try

        If Payees.Count > 0 Then
            ' Matches up to 32 leading characters. Whitespace runs are collapsed first, so a
            ' 40-character name keeps its first 32 characters, then trimmed.
            Dim payeeRegex As Regex = New Regex(".{0,32}")
            For Each n In Payees
                Try
                    If String.IsNullOrEmpty(n) Then Continue For
                    Dim payeeName As String = payeeRegex.Match(Regex.Replace(n.Trim(), "\s+", " ")).Value.Trim
                    ' A payee already present by exact NAME in the payee table is not added again.
                    If Not (From i In payeeTable.Rows.Cast(Of Object)() Select CStr(CType(i, DataRow)("NAME"))).ToList.Contains(payeeName) Then
                        Dim p As DataRow = payeeTable.NewRow
                        p("NAME") = payeeName
                        payeeTable.Rows.Add(p)
                    End If
                Catch ex As Exception
                    If ErrorCount.ContainsKey(ex.Message) Then
                        ErrorCount.Item(ex.Message) += 1
                    Else
                        ErrorCount.Add(ex.Message, 1)
                    End If
                    If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{Date.Now.ToLongDateString} - Processing payees - {ex.Message} => {ex.StackTrace}{vbNewLine}")
                End Try
            Next
        End If

        ' Only the default view is sorted, by date and then FITID. The rows themselves stay in
        ' file order.
        mytable.DefaultView.Sort = "Date, FITID ASC"
        progress.Text = "Ready ..."

        If ErrorCount.Count > 0 Then
            Dim sBuilder As New StringBuilder
            ' Each line reads as the message followed by its count in brackets, for example "Input
            ' string was not in a correct format. (3)".
            Array.ForEach(ErrorCount.Keys.ToArray, Sub(x) sBuilder.Append(x & " (" & ErrorCount.Item(x) & ")" & vbNewLine))
            MessageBox.Show(sBuilder.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            sBuilder.Length = 0
        End If

        ' Reads column index 1 of each row as the transaction date. The sorted list gives the
        ' earliest and latest dates for the result.
        Dim daterange As List(Of Date) = (From ro In mytable.Rows.Cast(Of Object)() Select ds = CDate(CType(ro, DataRow)(1)) Order By ds).ToList
        ' The account type and account number returned here are fixed values, not the ones found
        ' in the file.
        Return New Dictionary(Of String, Object) From {
            {"startDate", daterange.First},
            {"endDate", daterange.Last},
            {"acType", "CR"},
            {"multiCurrency", False},
            {"accountNumber", Nothing}
        }
    End Function

    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' The Tag carries the caller's "version" value. The size is fixed because AutoSize is off.
        Return New ToolStripButton() With {.Text = "Nationwide BS (UK)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args.Item("version")), .Size = New Drawing.Size(140, 35), .AutoSize = False, .ForeColor = Drawing.Color.Transparent, .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Keeps digits and any character in AllowedChar, but NeverAllow is checked first and wins. The
    ''' default NeverAllow includes the comma, so commas are removed even though AllowedChar lists
    ''' them: "£1,234.56" becomes "1234.56" and "-5.00" stays "-5.00".
    ''' </summary>
    Private Function StripOutCharType(ByVal CheckStr As String, Optional KillNumbers As Boolean = False, Optional AllowedChar As String = ",,.,-", Optional NeverAllow As String = "$,£") As String
        Dim x As Long
        Dim eachchar As String
        Dim intasc As Long

        Dim myStr As String = Nothing
        ' Mid is 1-based, so the loop runs from 1 to the length. An empty input skips the loop
        ' entirely.
        For x = 1 To Len(CheckStr)
            eachchar = Mid(CheckStr, CInt(x), 1)
            intasc = Asc(eachchar)
            If InStr(1, NeverAllow, eachchar, CompareMethod.Text) <= 0 Then
                If InStr(1, AllowedChar, eachchar, CompareMethod.Text) > 0 Then
                    myStr = myStr & eachchar
                ElseIf intasc >= 48 And intasc <= 57 Then
                    myStr = myStr & eachchar
                End If
            End If
        Next

        ' Returns Nothing rather than "" when no character is kept.
        StripOutCharType = myStr
    End Function

    ''' <summary>
    ''' Filters text rather than escaping it. Characters in Entities are removed, then only those
    ''' inside the XML 1.0 character range that are also punctuation, numbers, whitespace or letters
    ''' survive. For example, "A&amp;B + C" becomes "AB  C", since "+" is a math symbol.
    ''' </summary>
    Public Function cXML(Content As String) As String
        Dim result As New StringBuilder

        ' Only a truly empty string returns early. Whitespace-only input goes through the loop and
        ' comes back as whitespace.
        If Content.Trim Is Nothing OrElse CBool(Content = String.Empty) Then
            Return String.Empty
        End If
        For Each c As Char In Content
            If Not Entities.Contains(c) Then
                ' Tab, line feed, carriage return and the two BMP ranges of XML 1.0 are allowed.
                ' Each half of a surrogate pair falls outside these ranges, so characters beyond
                ' the BMP are removed.
                If (c = vbTab OrElse c = vbLf OrElse c = vbCr OrElse
          (c >= ChrW(32) AndAlso c <= ChrW(55295)) OrElse
          (c >= ChrW(57344) AndAlso c <= ChrW(65533)) OrElse
          (AscW(c) >= 65536 AndAlso AscW(c) <= 1114111)) Then
                    ' Symbol categories such as currency and math signs fail all four tests and
                    ' are removed, so "£" and "$" never reach the output.
                    If Char.IsPunctuation(c) OrElse Char.IsNumber(c) OrElse
                        Char.IsWhiteSpace(c) OrElse Char.IsLetterOrDigit(c) Then
                        result.Append(c)
                    End If
                End If
            End If
        Next
        Return result.ToString
    End Function

End Class
