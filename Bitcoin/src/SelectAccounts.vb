' Collects Bitcoin addresses, each with an alias and a currency, in a grid, then on OK downloads
' current BTC exchange rates and each address's transactions and balance from the API at
' My.Settings.ApiBase. It converts the amounts into the row's currency and fills the
' caller-supplied FXTable (one row per transaction) and accountsTable (one row per address). The
' grid is bound to the table from _iniAcTable plus an unbound Currency column added at Load, and
' cell validation checks each column against its own rule. A BackgroundWorker extends
' CurrencyList, which both validation and the currency autocomplete read. LoadTransactions is a
' separate path that fills FXTable from another explorer service and writes spot rates into forex.
Imports System.IO
Imports Bitcoin.ValidateBitCoinAddress
Imports System.Net
Imports System.ComponentModel
Imports System.Text
Imports System.Runtime.Serialization.Json

Public Class SelectAccounts
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Holds one parsed transaction between the counting pass and the row-writing pass in
    ''' OK_Button_Click.
    ''' </summary>
    Structure BtcTran : Implements IDisposable
        Dim btcDate As Date
        Dim btcAmount As Decimal
        Dim btcMemo As String
        Dim btcCur As String
        Dim btcTrn As String
        Dim btcConf As Boolean
        ''' <summary>
        ''' Only resets every field to its default; the structure owns no unmanaged resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            btcDate = Nothing
            btcAmount = Nothing
            btcMemo = Nothing
            btcCur = Nothing
            btcTrn = Nothing
            btcConf = Nothing

        End Sub
    End Structure
    ''' <summary>
    ''' Supplied by the caller before the dialog is shown; OK_Button_Click clears and refills both
    ''' tables, so their columns must match the names and ItemArray order used there.
    ''' </summary>
    Public FXTable As DataTable, accountsTable As DataTable
    Public forex As Dictionary(Of String, Dictionary(Of Date, Decimal))
    Public PriCurrency As String

    ''' <summary>
    ''' Maps each alias to its trimmed address; OK_Button_Click fills it and LoadTransactions reads
    ''' it.
    ''' </summary>
    Public acts As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Currency codes accepted by validation and offered by autocomplete; Load seeds it and the
    ''' worker adds to it.
    ''' </summary>
    Private CurrencyList As List(Of String) = New List(Of String)
    Private ep As ErrorProvider = New ErrorProvider
    ''' <summary>
    ''' The editing control, or the grid when no editor is open, that the error icon attaches to.
    ''' CellValidating sets it before calling SetDGError.
    ''' </summary>
    Private ec As Control = Nothing

    ''' <summary>
    ''' Makes both panels transparent so the gradient painted on the container shows through them.
    ''' </summary>
    Private Sub SplitContainer1_Paint(xsender As Object, e As System.Windows.Forms.PaintEventArgs) Handles SplitContainer1.Paint
        Dim testsplitcontainer As SplitContainer = CType(xsender, SplitContainer)
        SplitContainer1.Panel1.BackColor = Color.Transparent
        SplitContainer1.Panel2.BackColor = Color.Transparent
        Dim gbrush As System.Drawing.Drawing2D.LinearGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(testsplitcontainer.ClientRectangle, Color.Khaki, Color.SaddleBrown, 0, False)
        Dim cBlend As New System.Drawing.Drawing2D.ColorBlend
        ' Khaki holds for the first quarter, then fades to SaddleBrown; RotateTransform turns the
        ' gradient to run vertically.
        cBlend.Positions = New Single() {0.0F, 0.25F, 1.0F}
        cBlend.Colors = New Color() {Color.Khaki, Color.Khaki, Color.SaddleBrown}
        gbrush.InterpolationColors = cBlend
        gbrush.RotateTransform(90)
        e.Graphics.FillRectangle(gbrush, testsplitcontainer.ClientRectangle)
        gbrush.Dispose()
    End Sub

    ''' <summary>
    ''' Runs entirely on the UI thread, so LoadLabel_TextChanged forces a repaint after each status
    ''' change to keep progress visible while the requests block.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The tables are emptied before the address check, so they are also left empty when the
        ' dialog stops for want of an address.
        FXTable.Rows.Clear() : accountsTable.Clear()


        For Each rw As DataGridViewRow In Me.DataGridView1.Rows
            ' Rows with an empty alias or address, including the new-row placeholder, are skipped;
            ' Dictionary.Add throws if two rows share an alias.
            If Not String.IsNullOrEmpty(rw.Cells(0).FormattedValue) AndAlso Not String.IsNullOrEmpty(rw.Cells(1).FormattedValue) Then
                acts.Add(rw.Cells(0).FormattedValue.ToString, rw.Cells(1).FormattedValue.ToString.Trim)
            End If
        Next
        ' acts is filled only by this loop, so an empty dictionary here means no grid row had both
        ' an alias and an address.
        If acts.Keys.Count = 0 Then
            MessageBox.Show("Error fetching transactions." & vbNewLine & "Please add at least one Bitcoin address.", "Missing Address", MessageBoxButtons.OK, MessageBoxIcon.Error) : Exit Sub
        End If
        With LoadLabel
            .ForeColor = Color.White
            .BackColor = Color.SaddleBrown
            .Text = String.Empty
            .Visible = True
            .Refresh()
        End With
        ' Both buttons stay disabled from here on, so the dialog can only be closed by the
        ' DialogResult set at the end.
        CType(sender, Button).Enabled = False
        Me.Cancel_Button.Enabled = False
        Dim fTrRow As DataRow = Nothing, SelACSelKey As String = Nothing
        Dim fitDict As New Dictionary(Of String, Integer), accurrDict As New Dictionary(Of String, Decimal)

        Using wClient As WebClient = New WebClient
            Me.LoadLabel.Text = "Getting BTC FX rates ...."

            Try
                Using theStream As StreamReader = New StreamReader(wClient.OpenRead(My.Settings.ApiBase & "exchangerate/current"))
                    ' CreateJsonReader maps the JSON to XML under a root element, so each child of
                    ' the "rates" object becomes an element named by its currency code whose text
                    ' is the rate.
                    Dim subXel As List(Of XElement) = XElement.Load(JsonReaderWriterFactory.CreateJsonReader(System.Text.Encoding.Unicode.GetBytes(theStream.ReadToEnd), New System.Xml.XmlDictionaryReaderQuotas())).Descendants.Where(Function(x) x.Parent.Name.LocalName = "rates").Select(Function(x) x).ToList
                    For Each item As XElement In subXel
                        Me.LoadLabel.Text = "Adding BTC FX rates ...." & vbNewLine & vbNewLine & item.Name.LocalName & " : " & item.Value
                        ' Any failure here is swallowed, leaving accurrDict partial or empty; the
                        ' BTC lookup in the transaction step then throws, and that step's catch
                        ' reports it once per address.
                        accurrDict.Add(item.Name.LocalName.Trim, Decimal.Parse(item.Value, Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US")))
                    Next
                End Using
            Catch ex As Exception

            End Try
        End Using
        ' Each pass makes three requests for one address: its transactions, then its balance,
        ' using the rates fetched once above.
        For Each SelACSelKey In acts.Keys
            ' Finds the first grid row whose trimmed address equals this alias's address and takes
            ' its Currency cell, normalised to trimmed upper case.
            Dim selAccur As String = CType(DataGridView1.Rows.Cast(Of Object).Where(Function(x) Convert.ToString(CType(x, DataGridViewRow).Cells(1).Value).Trim = acts(SelACSelKey)).Select(Function(x) CType(x, DataGridViewRow).Cells(2).Value).FirstOrDefault, String)
            If selAccur IsNot Nothing Then selAccur = selAccur.ToUpper.Trim
            Me.LoadLabel.Text = "Getting transaction(s) for a/c alias:" & vbNewLine & SelACSelKey
            Using wClient As WebClient = New WebClient
                Try
                    Using theStream As StreamReader = New StreamReader(wClient.OpenRead(My.Settings.ApiBase & "address/txs/" & acts(SelACSelKey) & "?confirmations=0"))
                        ' Array elements in the mapped JSON are named "item", so this selects one
                        ' element per transaction in the "txs" array.
                        Dim subXel As List(Of XElement) = XElement.Load(JsonReaderWriterFactory.CreateJsonReader(System.Text.Encoding.Unicode.GetBytes(theStream.ReadToEnd), New System.Xml.XmlDictionaryReaderQuotas())).Descendants.Where(Function(x) x.Parent.Name.LocalName = "txs" AndAlso x.Name.LocalName.Equals("item")).Select(Function(x) x).ToList
                        If subXel.Count > 0 Then
                            Dim strAmount As Decimal = 0.00 : Dim SelACFitid As String = Nothing
                            Dim tranList As New List(Of BtcTran)
                            For Each item As XElement In subXel
                                ' Percent of items processed, e.g. the 3rd of 4 items shows "75
                                ' %".
                                Me.LoadLabel.Text = "Collating transactions:" & ((subXel.IndexOf(item) + 1) / subXel.Count * 100).ToString("N0") & " %"
                                ' Divides by the BTC rate and multiplies by the row currency's
                                ' rate, e.g. amount 2, BTC rate 0.5, EUR rate 0.9 gives 2 × 2 ×
                                ' 0.9 = 3.6. An unknown currency uses a multiplier of 1 and is
                                ' recorded as USD.
                                strAmount = Decimal.Parse(item...<amount>.Value, Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US")) * (1 / accurrDict("BTC")) * If(accurrDict.ContainsKey(CStr(selAccur)), accurrDict(selAccur), 1)
                                ' The id is "FITID" plus the UTC time to the second as 14 digits,
                                ' so transactions in the same second share a base id.
                                SelACFitid = "FITID" & DateTime.ParseExact(item...<time_utc>.Value, "yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMddHHmmss")
                                ' fitDict is declared outside the account loop, so this counts
                                ' same-second transactions across every address processed so far.
                                If fitDict.ContainsKey(SelACFitid) Then fitDict(SelACFitid) += 1 Else fitDict.Add(SelACFitid, 1)
                                ' The amount is rounded to two places through its N2 text. A zero
                                ' amount counts as DEBIT, and btcConf is True when the transaction
                                ' has no confirmations.
                                tranList.Add(New BtcTran With
                                             {.btcDate = DateTime.ParseExact(item...<time_utc>.Value, "yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture),
                                             .btcAmount = (strAmount.ToString("N2")),
                                              .btcMemo = item...<tx>.Value,
                                              .btcTrn = If(strAmount > 0, "CREDIT", "DEBIT"),
                                        .btcConf = item...<confirmations>.Value = 0,
                                              .btcCur = If(accurrDict.ContainsKey(CStr(selAccur)), selAccur, "USD")})
                            Next

                            ' A second pass is needed because every count in fitDict must be known
                            ' before any suffix is handed out.
                            For Each item As BtcTran In tranList
                                Me.LoadLabel.Text = "Loading transactions:" & ((tranList.IndexOf(item) + 1) / tranList.Count * 100).ToString("N0") & " %"
                                fTrRow = FXTable.NewRow
                                fTrRow("Date") = item.btcDate : fTrRow("Amount") = item.btcAmount : fTrRow("Currency") = item.btcCur
                                fTrRow("TRNTYPE") = item.btcTrn : fTrRow("Memo") = item.btcMemo : fTrRow("Account") = SelACSelKey
                                SelACFitid = "FITID" & item.btcDate.ToString("yyyyMMddHHmmss") : fTrRow("cb") = item.btcConf
                                ' A shared base id takes the current count as a three-digit
                                ' suffix, and the count is then decremented. For three same-second
                                ' transactions the counts give 003, 002, then 001, and a lone
                                ' transaction gets 001. A later address's transaction in that
                                ' second raises the count again to 002, so ids stay distinct.
                                If fitDict.ContainsKey(SelACFitid) AndAlso fitDict(SelACFitid) > 1 Then
                                    fTrRow("FITID") = SelACFitid & fitDict(SelACFitid).ToString("D3") : fitDict(SelACFitid) -= 1
                                Else : fTrRow("FITID") = SelACFitid & fitDict(SelACFitid).ToString("D3")
                                End If
                                FXTable.Rows.Add(fTrRow) : item.Dispose()
                            Next
                            tranList.Clear()
                        End If
                    End Using
                Catch ex As Exception
                    ' A failure stops the remaining transactions of this address only; the balance
                    ' is still attempted and the loop moves on.
                    MessageBox.Show("Error fetching transactions for a/c alias:" & vbNewLine & SelACSelKey & vbNewLine & ex.Message, "Transactions", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            End Using
            Me.LoadLabel.Text = "Adding account balances ..."
            Try

                Using wClient As WebClient = New WebClient, theStream As System.IO.StreamReader = New StreamReader(wClient.OpenRead(My.Settings.ApiBase & "address/balance/" & acts(SelACSelKey)))
                    ' Reads data.balance from the mapped JSON; if it is absent, the parse below
                    ' throws and the silent catch leaves this address without an account row.
                    Dim subXel As String = XElement.Load(JsonReaderWriterFactory.CreateJsonReader(System.Text.Encoding.Unicode.GetBytes(theStream.ReadToEnd), New System.Xml.XmlDictionaryReaderQuotas())).Descendants.Where(Function(x) x.Parent.Name.LocalName = "data" AndAlso x.Name.LocalName.Equals("balance")).Select(Function(x) x.Value).FirstOrDefault
                    Dim Armrow As DataRow = accountsTable.NewRow
                    ' The balance is converted with the same BTC and currency rates as the
                    ' transactions, and the values must follow accountsTable's column order.
                    Armrow.ItemArray = New Object() {SelACSelKey, SelACSelKey, "Savings / Deposit",
                                                     If(accurrDict.ContainsKey(CStr(selAccur)), selAccur, "USD"),
                                                    Decimal.Parse(subXel, Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US")) * (1 / accurrDict.Item("BTC")) * If(accurrDict.ContainsKey(CStr(selAccur)), accurrDict.Item(selAccur), 1),
                                                     1}
                    accountsTable.Rows.Add(Armrow)

                End Using
            Catch ex As Exception

            End Try

        Next
        ' Set even when some addresses failed; those failures were reported or silently skipped
        ' above.
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Panel2 gets its own gradient: SaddleBrown at both ends and Khaki across the middle third,
    ''' turned vertical by the rotation.
    ''' </summary>
    Private Sub SplitContainer1_Panel2_Paint(xsender As Object, e As System.Windows.Forms.PaintEventArgs) Handles SplitContainer1.Panel2.Paint
        Dim testtablelayoutpanel1 As Panel = CType(xsender, Panel)
        SplitContainer1.Panel1.BackColor = Color.Transparent
        SplitContainer1.Panel2.BackColor = Color.Transparent
        Dim gbrush As System.Drawing.Drawing2D.LinearGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(testtablelayoutpanel1.ClientRectangle, Color.Khaki, Color.SaddleBrown, 180, False)
        Dim cBlend As New System.Drawing.Drawing2D.ColorBlend
        cBlend.Positions = New Single() {0.0F, 0.33F, 0.66F, 1.0F}
        cBlend.Colors = New Color() {Color.SaddleBrown, Color.Khaki, Color.Khaki, Color.SaddleBrown}
        gbrush.InterpolationColors = cBlend
        gbrush.RotateTransform(90)
        e.Graphics.FillRectangle(gbrush, testtablelayoutpanel1.ClientRectangle)
        gbrush.Dispose()
    End Sub
    ''' <summary>
    ''' Binds the grid first, then appends the Currency column, so it takes index 2, which
    ''' formatting, validation, defaults and autocomplete all rely on.
    ''' </summary>
    Private Sub SelectAccounts_Load(sender As Object, e As EventArgs) Handles Me.Load
        CurrencyList.AddRange(New String() {"EUR", "ZAR", "THB", "SGD", "PHP", "NZD", "MYR", "MXN", "KRW", "INR", "ILS", "IDR", "HKD", "CNY", "CAD", "BRL", "AUD", "TRY", "RUB", "HRK", "NOK", "CHF", "SEK", "RON", "PLN", "LTL", "HUF", "GBP", "DKK", "CZK", "BGN", "JPY", "USD"})
        Me.DataGridView1.DataSource = _iniAcTable()
        For Each hdr As DataGridViewColumn In Me.DataGridView1.Columns
            ' Copies each DataColumn caption into the header, matching grid columns to table
            ' columns by index.
            hdr.HeaderText = CType(Me.DataGridView1.DataSource, DataTable).Columns(hdr.Index).Caption
        Next
        Me.DataGridView1.Columns(1).MinimumWidth = 270
        Me.DataGridView1.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Currency", .Name = "Currency"})
        ' Starts the currency scan; codes arrive through ProgressChanged while the dialog is
        ' already usable.
        selWorker.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Alias rejects DBNull; Address allows it. Both default to empty: Mono's grid commits an untouched
    ''' new row when the user enters the new row, and OK skips rows without alias or address.
    ''' </summary>
    Private Shared Function _iniAcTable() As DataTable
        ' Both columns are typed as String so the grid's FormattedValue checks in OK_Button_Click
        ' work on plain text.
        Dim acTable As DataTable = New DataTable("BTCAcs")
        With acTable.Columns
            .AddRange(New DataColumn() {New DataColumn() With {.ColumnName = "Alias", .Caption = "A/C Alias", .DataType = GetType(String), .AllowDBNull = False, .DefaultValue = String.Empty},
                                        New DataColumn() With {.ColumnName = "Address", .Caption = "Bitcoin Address", .DataType = GetType(String), .AllowDBNull = True, .DefaultValue = String.Empty}})
        End With
        Return acTable
    End Function

    ''' <summary>
    ''' Shows the Currency column in upper case without changing the stored cell value.
    ''' </summary>
    Private Sub DataGridView1_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridView1.CellFormatting
        If Not IsNothing(e.Value) AndAlso e.ColumnIndex = 2 Then
            e.Value = e.Value.ToString.ToUpper()
            e.FormattingApplied = True
        End If
    End Sub
    ''' <summary>
    ''' Uses ec as it was last set by CellValidating; the negative padding draws the icon inside the
    ''' right edge of the control.
    ''' </summary>
    Private Function SetDGError(ByVal errText As String) As Boolean
        With ep
            .SetError(ec, errText)
            .SetIconAlignment(ec, ErrorIconAlignment.MiddleRight)
            .SetIconPadding(ec, -15)
            ec.Refresh()
        End With
        Return True
    End Function

    ''' <summary>
    ''' Setting e.Cancel keeps focus in the cell until its value passes, and the cell text turns red
    ''' while it fails.
    ''' </summary>
    Private Sub DataGridView1_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles DataGridView1.CellValidating
        ' The new-row placeholder is not validated, so leaving it empty does not trap focus.
        If Not Me.DataGridView1.Rows.Item(e.RowIndex).IsNewRow Then
            ec = If(CType(sender, DataGridView).EditingControl, CType(sender, DataGridView))
            Select Case e.ColumnIndex
                Case 0
                    ' Alias length must be 5 to 12 characters, e.g. a 3-character alias gets the
                    ' "at least 5" message and a 13-character one the "longer than 12" message.
                    If e.FormattedValue.ToString.Length > 12 OrElse e.FormattedValue.ToString.Length < 5 Then
                        Me.DataGridView1.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
                        SetDGError("Account Alias " & If(e.FormattedValue.ToString.Length > 12, "can not be longer than 12 chars long.", "should be at least 5 chars long."))
                        e.Cancel = True : Exit Sub
                    Else : Me.DataGridView1.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Empty
                    End If
                Case 1
                    ' Empty text fails before ValidateBitCoinAddress is called.
                    If e.FormattedValue.ToString.Length = 0 OrElse Not ValidateBitCoinAddress.isValidBitcoinAddress(e.FormattedValue.ToString) Then
                        SetDGError("Invalid Bitcoin Address")
                        Me.DataGridView1.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
                        e.Cancel = True
                    Else : Me.DataGridView1.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Empty
                    End If
                Case 2
                    ' Compared after trimming and upper-casing, so " eur" passes if EUR is in the
                    ' list.
                    If Not CurrencyList.Contains(CStr(e.FormattedValue).ToUpper.Trim) Then
                        SetDGError("Currency NOT supported")
                        DataGridView1.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
                        e.Cancel = True
                        Exit Sub
                    End If
                    DataGridView1.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Empty
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Fills a new row with USD and a numeric alias one above the largest numeric alias present,
    ''' e.g. existing "10001" and "10005" give "10006".
    ''' </summary>
    Private Sub DataGridView1_DefaultValuesNeeded(sender As Object, e As DataGridViewRowEventArgs) Handles DataGridView1.DefaultValuesNeeded
        e.Row.Cells(2).Value = "USD"
        Try
            Dim lostNos As List(Of Double) =
                DataGridView1.Rows.Cast(Of Object)().Select(Function(Row) CType(Row, DataGridViewRow)).Where(Function(x) IsNumeric(x.Cells(0).FormattedValue.ToString)).Select(Function(x) CDbl(x.Cells(0).FormattedValue.ToString)).ToList
            ' The "##########" format writes the whole number with no separators; a fixed fallback
            ' is used when no alias is numeric.
            e.Row.Cells(0).Value = If(lostNos.Count > 0, (lostNos.Max + 1).ToString("##########"), "123456790")
        Catch ex As Exception
            ' Any conversion failure, such as a numeric alias too large for CDbl, falls back to
            ' another fixed alias.
            e.Row.Cells(0).Value = "1234567890"
        End Try

    End Sub

    ''' <summary>
    ''' Clears every error icon once editing ends, which validation allowed only after the value
    ''' passed.
    ''' </summary>
    Private Sub DataGridView1_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEndEdit
        ep.Clear()
        If CType(sender, DataGridView).CurrentCell.ColumnIndex = 1 Then
            DataGridView1.Rows.Item(e.RowIndex).ErrorText = String.Empty
        End If
    End Sub
    ''' <summary>
    ''' Fetches each address's history from a different block explorer and fills FXTable with raw
    ''' summed amounts, without rate conversion. If any rows were added, it then stores spot rates
    ''' in forex, which the caller must have created. It always returns True, and a failed history
    ''' request throws out of the method.
    ''' </summary>
    Public Function LoadTransactions() As Boolean
        Dim fTrRow As DataRow = Nothing, SelACSelKey As String = Nothing
        For Each SelACSelKey In acts.Keys
            Dim accountMsg As String = "Getting transaction for a/c:" & vbNewLine & acts(SelACSelKey)
            Me.LoadLabel.Text = accountMsg
            Using wClient As WebClient = New WebClient, theStream As StreamReader = New StreamReader(wClient.OpenRead("https://blockexplorer.com/q/mytransactions/" & acts(SelACSelKey)))
                Dim subXel As String = theStream.ReadToEnd
                Dim xel As XElement = XElement.Load(JsonReaderWriterFactory.CreateJsonReader(System.Text.Encoding.Unicode.GetBytes(subXel), New System.Xml.XmlDictionaryReaderQuotas()))
                ' Named children of the mapped root, i.e. object keys rather than array items, are
                ' each treated as one transaction.
                Dim nodeNames = xel.Descendants.Where(Function(x) x.Parent.Name.LocalName = "root" AndAlso Not x.Name.LocalName.Equals("item")).Select(Function(x) x.Name.LocalName).ToList
                For Each item As String In nodeNames
                    Me.LoadLabel.Text = accountMsg & vbNewLine & CType((Array.IndexOf(nodeNames.ToArray, item) + 1) / nodeNames.Count * 100, String) & " %"
                    Dim selAccur As String = Nothing
                    ' The element for this key; its time, block number and outputs are read below.
                    Dim itemNode As XElement = xel.Descendants.Where(Function(x) x.Name.LocalName = item AndAlso x.Parent.Name.LocalName = "root").Select(Function(x) x).FirstOrDefault

                    fTrRow = FXTable.NewRow
                    fTrRow("Date") = DateTime.ParseExact(xel.Descendants().Where(Function(x) x.Name.LocalName = "time" AndAlso x.Parent.Name.LocalName = item).Select(Function(x) x.Value).FirstOrDefault, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    fTrRow("Account") = SelACSelKey
                    ' The block number is used as FITID, so transactions in one block share an id.
                    fTrRow("FITID") = xel.Descendants.Where(Function(x) x.Name.LocalName = "blocknumber" AndAlso x.Parent.Name.LocalName = item).Select(Function(x) x.Value).FirstOrDefault
                    fTrRow("Currency") = (From x In DataGridView1.Rows.Cast(Of Object)() Where CStr(CType(x, DataGridViewRow).Cells(0).Value) = SelACSelKey Select CStr(CType(x, DataGridViewRow).Cells(2).Value)).FirstOrDefault
                    ' Sums the value of each descendant whose address matches this account; the
                    ' sum is kept as text in selAccur and parsed again to pick CREDIT or DEBIT.
                    selAccur = CStr(itemNode.Descendants.Where(Function(x) x...<address>.Value = acts(SelACSelKey)).Select(Function(x) CDec(x...<value>.Value)).ToList.Sum)
                    fTrRow("Amount") = selAccur
                    fTrRow("TRNTYPE") = If(CType(selAccur, Double) > 0, "CREDIT", "DEBIT")
                    FXTable.Rows.Add(fTrRow)
                Next
                ' Handles the same fields when the response is an array, whose elements map to
                ' "item" under the root.
                Dim amtData = (From mtd In xel.Descendants Where mtd.Parent.Name.LocalName = "root" AndAlso mtd.Name.LocalName.Equals("item") Select mtd).ToList
                For Each item As XElement In amtData
                    fTrRow = FXTable.NewRow
                    fTrRow("Date") = DateTime.ParseExact((From t In item.Descendants Where t.Name.LocalName = "time" Select t.Value).FirstOrDefault, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    fTrRow("Account") = SelACSelKey
                    fTrRow("FITID") = (From t In item.Descendants Where t.Name.LocalName = "blocknumber" Select t.Value).FirstOrDefault
                    fTrRow("Currency") = (From x In DataGridView1.Rows.Cast(Of Object)() Where CStr(CType(x, DataGridViewRow).Cells(0).Value) = SelACSelKey Select CStr(CType(x, DataGridViewRow).Cells(2).Value)).FirstOrDefault
                    ' Only outputs paying this account's address are summed, so the amount is what
                    ' the address received in that transaction.
                    Dim trAmount As Decimal = (From t In item.Descendants Where t...<address>.Value = acts(SelACSelKey) Select CDec(t...<value>.Value)).ToList.Sum
                    fTrRow("Amount") = trAmount
                    fTrRow("TRNTYPE") = If(trAmount > 0, "CREDIT", "DEBIT")
                    FXTable.Rows.Add(fTrRow)
                Next

            End Using

        Next SelACSelKey
        If FXTable.Rows.Count > 0 Then
            Using wClient As WebClient = New WebClient()
                Me.LoadLabel.Text = "Getting BTC FX rates ...."

                Try
                    Using theStream As StreamReader = New StreamReader(wClient.OpenRead("https://blockchain.info/ticker?format=json"))
                        ' Each child of the mapped root is one currency object whose "last" value
                        ' is the spot price.
                        Dim subXel As List(Of XElement) = XElement.Load(JsonReaderWriterFactory.CreateJsonReader(System.Text.Encoding.Unicode.GetBytes(theStream.ReadToEnd), New System.Xml.XmlDictionaryReaderQuotas())).Descendants.Where(Function(x) x.Parent.Name.LocalName = "root").Select(Function(x) x).ToList
                        Dim selItem As XElement = Nothing, selStr As String = Nothing
                        For Each item As XElement In subXel
                            selItem = item : selStr = item.Name.LocalName
                            ' Each entry is stored under "BTC" plus the currency code with a
                            ' single Date.Now point, replacing any earlier rates for that pair.
                            If forex.ContainsKey("BTC" & selStr) Then forex("BTC" & selStr) = New Dictionary(Of Date, Decimal) From {{Date.Now, CDec(item...<last>.Value)}} Else forex.Add("BTC" & selStr, New Dictionary(Of Date, Decimal) From {{Date.Now, CDec(item...<last>.Value)}})
                        Next
                    End Using
                Catch ex As Exception

                End Try

            End Using

        End If
        Return True
    End Function

    ''' <summary>
    ''' Forces an immediate repaint because the status text changes while the UI thread is busy with
    ''' downloads.
    ''' </summary>
    Private Sub LoadLabel_TextChanged(sender As Object, e As EventArgs) Handles LoadLabel.TextChanged
        LoadLabel.Refresh()
    End Sub

    ''' <summary>
    ''' Runs off the UI thread and sends each culture's currency code back through ReportProgress,
    ''' which needs WorkerReportsProgress enabled on selWorker.
    ''' </summary>
    Private Sub SelWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles selWorker.DoWork
        ' Do some time-consuming work on this thread.
        Dim lInfo As Globalization.CultureInfo, lRegInfo As Globalization.RegionInfo
        For Each lInfo In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures)
            Try
                ' Neutral and invariant culture names have no region, so RegionInfo throws for
                ' them and they are skipped.
                lRegInfo = New Globalization.RegionInfo(lInfo.Name)
            Catch ex As Exception
                Continue For
            End Try
            CType(sender, BackgroundWorker).ReportProgress(0, lRegInfo.ISOCurrencySymbol)
        Next lInfo
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so CurrencyList is only ever changed on the thread that validation
    ''' reads it from; the Contains check keeps codes unique.
    ''' </summary>
    Private Sub SelWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles selWorker.ProgressChanged
        ' Do something on UI thread.
        If Not CurrencyList.Contains(e.UserState) Then CurrencyList.Add(e.UserState)
    End Sub

    ''' <summary>
    ''' The grid can reuse one TextBox editor across columns, so the currency suggestions are
    ''' attached only when the Currency column opens an editor.
    ''' </summary>
    Private Sub DataGridView1_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles DataGridView1.EditingControlShowing
        If TypeOf (e.Control) Is TextBox AndAlso CType(sender, DataGridView).CurrentCell.ColumnIndex = 2 Then
            Dim CAccCurE As TextBox = CType(e.Control, TextBox)
            ' TextBox autocomplete works only on single-line text boxes.
            CAccCurE.Multiline = False
            ' A fresh collection each time captures whatever codes the worker has added so far.
            CAccCurE.AutoCompleteCustomSource = New AutoCompleteStringCollection
            CAccCurE.AutoCompleteCustomSource.AddRange(CurrencyList.ToArray)
            CAccCurE.AutoCompleteMode = AutoCompleteMode.Suggest
            CAccCurE.AutoCompleteSource = AutoCompleteSource.CustomSource
        End If
    End Sub

    ''' <summary>
    ''' An empty handler stops the grid from showing its default error dialog for data errors.
    ''' </summary>
    Private Sub DataGridView1_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError
    End Sub

End Class
