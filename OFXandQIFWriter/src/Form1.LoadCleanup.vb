' Pushes the result of loading a statement file into the main form: it sets the summary grid
' (DataGridView2), builds or updates the per-account grid (DataGridView3) and its rates, and
' styles the transaction grid (DataGridView1). The loader's optional key/value result drives most
' steps, and a Nothing result skips the parts that read it. Data moves from HostTable into
' ActsTable for the account rows, then into summary totals and row styling. Checks for too-long or
' known payees and for checked rows then colour the transaction rows, and the counts, the toolbar
' state and the header checkbox are refreshed last.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Management
Imports System.IO
Imports System.Drawing.Printing
Imports System.Xml.Serialization
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary


Partial Public Class Form1

    Inherits Form

    ''' <summary>
    ''' methodresult may be Nothing after a failed load; senderText picks the toolbar button to
    ''' check and fileName becomes its tooltip; dict is assigned to a Dictionary(Of String, Double)
    ''' keyed by currency and is only used when new account rows are seeded. Every path ends by
    ''' returning True.
    ''' </summary>
    Private Function LoadCleanup(methodresult As Dictionary(Of String, Object), senderText As String, fileName As String, dict As Object) As Boolean

        ' Unfreezes the first column and resets column autosizing before the new data is styled.
        DataGridView1.Columns(0).Frozen = False

        For Each dc As DataGridViewColumn In DataGridView1.Columns
            dc.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
        Next

        ' A Nothing result only changes the status text here; the rest of the method still runs
        ' against whatever the grids hold.
        If IsNothing(methodresult) Then
            ToolStripStatusLabel1.Text = "Error cleaning module ..."
        Else
            ' Each key is optional. Rows 0, 1 and 2 of DataGridView2's value column hold the start
            ' date, the end date and the primary currency.
            If methodresult.ContainsKey("multiCurrency") Then
                FXButton.Enabled = CBool(methodresult("multiCurrency"))
            End If
            If methodresult.ContainsKey("startDate") Then
                DataGridView2.Rows(0).Cells(1).Value = methodresult("startDate")
            End If
            If methodresult.ContainsKey("endDate") Then
                DataGridView2.Rows(1).Cells(1).Value = methodresult("endDate")
            End If
            If methodresult.ContainsKey("priCur") Then
                ' A DBNull currency leaves the combo cell unchanged rather than failing in CStr.
                If Not IsDBNull(methodresult("priCur")) Then
                    DirectCast(DataGridView2.Rows(2).Cells(1), DataGridViewComboBoxCell).Value = CStr(methodresult("priCur")).Trim()
                End If
            End If
        End If
        Dim ratetable As Dictionary(Of String, Double) = dict
        ' Distinct account names across HostTable. For example, "A", "A", "B" gives 2 entries,
        ' which shows the Account column. The list is reused below to seed ActsTable.
        Dim actTypeRowFilter = DirectCast(HostTable.Rows, IEnumerable).Cast(Of DataRow).[Select](Function(x) CStr(x("Account"))).Distinct.ToList()
        DataGridView1.Columns("Account").Visible = actTypeRowFilter.Count > 1 'if 0 = false, if 1 = false, if 2 = true so > 1 = true
        ' Any row with a non-null Reference is enough to show the Reference column.
        Dim RefTypeRowFilter = DirectCast(HostTable.Rows, IEnumerable).Cast(Of DataRow).Where(Function(x) IsDBNull(x("Reference")) = False).[Select](Function(x) x).Distinct.ToList
        DataGridView1.Columns("Reference").Visible = RefTypeRowFilter.Count > 0 'if 0 = false, if 1 = true
        RefTypeRowFilter = Nothing


        If IsNothing(methodresult) = False Then
            ' Only the presence of the key matters here. DBNull checkbox cells become False so
            ' that later Boolean reads of "cb" see a value.
            If methodresult.ContainsKey("paypalflag") Then
                For Each rw As DataGridViewRow In DataGridView3.Rows
                    If IsDBNull(rw.Cells("cb").Value) Then rw.Cells("cb").Value = False
                Next
            End If
            If methodresult.ContainsKey("priCur") AndAlso methodresult.ContainsKey("rates") Then
                If TypeOf methodresult("rates") Is Dictionary(Of String, Dictionary(Of Date, Decimal)) AndAlso CType(methodresult("rates"), Dictionary(Of String, Dictionary(Of Date, Decimal))).Keys.Count > 0 Then
                    Dim rtkey = (From x In methodresult.Keys Where x.Contains(CStr(methodresult("priCur")).Trim())).[Select](Function(x) x).FirstOrDefault
                ElseIf TypeOf methodresult("rates") Is Dictionary(Of String, Double) OrElse TypeOf methodresult("rates") Is Dictionary(Of String, Decimal) Then
                    For Each rw As DataGridViewRow In DataGridView3.Rows
                        ' The account in the primary currency always gets rate 1.
                        If rw.Cells("Currency").Value.Equals(CStr(methodresult("priCur")).Trim()) Then
                            rw.Cells("Rate").Value = 1
                        Else
                            Try
                                ' Other rows are only overwritten while their rate is still 1. A
                                ' conversion error is swallowed and leaves the cell as it was.
                                If IsDBNull(rw.Cells("Rate")) = False AndAlso CDec(rw.Cells("Rate").Value).Equals(New Decimal(1)) Then
                                    ' The Double table is tried first, then the Decimal table,
                                    ' using the same concatenated key.
                                    If TypeOf methodresult("rates") Is Dictionary(Of String, Double) AndAlso CType(methodresult("rates"), Dictionary(Of String, Double)).ContainsKey(CStr(methodresult("priCur")).Trim() & CStr(rw.Cells("Currency").Value)) Then
                                        rw.Cells("Rate").Value = CType(methodresult("rates"), Dictionary(Of String, Double))(CStr(methodresult("priCur")).Trim() & CStr(rw.Cells("Currency").Value))
                                    ElseIf CType(methodresult("rates"), Dictionary(Of String, Decimal)).ContainsKey(CStr(methodresult("priCur")).Trim() & CStr(rw.Cells("Currency").Value)) Then
                                        rw.Cells("Rate").Value = CType(methodresult("rates"), Dictionary(Of String, Decimal))(CStr(methodresult("priCur")).Trim() & CStr(rw.Cells("Currency").Value))
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                End If
            End If
        End If

        ' With no account rows yet, one ActsTable row is created per distinct account. "CR" maps
        ' to Current / Checking, "CC" to Credit Card, any other code to Savings / Deposit, and a
        ' missing key to Current / Checking.
        If DataGridView3.RowCount = 0 AndAlso IsNothing(methodresult) = False Then
            Dim act As String
            Dim type As String
            If methodresult.ContainsKey("acType") Then
                act = CStr(methodresult("acType"))
                type = If(act = "CR", "Current / Checking", If(act = "CC", "Credit Card", "Savings / Deposit"))
            Else
                type = "Current / Checking"
            End If
            Dim rref As DataRow = Nothing
            For Each itm In actTypeRowFilter
                rref = ActsTable.NewRow()
                ' The values are account name twice, type, the default currency from settings, its
                ' rate from dict (0.0 when absent) and 1.
                rref.ItemArray = {itm, itm, type, My.Settings.Currency, If(ratetable.ContainsKey(My.Settings.Currency), ratetable(My.Settings.Currency), 0.0), 1}
                ActsTable.Rows.Add(rref)
            Next
        ElseIf DataGridView3.RowCount = 1 AndAlso CStr(DataGridView2(1, 2).Value) <> CStr(DataGridView3.Item(3, 0).Value) Then
            DirectCast(DataGridView2(1, 2), DataGridViewComboBoxCell).Value = CStr(ActsTable.Rows(0)(3))
        End If

        ' Trims each currency so the string comparisons below match; a failure such as a DBNull
        ' value is ignored.
        For Each dr As DataRow In ActsTable.Rows
            Try
                dr("Currency") = CStr(dr("Currency")).Trim()
            Catch ex As Exception
            End Try
        Next

        ' Sizes the group box to all DataGridView3 columns except column 3, plus a 52-pixel
        ' margin.
        GroupBox2.Width = DataGridView3.Columns.Cast(Of DataGridViewColumn).Sum(Function(c) c.Width) - DataGridView3.Columns(3).Width + 52

        Dim priCur As String = CStr(DataGridView2.Rows(2).Cells(1).Value)

        For Each row As DataGridViewRow In DataGridView3.Rows
            With row
                ' Takes the first serialFX entry whose key contains primary plus account currency.
                ' For example, "GBP" and "USD" match any key containing "GBPUSD".
                Dim rate = ((From key In serialFX.Keys
                             Where key.Contains(priCur.Trim & CStr(.Cells("Currency").Value.ToString.Trim))
                             Select serialFX(key)).FirstOrDefault())
                ' Rate order: 1 for the primary currency, else the existing non-DBNull value, else
                ' the serialFX match, else 0.
                .Cells("Rate").Value = If(priCur = CStr(.Cells("Currency").Value), 1, If(IsDBNull(.Cells("Rate").Value), If(IsNothing(rate), 0, rate), .Cells("Rate").Value))
                ' Each pass replaces the AcType cell with a new flat combo cell holding the three
                ' account types.
                .Cells("AcType") = New DataGridViewComboBoxCell With {
                    .FlatStyle = FlatStyle.Flat,
                    .DataSource =
                {"Current / Checking", "Savings / Deposit", "Credit Card"}
                }
                ' The primary-currency rate is fixed at 1, so it is made read-only and shaded
                ' grey; other rates stay editable.
                With .Cells("Rate")
                    .ReadOnly = If(priCur = CStr(.OwningRow.Cells("Currency").Value), True, False)
                    .Style.BackColor = If(priCur = CStr(.OwningRow.Cells("Currency").Value), Color.LightGray, Color.White)
                    .Style.SelectionBackColor = If(priCur = CStr(row.Cells("Currency").Value), Color.Gray, Color.Blue)
                End With
            End With
        Next

        ' Row 3 of the summary gets the sum of the non-null account totals, which is 0 when there
        ' are none.
        DataGridView2.Rows(3).Cells(1).Value = (From q As DataGridViewRow In DataGridView3.Rows
                    Where IsDBNull(q.Cells("Total").Value) = False
                 Select CDec(q.Cells("Total").Value)).ToList().Sum

        ' Payees found in inTable are coloured green.
        For Each r As DataGridViewRow In (From x As DataGridViewRow In DataGridView1.Rows Where IsDBNull(x.Cells("Payee").Value) = False AndAlso inTable.Contains(x.Cells("Payee").FormattedValue.ToString())).ToArray
            With r
                .DefaultCellStyle.Font = New Font("Tahoma", 8.25, FontStyle.Regular)
                .Cells("Payee").Style.ForeColor = Color.Green
                .Cells("Payee").Style.SelectionForeColor = Color.Green
            End With
        Next

        ' Payees longer than 32 characters turn red. This loop runs after the green one, so red
        ' wins for a known payee that is too long.
        For Each r As DataGridViewRow In (From x As DataGridViewRow In DataGridView1.Rows Where IsDBNull(x.Cells("Payee").Value) = False AndAlso x.Cells("Payee").FormattedValue.ToString().Length > 32).ToArray
            With r
                .DefaultCellStyle.Font = New Font("Tahoma", 8.25, FontStyle.Regular)
                .Cells("Payee").Style.ForeColor = Color.Red
                .Cells("Payee").Style.SelectionForeColor = Color.Red
            End With
        Next

        ' Memos over 255 characters are flagged red.
        For Each r As DataGridViewRow In (From x As DataGridViewRow In DataGridView1.Rows Where IsDBNull(x.Cells("Memo").Value) = False AndAlso x.Cells("Memo").FormattedValue.ToString().Length > 255).ToArray

            With r
                .DefaultCellStyle.Font = New Font("Tahoma", 8.25, FontStyle.Regular)
                .Cells("Memo").Style.ForeColor = Color.Red
                .Cells("Memo").Style.SelectionForeColor = Color.Red
            End With
        Next

        ' References over 32 characters are flagged red.
        For Each r As DataGridViewRow In (From x As DataGridViewRow In DataGridView1.Rows Where IsDBNull(x.Cells("Reference").Value) = False AndAlso x.Cells("Reference").FormattedValue.ToString().Length > 32).ToArray
            With r
                .DefaultCellStyle.Font = New Font("Tahoma", 8.25, FontStyle.Regular)
                .Cells("Reference").Style.ForeColor = Color.Red
                .Cells("Reference").Style.SelectionForeColor = Color.Red
            End With
        Next

        ' Rows whose "cb" value is True are struck through and greyed.
        For Each r As DataGridViewRow In (From x As DataGridViewRow In DataGridView1.Rows Where CBool(x.Cells("cb").Value) = True).ToArray
            With r
                .DefaultCellStyle.Font = New Font("Tahoma", 8.25, FontStyle.Strikeout)
                .DefaultCellStyle.ForeColor = Color.Gray
            End With
        Next

        If DataGridView1.RowCount > 0 Then
            ToolStrip3.Enabled = True
            ' This is the raw row count, and it is overwritten below by the count of rows not
            ' excluded by "cb".
            TransCountLbl.Text = DataGridView1.RowCount
            TransCountLbl.Visible = True

            ' Intersect yields distinct names, so this counts the payeeTable NAME values that
            ' appear in the grid. The label is only set when that count is above zero.
            If (From x As DataRow In payeeTable.Rows Select CStr(x("NAME"))).ToList().Intersect((From x As DataGridViewRow In DataGridView1.Rows Where IsDBNull(x.Cells("Payee").Value) = False Select CStr(x.Cells("Payee").Value)).ToList).Count > 0 Then
                PayeeCount.Text = (From x As DataRow In payeeTable.Rows Select CStr(x("NAME"))).ToList().Intersect((From x As DataGridViewRow In DataGridView1.Rows Where IsDBNull(x.Cells("Payee").Value) = False Select CStr(x.Cells("Payee").Value)).ToList).Count
                PayeeCount.Visible = True
            End If

            ' Reads the bound DataTable directly and counts the rows whose "cb" is False.
            TransCountLbl.Text = (From x As DataRow In DirectCast(DataGridView1.DataSource, DataTable).Rows Where CBool(x("cb")) = False).ToArray.Count.ToString

        End If

        If IsNothing(methodresult) = False Then
            ' Only the button whose text equals senderText is checked, and only that button shows
            ' the loaded file's name as its tooltip.
            For Each tb As ToolStripButton In (From p In ToolStrip2.Items Where TypeOf p Is ToolStripButton Select DirectCast(p, ToolStripButton)).ToList
                tb.Checked = tb.Text = senderText
                tb.ToolTipText = If(tb.Text = senderText, Path.GetFileName(fileName), Nothing)
            Next
        End If

        UpdateGrid(True)

        ' The header checkbox is added once the rows exceed 1.5 times the visible rows. For
        ' example, with 20 visible rows it needs more than 30, and the Contains check stops it
        ' being added twice.
        If DataGridView1.RowCount > 0 AndAlso DataGridView1.RowCount > DataGridView1.DisplayedRowCount(False) * 1.5 AndAlso DataGridView1.Controls.Contains(HeaderCheckBox) = False Then
            With DataGridView1.Columns(0).HeaderCell.Size
                ' Centres the 15-pixel checkbox inside column 0's header cell.
                HeaderCheckBox.Location = New Point((.Width - 15) / 2, (.Height - 15) / 2)
            End With
            DataGridView1.Controls.Add(HeaderCheckBox)


        ElseIf DataGridView1.RowCount = 0 AndAlso DataGridView1.Controls.Contains(HeaderCheckBox) = True Then
            DataGridView1.Controls.Remove(HeaderCheckBox)
        End If

        ' Hides and detaches SPLabel, then gives focus to the transaction grid.
        SPLabel.Visible = False
        If Controls.Contains(SPLabel) Then Controls.Remove(SPLabel)
        DataGridView1.Select()

        Return True

    End Function

End Class
