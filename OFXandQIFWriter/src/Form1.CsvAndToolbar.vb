' Manages the transaction grid on the main form. A header check box sets or clears the "cb" flag
' on every bound row while a progress label sits over the grid, and a toolbar label is painted as
' a round count badge. The CSV export walks HostTable's columns, skips a computed set of column
' indexes, and for foreign-currency rows whose rate is 1 uses a rate looked up from the rates grid
' (DataGridView3). Cell error text appears as a tooltip on hover, and its icon is drawn offset
' while the current cell is dirty. Other handlers save settings on close, pick the OFX version
' radio when the form is shown, open the settings dialog and dispose the data tables with the
' form.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text

Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub HeaderCheckBox_Checked(sender As Object, e As EventArgs) Handles HeaderCheckBox.CheckedChanged

        'for each cb / entry in the GRID check that is is checked.....

        Try

            ' Disabling the sender stops the user toggling it again while the loop runs; the
            ' Finally block re-enables it even when a step throws.
            DirectCast(sender, CheckBox).Enabled = False

            ' The label is added to the grid's controls only once, and it is removed again after
            ' the loop.
            If Not DataGridView1.Controls.Contains(Updatelabel) Then
                DataGridView1.Controls.Add(Updatelabel)
            End If

            ' Centres the label horizontally and puts it a third of the way down; a 600x300 grid
            ' with a 200x30 label gives (200, 90).
            Updatelabel.Location = New Point(CInt((DataGridView1.Width - Updatelabel.Width) / 2), CInt((DataGridView1.Height - Updatelabel.Height) / 3))
            Updatelabel.Visible = True
            Updatelabel.ProgressValue = 0.0

            ' The first column's width is saved before UpdateGrid(False) and restored after it, so
            ' that call leaves it unchanged.
            Dim prevW = DataGridView1.Columns(0).Width
            UpdateGrid(False)
            DataGridView1.Columns(0).Width = prevW

            Dim rowCount = DataGridView1.RowCount
            For Each row As DataGridViewRow In DataGridView1.Rows
                ' Runs the grid's own cell-click handler on column 0 of each row before the flag
                ' is written, so its per-click work happens for every row.
                DataGridView1_CellClick(DataGridView1, New DataGridViewCellEventArgs(0, row.Index))
                ' Each row must be bound to a DataRowView; any exception in the loop ends it and
                ' falls through to the empty Catch clauses.
                Dim r1 As DataRow = DirectCast(row.DataBoundItem, DataRowView).Row
                r1.BeginEdit()
                r1.Item("cb") = DirectCast(sender, CheckBox).Checked
                r1.EndEdit()
                ' Progress is index over row count, so 4 rows report 0, 0.25, 0.5 and 0.75; with
                ' no rows the loop never runs.
                UpdateLabelProgress(row.Index / rowCount)
            Next

            UpdateGrid(True)

            Updatelabel.Visible = False
            DataGridView1.Controls.Remove(Updatelabel)
        Catch ex As ArgumentOutOfRangeException
        Catch ex As ArgumentException
        Catch ex As InvalidOperationException
        Catch ex As DeletedRowInaccessibleException
        Catch ex As InvalidCastException
        Catch ex As Exception
        Finally
            DirectCast(sender, CheckBox).Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Re-enters itself through Invoke when called off the label's thread, so ProgressValue is only
    ''' set on the UI thread.
    ''' </summary>
    Public Sub UpdateLabelProgress(value As Double)

        If Updatelabel.InvokeRequired Then
            Updatelabel.Invoke(
                Sub() UpdateLabelProgress(value))
        Else
            Updatelabel.ProgressValue = value
        End If

    End Sub

    ''' <summary>
    ''' After the badge is drawn, a count of exactly 0 unchecks the header check box and takes it
    ''' off the grid; empty or non-numeric text leaves it in place.
    ''' </summary>
    Private Sub TransCountLbl_Paint(sender As Object, e As PaintEventArgs) Handles TransCountLbl.Paint

        Count_Paint(sender, e)
        With DirectCast(sender, ToolStripLabel)
            If Not String.IsNullOrEmpty(.Text) AndAlso IsNumeric(.Text) AndAlso CInt(.Text) = 0 AndAlso DataGridView1.Controls.Contains(HeaderCheckBox) Then
                HeaderCheckBox.CheckState = CheckState.Unchecked
                HeaderCheckBox.Checked = False
                DataGridView1.Controls.Remove(HeaderCheckBox)
            End If
        End With

    End Sub
    Private Sub Count_Paint(sender As Object, e As PaintEventArgs)

        Try
            Dim txt As String = DirectCast(sender, ToolStripLabel).Text
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            ' The badge is a 33x33 circle at (6,3), filled black with a 2-pixel white outline, and
            ' the text is centred in it.
            Dim rectF1 As New Rectangle(New Point(6, 3), New Size(33, 33))

            e.Graphics.FillEllipse(Brushes.Black, rectF1)
            e.Graphics.DrawEllipse(New Pen(Color.White, 2), rectF1)

            Dim rectF2 As New System.Drawing.StringFormat With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center
        }
            ' Counts above 999 are drawn as "1k+" so they fit the circle; 1250 shows "1k+", 42
            ' shows "42".
            e.Graphics.DrawString(If(CInt(txt) > 999, "1k+", txt), New Font("Tahoma", 8, FontStyle.Regular), New SolidBrush(Color.White), rectF1, rectF2)
        Catch ex As ArgumentNullException
        Catch ex As ArgumentException
        End Try

    End Sub
    Private Sub ToolStripButton2_Click(sender As Object, e As EventArgs) Handles CSV.Click

        ' Nothing is exported unless the table has rows and CheckGridViewEdit returns True.
        If HostTable.Rows.Count > 0 AndAlso CheckGridViewEdit() Then
            ' Reference and Rate are excluded only when hidden or when FXButton is disabled;
            ' otherwise they map to 0, which is already excluded.
            Dim ReferenceCol As Integer = If(DataGridView1.Columns("Reference").Visible, 0, DataGridView1.Columns("Reference").Index)
            Dim RateCol As Integer = If(FXButton.Enabled, 0, DataGridView1.Columns("Rate").Index)

            Dim oCSV As New List(Of String) 'mitigate for global declaration
            Dim pArr As List(Of String)
            Dim TmpRow As DataRow
            Dim Errors As New List(Of String)

            TmpRow = Nothing

            ' valueDate is excluded only when no row has a value in it; a single non-null date
            ' keeps the column.
            Dim ValueDateCol As Integer = If((From x In HostTable.Rows
                                             Where Not IsDBNull(DirectCast(x, DataRow).Item("valueDate"))
                                             Select DirectCast(x, DataRow).Item("valueDate")).ToArray.Length = 0, DataGridView1.Columns("valueDate").Index, 0)

            ' Grid column indexes are compared with HostTable column indexes, so both must share
            ' the same column order; Distinct drops the repeated zeros.
            Dim ExcludeCol() As Integer = {0, 11, ReferenceCol, RateCol, DataGridView1.Columns("CV").Index, ValueDateCol}.Distinct.OrderBy(Function(x) x).ToArray

            pArr = New List(Of String)
            Try
                For Each col As DataColumn In HostTable.Columns
                    If Not ExcludeCol.Contains(HostTable.Columns.IndexOf(col)) Then
                        pArr.Add(PrepForCSV(col.ColumnName))
                    End If
                Next

                oCSV.Add(String.Join(",", pArr))
            Catch ex As Exception
                If Not Errors.Contains(ex.Message) Then Errors.Add(ex.Message)
            End Try

            ' One Currency/Rate pair per row of the rates grid, used as the fallback rate below.
            Dim Rates = (From rate As DataRow In DirectCast(DataGridView3.DataSource, DataTable).Rows
                         Select New CURrateBorse With {.Rate = rate.Item("Rate"), .Currency = rate.Item("Currency")}).ToList

            Dim NewValue? As Decimal
            Dim RateValue As String = Nothing
            Dim sv = Nothing

            For Each TmpRow In HostTable.Rows
                ' Rows whose first column is True are skipped; only unchecked rows are exported.
                If Not CBool(TmpRow.Item(0)) Then
                    ' Currency differs from the grid cell (1,2) and rate is not 1: the row's own
                    ' rate. Differs and rate is 1: the rates-grid rate, or 1 if that currency is
                    ' absent. Same currency: 1. A USD row at rate 1, with USD 1.08 listed, yields
                    ' 1.08.
                    If Not TmpRow.Item("Currency").Equals(CStr(DataGridView2(1, 2).Value)) AndAlso Not CDec(TmpRow.Item("Rate")).Equals(1D) Then
                        NewValue = TmpRow.ItemArray(DataGridView1.Columns("Rate").Index)
                    ElseIf Not TmpRow.Item("Currency").Equals(CStr(DataGridView2(1, 2).Value)) AndAlso CDec(TmpRow.Item("Rate")).Equals(1D) Then
                        NewValue = (From r As CURrateBorse In Rates
                                   Where r.Currency.Equals(CStr(TmpRow.Item("Currency")))
                                   Select r.Rate).DefaultIfEmpty(1D).FirstOrDefault
                    Else : NewValue = 1.0
                    End If
                    ' N5 uses the current culture, so 1.08 becomes "1.08000".
                    RateValue = NewValue.Value.ToString("N5")
                    pArr = New List(Of String)
                    Try

                        For i As Integer = 0 To TmpRow.ItemArray.Count - 1
                            If Not ExcludeCol.Contains(i) Then
                                ' The looked-up rate replaces a cell only in the Rate column and
                                ' only when that cell holds 1; all other cells pass through
                                ' unchanged.
                                sv = If(Not i.Equals(DataGridView1.Columns("Rate").Index) OrElse String.IsNullOrEmpty(TmpRow.ItemArray(i).ToString) OrElse Not CDec(TmpRow.ItemArray(i)).Equals(1D), TmpRow.ItemArray(i), RateValue)
                                ' Flags the Amount and Rate columns so PrepForCSV formats them
                                ' with two and five decimals.
                                pArr.Add(PrepForCSV(sv, i.Equals(DataGridView1.Columns("Amount").Index), i.Equals(DataGridView1.Columns("Rate").Index)))
                            End If
                        Next

                        ' A row that throws is dropped, its message is recorded once, and the
                        ' export goes on with the next row.
                        oCSV.Add(String.Join(",", pArr))
                    Catch ex As Exception
                        If Not Errors.Contains(ex.Message) Then Errors.Add(ex.Message)
                    End Try
                End If
            Next

            If oCSV.Count > 1 Then

                Using FD As New SaveFileDialog With {
            .Filter = "CSV Files (*.csv)|*.csv",
            .Title = "Enter / select name of CSV file to Write / Save"}

                    If FD.ShowDialog = DialogResult.OK Then
                        Try
                            ' Adds ".csv" when it is missing and deletes any existing file before
                            ' writing UTF-8 text.
                            If Not FD.FileName.ToLower.EndsWith(".csv") Then FD.FileName &= ".csv"
                            If System.IO.File.Exists(FD.FileName) Then System.IO.File.Delete(FD.FileName)
                            File.WriteAllLines(FD.FileName, oCSV.ToArray, Encoding.UTF8)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Error writing CSV file", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        End Try
                    End If
                End Using
            ElseIf Errors.Count > 0 Then
                ' Collected errors are shown only when no data row was produced.
                MessageBox.Show(String.Join(vbCr, Errors.ToArray), "Error(s) collating CSV file contents", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Else : ToolStripStatusLabel1.Text = "No transactions to save to CSV file ..."
            End If

        End If

    End Sub

    ''' <summary>
    ''' Quotes every value and doubles embedded quotes, so He said "hi" becomes "He said ""hi""".
    ''' amt formats N2 and fxr N5, with fxr winning if both are set. Nothing, DBNull or a failed
    ''' conversion gives "".
    ''' </summary>
    Public Shared Function PrepForCSV(value As Object, Optional amt As Boolean = False, Optional fxr As Boolean = False) As String
        Try
            If Not IsNothing(value) AndAlso Not IsDBNull(value) Then
                ' Culture formatting can add group separators, such as 1234.5 becoming "1,234.50"
                ' in en-US; the quotes keep it as one field.
                Dim v As String = String.Format("""{0}""", CStr(If(Not amt AndAlso Not fxr, value, CDbl(value).ToString(If(fxr, "N5", "N2")))).Replace("""", """"""))
                Return v
            Else
                Return String.Join(String.Empty, """", """")
            End If

        Catch ex As Exception

            Return String.Format("""{0}""", String.Empty)
        End Try
    End Function

    Private Sub ToolStripButton6_Click(sender As Object, e As EventArgs) Handles ToolStripButton6.Click

        Process.Start("https://www.vendor-site.example/products/basic/")

    End Sub

    ''' <summary>
    ''' Relayouts the grid on resize only when it has rows.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        If Me.DataGridView1.RowCount > 0 Then
            UpdateGrid(True)
        End If

    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click

        Using form As New QIF_Settings

            form.ShowDialog()

        End Using

    End Sub

    ''' <summary>
    ''' Persists user settings whenever the form closes.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        My.Settings.Save()

    End Sub
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Try
            ' A failure to subscribe to display-setting changes is ignored.
            AddHandler SystemEvents.DisplaySettingsChanged, AddressOf SystemEvents_DisplaySettingsChanged
        Catch ex As Exception
        End Try

        ' An empty setting or "2.02" selects OFX2; any other stored value selects OFX1.
        If String.IsNullOrEmpty(My.Settings.OFXVersionSetting) OrElse My.Settings.OFXVersionSetting.Equals("2.02") Then
            OFX2.Checked = True
        Else
            OFX1.Checked = True
        End If

    End Sub

    Private Sub DataGridView1_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles DataGridView1.CellPainting
        ' For a cell with error text while the current cell is dirty, it paints everything except
        ' the icon, then paints the icon 18 pixels to the right inside a graphics container so the
        ' shift is undone afterwards; Handled suppresses default painting.
        If DataGridView1.IsCurrentCellDirty AndAlso Not String.IsNullOrEmpty(e.ErrorText) Then

            e.Paint(e.ClipBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ErrorIcon)

            Dim g As Drawing2D.GraphicsContainer = e.Graphics.BeginContainer()

            e.Graphics.TranslateTransform(18, 0)
            e.Paint(Me.ClientRectangle, DataGridViewPaintParts.ErrorIcon)

            e.Graphics.EndContainer(g)
            e.Handled = True
        End If
    End Sub

    Private Sub DataGridView1_MouseHover(sender As Object, e As EventArgs) Handles DataGridView1.MouseHover
        ' Converts the screen mouse position to grid coordinates for HitTest.
        Dim loc As New Point With {
            .X = Control.MousePosition.X - DataGridView1.PointToScreen(DataGridView1.Location).X + DataGridView1.Left,
            .Y = Control.MousePosition.Y - DataGridView1.PointToScreen(DataGridView1.Location).Y + DataGridView1.Top
        }


        Dim HTtest As DataGridView.HitTestInfo = DataGridView1.HitTest(loc.X, loc.Y)

        ' Shows the tooltip over a cell with error text; otherwise it hides the tooltip if it is
        ' active.
        If HTtest.RowIndex > -1 AndAlso HTtest.ColumnIndex > -1 AndAlso Not String.IsNullOrEmpty(DataGridView1(HTtest.ColumnIndex, HTtest.RowIndex).ErrorText) Then
            DisplayError(HTtest.ColumnIndex, HTtest.RowIndex)
        Else
            If frmToolTip.Active Then
                frmToolTip.Hide(DirectCast(sender, DataGridView))
            End If
        End If

    End Sub

    Public Sub DisplayError(ColumnIndex As Integer, rowIndex As Integer)
        Try
            If IsNothing(DataGridView1(ColumnIndex, rowIndex).ErrorText) Then Exit Sub

            With frmToolTip
                .ToolTipIcon = ToolTipIcon.Error
                .ToolTipTitle = "Data error."
            End With

            ' The tooltip sits just below the hovered cell, offset by the current cell's size
            ' rather than the hovered cell's; with no current cell the exception is swallowed and
            ' no tooltip appears.
            Dim CC As DataGridViewCell = DataGridView1.CurrentCell
            Dim rCurr As Rectangle = DataGridView1.GetCellDisplayRectangle(ColumnIndex, rowIndex, False)

            ' Show the tool tip and set the location relative to the current cell.
            frmToolTip.Show(DataGridView1(ColumnIndex, rowIndex).ErrorText, DataGridView1, rCurr.X + CInt(CC.Size.Width / 8), rCurr.Y + CC.Size.Height)

        Catch ex As Exception
        End Try

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The group box, data tables, work row and tooltip are disposed only when disposing
            ' and components exist; workRow may be Nothing.
            If disposing AndAlso components IsNot Nothing Then

                components.Dispose()
                Me.OGroupBox.Dispose()
                Me.HostTable.Dispose()
                Me.ActsTable.Dispose()
                Me.payeeTable.Dispose()
                Me.workRow?.Dispose()
                Me.frmToolTip.Dispose()

            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
