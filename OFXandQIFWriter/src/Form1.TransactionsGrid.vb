' Tracks which transactions are ticked for exclusion and flags values that fail length, list or
' date rules, across two grids: the transaction grid DataGridView1 and the summary grid
' DataGridView3. In DataGridView1, column 0 ("cb") is a flat checkbox. Ticking it strikes the row
' out, grey, and drops it from the count in TransCountLbl. Text cells turn red past their length
' limit, and Payee turns green when it matches a known name. A bad date is marked with error text,
' and its original padding is kept in the cell's Tag until CellEndEdit restores it through the
' shared cellInError point. Ticking a row in DataGridView3 sets the checkbox on every
' DataGridView1 row with the same currency.
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Variables"


#End Region

#Region "DataGridview 1"

    Private Sub DataGridView1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellClick

        ' Header clicks report row -1 and have no row to restyle.
        If e.RowIndex = -1 Then Return

        Dim dg As DataGridView = CType(sender, DataGridView)

        If e.RowIndex >= 0 AndAlso e.ColumnIndex = 0 Then

            ' A false value gets grey strikeout. A true value gets regular black text, and Payee
            ' is then recoloured green if it is in inTable.
            If Not CBool(dg.Rows(e.RowIndex).Cells(0).Value) Then
                dg.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("Tahoma", 8.25, FontStyle.Strikeout)
                dg.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Drawing.Color.Gray
            Else
                dg.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("Tahoma", 8.25, FontStyle.Regular)
                dg.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Drawing.Color.Black
                dg.Rows(e.RowIndex).Cells("Payee").Style.ForeColor = If(IsDBNull(dg.Rows(e.RowIndex).Cells("Payee").Value) OrElse Not inTable.Contains(dg.Rows(e.RowIndex).Cells("Payee").Value.ToString), Drawing.Color.Black, Drawing.Color.Green)
            End If

            ' The checkbox cell itself stays black whatever the row colour.
            dg.Rows(e.RowIndex).Cells(0).Style.ForeColor = Drawing.Color.Black
        End If

    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

        Dim dg As DataGridView = CType(sender, DataGridView)

        ' Commits the checkbox edit at once, so the new value is stored before the cell is left.
        If e.ColumnIndex = 0 AndAlso dg.CurrentCell.IsInEditMode AndAlso dg.IsCurrentCellDirty Then

            dg.CommitEdit(DataGridViewDataErrorContexts.Commit)

        End If

    End Sub

    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged

        If e.ColumnIndex = 0 Then
            ' Counts rows whose "cb" value is not True. CBool(Nothing) is False, so a row with no
            ' value yet is counted.
            Me.TransCountLbl.Text = DirectCast(sender, DataGridView).Rows.Cast(Of DataGridViewRow)().Where(Function(x) Not CBool(x.Cells("cb").Value)).Select(Function(x) x).Count.ToString
        End If

        ' Header cells (index -1) have no row to validate or colour.
        If e.ColumnIndex <> -1 AndAlso e.RowIndex <> -1 Then

            Dim thisRw As DataGridViewRow = DirectCast(sender, DataGridView).Rows(e.RowIndex)
            Dim cellValue As Object = thisRw.Cells(e.ColumnIndex).Value

            ' A DBNull value leaves the cell's colours, including the background reset below,
            ' untouched.
            If IsDBNull(cellValue) Then Exit Sub

            Select Case Me.DataGridView1.Columns(e.ColumnIndex).HeaderText

                Case "Memo"
                    ' Nothing counts as within the limit. For example, a 256-character memo turns
                    ' red and a 255-character one stays black.
                    thisRw.Cells("Memo").Style.ForeColor = If(IsNothing(cellValue) OrElse CStr(cellValue).Length <= 255, Drawing.Color.Black, Drawing.Color.Red)
                    thisRw.Cells("Memo").Style.SelectionForeColor = If(IsNothing(cellValue) OrElse CStr(cellValue).Length <= 255, Drawing.Color.Black, Drawing.Color.Red)

                Case "Payee"
                    ' Length is checked first, so a 40-character payee is red even if it matches
                    ' inTable. A match of 32 characters or fewer is green, and any other value is
                    ' black.
                    thisRw.Cells("Payee").Style.ForeColor = If(IsNothing(cellValue), Drawing.Color.Black, If(CStr(cellValue).Length <= 32, If(inTable.Contains(CStr(cellValue)), Drawing.Color.Green, Drawing.Color.Black), Drawing.Color.Red))
                    thisRw.Cells("Payee").Style.SelectionForeColor = If(IsNothing(cellValue), Drawing.Color.Black, If(CStr(cellValue).Length <= 32, If(inTable.Contains(CStr(cellValue)), Drawing.Color.Green, Drawing.Color.Black), Drawing.Color.Red))

                Case "Reference"
                    thisRw.Cells("Reference").Style.ForeColor = If(IsNothing(cellValue), Drawing.Color.Black, If(CStr(cellValue).Length <= 32, Drawing.Color.Black, Drawing.Color.Red))
                    thisRw.Cells("Reference").Style.SelectionForeColor = If(IsNothing(cellValue), Drawing.Color.Black, If(CStr(cellValue).Length <= 32, Drawing.Color.Black, Drawing.Color.Red))

                Case "TRNTYPE"
                    ' Any type not in the tType list is shown in red.
                    thisRw.Cells("TRNTYPE").Style.ForeColor = If(tType.Contains(CStr(cellValue)), Drawing.Color.Black, Drawing.Color.Red)
                    thisRw.Cells("TRNTYPE").Style.SelectionForeColor = If(tType.Contains(CStr(cellValue)), Drawing.Color.Black, Drawing.Color.Red)

                Case Else
                    ' FontStyle value 8 is Strikeout and 0 is Regular, so a ticked checkbox
                    ' strikes out the TRNTYPE cell.
                    If TypeOf DataGridView1(e.ColumnIndex, e.RowIndex) Is DataGridViewCheckBoxCell Then
                        For Each cell As DataGridViewCell In thisRw.Cells
                            If Not TypeOf cell Is DataGridViewCheckBoxCell Then
                                thisRw.Cells("TRNTYPE").Style.Font = New Font("Tahoma", 8.25, CType(If(CBool(cellValue), 8, 0), System.Drawing.FontStyle))
                            End If
                        Next
                    End If

            End Select

            ' Every cell in the edited row gets a white background and a Gainsboro selection
            ' background.
            For Each cell As DataGridViewCell In thisRw.Cells
                cell.Style.BackColor = Drawing.Color.White
                cell.Style.SelectionBackColor = Drawing.Color.Gainsboro
            Next

        End If

    End Sub

    Private Sub DataGridView1_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEndEdit

        CType(sender, DataGridView).SuspendLayout()

        ' Recounts the unticked rows after each edit, the same way as the count in
        ' CellValueChanged.
        TransCountLbl.Text = CType(sender, DataGridView).Rows.Cast(Of DataGridViewRow)().Where(Function(x) Not CBool(x.Cells("cb").Value)).Select(Function(x) x).Count.ToString

        ' With error text on the cell, it clears it, restores the padding saved in Tag and resets
        ' cellInError. The point (-2,-2) means no cell is in error; it cannot match a real cell or
        ' a header index of -1.
        If Not String.IsNullOrEmpty(DataGridView1.Item(e.ColumnIndex, e.RowIndex).ErrorText) Then

            With DataGridView1.Item(e.ColumnIndex, e.RowIndex)

                .ErrorText = String.Empty
                .ToolTipText = String.Empty
                cellInError = New Drawing.Point(-2, -2)
                If Not .Tag Is Nothing Then .Style.Padding = DirectCast(.Tag, Padding)
                .Tag = Nothing

            End With

        End If

        CType(sender, DataGridView).ResumeLayout()

    End Sub

    Private Sub DataGridView1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEnter

        ' Only entering a Payee cell shows or hides the payee tooltip.
        If DataGridView1.Columns.Item(e.ColumnIndex).HeaderText.Equals("Payee") Then

            CType(sender, DataGridView).SuspendLayout()

            ' The payee must appear in the NAME column of payeeTable. A DBNull payee or a name not
            ' in the table hides the tooltip instead.
            If Not IsDBNull(CType(sender, DataGridView).Item("Payee", e.RowIndex).Value) AndAlso payeeTable.Rows.Cast(Of DataRow)().[Select](Function(row) CStr(row("NAME"))).Contains(CStr(CType(sender, DataGridView).Item("Payee", e.RowIndex).Value)) Then

                ' FirstOrDefault takes the first row whose NAME matches, so a duplicate name shows
                ' the details of that first row only.
                Dim rRow As DataRow = payeeTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x.Item("NAME")) = CStr(CType(sender, DataGridView).Item("Payee", e.RowIndex).Value)).Select(Function(x) x).FirstOrDefault

                ' Takes columns 1 to 6 of that row by position and joins them with carriage
                ' returns, one field per line.
                xToolTipText = String.Join(vbCr, rRow.Item(1), rRow.Item(2), rRow.Item(3), rRow.Item(4), rRow.Item(5), rRow.Item(6))
                XTooltip.SetToolTip(CType(sender, DataGridView), "Payee Details")
                XTooltip.Show(xToolTipText, DataGridView1, 10, 10)

            Else

                If XTooltip.Active Then XTooltip.Hide(DirectCast(sender, DataGridView))

            End If

            CType(sender, DataGridView).ResumeLayout()

        End If

    End Sub

    Private Sub DataGridView1_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellLeave

        ' The tooltip is hidden only when the cell being left is outside the Payee column. Leaving
        ' a Payee cell keeps it visible until the next CellEnter replaces or hides it.
        If Not DataGridView1.Columns.Item(e.ColumnIndex).HeaderText.Equals("Payee") Then
            If XTooltip.Active Then XTooltip.Hide(DirectCast(sender, DataGridView))
        End If

    End Sub

    Private Sub DataGridView1_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles DataGridView1.CellValidating

        ' Reads the row's "cb" tick, which decides grey text below and strikeout for column 0.
        Dim isChecked As Boolean = CBool(DirectCast(sender, DataGridView).Rows(e.RowIndex).Cells("cb").Value)

        If {"Date", "valueDate", "Memo", "Payee", "Reference"}.Contains(DataGridView1.Columns.Item(e.ColumnIndex).HeaderText) Then

            Select Case DataGridView1.Columns.Item(e.ColumnIndex).HeaderText

                Case "Date", "valueDate"
                    ' An empty value and anything IsDate accepts both pass. A failed date keeps
                    ' the error until CellEndEdit clears it.
                    If Not (String.IsNullOrEmpty(e.FormattedValue.ToString) OrElse IsDate(e.FormattedValue.ToString)) Then

                        With DataGridView1.Item(e.ColumnIndex, e.RowIndex)
                            .ErrorText = "Invalid Date entered"
                            .ToolTipText = "Invalid Date entered"

                            ' The original padding is saved only on the first failure, so a second
                            ' bad entry does not overwrite it with the 18-pixel error padding.
                            If .Tag Is Nothing Then
                                .Tag = .Style.Padding
                                ' The 18-pixel right padding leaves room for the error icon beside
                                ' the text.
                                .Style.Padding = New Padding(0, 0, 18, 0)
                                cellInError = New Drawing.Point(e.ColumnIndex, e.RowIndex)
                            End If

                        End With

                        ' Cancelling keeps the focus in the cell until a valid date or an empty
                        ' value is entered.
                        e.Cancel = True


                    End If

                Case "Memo", "Reference"

                    CType(sender, DataGridView).SuspendLayout()

                    ' A ticked row stays grey. Otherwise the limit is 255 for Memo and 32 for
                    ' Reference, and anything longer is red.
                    CType(sender, DataGridView).CurrentCell.Style.ForeColor = If(isChecked, Drawing.Color.Gray, If(e.FormattedValue.ToString.Length > If(DataGridView1.Columns.Item(e.ColumnIndex).HeaderText.Equals("Memo"), 255, 32), Drawing.Color.Red, Drawing.Color.Black))

                    CType(sender, DataGridView).ResumeLayout()

                Case "Payee"
                    ' Reads the stored cell value, not e.FormattedValue, and compares it with
                    ' payeeTable NAME rather than inTable.
                    Dim s As Object = CType(sender, DataGridView).Item("Payee", e.RowIndex).Value

                    CType(sender, DataGridView).SuspendLayout()

                    CType(sender, DataGridView).CurrentCell.Style.ForeColor =
                        If(Not IsDBNull(s),
                           If(s.ToString.Length <= 32,
                           If(payeeTable.Rows.Cast(Of DataRow).[Select](Function(row) CStr(row("NAME"))).Contains(s.ToString), Drawing.Color.Green, Drawing.Color.Black),
                           Drawing.Color.Red),
                           Drawing.Color.Black)

                    CType(sender, DataGridView).ResumeLayout()

                Case Else

            End Select

        Else
            If e.ColumnIndex = 0 Then

                CType(sender, DataGridView).SuspendLayout()
                ' FontStyle 8 (Strikeout) when ticked, 0 (Regular) otherwise.
                DataGridView1.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("Tahoma", 8.25, CType(If(isChecked, 8, 0), System.Drawing.FontStyle))
                CType(sender, DataGridView).ResumeLayout()

            End If

        End If

    End Sub

    Private Sub DataGridView1_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles DataGridView1.ColumnAdded

        With e.Column
            ' No column can be sorted, so row order stays as loaded.
            .SortMode = DataGridViewColumnSortMode.NotSortable

            If .Index = 0 Then

                CType(sender, DataGridView).SuspendLayout()

                .HeaderText = String.Empty
                .MinimumWidth = 20
                ' Column 0 becomes the tick column: a flat checkbox, no header text and at least
                ' 20 pixels wide.
                .CellTemplate = New DataGridViewCheckBoxCell With {.FlatStyle = FlatStyle.Flat}

                CType(sender, DataGridView).ResumeLayout()

            End If
        End With

    End Sub

    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged

        ' Commits a checkbox change straight away, so CellValueChanged fires on the click rather
        ' than only when the cell is left.
        If DataGridView1.IsCurrentCellDirty Then
            CType(sender, DataGridView).SuspendLayout()
            DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
            CType(sender, DataGridView).ResumeLayout()
        End If

    End Sub

    ''' <summary>
    ''' Because a handler is attached, the grid shows no default dialog for data errors.
    ''' </summary>
    Private Sub DataGridView1_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError

    End Sub

    Private Sub DataGridView1_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles DataGridView1.EditingControlShowing

        If DataGridView1.Columns.Item(CType(sender, DataGridView).CurrentCell.ColumnIndex).HeaderText = "TRNTYPE" OrElse DataGridView1.Columns.Item(CType(sender, DataGridView).CurrentCell.ColumnIndex).HeaderText = "Payee" Then

            CType(sender, DataGridView).SuspendLayout()

            acmp.Clear()

            ' The suggestion list is rebuilt for each edit: tType values for TRNTYPE, inTable
            ' names for Payee.
            acmp.AddRange(If(DataGridView1.Columns.Item(CType(sender, DataGridView).CurrentCell.ColumnIndex).HeaderText.Equals("TRNTYPE"), tType.ToArray(), inTable.ToArray))

            ' The worker gets the column index and the editing control as a two-item list.
            AcmpWorker.RunWorkerAsync(New List(Of Object) From {CType(sender, DataGridView).CurrentCell.ColumnIndex, e.Control})

            CType(sender, DataGridView).ResumeLayout()

        End If

    End Sub


    Private Sub DataGridView1_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles DataGridView1.RowsRemoved
        ' The toolbar is only ever switched off here, once the last row is removed; it is never
        ' re-enabled by this handler.
        If ToolStrip3.Enabled Then ToolStrip3.Enabled = CType(sender, DataGridView).RowCount > 0
    End Sub

#End Region

#Region "DataGridView3 CellClick"

    Private Sub DataGridView3_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView3.CellClick

        ' Only clicks on the eighth column (index 7) of a data row, a checkbox cell per the cast
        ' below, take effect.
        If e.ColumnIndex = 7 AndAlso e.RowIndex >= 0 Then

            ' All restyling and the changes to DataGridView1 happen between UpdateGrid(False) and
            ' UpdateGrid(True).
            UpdateGrid(False)

            Dim dgr As DataGridViewRow = CType(sender, DataGridView).Rows(e.RowIndex)
            Dim cbS As String = dgr.Cells("Currency").FormattedValue.ToString.Trim
            Dim nmS As String = dgr.Cells(0).FormattedValue.ToString.Trim

            Dim cb As DataGridViewCheckBoxCell = DirectCast(dgr.Cells(7), DataGridViewCheckBoxCell)


            For Each cell As Object In dgr.Cells

                If TypeOf cell Is DataGridViewComboBoxCell OrElse TypeOf cell Is DataGridViewTextBoxCell Then
                    With CType(cell, DataGridViewCell)
                        ' An unticked checkbox gives grey strikeout and a ticked one regular
                        ' black, on text and combo cells only.
                        .Style.Font = CType(If(Not CBool(cb.Value), New Font("Tahoma", 8.25, FontStyle.Strikeout), New Font("Tahoma", 8.25, FontStyle.Regular)), Drawing.Font)
                        .Style.ForeColor = If(Not CBool(cb.Value), Drawing.Color.Gray, Drawing.Color.Black)
                    End With
                End If

                DataGridView3.InvalidateCell(DirectCast(cell, DataGridViewCell))

            Next


            ' This test compares cell 0 with the trimmed name without trimming cell 0. A padded
            ' name therefore fails here and is retried trimmed in the Else branch.
            If (From row As DataGridViewRow In DataGridView3.Rows
                Where CStr(row.Cells(0).FormattedValue) = nmS).Select(Function(x) x.Cells("Name").Value).Count = 1 Then


                Dim dgv1R As IEnumerable(Of DataGridViewRow) = From row As DataGridViewRow In DataGridView1.Rows
                                                               Where CStr(row.Cells("Currency").FormattedValue) = cbS
                                                               Select row


                For Each row1 As DataGridViewRow In dgv1R

                    ' DataGridView1 gets the opposite of the DataGridView3 tick. Unticking a
                    ' currency here ticks each of its transactions, which drops them from
                    ' TransCountLbl.
                    row1.Cells(0).Value = Not CBool(cb.Value)

                    For Each cell As Object In row1.Cells

                        If TypeOf cell Is DataGridViewTextBoxCell Then
                            With CType(cell, DataGridViewCell)
                                .Style.Font = CType(If(Not CBool(cb.Value), New Font("Tahoma", 8.25, FontStyle.Strikeout), New Font("Tahoma", 8.25, FontStyle.Regular)), Drawing.Font)
                                .Style.ForeColor = If(Not CBool(cb.Value), Drawing.Color.Gray, Drawing.Color.Black)
                            End With
                        End If
                    Next

                Next

            Else

                ' This branch runs only when two or more DataGridView3 rows share the trimmed
                ' name. A padded name with one trimmed match changes nothing in DataGridView1.
                If (From row As DataGridViewRow In DataGridView3.Rows
                    Where row.Cells("Name").FormattedValue.ToString.Trim = nmS).Select(Function(x) x.Cells("Name").FormattedValue.ToString.Trim).Count > 1 Then

                    Dim dgv1R As DataGridViewRow() = (From row As DataGridViewRow In DataGridView1.Rows
                                                      Where CStr(row.Cells("Currency").FormattedValue) = cbS
                                                      Select row).ToArray

                    ' The same currency-wide update as the single-match branch, run over a
                    ' materialised array.
                    For Each row1 As DataGridViewRow In dgv1R

                        row1.Cells(0).Value = Not CBool(cb.Value)

                        For Each cell As Object In row1.Cells

                            If TypeOf cell Is DataGridViewTextBoxCell Then
                                With CType(cell, DataGridViewCell)
                                    .Style.Font = CType(If(Not CBool(cb.Value), New Font("Tahoma", 8.25, FontStyle.Strikeout), New Font("Tahoma", 8.25, FontStyle.Regular)), Drawing.Font)
                                    .Style.ForeColor = If(Not CBool(cb.Value), Drawing.Color.Gray, Drawing.Color.Black)
                                End With
                            End If
                        Next

                    Next

                End If

            End If

            UpdateGrid(True)

        End If

    End Sub


#End Region

End Class
