' Turns a delimited bank export into transaction rows, then into per-account balance rows and new
' payee rows in tables the caller passes in. LoadFile first has DetectDelimiter pick the
' separator, then parses each line into a transaction and, when present, a linked fee row; a
' per-day counter gives each row its FITID. After parsing it sums amounts for each account and
' currency pair, taking rates from the stored JSON setting only when several currencies appear.
' Errors are counted by message and shown together at the end. GetButton supplies the toolbar
' entry that represents this importer.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class FairFX
    Implements IBasicInterface

    ''' <summary>
    ''' Reads its inputs from fixed keys in args, so a missing key throws before parsing starts;
    ''' returns Nothing when no transaction could be parsed, otherwise the date range and currency
    ''' summary.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim OFXTable As DataTable = DirectCast(args("table"), DataTable)
        Dim filePath As String = CStr(args("filePath"))
        Dim PriCurrency As String = CStr(args("currency"))
        Dim AccountTable As DataTable = DirectCast(args("accounts"), DataTable)
        Dim DefAccount As String = CStr(args("defAccount"))
        Dim ProgLabel As ToolStripStatusLabel = DirectCast(args("progress"), ToolStripStatusLabel)
        ' Counts rows per calendar day so FITIDs are unique within a day; it starts empty on every
        ' call.
        Dim TransCounter As New Dictionary(Of DateTime, Integer)
        Dim PayeeTable As DataTable = DirectCast(args("payeeTable"), DataTable)
        Dim balances As Dictionary(Of String, Double) = DirectCast(args("balances"), Dictionary(Of String, Double))
        Dim ReturnDictionary As Dictionary(Of String, Object)
        ' Maps each exception message to how often it occurred, so a fault repeated on many lines
        ' shows as one line with a count.
        Dim errors As New Dictionary(Of String, Integer)
        Dim row As DataRow

        ' Transactions and accounts are replaced on each load, while the payee table keeps its
        ' rows and only grows.
        OFXTable.Rows.Clear()
        AccountTable.Rows.Clear()

        Dim dataArr As String()
        Dim transRow As DataRow = Nothing

        Dim tstamp As DateTime = Nothing

        Dim newPayees As New List(Of String)

        '==============
        ' Parsing data
        '==============
        Dim Total As Decimal = -9999999999D
        Dim lastDate As DateTime = Nothing

        Dim clscomma As New Regex(".{0,32}")
        ' Keeps at most the first 22 characters of the account name; a 30-character name is cut to
        ' 22 and then trimmed.
        Dim clscoma As New Regex(".{0,22}")

        ' en-GB reads dates day-first and amounts with a dot decimal separator; the current
        ' culture is tried as a fallback for dates only.
        Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")

        Using fileReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.UTF8)
            fileReader.HasFieldsEnclosedInQuotes = True
            ' DetectDelimiter reads the whole file once before this parser reads it again.
            fileReader.Delimiters = {DetectDelimiter(filePath)}
            While Not fileReader.EndOfData
                Try
                    ' read a data fields into a string[] array
                    dataArr = fileReader.ReadFields()

                    ' Lines whose fourth field is not a date in either culture are skipped without
                    ' error, which drops the header line; a line with fewer than 14 fields throws
                    ' and is counted by the outer handler.
                    If DateTime.TryParse(dataArr(3).Trim, culture, DateTimeStyles.None, tstamp) OrElse
                        DateTime.TryParse(dataArr(3).Trim, CultureInfo.CurrentCulture, DateTimeStyles.None, tstamp) Then
                        ' A failure here, such as an unparsable amount, is counted and the loop
                        ' goes on; the day counter has already moved, so that number is skipped
                        ' for the day.
                        Try
                            ' The counter is keyed by the day. The third row on one day gets
                            ' FITID, the yyyyMMdd date and 003.
                            If TransCounter.ContainsKey(tstamp.Date) Then
                                TransCounter(tstamp.Date) += 1
                            Else
                                TransCounter.Add(tstamp.Date, 1)
                            End If

                            transRow = OFXTable.NewRow
                            transRow("Date") = tstamp
                            transRow("FITID") = "FITID" & Format(tstamp, "yyyyMMdd") & TransCounter(tstamp.Date).ToString("D3")
                            ' Column 11 holds the amount, read in en-GB and negated when column 9
                            ' is blank. For example, "12.50" with column 9 empty becomes -12.50.
                            transRow("Amount") = Decimal.Parse(dataArr(11).Trim, culture) * If(String.IsNullOrEmpty(dataArr(9).Trim()), -1, 1)
                            ' The type depends only on whether column 10 is blank, separately from
                            ' the sign rule above.
                            transRow("TRNTYPE") = If(String.IsNullOrEmpty(dataArr(10).Trim()), "CREDIT", "DEBIT")
                            transRow("Currency") = dataArr(8).Trim()
                            ' Whitespace runs collapse to single spaces before truncation, so the
                            ' same account written with different spacing groups as one.
                            transRow("Account") = clscoma.Match(Regex.Replace(dataArr(2).Trim, "\s+", " ")).Value.Trim
                            transRow("Memo") = dataArr(4).Trim

                            ' Payee stays DBNull when column 13 is empty; the empty name still
                            ' goes into newPayees and is skipped later.
                            If Not String.IsNullOrEmpty(dataArr(13).Trim) Then transRow("Payee") = dataArr(13).Trim
                            OFXTable.Rows.Add(transRow)
                            newPayees.Add(dataArr(13).Trim)
                            ' A non-empty column 12 adds a separate FEE row using the same sign
                            ' rule; it reuses the main row's counter with a _FEE suffix and
                            ' records the main FITID in Reference. If the fee fails to parse, the
                            ' main row has already been added and stays.
                            If Not String.IsNullOrEmpty(dataArr(12).Trim) Then
                                transRow = OFXTable.NewRow
                                transRow("Date") = tstamp
                                transRow("FITID") = String.Format("FITID{0}_FEE", Format(tstamp, "yyyyMMdd") & TransCounter(tstamp.Date).ToString("D3"))
                                transRow("Amount") = Decimal.Parse(dataArr(12).Trim, culture) * If(String.IsNullOrEmpty(dataArr(9).Trim()), -1, 1)
                                transRow("TRNTYPE") = "FEE"
                                transRow("Currency") = dataArr(8).Trim()
                                transRow("Account") = clscoma.Match(Regex.Replace(dataArr(2).Trim, "\s+", " ")).Value.Trim
                                transRow("Memo") = String.Format("Fees - {0}", dataArr(4).Trim)
                                transRow("Reference") = String.Format("FITID{0}", Format(tstamp, "yyyyMMdd") & TransCounter(tstamp.Date).ToString("D3"))
                                OFXTable.Rows.Add(transRow)
                            End If
                        Catch ex As Exception
                            If errors.ContainsKey(ex.Message) Then
                                errors(ex.Message) += 1
                            Else
                                errors.Add(ex.Message, 1)
                            End If
                        End Try
                    End If

                Catch ex As Exception
                    If errors.ContainsKey(ex.Message) Then
                        errors(ex.Message) += 1
                    Else
                        errors.Add(ex.Message, 1)
                    End If
                End Try
            End While
        End Using

        ' In this case the counted errors are not shown.
        If OFXTable.Rows.Count = 0 Then
            ProgLabel.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        Dim currencyArr As List(Of String) = OFXTable.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("Currency")) _
                                  ).Distinct.ToList
        Dim conversionRates As New Dictionary(Of String, Dictionary(Of String, Object)) 'Currency, conversion rate.
        ' Rates are loaded only when the file holds more than one currency; the setting holds JSON
        ' mapping a base currency to a map from other currencies to rates.
        If currencyArr.Count > 1 Then
            Dim ser As New DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of String, Object))))
            If Not String.IsNullOrEmpty(My.Settings.fxjson) Then
                ' The setting string is written into a memory stream and rewound so the serializer
                ' reads from the start.
                Using stream As New MemoryStream()
                    Using writer As New StreamWriter(stream)
                        Try
                            writer.Write(My.Settings.fxjson)
                            writer.Flush()
                            stream.Position = 0
                            conversionRates = DirectCast(ser.ReadObject(stream), Dictionary(Of String, Dictionary(Of String, Object)))
                        Catch ex As Exception
                            conversionRates = New Dictionary(Of String, Dictionary(Of String, Object))
                            My.Application.Log.WriteException(ex, TraceEventType.Error, "Exception initialising settings: FX Dictionary.")
                        End Try
                    End Using
                End Using
            End If
        End If
        ' With a single currency in the file, that currency replaces the primary currency passed
        ' in.
        If currencyArr.Count = 1 Then PriCurrency = currencyArr(0)

        Dim accountArr As String() = OFXTable.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("Account")) _
                                  ).Distinct.ToArray

        'At this stage we don't know whether this account allows multiple currencies in the file. Assume that it does.
        Try
            ' Adds one account row per distinct account and currency pair, so an account with two
            ' currencies yields two rows.
            For Each acc In accountArr
                Dim stCurrArr As String() = OFXTable.Rows.Cast(Of DataRow).Where(Function(x) x("Account").Equals(acc)).
                    Select(Function(x) CStr(x("Currency"))).Distinct.ToArray

                For Each currency In stCurrArr
                    ' Sums signed amounts, fee rows included; for example -12.50 and 100.00 give
                    ' 87.50.
                    Total = (From r As DataRow In OFXTable.Rows Where r("Account").Equals(acc) AndAlso r("Currency").Equals(currency) _
                                           Select CDec(r("Amount"))).Sum
                    'In this sum we want to exclude only the amounts taken in a different currency.
                    Dim vRow As DataRow = AccountTable.NewRow
                    ' Item order must match the account table's columns: account twice, type,
                    ' currency, balance, rate. The rate is 1 for the primary currency or
                    ' when no stored rate exists.
                    vRow.ItemArray = {acc,
                                      acc,
                                    "Current / Checking", 'TYPE
                                    currency,
                                    Total,
                        If(currency.Equals(PriCurrency) OrElse Not conversionRates.ContainsKey(PriCurrency) OrElse Not conversionRates(PriCurrency).ContainsKey(currency), 1, conversionRates(PriCurrency)(currency))}
                    AccountTable.Rows.Add(vRow)
                Next
            Next
        Catch ex As Exception
            If errors.ContainsKey(ex.Message) Then
                errors(ex.Message) += 1
            Else
                errors.Add(ex.Message, 1)
            End If
        End Try

        ' Each name is checked against the table as it stands at that moment, so a payee repeated
        ' in the file is added only once.
        If newPayees.Count > 0 Then
            For Each nombre In newPayees
                Try
                    If String.IsNullOrEmpty(nombre) Then
                        Continue For
                    End If
                    If Not PayeeTable.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("NAME"))).ToList.Contains(nombre) Then
                        Dim pRow As DataRow = PayeeTable.NewRow()
                        pRow("NAME") = nombre
                        PayeeTable.Rows.Add(pRow)
                    End If
                Catch ex As Exception
                    If errors.ContainsKey(ex.Message) Then
                        errors(ex.Message) += 1
                    Else
                        errors.Add(ex.Message, 1)
                    End If
                End Try
            Next
        End If
        ' Fee rows sort right after their main row, because a FITID with the _FEE suffix follows
        ' the same FITID without it.
        OFXTable.DefaultView.Sort = "Date, FITID ASC"

        ProgLabel.Text = "Ready ..."

        ' All counted errors appear in one message box as "message (count)", one per line.
        If errors.Count > 0 Then
            Dim ErrMsg As New StringBuilder
            Array.ForEach(errors.Keys.ToArray, Sub(x) ErrMsg.Append(x & " (" & errors(x) & ")" & vbCrLf))
            MessageBox.Show(ErrMsg.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ErrMsg.Length = 0
        End If

        ' Reads the date from column index 1, so it relies on the table's second column being the
        ' date; at least one row exists here, so First and Last are safe to call.
        Dim dates As List(Of DateTime) = (From r As DataRow In OFXTable.Rows Select d = CDate(r(1)) Order By d).ToList
        Dim currencies As String() = (From r As DataRow In OFXTable.Rows Where Not IsDBNull(r("Currency")) Select CStr(r("Currency"))).ToList.Distinct.ToArray

        ' Accounts are reported as type CR and no account number is provided.
        ReturnDictionary = New Dictionary(Of String, Object) From {
            {"startDate", dates.First},
            {"endDate", dates.Last},
            {"acType", "CR"},
            {"multiCurrency", currencies.Count > 1},
            {"priCur", PriCurrency},
            {"accountNumber", Nothing}
            }

        Return ReturnDictionary

    End Function
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' The version string from args travels in the button's Tag; the size is fixed because
        ' AutoSize is off.
        Return New ToolStripButton() With {.Text = "FairFX (UK)", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Counts, over every line, how many pieces the line splits into for each candidate, and picks
    ''' the highest total; for example "a,b,c" adds 3 for comma and 1 each for tab and semicolon.
    ''' </summary>
    Private Shared Function DetectDelimiter(filepath As String) As String
        Dim delimiters As New Dictionary(Of String, Integer) From {
            {"cm", 0},    'Comma.
            {"tb", 0},    'Tab.
            {"sc", 0}}    'Semicolon.
        Dim line As String = Nothing
        Dim key As String
        Using reader As StreamReader = New StreamReader(filepath)
            While Not reader.EndOfStream
                Try
                    line = reader.ReadLine()
                    delimiters("cm") += line.Split(","c).Count
                    delimiters("tb") += line.Split(CChar(vbTab)).Count
                    delimiters("sc") += line.Split(";"c).Count
                Catch ex As Exception

                End Try
            End While
        End Using
        ' On a tie the later entry wins, so a file with no separators at all gives equal counts
        ' and resolves to semicolon.
        key = delimiters.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
        If key.Equals("sc") Then
            Return ";"
        ElseIf key.Equals("tb") Then
            Return vbTab
        Else
            Return ","
        End If
    End Function


End Class
