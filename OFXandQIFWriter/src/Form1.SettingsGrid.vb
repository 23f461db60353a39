Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.ComponentModel
Imports System.IO

Partial Public Class Form1
    Inherits Form


#Region "Form1 Methods"


    Private Sub DataGridView2_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView2.CellValueChanged

        ' Update the account grid and FX button with the settings for default currency and FX rates

        ' Mono also raises this from Rows.Add in Form1_Load, before the accounts grid is bound;
        ' that call is skipped.
        If e.ColumnIndex = 1 AndAlso e.RowIndex = 2 AndAlso DataGridView3.DataSource IsNot Nothing Then ' If user changes currency code on sheet

            Dim currency As String = CStr(DirectCast(sender, DataGridView).Rows(2).Cells(1).Value) ' Save Currency code

            My.Settings.Currency = currency
            My.Settings.Save()

            ' The grid row index is taken from the DataTable row index, so grid rows must stay in
            ' table order; a sorted or filtered grid would update the wrong rows.
            For Each dr As DataRow In DirectCast(DataGridView3.DataSource, DataTable).Rows ' For each account in list of Accounts

                workRow = DataGridView3.Rows(DirectCast(DataGridView3.DataSource, DataTable).Rows.IndexOf(dr)) ' Update work row

                With DataGridView3.Rows(DirectCast(DataGridView3.DataSource, DataTable).Rows.IndexOf(dr)) ' Select work row by index of current data row.

                    ' Accounts in the base currency always convert at 1, so their rate is fixed
                    ' and locked.
                    If CStr(.Cells(3).Value) = currency Then
                        ' If currency code is current base currency set FX rate column to 1
                        .Cells("Rate").Value = 1 ' Set Value to 1 (Not editable for the base currency)
                        .Cells("Rate").ReadOnly = True ' Make read only
                        .Cells("Rate").Style = New DataGridViewCellStyle With {
                            .BackColor = Color.LightGray,
                            .ForeColor = Color.Black,
                            .SelectionBackColor = Color.LightGray,
                            .SelectionForeColor = Color.Black} ' Make background of cell grey so user can see that cell will not be taking user input

                    Else ' If currency code is any value other than current base currency
                        .Cells("Rate").Style.BackColor = Color.White ' Make sure background is white
                        .Cells("Rate").Style.SelectionBackColor = Color.Blue ' Make sure selection colour is standard blue mark

                        If serialFX.ContainsKey(CStr(dr(3)) & currency) Then

                            ' Rates are keyed by account currency followed by base currency, e.g.
                            ' "EUR" & "GBP" gives "EURGBP". The dates are sorted ascending, so
                            ' First takes the rate with the earliest date.
                            .Cells("Rate").Value = (From FXrate In serialFX(CStr(dr(3)) & currency).Keys Order By FXrate Select serialFX(CStr(dr(3)) & currency)(FXrate)).First

                        Else
                            ' An account with no stored rate for this currency pair is left
                            ' editable, and red text marks the default of 1 as needing input.
                            .Cells("Rate").ReadOnly = False ' Reset cell to allow user input
                            .Cells("Rate").Value = 1 ' Set to 1 as default FX conversion rate.
                            .Cells("Rate").Style = New DataGridViewCellStyle With {
                                .ForeColor = Color.Red,
                                .SelectionForeColor = Color.Red,
                                .SelectionBackColor = Color.LightBlue} ' Set colour of cell so that user can see that cell will be taking user input.

                        End If
                    End If

                End With

            Next

            Dim CurrentCurrencyCodes = DataGridView1.Rows.Cast(Of Object)().Select(Function(x) DirectCast(x, DataGridViewRow).Cells("Currency").Value).ToList.Distinct
            ' Enabled only when at least one code exists and the codes are mixed or differ from
            ' the base. For example, all rows "GBP" with base "GBP" disables it, while "GBP" and
            ' "USD" enables it.
            FXButton.Enabled = (CurrentCurrencyCodes.Count > 1 OrElse Not CurrentCurrencyCodes.Contains(currency)) AndAlso CurrentCurrencyCodes.Count > 0  ' Set enabled status on Preview FX transactions button

        End If

    End Sub

    Private Sub DataGridView2_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView2.CurrentCellDirtyStateChanged

        If TypeOf DirectCast(sender, DataGridView).CurrentCell Is CalendarCell _
        OrElse TypeOf DirectCast(sender, DataGridView).CurrentCell Is DataGridViewComboBoxCell Then
            DirectCast(sender, DataGridView).EndEdit()
            DirectCast(sender, DataGridView).CommitEdit(DataGridViewDataErrorContexts.Commit)
            ' Moving the current cell after committing ends editing of the calendar or combo cell,
            ' so CellValueChanged has already run with the new value. This requires the grid to
            ' have at least four rows.
            DirectCast(sender, DataGridView).CurrentCell = DirectCast(sender, DataGridView).Rows(3).Cells(1)
        End If

    End Sub

    Private Sub ToolStripButton3_Click(sender As Object, e As EventArgs) Handles FXButton.Click

        Array.ForEach(Of String)({"Currency", "Rate"}, Sub(x) UpdateGridFX(sender, x))
        ' The button text alternates between "Hide FX" and "Show FX" on each click.
        DirectCast(sender, ToolStripButton).Text = If(DirectCast(sender, ToolStripButton).Text = "Hide FX", "Show FX", "Hide FX")
        UpdateGrid(True)

    End Sub

    Private Sub DataGridView3_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView3.CurrentCellDirtyStateChanged

        If DataGridView3.IsCurrentCellDirty Then

            ' Committing as soon as the cell is dirty applies checkbox and combo changes at once,
            ' without waiting for the cell to lose focus.
            DataGridView3.CommitEdit(DataGridViewDataErrorContexts.Commit)

        End If

    End Sub

    ''' <summary>
    ''' Handling DataError stops the grid from showing its default error dialog for bad values.
    ''' </summary>
    Private Sub DataGridView3_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView3.DataError
    End Sub

    Private Sub DataGridView3_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles DataGridView3.EditingControlShowing

        ' Typed input in column 1 is capped at 22 characters, the same limit RowsAdded applies to
        ' loaded rows.
        DirectCast(DataGridView3.Columns(1), DataGridViewTextBoxColumn).MaxInputLength = 22

    End Sub

    Private Sub DataGridView3_Paint(sender As Object, e As PaintEventArgs) Handles DataGridView3.Paint
    End Sub

    Private Sub DataGridView3_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles DataGridView3.RowsAdded

        ' Format data for consistent presentation

        Try
            ' If Balance or Rate cannot convert to Decimal, the exception skips the truncation
            ' below for this row.
            Dim test = CDec(DirectCast(sender, DataGridView).Rows(e.RowIndex).Cells("Balance").Value) *
               CDec(DirectCast(sender, DataGridView).Rows(e.RowIndex).Cells("Rate").Value)

            ' The match keeps at most the first 22 characters and stops at a line break, so a
            ' 30-character value keeps only its first 22.
            DirectCast(sender, DataGridView).Rows(e.RowIndex).Cells("Dummy").Value =
            New Regex(".{0,22}").Match(CStr(DirectCast(sender, DataGridView).Rows(e.RowIndex).Cells("Dummy").Value).Trim)

            DirectCast(sender, DataGridView).Rows(e.RowIndex).Cells("Name").Value =
            New Regex(".{0,22}").Match(CStr(DirectCast(sender, DataGridView).Rows(e.RowIndex).Cells("Name").Value).Trim)

        Catch ex As Exception
            ' Nothing to do
        End Try

    End Sub

    Private Sub ToolStripButton5_Click(sender As Object, e As EventArgs) Handles ToolStripButton5.Click

        If Not Payees.Visible Then
            Using db As New Payees
                db.ShowDialog()
            End Using
        End If

    End Sub

    Private Sub ToolStripButton4_Click(sender As Object, e As EventArgs) Handles ToolStripButton4.Click

        If Not Scripts.Visible Then ' Make sure scripting browser is not already open

            Try

                ' Older Windows versions raise an exception here, which is ignored so the script
                ' window still opens.
                NativeMethods.SetProcessDpiAwareness(Process_DPI_Awareness.Process_DPI_Unaware)

            Catch ex As Exception
                ' Supress start up error when running on vista or XP

            End Try

            Try

                Using ScriptBrowser As New Scripts With {
                     .StartPosition = FormStartPosition.CenterParent
                    }

                    ScriptBrowser.ShowDialog(Me)

                End Using

            Catch ex As Exception
                ' Supress error if form is already open
            End Try

        End If

    End Sub

    Private Sub QIF_Click(sender As Object, e As EventArgs) Handles QifButton.Click

        If Not CheckGridViewEdit() Then Exit Sub

        ' Create file dialog and set up QIF file filter on extension
        Dim SaveFileDialog As New SaveFileDialog With {
                .Filter = "QIF Files (*.qif)|*.qif",
                .Title = "Enter or Select name of QIF file to Save or Overwrite"
                }

        ' Show the dialog and if the user clicks OK, then save output data to file
        Using OFDialog As SaveFileDialog = SaveFileDialog

            If OFDialog.ShowDialog() <> DialogResult.OK Then Exit Sub

            ' A date format is requested before writing when none is stored; the Select below
            ' falls back to the short date when the setting is not 2 to 8.
            If String.IsNullOrEmpty(My.Settings.QIFDate) Then QIF_Settings.ShowDialog(Me)

            Dim qif As New StringBuilder
            Dim currentTransaction As DataRow = Nothing
            Dim currentAccount As String = Nothing
            Dim FXusedTrans As New List(Of String)
            Dim hostRowList As List(Of DataRow) = Nothing

            ' Retrieve the transactions that are not hidden
            Dim hostRows = (From RList In HostTable.Rows
                            Where Not CBool(DirectCast(RList, DataRow)(0)) Select DirectCast(RList, DataRow)).ToList

            ' Retrieve a list of accounts that have data in the data grid view for adding to QIF file header
            Dim currentAccountNames = (From RList In hostRows Select CStr(RList("Account"))).Distinct.ToList

            Dim Amount As String = Nothing
            Dim currentAccountRow As DataRow = Nothing

            ' Retrieve a list of Payees in the Payee table
            Dim PayeeNames = (From RList In SerializedSettings.PayeeTable.Rows Select CStr(DirectCast(RList, DataRow)("NAME"))).ToList

            ' en-US formats numbers with "." as the decimal mark and "," for grouping, e.g.
            ' 1,234.50.
            Dim uk As New CultureInfo("en-US")
            Dim local As CultureInfo = CultureInfo.CurrentCulture
            Dim FormatSeparator As String = local.DateTimeFormat.DateSeparator
            Dim currentAccountType As String = Nothing

            For Each currentAccount In currentAccountNames ' For each account in the list of accounts

                ' Retrieve the first account data row for the current account.
                currentAccountRow = (From RList In DirectCast(DataGridView3.DataSource, DataTable).Rows
                                     Where CStr(DirectCast(RList, DataRow)(1)) = currentAccount
                                     Select DirectCast(RList, DataRow)).FirstOrDefault

                ' Only "Current / Checking", "Current Account" and "Savings / Deposit" map to Bank;
                ' any other type maps to CCard. An account missing from the grid is treated as Bank.
                currentAccountType = If({"Current / Checking", "Current Account", "Savings / Deposit"}.Contains(If(IsNothing(currentAccountRow),
                                  "Current / Checking", CStr(currentAccountRow(2)))), "Bank", "CCard") ' Query the account type settings data row

                Dim Transdate As String = Nothing
                Dim Translongdate As Date = Nothing

                ' With more than one account, each section needs an !Account block so the importer
                ' can tell them apart.
                If My.Settings.QIFHead OrElse currentAccountNames.Count > 1 Then ' Add header to QIF file including account names


                    qif.Append("!Account" & vbCrLf &
                                         "N" & currentAccount & vbCrLf &
                                         "T" & currentAccountType & vbCrLf &
                                         "^" & vbCrLf)

                End If

                qif.Append("!Type:" & currentAccountType & vbCrLf)

                ' For each transaction of the current account
                For Each currentTransaction In (From RList In hostRows Where CStr(RList("Account")) = currentAccount)

                    Translongdate = CDate(currentTransaction("Date"))

                    ' Format the transaction date based on user preference in Settings
                    Select Case My.Settings.QIFDate

                        Case 2
                            Transdate = Translongdate.ToString("d") & " " & Translongdate.ToString("t")
                        Case 3 'MM/dd/yy
                            ' The 4-digit year in the short date is replaced by its last two
                            ' digits.
                            Transdate = Translongdate.ToString("d").Replace(Translongdate.ToString("yyyy"), Translongdate.ToString("yy"))
                        Case 4 ' dd/MM'yy
                            ' This changes only a year that follows a separator, so it applies
                            ' when the year comes last in the short date pattern; otherwise the
                            ' date is unchanged.
                            Transdate = Translongdate.ToString("d").Replace(FormatSeparator & Translongdate.ToString("yyyy"), "'" & Translongdate.ToString("yy"))
                        Case 5
                            Transdate = Translongdate.ToString("D")
                        Case 6
                            Transdate = Translongdate.ToString("f")
                        Case 7
                            Transdate = Translongdate.ToString("F")
                        Case 8
                            Transdate = Translongdate.ToString("M/d/yyyy")
                        Case Else
                            Transdate = Translongdate.ToString("d")

                    End Select

                    ' If the FITID value is already in the Unique FXusedTrans List then do not duplicate
                    If Not FXusedTrans.Contains(CStr(currentTransaction("FITID"))) Then

                        ' Rows that share a FITID form one transaction. The first row writes the
                        ' header and all its splits, and each split adds its FITID to FXusedTrans,
                        ' so later rows with that FITID are skipped.
                        qif.Append("D" & Transdate & vbCrLf) 'Append Date
                        Amount = CDbl(currentTransaction("Amount")).ToString("n2",
                             CType(If(My.Settings.QIFNum, uk, local), IFormatProvider))
                        ' A DEBIT with a positive amount is negated, so DEBIT 12.50 is written as
                        ' -12.50; amounts that are already negative keep their sign.
                        qif.Append("T" & (Double.Parse(Amount, NumberStyles.Number, CType(If(My.Settings.QIFNum, uk, local), IFormatProvider)) * If(CStr(currentTransaction("TRNTYPE")) = "DEBIT" AndAlso
                                Double.Parse(Amount, NumberStyles.Number, CType(If(My.Settings.QIFNum, uk, local), IFormatProvider)) > 0, -1, 1)).ToString("n2",
                       CType(If(sysLocale, uk, local), IFormatProvider)) & vbCrLf) 'Append Total

                        If CStr(currentTransaction("TRNTYPE")) = "CHECK" AndAlso Not IsDBNull(currentTransaction("Reference")) Then
                            ' The N line carries a check number, so it is written only for CHECK
                            ' transactions.
                            qif.Append("N" & CStr(currentTransaction("Reference")) & vbCrLf) 'Append reference if not zero length
                        End If

                        If Not IsDBNull(currentTransaction("Memo")) _
                            OrElse Not IsDBNull(currentTransaction("Reference")) Then 'Append memo in one output line

                            ' Memo and reference are joined by a tab; Trim removes the tab when
                            ' one of them is missing.
                            qif.Append("M" & String.Join(vbTab, {If(IsDBNull(currentTransaction("Memo")), String.Empty,
                                                 CStr(currentTransaction("Memo"))), If(IsDBNull(currentTransaction("Reference")),
                                                 String.Empty, CStr(currentTransaction("Reference")))}).Trim & vbCrLf)

                        End If

                        If Not IsDBNull(currentTransaction("Payee")) Then

                            qif.Append("P" & CStr(currentTransaction("Payee")) & vbCrLf) 'Append payee

                        End If

                        ' Retrieve a list of split entries for this transaction
                        hostRowList = (From RList In hostRows
                                       Where CStr(RList("FITID")) = CStr(currentTransaction("FITID")) Select RList).ToList


                        If Not IsNothing(hostRowList) Then
                            ' Write out the list of split transactions
                            For Each item In hostRowList

                                ' The split category is the Payee, else the Memo, else "Split n"
                                ' with a zero-based position, so an unnamed third row becomes
                                ' "Split 2".
                                qif.Append("S" & If(IsDBNull(item("Payee")),
                                                If(IsDBNull(item("Memo")), "Split " & Array.IndexOf(hostRowList.ToArray, item), CStr(item("Memo"))),
                                                 CStr(item("Payee"))) & vbCrLf) ' Append category for Splits (Use "Split" preceeding the row position number if split categories are not given).
                                Amount = CDbl(item("Amount")).ToString() ' Retrieve splits amount depending upon trn type

                                qif.Append("$" & (CDbl(Amount) * If(CStr(item("TRNTYPE")) = "DEBIT" AndAlso
                                       CDbl(Amount) > 0, -1, 1)).ToString("n2",
                                   CType(If(sysLocale, uk, local), IFormatProvider)) & vbCrLf)  'Append split category amount

                                FXusedTrans.Add(CStr(item("FITID")))
                            Next

                        End If

                        hostRowList = Nothing

                        If Not IsDBNull(currentTransaction("Payee")) AndAlso PayeeNames.Contains(CStr(currentTransaction("Payee"))) Then ' Check if payee entry exists in payee table

                            Try

                                Dim payeeRow = (From RList In SerializedSettings.PayeeTable.Rows
                                                Where CStr(DirectCast(RList, DataRow)("NAME")) = CStr(currentTransaction("Payee"))
                                                Select DirectCast(RList, DataRow)).FirstOrDefault

                                ' CStr throws on a DBNull field, so writing stops at the first
                                ' empty address field; lines already appended stay in the output.
                                qif.Append("A" & CStr(payeeRow("ADDR1")) & vbCrLf)
                                qif.Append("A" & CStr(payeeRow("CITY")) & vbCrLf)
                                qif.Append("A" & CStr(payeeRow("STATE")) & vbCrLf)
                                qif.Append("A" & CStr(payeeRow("POSTALCODE")) & vbCrLf)
                                qif.Append("A" & CStr(payeeRow("COUNTRY")) & vbCrLf)
                                qif.Append("A" & CStr(payeeRow("PHONE")) & vbCrLf)

                            Catch ex As Exception
                                ' Skip incomplete payee address
                            End Try

                        End If

                        ' The caret ends the transaction record in QIF.
                        qif.Append("^" & vbCrLf)

                    End If

                Next

                ' A blank line separates account sections, with none after the last section.
                If currentAccountNames.Count > 1 AndAlso Array.IndexOf(currentAccountNames.ToArray,
                                                                       currentAccount) <> currentAccountNames.Count - 1 Then
                    qif.Append(vbCrLf)
                End If

            Next

            If File.Exists(OFDialog.FileName) Then

                Try

                    ' If the old file cannot be deleted, the save stops and shows a message
                    ' without writing anything.
                    File.Delete(OFDialog.FileName)

                Catch ex As Exception

                    MessageBox.Show("Un-able to save QIF file: " & Path.GetFileName(OFDialog.FileName) & vbCrLf & "Error: " & ex.Message,
                                "Error Saving File.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub

                End Try

            End If

            ' Encoding.UTF8 writes a byte order mark at the start of the file.
            File.WriteAllText(OFDialog.FileName, qif.ToString, Encoding.UTF8)

        End Using


    End Sub

    ''' <summary>
    ''' Handling DataError stops the grid from showing its default error dialog for bad values.
    ''' </summary>
    Private Sub DataGridView2_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView2.DataError
    End Sub

    Private Sub BuyButton_Click(sender As Object, e As EventArgs) Handles BuyButton.Click

        Try

            Process.Start("http://shop.example/buynow.html")

        Catch ex As FileNotFoundException
            ' File or assembly name not found or file could not be created.

        Catch ex As Win32Exception
            ' Error opening file 

        Catch ex As ObjectDisposedException
            ' Process object was disposed

        End Try

    End Sub

    Private Sub ToolStripComboBox1_TextChanged(sender As Object, e As EventArgs) Handles ToolStripComboBox1.TextChanged

        ' Blank or whitespace-only text is replaced with "Default" so the box is never empty.
        If String.IsNullOrEmpty(DirectCast(sender, ToolStripComboBox).Text.Trim) Then
            ToolStripComboBox1.Text = "Default"
        End If

    End Sub

    Private Sub PayeeCount_Paint(sender As Object, e As PaintEventArgs) Handles PayeeCount.Paint
        Count_Paint(sender, e)
    End Sub

#End Region
End Class
