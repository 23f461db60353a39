' Provides a dialog for editing the payee table held in SerializedSettings.PayeeTable through a
' bound grid. It checks field lengths while cells are edited and marks over-long values across the
' whole grid, imports payees from a CSV file and exports them to one, and deletes one payee or all
' payees from the keyboard. Bulk changes first unbind the grid (DataSource = Nothing), then call
' Payees_Load again to rebind, size and sort it and to restart the colouring pass. Closing through
' Button1 drops rows with blank names and recolours the Payee cells of Form1's grid against
' Form1.inTable.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Public Class Payees
    Private ReadOnly colsWidth As Integer = 0
    ''' <summary>
    ''' Visible columns gathered by the ColumnAdded handler, at most one per column name, so
    ''' rebinding does not add them again.
    ''' </summary>
    Private ReadOnly cols As New List(Of DataGridViewColumn)
    ''' <summary>
    ''' Shows its icon beside the cell's editing control rather than on the grid cell itself.
    ''' </summary>
    Private ReadOnly ep As New ErrorProvider
    ''' <summary>
    ''' Editing control captured in CellValidating; while it is Nothing, SetDGError does nothing.
    ''' </summary>
    Private ec As Control = Nothing
    ''' <summary>
    ''' Only the column index (X) of the current cell is stored.
    ''' </summary>
    Private curAdd As Integer = 0 'current cell's coords while editing or adding row

    ''' <summary>
    ''' Runs at first load and again whenever the grid has been unbound for a bulk change, so every
    ''' step here must be safe to repeat on a rebound grid.
    ''' </summary>
    Private Sub Payees_Load(sender As Object, e As EventArgs) Handles Me.Load
        StartPosition = FormStartPosition.CenterParent
        TransparentDGV1.DataSource = SerializedSettings.PayeeTable
        ' Set once the columns are bound: Mono sizes a column at once, before the new row has all its cells.
        For Each col As DataGridViewColumn In TransparentDGV1.Columns : col.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells : Next
        ' With each column already set to AllCells, the grid-wide mode is turned off and one
        ' AutoResizeColumns call measures every cell once.
        TransparentDGV1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        TransparentDGV1.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        TransparentDGV1.DefaultCellStyle.SelectionBackColor = Color.Gainsboro
        TransparentDGV1.DefaultCellStyle.SelectionForeColor = Color.Black
        ' A DataTable binds through its DefaultView, so sorting the view orders the grid rows by
        ' Name; the ColumnAdded handler disables header sorting so this order stays.
        SerializedSettings.PayeeTable.DefaultView.Sort = "Name ASC"

        Dim colsW = TransparentDGV1.Columns.Cast(Of Object).
                    Where(Function(x As DataGridViewColumn) x.Visible = True).
                    Select(Function(x As DataGridViewColumn) x.Width).Sum
        Try
            ' Sums the widths of the visible columns only, so the hidden column 0 does not count.
            Dim sum = TransparentDGV1.Columns.Cast(Of Object)().
                Where(Function(x As DataGridViewColumn) x.Visible = True).
                Select(Function(x As DataGridViewColumn) x.Width).Sum()

            ' When the content is narrower than the parent, columns 1 and 2 share the spare width
            ' and STATE keeps its content width; for example, visible widths of 410 in a 600 wide
            ' parent leave 190 to spread. Any of the three caught exception types leaves the
            ' widths as they were measured.
            If sum < TransparentDGV1.Parent.Width Then
                TransparentDGV1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                TransparentDGV1.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                TransparentDGV1.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                TransparentDGV1.Columns("STATE").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            End If
        Catch oore As ArgumentOutOfRangeException
        Catch ieae As ComponentModel.InvalidEnumArgumentException
        Catch ioe As InvalidOperationException
        End Try

        SplitContainer1.SplitterDistance = 37
        ' Leaves the lower pane twice Button1's height; for example, a height of 400 and a button
        ' of 23 give a distance of 354.
        SplitContainer2.SplitterDistance = SplitContainer2.Height - Button1.Height * 2

        ' The worker thread at once marshals PerformUIOperations back to the UI thread with
        ' Invoke, so the colouring runs only after the current handler has returned and the
        ' message loop is running again.
        Dim t = New System.Threading.Thread(AddressOf PerformUIOperations)
        t.Start()
    End Sub

    'Checks if value of a cell is proper for the StringLength attribute and marks red any invalid entry
    Private Sub PerformUIOperations()
        ' On the worker thread InvokeRequired is true, so the method re-enters itself on the UI
        ' thread, where the Else branch does the work.
        If TransparentDGV1.InvokeRequired Then
            TransparentDGV1.Invoke(New MethodInvoker(AddressOf PerformUIOperations))
        Else
            ' The starting value is never read, because each cell overwrites it.
            Dim c As Integer = 1
            For Each r As DataGridViewRow In TransparentDGV1.Rows
                For Each tc As DataGridViewCell In r.Cells
                    c = tc.ColumnIndex
                    Try
                        ' Column 1 is name, 2 address, 3 city, 4 state, 5 postal code and 6
                        ' country; column 0 is hidden and is not checked. Here country is marked
                        ' only when longer than 3, while CellValidating requires exactly 3.
                        Select Case c
                            Case 1, 2, 3
                                ' For example, a 40-character name turns red and gets the
                                ' ErrorText "Name can not be longer than 32 chars long (40
                                ' chars)."; setting ErrorText to Nothing removes the grid's error
                                ' icon.
                                tc.Style.ForeColor = If(tc.FormattedValue.ToString.Length > 32, Color.Red, Color.Black)
                                tc.Style.SelectionForeColor = If(tc.FormattedValue.ToString.Length > 32, Color.Red, Color.Black)
                                ' The nested If maps column 2 to Address, column 1 to Name and any
                                ' other column (here only 3) to City.
                                tc.ErrorText = If(tc.FormattedValue.ToString.Length > 32, $"{If(c = 2, "Address ", If(c = 1, "Name ", "City "))}can not be longer than 32 chars long ({tc.FormattedValue.ToString.Length} chars).", Nothing)
                            Case 4
                                tc.Style.ForeColor = If(tc.FormattedValue.ToString.Length > 5, Color.Red, Color.Black)
                                tc.Style.SelectionForeColor = If(tc.FormattedValue.ToString.Length > 5, Color.Red, Color.Black)
                                tc.ErrorText = If(tc.FormattedValue.ToString.Length > 5, $"State can not be longer than 5 chars long ({tc.FormattedValue.ToString.Length} chars).", Nothing)
                            Case 5
                                tc.Style.ForeColor = If(tc.FormattedValue.ToString.Length > 11, Color.Red, Color.Black)
                                tc.Style.SelectionForeColor = If(tc.FormattedValue.ToString.Length > 11, Color.Red, Color.Black)
                                tc.ErrorText = If(tc.FormattedValue.ToString.Length > 11, $"Postal code can not be longer than 11 chars long ({tc.FormattedValue.ToString.Length} chars).", Nothing)
                            Case 6 'country
                                tc.Style.ForeColor = If(tc.FormattedValue.ToString.Length > 3, Color.Red, Color.Black)
                                tc.Style.SelectionForeColor = If(tc.FormattedValue.ToString.Length > 3, Color.Red, Color.Black)
                                tc.ErrorText = If(tc.FormattedValue.ToString.Length > 3, $"3 Letter country code required!{vbCrLf}Country is denoted by 3 letters ({tc.FormattedValue.ToString.Length} chars).", Nothing)
                        End Select
                    Catch ioe As InvalidOperationException
                    Catch oore As ArgumentOutOfRangeException
                    Catch ex As Exception
                    End Try
                Next tc
            Next r
        End If
    End Sub

    ''' <summary>
    ''' Places the icon at the right of the editing control with padding -15, which draws it inside
    ''' the control's bounds. The returned flag tells whether an editing control was present, but
    ''' the callers here ignore it.
    ''' </summary>
    Private Function SetDGError(errText As String) As Boolean
        If IsNothing(ec) Then Return False

        ep.SetError(ec, errText)
        ep.SetIconAlignment(ec, ErrorIconAlignment.MiddleRight)
        ep.SetIconPadding(ec, -15)
        ec.Refresh()

        Return True
    End Function

    ''' <summary>
    ''' Clears every error icon of ep and resets the cell to black. This runs only after validation
    ''' has let the edit end.
    ''' </summary>
    Private Sub TransparentDGV1_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles TransparentDGV1.CellEndEdit
        ep.Clear()
        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Black
    End Sub
    ''' <summary>
    ''' The new-row placeholder is skipped, so an empty new row never blocks the user from leaving
    ''' it. Setting e.Cancel keeps the cell in edit mode until its value passes.
    ''' </summary>
    Private Sub TransparentDGV1_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles TransparentDGV1.CellValidating
        If Not TransparentDGV1.Rows(e.RowIndex).IsNewRow Then
            ' Captured before the checks, so SetDGError attaches its icon to this cell's editor.
            ec = DirectCast(sender, DataGridView).EditingControl
            Select Case e.ColumnIndex
                Case 0
                Case 1, 2, 3
                    If e.FormattedValue.ToString.Length > 32 Then
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
                        ' The nested If here is written in a different order from
                        ' PerformUIOperations but gives the same mapping: 1 is Name, 2 is Address
                        ' and 3 is City.
                        SetDGError($"{If(e.ColumnIndex = 1, "Name ", If(e.ColumnIndex = 2, "Address ", "City "))}can not be longer than 32 chars long ({e.FormattedValue.ToString.Length} chars).")
                        e.Cancel = True
                    Else
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Black
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).ErrorText = Nothing
                    End If
                Case 4 'state
                    If e.FormattedValue.ToString.Length > 5 Then
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
                        SetDGError($"State can not be longer than 5 chars long ({e.FormattedValue.ToString.Length} chars).")
                        e.Cancel = True
                    Else
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Black
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).ErrorText = Nothing
                    End If
                Case 5 'zip
                    If e.FormattedValue.ToString.Length > 11 Then
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
                        SetDGError($"Postal code can not be longer than 11 chars long ({e.FormattedValue.ToString.Length} chars).")
                        e.Cancel = True
                    Else
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Black
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).ErrorText = Nothing
                    End If
                Case 6 'country
                    ' Country must be exactly 3 characters; for example, "US" (2) and "" (0) are
                    ' both rejected.
                    If e.FormattedValue.ToString.Length <> 3 Then
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
                        SetDGError($"3 Letter country code required!{vbCrLf}Country is denoted by 3 letters ({e.FormattedValue.ToString.Length} chars).")
                        e.Cancel = True
                    Else
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Black
                        TransparentDGV1(e.ColumnIndex, e.RowIndex).ErrorText = Nothing
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Runs once for each column when the grid is bound. The header text comes from the Caption of
    ''' the DataTable column at the same index, so this handler relies on the DataSource being a
    ''' DataTable.
    ''' </summary>
    Private Sub DataGridView1_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles TransparentDGV1.ColumnAdded
        With e.Column
            .SortMode = DataGridViewColumnSortMode.NotSortable
            .HeaderText = CType(DirectCast(sender, DataGridView).DataSource, DataTable).Columns(e.Column.Index).Caption
            .Visible = If(e.Column.Index = 0, False, True)
        End With

        ' The name check keeps one entry per column across rebinds. Column 0 is never visible, so
        ' it is never added.
        If e.Column.Visible And Not cols.Select(Function(x) x.Name).ToArray.Contains(e.Column.Name) Then cols.Add(e.Column)
    End Sub

    ''' <summary>
    ''' Also acts as the close path: blank-named payees are dropped, Form1's payee cells are
    ''' recoloured when Form1.inTable has entries, and the Finally block always updates
    ''' Form1.PayeeCount and closes the dialog.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            ' Column 1 holds the name; a row is selected when that value is DBNull or only
            ' whitespace.
            Dim rows = SerializedSettings.PayeeTable.Rows.Cast(Of Object).Where(Function(x) IsDBNull(DirectCast(x, DataRow)(1)) OrElse String.IsNullOrEmpty(CStr(DirectCast(x, DataRow)(1)).Trim)).Select(Function(x) CType(x, DataRow))
            ' ToArray takes a snapshot first, because removing rows while the lazy query still
            ' enumerates Rows would change the collection under it.
            For Each r In rows.ToArray
                SerializedSettings.PayeeTable.Rows.Remove(r)
            Next
            If Form1.inTable.Count > 0 Then
                With Form1.SPLabel
                    ' Adding Form1's label to this form moves it here while the work runs; the
                    ' Finally block removes it again.
                    If Not Controls.Contains(Form1.SPLabel) Then Controls.Add(Form1.SPLabel)
                    .Visible = True
                    .BringToFront()
                    .StrapLine = "Updating payees. Please wait ..."
                    ' The recolouring runs between UpdateGrid(False) and UpdateGrid(True).
                    Form1.UpdateGrid(False)
                    For Each tRow As DataGridViewRow In Form1.DataGridView1.Rows
                        Try
                            With tRow.Cells("Payee")
                                If IsDBNull(.Value) Then Continue For
                                ' Red marks a payee longer than 32 characters, green one that is
                                ' in Form1.inTable, and black any other. Null payees were already
                                ' skipped by Continue For.
                                .Style.ForeColor = If(Not IsDBNull(.Value) AndAlso .Value.ToString.Length > 32, Color.Red, If(Form1.inTable.Contains(CStr(.Value)), Color.Green, Color.Black))
                                .Style.SelectionForeColor = If(Not IsDBNull(.Value) AndAlso .Value.ToString.Length > 32, Color.Red, If(Form1.inTable.Contains(CStr(.Value)), Color.Green, Color.Black))
                                ' The payee is bold and underlined when the row's "cb" cell is
                                ' true.
                                .Style.Font = New Font("Tahoma", 8.25F, If(CBool(tRow.Cells("cb").Value), FontStyle.Bold Or FontStyle.Underline, FontStyle.Regular))
                            End With
                        Catch oore As ArgumentOutOfRangeException
                        Catch ioe As InvalidOperationException
                        End Try
                    Next
                    Form1.UpdateGrid(True)
                End With
            End If
        Catch ane As ArgumentNullException
        Catch oe As OverflowException
        Finally
            ' Counts the distinct names that appear both in Form1.payeeTable and among the grid's
            ' non-null Payee values. For example, names {A,B,C} and payees {A,A,C,D} give {A,C},
            ' so the text is "2".
            Form1.PayeeCount.Text = Form1.payeeTable.Rows.Cast(Of Object).Select(Function(x) CStr(CType(x, DataRow)("NAME"))).ToList.Intersect(Form1.DataGridView1.Rows.Cast(Of Object).Where(Function(x) Not IsDBNull(DirectCast(x, DataGridViewRow).Cells("Payee").Value)).Select(Function(x) CStr(CType(x, DataGridViewRow).Cells("Payee").Value)).ToList).Count.ToString
            Form1.SPLabel.Visible = False
            If Controls.Contains(Form1.SPLabel) Then Controls.Remove(Form1.SPLabel)
            Close()
        End Try
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        Try
            With e.Graphics
                ' The gradient covers the whole panel, running from khaki at the top to saddle
                ' brown at the bottom.
                Dim rc As New Rectangle(Point.Empty, DirectCast(sender, Panel).Size)
                Dim c1 As Color = Color.Khaki
                Dim c2 As Color = Color.SaddleBrown
                Using br As New Drawing2D.LinearGradientBrush(rc, c1, c2, Drawing2D.LinearGradientMode.Vertical)
                    .FillRectangle(br, rc)
                End Using

            End With
        Catch ane As ArgumentNullException
        End Try
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' set it here instead of designer
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    ''' <summary>
    ''' Only the cell the user entered the new row through gets a default. Columns 1 and 2 get an
    ''' empty string; 4, 6 and 7 get "N/A"; 0, 3 and 5 are left alone. An X of -1 falls outside the
    ''' range check and nothing is set.
    ''' </summary>
    Private Sub TransparentDGV1_DefaultValuesNeeded(sender As Object, e As DataGridViewRowEventArgs) Handles TransparentDGV1.DefaultValuesNeeded
        curAdd = DirectCast(sender, DataGridView).CurrentCellAddress.X 'get current cell's coords on entering new row
        If curAdd >= 0 AndAlso curAdd <= 7 Then
            Select Case curAdd
                Case 0, 3, 5
                Case 1, 2
                    e.Row.Cells(curAdd).Value = String.Empty
                Case Else
                    e.Row.Cells(curAdd).Value = "N/A"
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Each accepted line needs exactly 7 fields, separated by a comma or a semicolon, with a
    ''' non-blank first field as the name. Field n goes to table column n+1; for an existing name
    ''' only fields 1 to 6 are written, so the stored name stays as it is.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Using ofd As New OpenFileDialog
            ofd.Title = "Select Payees' CSV file"
            ofd.Filter = "*.csv|*.CSV"
            If ofd.ShowDialog = DialogResult.OK Then
                Dim ie As New List(Of String)
                With New TextFieldParser(ofd.FileName, System.Text.Encoding.UTF8)
                    .HasFieldsEnclosedInQuotes = True
                    .Delimiters = New String() {",", ";"}
                    Try
                        Dim fields As String() = {}
                        Dim r2 As DataRow = Nothing
                        ' The name list is taken once before reading, so a name first added by
                        ' this file is not found for later lines of the same file; those lines add
                        ' another row.
                        Dim lst = SerializedSettings.PayeeTable.Rows.Cast(Of Object).Select(Function(x) CStr(DirectCast(x, DataRow)(1))).ToArray
                        TransparentDGV1.DataSource = Nothing
                        While Not .EndOfData
                            Try
                                fields = .ReadFields
                                If fields.Count = 7 AndAlso Not String.IsNullOrEmpty(fields(0).Trim) Then
                                    'search if exists by comparing names
                                    If lst.Contains(fields(0).Trim) Then 'if yes add this and all other rows only to it
                                        ' The match is case-sensitive and against the trimmed
                                        ' name; the first matching row is updated.
                                        r2 = (From n As DataRow In SerializedSettings.PayeeTable.Rows Where n.Item(1).Equals(fields(0).Trim) _
                                        Select n).FirstOrDefault
                                        r2.BeginEdit()
                                        For n = 1 To fields.Count - 1
                                            r2.Item(n + 1) = fields(n)
                                        Next n
                                        r2.EndEdit()
                                    Else 'if not add the row
                                        r2 = SerializedSettings.PayeeTable.NewRow()
                                        For n = 0 To fields.Count - 1
                                            r2.Item(n + 1) = fields(n)
                                        Next n

                                        SerializedSettings.PayeeTable.Rows.Add(r2)
                                    End If
                                    ' Commits each line on its own, so the table has no pending
                                    ' changes when the grid is rebound.
                                    SerializedSettings.PayeeTable.AcceptChanges()
                                Else
                                    ie.Add($"Unable to add item: {String.Join(",", fields)}")
                                End If

                            Catch mfle As MalformedLineException
                                ' Each distinct exception message is recorded once, and reading
                                ' continues with the next line.
                                If Not ie.Contains(mfle.Message) Then ie.Add(mfle.Message)
                            Catch ane As ArgumentNullException
                                If Not ie.Contains(ane.Message) Then ie.Add(ane.Message)
                            Catch oe As OverflowException
                                If Not ie.Contains(oe.Message) Then ie.Add(oe.Message)
                            Catch irce As InRowChangingEventException
                                If Not ie.Contains(irce.Message) Then ie.Add(irce.Message)
                            Catch drie As DeletedRowInaccessibleException
                                If Not ie.Contains(drie.Message) Then ie.Add(drie.Message)
                            Catch ce As ConstraintException
                                If Not ie.Contains(ce.Message) Then ie.Add(ce.Message)
                            Catch roe As ReadOnlyException
                                If Not ie.Contains(roe.Message) Then ie.Add(roe.Message)
                            Catch nnae As NoNullAllowedException
                                If Not ie.Contains(nnae.Message) Then ie.Add(nnae.Message)
                            End Try
                        End While
                        ' Mono's grid fails on rows added to its bound, sorted view: it is unbound while they are read, then bound again.
                        Payees_Load(Me, EventArgs.Empty)
                    Finally
                        .Dispose()
                    End Try
                    ' Strips the "Unable to add item:" prefix, leaving the raw fields; for
                    ' example, "Unable to add item: a,b" becomes "a,b".
                    Dim errRem As String() = ie.ToArray.Where(Function(x) x.StartsWith("Unable to add item")).Select(Function(x) x.Replace("Unable to add item:", String.Empty).Trim).ToArray()
                    If errRem IsNot Nothing AndAlso errRem.Count > 0 Then
                        MessageBox.Show($"The following payees could not be loaded:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, errRem)}", "Error loading lines",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' When lines were rejected for their field count or a blank name, only
                        ' those lines are shown and the exception messages are not reported.
                        Return
                    End If

                    If ie.Count > 0 Then
                        MessageBox.Show($"The following error(s) occured while loading payees' CSV.:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, ie.ToArray)}", "Error(s) loading lines",
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                End With
            End If
        End Using
    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' The grid's new-row line is counted too, so more than one row means at least one payee to
        ' export.
        If TransparentDGV1.RowCount > 1 Then
            Dim sfd As New SaveFileDialog With {
                .Title = "Select / Enter payees' file name",
                .Filter = "*.csv|*.CSV"
            }

            Using sfd
                If sfd.ShowDialog() = DialogResult.OK Then
                    Dim er As New List(Of String)
                    Try
                        ' Joins each row's values with "," between them; for example, {5, Acme,
                        ' Main} gives 5","Acme","Main. Rows are taken in table order, not in the
                        ' sorted view's order.
                        Dim items = SerializedSettings.PayeeTable.Rows.Cast(Of Object).Select(Function(x) String.Join(""",""", CType(x, DataRow).ItemArray)).ToArray()
                        Using sw As New StreamWriter(sfd.FileName, append:=False)
                            For Each i In items
                                Try
                                    ' Cuts after the first comma plus 2, which drops column 0 and
                                    ' its closing quote. In 5","Acme","Main the first comma is at
                                    ' index 2, so the text from index 4 is wrapped in quotes:
                                    ' "Acme","Main". This gives the same layout the import reads.
                                    sw.WriteLine($"""{i.Substring(Array.IndexOf(i.ToCharArray, ","c) + 2)}""")
                                Catch ode As ObjectDisposedException
                                    If Not er.Contains(ode.Message) Then er.Add(ode.Message)
                                Catch ioe As IOException
                                    If Not er.Contains(ioe.Message) Then er.Add(ioe.Message)
                                Catch oore As ArgumentOutOfRangeException
                                    If Not er.Contains(oore.Message) Then er.Add(oore.Message)
                                Catch ae As ArgumentNullException
                                    If Not er.Contains(ae.Message) Then er.Add(ae.Message)
                                End Try
                            Next
                        End Using
                    Catch ane As ArgumentNullException
                        If Not er.Contains(ane.Message) Then er.Add(ane.Message)
                    Catch ae As ArgumentException
                        If Not er.Contains(ae.Message) Then er.Add(ae.Message)
                    Catch ice As InvalidCastException
                        If Not er.Contains(ice.Message) Then er.Add(ice.Message)
                    Catch ce As ConstraintException
                        If Not er.Contains(ce.Message) Then er.Add(ce.Message)
                    Catch roe As ReadOnlyException
                        If Not er.Contains(roe.Message) Then er.Add(roe.Message)
                    Catch nna As NoNullAllowedException
                        If Not er.Contains(nna.Message) Then er.Add(nna.Message)
                    Catch drie As DeletedRowInaccessibleException
                        If Not er.Contains(drie.Message) Then er.Add(drie.Message)
                    End Try
                    If er.Count > 0 Then MessageBox.Show($"The following error(s) occured while exporting payees to CSV:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, er.ToArray)}", "Error(s) loading lines",
                                                 MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        End If
    End Sub

    ' Mono's grid takes Delete and F4 for itself before the form's KeyPreview sees them.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' The exact comparison lets modified keys such as Shift+Delete through to the normal
        ' handling.
        If keyData <> Keys.Delete AndAlso keyData <> Keys.F4 Then Return MyBase.ProcessCmdKey(msg, keyData)
        Payees_KeyDown(Me, New KeyEventArgs(keyData))
        ' Returning True consumes the key, so Payees_KeyDown runs once from here and not again
        ' from the key event.
        Return True
    End Function

    ''' <summary>
    ''' Delete asks with Yes as the default button; F4 clears every payee and asks with No as the
    ''' default.
    ''' </summary>
    Private Sub Payees_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Delete
                If Not TransparentDGV1.CurrentCell Is Nothing Then
                    If SerializedSettings.PayeeTable.Rows.Count > 0 Then
                        Dim CellVal = TransparentDGV1.CurrentRow.Cells("NAME").Value
                        If MessageBox.Show($"You are trying to delete payee: {CellVal}{vbCrLf}Do you wish to continue?", "Delete payee.",
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) =
                                        Windows.Forms.DialogResult.Yes Then
                            Try
                                ' Removes the first table row whose NAME equals the current row's
                                ' NAME, so when names repeat, that row may not be the one
                                ' selected.
                                Dim dr = (From n As DataRow In SerializedSettings.PayeeTable.Rows Where n.Item("NAME").Equals(CellVal) _
                                        Select n).FirstOrDefault
                                TransparentDGV1.DataSource = Nothing
                                SerializedSettings.PayeeTable.Rows.Remove(dr)
                                SerializedSettings.PayeeTable.AcceptChanges()
                            Catch ex As ArgumentNullException
                            Catch ex As ArgumentException
                            Catch ex As InvalidCastException
                            Catch ex As Data.DeletedRowInaccessibleException
                            End Try

                        End If
                    End If
                End If
            Case Keys.F4
                If SerializedSettings.PayeeTable.Rows.Count > 0 Then
                    If MessageBox.Show($"This action will delete all payees and is not reversible.{vbCrLf}Do you wish to continue?", "Purging payees.",
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) =
                                        Windows.Forms.DialogResult.Yes Then
                        TransparentDGV1.DataSource = Nothing
                        SerializedSettings.PayeeTable.Rows.Clear()
                    End If
                End If
        End Select
        ' Mono's grid keeps the cells of rows taken from its bound view: it is unbound before, bound again after.
        If TransparentDGV1.DataSource Is Nothing Then Payees_Load(Me, EventArgs.Empty)
    End Sub
End Class
