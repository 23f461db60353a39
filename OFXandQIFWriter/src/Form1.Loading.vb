Imports System.IO
Imports System.Globalization
Imports System.Reflection

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub DataGridView3_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView3.CellEndEdit
        With DirectCast(sender, DataGridView).CurrentRow

            ' check if NAME cell is edited
            If e.ColumnIndex = 1 Then
                ' A DBNull or blank name restores the previous name kept in the hidden "Dummy"
                ' column.
                Dim _changedName As String = If(IsDBNull(.Cells("Name").Value), Nothing, CStr(.Cells("Name").Value).Trim)
                '' Check if user did not change
                If IsNothing(_changedName) OrElse String.IsNullOrEmpty(_changedName) Then
                    .Cells("Name").Value = .Cells("Dummy").Value
                    Return
                End If

                '' only touch the host grid IF the name is different
                If Not _changedName.Equals(CStr(.Cells("Dummy").Value).Trim) Then
                    .Cells("Name").Value = _changedName

                    '' Also update the ACCOUNT Column of the Host
                    For Each rr As DataGridViewRow In DataGridView1.Rows
                        ' Only host rows of the edited sub-account get the new account name.
                        If Convert.ToString(rr.Cells("Account").Value).Trim = CStr(.Cells("Dummy").Value).Trim Then
                            rr.Cells("Account").Value = .Cells("Name").Value
                        End If
                    Next

                    '' Update dummy cell
                    .Cells("Dummy").Value = .Cells("Name").Value

                End If
            ElseIf {4, 5, 6}.Contains(e.ColumnIndex) Then
                '' Update Grand totals
                DataGridView2.Rows(3).Cells(1).Value = CDec(DataGridView3.Rows.Cast(Of Object).Select(Function(x) CDec(DirectCast(x, DataGridViewRow).Cells("Total").Value)).Sum())
            End If
        End With
    End Sub

    ''' <summary>
    ''' With isPOST the columns size to their content and Memo may take the spare width. Without it,
    ''' the size modes are reset to NotSet. Either way the first column ends frozen.
    ''' </summary>
    Public Sub UpdateGrid(Optional isPOST As Boolean = False)
        DataGridView1.Columns(0).Frozen = False
        For Each c In Me.DataGridView1.Columns
            DirectCast(c, DataGridViewColumn).AutoSizeMode = If(isPOST, DataGridViewAutoSizeColumnMode.AllCells, DataGridViewAutoSizeColumnMode.NotSet)
        Next

        If isPOST Then
            ''' check if all columns width let visible area
            Dim TotalWidth As Integer = 0
            For Each col In DataGridView1.Columns
                If DirectCast(col, DataGridViewColumn).Visible Then
                    TotalWidth += DirectCast(col, DataGridViewColumn).Width
                End If
            Next
            '' make Memo Columns fill if so
            If TotalWidth < Me.ToolStripContainer1.ContentPanel.Width Then
                ' Memo fills only when the visible columns are narrower than the panel. For
                ' example, 700 px of columns in a 900 px panel leaves 200 px for Memo.
                DataGridView1.Columns("Memo").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End If
        End If
        DataGridView1.Columns(0).Frozen = True

    End Sub

    Private Sub DataGridView3_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView3.CellValueChanged
        '' check if TOTAL column is modified
        If e.RowIndex < 0 OrElse Not {4, 5, 6}.Contains(e.ColumnIndex) Then
            Return
        End If
        ' Stops CDec from being applied to a DBNull in the edited cell.
        If IsDBNull(DataGridView3(e.ColumnIndex, e.RowIndex).Value) Then
            Return
        End If

        '' Update Grand totals
        DataGridView2.Rows(3).Cells(1).Value = DataGridView3.Rows.Cast(Of Object).Select(Function(x) CDec(DirectCast(x, DataGridViewRow).Cells("Total").Value)).ToList.Sum()

        '' Update Row as Checked total for verification
        DataGridView3.Rows(e.RowIndex).Cells(5).Style.ForeColor = If(e.ColumnIndex = 5 AndAlso CDec(DataGridView3.Rows(e.RowIndex).Cells(5).Value) = 0, Color.Red, Color.Black)

    End Sub

    Private Sub DataGridView3_CellValidated(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView3.CellValidated
        '' check if TOTAL column is modified
        If Not {4, 5}.Contains(e.ColumnIndex) Then
            Return
        End If
        '' Update Grand totals
        DataGridView2.Rows(3).Cells(1).Value = DataGridView3.Rows.Cast(Of Object).Select(Function(x) CDec(DirectCast(x, DataGridViewRow).Cells("Total").Value)).ToList.Sum()
    End Sub

    Private Sub DataGridView3_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles DataGridView3.ColumnAdded
        '' Name cols after datasource captions
        With DirectCast(DirectCast(sender, DataGridView).DataSource, DataTable)
            ' This relies on grid columns being in the same order as the DataTable columns.
            Dim _capt As String = .Columns.Item(e.Column.Index).Caption
            e.Column.HeaderText = If(Not String.IsNullOrEmpty(_capt), _capt, e.Column.HeaderText)
        End With

        '' resize cols to fit text
        '' makes things easier for user input column checking
        Dim LongestText As String = Nothing
        Select Case e.Column.Index
            '' Cur or Checking Col Dropdown
            Case 2
                LongestText = "Current / Checking"
            Case 1
                '' to allow room for editing subaccount name;
                LongestText = "999999999999999999"
            Case 3
                LongestText = "Balance A"
            Case 4, 6
                LongestText = "Total Amount"
            Case Else
                LongestText = "Dummy"
        End Select
        '' enable room for the SORT ICON (NOTSORTABLE halves room...))
        Using g As Graphics = Me.CreateGraphics(), f As New Font("Tahoma", 9, FontStyle.Bold)
            e.Column.MinimumWidth = CInt(g.MeasureString(LongestText, f).Width)
        End Using
        '' Disable Sorting
        e.Column.SortMode = DataGridViewColumnSortMode.NotSortable

        ' Columns after index 3 are right-aligned. Money columns 4 and 6 are then replaced with N2
        ' formatting, so 1234.5 shows as "1,234.50" under an en-US culture.
        e.Column.DefaultCellStyle = If(e.Column.Index > 3, New DataGridViewCellStyle With {.Alignment = DataGridViewContentAlignment.MiddleRight}, e.Column.DefaultCellStyle)

        '' add formatting to money cols
        If {4, 6}.Contains(e.Column.Index) Then
            e.Column.DefaultCellStyle = New DataGridViewCellStyle With {.Alignment = DataGridViewContentAlignment.MiddleRight, .Format = "N2"}
        End If

        ' The "cb" column overrides the width set above and sizes to its cells.
        If e.Column.Name = "cb" Then
            With e.Column
                .MinimumWidth = 5
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            End With
        End If
    End Sub

#Region "Loading"

    ''' <summary>
    ''' Returns Nothing for excluded file names, for assemblies with no matching type, or after
    ''' showing a message on any failure.
    ''' </summary>
    Public Shared Function LoadPlugins(AssemblyPath As String) As ToolStripButton
        '' make a new button
        Dim b As ToolStripButton
        Try

            '' get the script name
            Dim fiAssembly As New FileInfo(AssemblyPath)

            ''' exclude BRAND new script version incompatible with initial release
            If fiAssembly.Name.Equals("BBandT.dll") Then
                Return Nothing
            ElseIf {"LinqToExcel.dll", "log4net.dll", "Remotion.Data.Linq.dll", "Remotion.dll", "Remotion.Interfaces.dll", "Combinatorics.dll"}.Contains(fiAssembly.Name) Then
                Return Nothing
            ElseIf fiAssembly.Name.Equals("TomVerizom.dll") Then
                Return Nothing
            End If

            ' Get assembly version for display on splashscreen etc.
            Dim asm As AssemblyName = AssemblyName.GetAssemblyName(AssemblyPath)
            Dim LoadedScript As Assembly = Assembly.LoadFile(AssemblyPath)
            ' The first public class implementing the script's IBasicInterface is taken as the
            ' script entry point.
            Dim theType As Type = LoadedScript.GetTypes.Where(Function(x) x.IsClass AndAlso x.IsPublic AndAlso Not IsNothing(x.GetInterface("IBasicInterface"))).Select(Function(xType) xType).FirstOrDefault

            If IsNothing(theType) Then
                Return Nothing
            End If

            '' create instance of sub
            Dim newInstance As Object = LoadedScript.CreateInstance(theType.FullName)

            '' get parent of class
            Dim theParent As Object = newInstance
            ' GetButton receives the script's assembly full name under the "version" key.
            Dim _GetButton As Object = theType.InvokeMember("GetButton",
                                                                BindingFlags.InvokeMethod,
                                                                Nothing,
                                                                theParent,
                                                                {New Dictionary(Of String, Object) From {{"version", asm.FullName}}})

            '' transfer button back
            b = CType(_GetButton, ToolStripButton)

        Catch ex As Exception
            MessageBox.Show("Error loading: " & New FileInfo(AssemblyPath).Name & vbCrLf & ex.Message & vbCrLf & ex.HelpLink, "Error loading script.")
            '' do nothing
            Return Nothing
        End Try

        '' return
        Return b

    End Function

    ''' <summary>
    ''' post processing of LoadFile()
    ''' </summary>
    ''' <param name="xType">The object type to use for loading</param>
    ''' <param name="xDialogFileName">The Filename String to display during the load. Can be in Any file type or have ANY extension.</param>
    Private Sub FinalLoad(ByVal sender As Object, ByVal xType As Type, Optional xDialogFileName As String = Nothing)

        '' Add splash stuff
        If Not Me.Controls.Contains(SPLabel) Then
            Me.Controls.Add(SPLabel)
        End If

        SPLabel.Visible = True
        SPLabel.BringToFront()
        ' Only the file name is shown, and it is empty when no file name was given.
        SPLabel.StrapLine = String.Format("Loading file: {0}", If(IsNothing(xDialogFileName), String.Empty, New FileInfo(xDialogFileName).Name))

        '' set AutoSizeColumnsMode to FILL for the LOAD OPERATION;
        '' makes other MODES act weird. Works fine with FILL though.
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        '' check currency default to user prefs
        Dim xCur As String = My.Settings.Currency
        ' Rows the script adds without a currency take the user's preferred currency.
        HostTable.Columns("Currency").DefaultValue = xCur
        Dim sa As String = Nothing
        Dim sCur As String = Nothing
        ' Account specs are keyed by the button text. The currency currently picked in the combo
        ' cell wins over the stored one and is written back into the store.
        If accountsStore.ContainsKey(DirectCast(sender, ToolStripButton).Text) Then
            sCur = accountsStore(DirectCast(sender, ToolStripButton).Text).Item("Currency")

            If Not CStr(DirectCast(Me.DataGridView2.Rows(2).Cells(1), DataGridViewComboBoxCell).Value) = sCur Then
                sCur = CStr(DirectCast(Me.DataGridView2.Rows(2).Cells(1), DataGridViewComboBoxCell).Value)
                accountsStore(DirectCast(sender, ToolStripButton).Text).Item("Currency") = sCur
            End If
            sa = accountsStore(DirectCast(sender, ToolStripButton).Text).Item("Number")
        Else
            ' The first load for a source stores the placeholder number and the user's default
            ' currency, and resets the combo cell to match.
            accountsStore.Add(DirectCast(sender, ToolStripButton).Text, New Dictionary(Of String, String) From {
                    {"Number", "1234567890"},
                    {"Currency", My.Settings.Currency}
                })
            DirectCast(Me.DataGridView2.Rows(2).Cells(1), DataGridViewComboBoxCell).Value = My.Settings.Currency
            sa = "1234567890"
        End If

        '' preset Account
        Dim balances As New Dictionary(Of String, Double)
        ' Rows the script adds without an account take the stored or placeholder sub-account
        ' number.
        HostTable.Columns("Account").DefaultValue = sa

        '' ok now
        '' hide some ui
        Me.TransCountLbl.Visible = False
        Me.PayeeCount.Visible = False

        ' A file map already stored for this button text is used as is. Only when none exists is
        ' one built below, and only for buttons tagged "CommonCSV".
        Dim commonFileMap As String = SerializedSettings.CommonDictionary.Keys.Where(Function(fm) fm.Equals(DirectCast(sender, ToolStripButton).Text)).Select(Function(fm) SerializedSettings.CommonDictionary.Item(fm)).FirstOrDefault
        If CStr(DirectCast(sender, ToolStripButton).Tag).StartsWith("CommonCSV") AndAlso String.IsNullOrEmpty(commonFileMap) Then
            '' ONLY the default creates the base file map for this module, unless user modified it.
            '' If user modified the "Common CSV" script then we use that one UNLESS an instance exists in 
            '' SerialSettings Dictionary.
            If DirectCast(sender, ToolStripButton).Text.Equals("Common CSV") Then
                ' The "Common CSV" button takes the text after the last "|" of the saved "galriNor
                ' CSV" entry, or the built-in map when no such entry is saved.
                commonFileMap = If(My.Settings.CommonScripts.Cast(Of Object).Where(Function(x) CStr(x).StartsWith("galriNor CSV")).Select(Function(x) x).ToArray.Count > 0, My.Settings.CommonScripts.Cast(Of Object).Where(Function(x) CStr(x).StartsWith("galriNor CSV")).Select(Function(x) CStr(x).Split("|"c).Last).FirstOrDefault.Trim, "Date;0,MEMO;2,Details;1,Transaction ID;3,Amount (Single);4^CT,5,X")
            Else
                ' Other common-CSV buttons take the map from the saved script entry that starts
                ' with the button text.
                commonFileMap = My.Settings.CommonScripts.Cast(Of Object).Where(Function(x) CStr(x).StartsWith(DirectCast(sender, ToolStripButton).Text)).Select(Function(x) CStr(x).Split("|"c).Last).FirstOrDefault.Trim

            End If
            If Not IsNothing(commonFileMap) Then
                If Not SerializedSettings.CommonDictionary.ContainsKey(DirectCast(sender, ToolStripButton).Text) OrElse
                       Not SerializedSettings.CommonDictionary(DirectCast(sender, ToolStripButton).Text).Equals(commonFileMap) Then
                    SerializedSettings.CommonDictionary.Add(DirectCast(sender, ToolStripButton).Text, commonFileMap)

                End If
            End If
            ' Logging happens only when the debug label reads "T". Write failures are swallowed so
            ' logging never stops the load.
            Try
                If DBGLabel.Text.Equals("T") Then
                    File.AppendAllText(Path.Combine(DebugLogDir, "CommonCSV.txt"), String.Format("{0} - Loading {1} using Common CSV script. FileMap => {2}{3}", My.Computer.Clock.GmtTime, DirectCast(sender, ToolStripButton).Text, commonFileMap, vbCrLf))
                End If
            Catch ex As Exception

            End Try
        End If

        ' Errors from both the load call and the Finally block collect here and are shown together
        ' in one message at the end.
        Dim loadErrors As New List(Of String)
        Dim Ret As Dictionary(Of String, Object) = Nothing
        Try
            Dim loadArgs As New Dictionary(Of String, Object) From {
                    {"table", HostTable},
                    {"filePath", xDialogFileName},
                    {"dateFormat", ToolStripComboBox1.Text},
                    {"currency", My.Settings.Currency},
                    {"progress", ToolStripStatusLabel1},
                    {"balances", balances},
                    {"FXDictionary", serialFX},
                    {"accounts", ActsTable},
                    {"defAccount", sa},
                    {"priCur", DataGridView2(1, 2)},
                    {"payeeTable", payeeTable},
                    {"fileMap", commonFileMap},
                    {"debug", DBGLabel.Text}
                }
            Dim scriptInstance As Object = Assembly.GetAssembly(xType).CreateInstance(xType.FullName)
            ' LoadFile takes one dictionary argument, and may return a dictionary whose
            ' "clearStatus" and "priCur" keys are read in the Finally block. Exceptions thrown
            ' inside LoadFile arrive wrapped in TargetInvocationException, so they reach the
            ' generic branch.
            Ret = CType(xType.InvokeMember("LoadFile", BindingFlags.InvokeMethod, Nothing, scriptInstance, {loadArgs}), Dictionary(Of String, Object))
        Catch ex As ArgumentNullException
            '' in this event we encounter errors with regard to opening the file.
            loadErrors.Add(String.Format("ArgumentNullException => {0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
        Catch ex As ArgumentOutOfRangeException
            loadErrors.Add(String.Format("ArgumentOutOfRangeException => {0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
        Catch ex As FileNotFoundException
            loadErrors.Add(String.Format("FileNotFoundException => {0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
        Catch ex As Exception
            loadErrors.Add(String.Format("Generic Exception => {0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
        Finally
            Try
                ' When the script returns no result, the grid is still resized as after a load,
                ' except for the two named direct sources.
                If IsNothing(Ret) AndAlso Not {"Google Checkout Direct", "PayPal Direct (API)"}.Contains(DirectCast(sender, ToolStripButton).Text) Then
                    UpdateGrid(True)
                End If

                ' An empty HostTable means nothing loaded, so LoadCleanup is skipped and the
                ' splash label is removed here. The script's "clearStatus" text is shown in
                ' preference to the generic message.
                If HostTable.Rows.Count = 0 Then
                    Me.ToolStripStatusLabel1.Text = If(IsNothing(Ret) OrElse Not Ret.ContainsKey("clearStatus"), "Error loading file contents. No transactions found.", CStr(Ret("clearStatus")))
                    Me.SPLabel.Visible = False
                    If Me.Controls.Contains(SPLabel) Then
                        Me.Controls.Remove(SPLabel)
                    End If
                Else
                    ' The script may override the primary currency held in DataGridView2 row 2,
                    ' column 1.
                    If Not IsNothing(Ret) AndAlso Ret.ContainsKey("priCur") Then
                        DataGridView2(1, 2).Value = CStr(Ret("priCur"))
                    End If

                    If HostTable.Columns.Contains("valueDate") Then
                        ' The value date column is shown only when at least one loaded row has a
                        ' value date.
                        DataGridView1.Columns("valueDate").Visible = HostTable.Rows.Cast(Of Object).Where(Function(x) Not IsDBNull(DirectCast(x, DataRow)("valueDate"))).Select(Function(x) x).Count > 0
                    End If

                    Me.ToolStripStatusLabel1.Text = "Ready ..."
                    ' The balances dictionary was passed to the script in loadArgs, so it holds
                    ' whatever the script filled in.
                    LoadCleanup(Ret, DirectCast(sender, ToolStripButton).Text, xDialogFileName, balances)
                End If
            Catch ex As ArgumentNullException
                loadErrors.Add(String.Format("ArgumentNullException => {0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
            Catch ex As Exception
                loadErrors.Add(String.Format("Generic Exception => {0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace))
            End Try
        End Try

        '' Let the user know.
        If loadErrors.Count > 0 Then
            If SPLabel.Visible Then
                SPLabel.Visible = False
            End If
            If Me.Controls.Contains(SPLabel) Then
                Me.Controls.Remove(SPLabel)
            End If
            MessageBox.Show(String.Format("The following errors were encountered while loading the file:{0}{1}{2}", vbCrLf, vbCrLf, String.Join(vbCrLf, loadErrors.ToArray)),
                            String.Format("{0} Script Error{1}", DirectCast(sender, ToolStripButton).Text, If(loadErrors.Count > 0, "(s)", String.Empty)),
                            MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If

    End Sub
#End Region

End Class
