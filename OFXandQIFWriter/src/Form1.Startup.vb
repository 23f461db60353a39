Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security

Partial Public Class Form1
    Inherits Form

#Region "Declarations"

#End Region

#Region "Startup"

    ''' <summary>
    ''' The tables get their columns before the grids bind to them, because binding builds the grid
    ''' columns from the table columns, and the lookups by column name and index below depend on
    ''' those generated columns.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "iCreateOFX Basic v5"
        WindowState = FormWindowState.Maximized
        ToolStrip3.Renderer = New CustomRenderer()
        ToolStrip2.Renderer = New CustomRenderer()
        ToolStrip1.Renderer = New CustomRenderer()
        StatusStrip1.Renderer = New CustomRenderer()
        Icon = My.Resources.basic256q

        ' Inserting at Count - 1 places each hosted label just before the last status item, so the
        ' item that was last stays at the right end.
        StatusStrip1.Items.Insert(StatusStrip1.Items.Count - 1, New ToolStripControlHost(UnExcLbl) With {.Margin = New Padding(0, 3, 0, 3)})
        StatusStrip1.Items.Insert(StatusStrip1.Items.Count - 1, New ToolStripControlHost(DBGLabel) With {.Margin = New Padding(0, 3, 0, 3)})

        Dim TSCB As New ToolStripControlHost(OFXCheck)
        Dim TSCB2 As New ToolStripControlHost(QIFCheck)
        ToolStrip3.Items.Insert(2, TSCB2)
        ToolStrip3.Items.Insert(1, TSCB)

        ' These handlers are attached before the saved settings are applied at 172-177. So
        ' restoring SGMB.Checked fires SGMB_ChechChanged whenever the checked state actually
        ' changes.
        AddHandler OFX1.CheckedChanged, AddressOf OFX_rbClicked
        AddHandler OFX2.CheckedChanged, AddressOf OFX_rbClicked
        AddHandler SGMB.CheckedChanged, AddressOf SGMB_ChechChanged
        ToolStrip3.Items.Insert(0, New ToolStripControlHost(OGroupBox) With {
                .AutoSize = False,
                .Height = 45,
                .Width = 185
            })
        ' Each checkbox is enabled only when GetAssociatedProgram returns a non-empty string for
        ' that extension.
        QIFCheck.Enabled = Not String.IsNullOrEmpty(GetAssociatedProgram("qif"))
        OFXCheck.Enabled = Not String.IsNullOrEmpty(GetAssociatedProgram("ofx"))

        ' FITID is unique, so adding a row whose FITID is already present throws
        ' ConstraintException. Date and FITID have no default and reject DBNull, so every row must
        ' supply them. CV has no DataType, so it is a String column. Adding a column name that
        ' already exists throws DuplicateNameException, so HostTable must have no columns at this
        ' point.
        HostTable.Columns.AddRange({New DataColumn With {.ColumnName = "cb", .AllowDBNull = False, .DefaultValue = False, .DataType = GetType(Boolean)},
                                       New DataColumn With {.ColumnName = "Date", .AllowDBNull = False, .DataType = GetType(Date)},
                                       New DataColumn With {.ColumnName = "valueDate", .AllowDBNull = True, .DataType = GetType(Date)},
                                       New DataColumn With {.ColumnName = "FITID", .AllowDBNull = False, .Unique = True, .DataType = GetType(String)},
                                       New DataColumn With {.ColumnName = "Memo", .AllowDBNull = True, .DataType = GetType(String)},
                                       New DataColumn With {.ColumnName = "Payee", .AllowDBNull = True, .DataType = GetType(String)},
                                       New DataColumn With {.ColumnName = "Reference", .AllowDBNull = True, .DataType = GetType(String)},
                                       New DataColumn With {.ColumnName = "TRNTYPE", .AllowDBNull = False, .DefaultValue = "DEBIT", .DataType = GetType(String)},
                                       New DataColumn With {.ColumnName = "Amount", .AllowDBNull = False, .DefaultValue = 0, .DataType = GetType(Decimal)},
                                       New DataColumn With {.ColumnName = "Currency", .AllowDBNull = False, .DefaultValue = "USD", .DataType = GetType(String)},
                                       New DataColumn With {.ColumnName = "Rate", .AllowDBNull = False, .DefaultValue = 1, .DataType = GetType(Decimal)},
                                       New DataColumn With {.ColumnName = "Account", .AllowDBNull = False, .DefaultValue = "W", .DataType = GetType(String)},
                                       New DataColumn With {.ColumnName = "CV", .DefaultValue = "N"}})

        DataGridView1.DoubleBuffered(True)
        DataGridView1.DataSource = HostTable
        ' Index 0 is the "cb" column, because generated columns follow the table order. NullValue
        ' False makes a null cell show as unchecked.
        DataGridView1.Columns(0).DefaultCellStyle = New DataGridViewCellStyle() With {.SelectionBackColor = Color.Gainsboro,
            .SelectionForeColor = Color.Black, .BackColor = Color.White, .ForeColor = Color.Black, .NullValue = False}

        ' "n2" shows two decimals with group separators, for example 1234.5 becomes "1,234.50"
        ' under en-US.
        DataGridView1.Columns("Amount").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "n2", .Alignment = DataGridViewContentAlignment.MiddleRight}
        DataGridView1.Columns("Rate").DefaultCellStyle = New DataGridViewCellStyle With {.Alignment = DataGridViewContentAlignment.MiddleRight}

        ' Hiding these columns only affects the grid; the values stay in HostTable.
        Array.ForEach({"valueDate", "Currency", "Rate", "Account", "CV"}, Sub(x) DataGridView1.Columns(x).Visible = False)
        DataGridView1.RowsDefaultCellStyle.Padding = New Padding(3, 2, 3, 2)
        DataGridView1.DefaultCellStyle.SelectionBackColor = Color.Gainsboro
        DataGridView1.DefaultCellStyle.SelectionForeColor = Color.Black

        ' Later code reaches these rows by index: 0 is the start date, 1 the end date, 2 the
        ' primary currency and 3 the closing balance. Adding rows in another order would break
        ' those lookups.
        DataGridView2.Rows.Add("Start Date", Date.Now.AddDays(-30).ToString)
        DataGridView2.Rows.Add("End Date", Date.Now.ToString)
        DataGridView2.Rows.Add("Primary Currency", "GBP")
        DataGridView2.Rows.Add("Closing Balance", FormatNumber(0, 2))

        ' Combines the culture's short date and time patterns, for example "dd/MM/yyyy HH:mm"
        ' under en-GB.
        Dim dtf As String = CurrentCulture.DateTimeFormat.ShortDatePattern + " " + CurrentCulture.DateTimeFormat.ShortTimePattern
        ' The style's NullValue gives the text shown while the cell has no value. It is formatted
        ' with dtf, not with the default ToString used on the row above.
        DataGridView2.Rows(0).Cells(1) = New CalendarCell With {.Style = New DataGridViewCellStyle With {.NullValue = Date.Now.AddDays(-30).ToString(dtf)}}
        DataGridView2.Rows(1).Cells(1) = New CalendarCell With {.Style = New DataGridViewCellStyle With {.NullValue = Date.Now.ToString(dtf)}}

        DataGridView2.DefaultCellStyle.SelectionBackColor = Color.Gainsboro
        DataGridView2.DefaultCellStyle.SelectionForeColor = Color.Black

        ' The closing balance cell is read-only and styled khaki with N2 format.
        Dim DebGridDeb = DataGridView2.Rows(3).Cells(1)
        DebGridDeb.ReadOnly = True
        DebGridDeb.Style = New DataGridViewCellStyle With {.Format = "N2", .SelectionForeColor = Color.Black, .SelectionBackColor = Color.Khaki, .Alignment = DataGridViewContentAlignment.MiddleRight, .BackColor = Color.Khaki}
        ' A combo cell shows a value without a DataError only if that value is an item of
        ' CurrencyList.
        DataGridView2.Rows(2).Cells(1) = New DataGridViewComboBoxCell With {.DataSource = CurrencyList, .FlatStyle = FlatStyle.Flat}

        ' Clearing first means a repeated call does not throw DuplicateNameException on AddRange.
        If (ActsTable.Columns.Count > 0) Then ActsTable.Columns.Clear()
        ' Total is computed by its expression, so a Balance of 100 at Rate 1.25 shows 125. Its
        ' DefaultValue has no effect on that result.
        ActsTable.Columns.AddRange(
            {New DataColumn With {.ColumnName = "Dummy", .AllowDBNull = False, .DataType = GetType(String)},
             New DataColumn With {.ColumnName = "Name", .AllowDBNull = False, .Caption = "Account No.", .DataType = GetType(String)},
             New DataColumn With {.ColumnName = "AcType", .AllowDBNull = True, .DataType = GetType(String)},
             New DataColumn With {.ColumnName = "Currency", .AllowDBNull = True, .DataType = GetType(String)},
             New DataColumn With {.ColumnName = "Balance", .AllowDBNull = False, .DefaultValue = 0, .DataType = GetType(Decimal)},
             New DataColumn With {.ColumnName = "Rate", .Caption = "FX Rate", .AllowDBNull = False, .DefaultValue = 1, .DataType = GetType(Decimal)},
             New DataColumn With {.ColumnName = "Total", .Caption = "Total", .AllowDBNull = False, .DefaultValue = 0, .DataType = GetType(Decimal), .ReadOnly = False, .Expression = "Balance * Rate"},
             New DataColumn With {.ColumnName = "cb", .AllowDBNull = False, .DefaultValue = False, .DataType = GetType(Boolean)}})

        DataGridView3.DataSource = ActsTable
        DataGridView3.DefaultCellStyle.SelectionBackColor = Color.Gainsboro
        DataGridView3.DefaultCellStyle.SelectionForeColor = Color.Black

        DataGridView3.Columns("Total").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "N2", .Alignment = DataGridViewContentAlignment.MiddleRight, .BackColor = Color.LightGray, .SelectionBackColor = Color.Gainsboro, .SelectionForeColor = Color.Black}
        ' N5 shows the rate to five places, so 1.25 displays as "1.25000".
        DataGridView3.Columns("Rate").DefaultCellStyle.Format = "N5"
        DataGridView3.Columns("Balance").DefaultCellStyle.Format = "N2"

        DataGridView3.Columns("Dummy").Visible = False
        DataGridView3.Columns("cb").HeaderText = String.Empty
        DataGridView3.Columns("cb").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        DataGridView3.Columns("cb").MinimumWidth = 15
        ' The sum covers every grid column, including the hidden Dummy column. Index 3 is Currency
        ' by table order. With seven columns of 100 and cb at 15, the width is 715 - 100 + 47 =
        ' 662.
        GroupBox2.Width = DataGridView3.Columns.Cast(Of DataGridViewColumn).Sum(Function(c) c.Width) - DataGridView3.Columns(3).Width + 47
        ToolStrip3.Enabled = False
        ToolStrip2.Enabled = False

        ' Both folders sit under the application directory and are created if missing, so GetFiles
        ' below always has a folder to read.
        Dim Ppath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "plugins")
        Dim upPath As String = IO.Path.Combine(Ppath, "upgrades")
        If Not Directory.Exists(Ppath) Then Directory.CreateDirectory(Ppath)
        If Not Directory.Exists(upPath) Then Directory.CreateDirectory(upPath)

        ' Each staged DLL replaces the DLL of the same name in plugins before StartWorker starts.
        ' The old file is deleted first because FileInfo.MoveTo throws IOException when the target
        ' exists. Any error only skips that file: it stays in upgrades and the loop moves to the
        ' next one.
        Dim plugs = Directory.GetFiles(upPath, "*.dll")
        Dim fInfo As FileInfo = Nothing
        For Each f In plugs
            Try
                fInfo = New FileInfo(f)
                If File.Exists(Path.Combine(Ppath, fInfo.Name)) Then File.Delete(IO.Path.Combine(Ppath, fInfo.Name))
                fInfo.MoveTo(Path.Combine(Ppath, fInfo.Name))
            Catch argNull As ArgumentNullException
            Catch security As SecurityException
            Catch argument As ArgumentException
            Catch unauthorized As UnauthorizedAccessException
            Catch pathTooLong As PathTooLongException
            Catch notSupported As NotSupportedException
            Catch dirNotFound As DirectoryNotFoundException
            Catch ioError As IOException
            End Try
        Next
        Ppath = Nothing
        upPath = Nothing
        fInfo = Nothing

        ' Adds the loading label only once and brings it in front of the other controls.
        If Me.Controls.Contains(SPLabel) = False Then Me.Controls.Add(SPLabel)
        SPLabel.Visible = True
        SPLabel.BringToFront()
        SPLabel.StrapLine = "Loading. Please wait ..."

        Try
            ' An empty UpdateFlag means user.config has only defaults. Upgrade copies values from
            ' the previous version's settings, then the flag is saved as "Done" so this runs once.
            ' If a ConfigurationErrorsException occurs, the flag may stay empty and the step runs
            ' again at the next start.
            If String.IsNullOrEmpty(My.Settings.UpdateFlag) Then
                My.Settings.Upgrade()
                My.Settings.UpdateFlag = "Done"
                My.Settings.Save()
            End If
        Catch ex As ConfigurationErrorsException
        End Try

        ' Stored as an OLE Automation date string: the whole part counts days and the fraction is
        ' the time of day, so .5 means noon.
        If String.IsNullOrEmpty(My.Settings.UpdateCheck) Then My.Settings.UpdateCheck = Date.Now.ToOADate.ToString
        ' Removes any update.exe left in downDir. If the delete fails, the file stays and is tried
        ' again at the next start.
        If File.Exists(IO.Path.Combine(downDir, "update.exe")) Then
            Try
                File.Delete(IO.Path.Combine(downDir, "update.exe"))
            Catch argNull As ArgumentNullException
            Catch pathTooLong As PathTooLongException
            Catch dirNotFound As DirectoryNotFoundException
            Catch ioError As IOException
            Catch notSupported As NotSupportedException
            Catch unauthorized As UnauthorizedAccessException
            Catch argument As ArgumentException
            End Try
        End If

        ' ToolStripButton1 stays visible only when a QIFDate setting exists.
        If String.IsNullOrEmpty(My.Settings.QIFDate) Then ToolStripButton1.Visible = False

        ' With no saved version, OFXVersion keeps the value it already had.
        If Not String.IsNullOrEmpty(My.Settings.OFXVersionSetting) Then OFXVersion = My.Settings.OFXVersionSetting
        ' Equals is case-sensitive, so only exactly "SGML" checks the box, while OFXType takes the
        ' raw setting. If Checked changes as a result, the handler rewrites OFXType as "SGML" or
        ' "XML" and saves it.
        If String.IsNullOrEmpty(My.Settings.OFXTypeSetting) Then
            SGMB.Checked = False
        Else
            OFXType = My.Settings.OFXTypeSetting
            SGMB.Checked = My.Settings.OFXTypeSetting.Equals("SGML")
        End If

        ' The first argument is the program path. Dropping every argument that ends in ".exe" and
        ' joining the rest with spaces rebuilds a path split at spaces: {"x.exe", "C:\My",
        ' "Files\a.qif"} gives "C:\My Files\a.qif". Two separate file arguments join into one path
        ' that does not exist, so nothing is queued.
        Dim Values As String() = System.Environment.GetCommandLineArgs
        If Values.Count >= 1 Then
            Dim fp As String = String.Join(" ", Values.Where(Function(x) Not (x.ToLower.EndsWith(".exe"))).Select(Function(x) x).ToArray)
            If Not String.IsNullOrEmpty(fp.Trim) Then
                Dim fi As New FileInfo(fp)
                If fi.Exists Then
                    ' .qfx, .qbo and .ofc are later read as OFX and .qif as QIF. Any other
                    ' existing file clears the path. If the file does not exist, autoloadQFXQIF is
                    ' left as it was.
                    Select Case fi.Extension.ToLower
                        Case ".qfx", ".qif", ".qbo", ".ofc"
                            autoloadQFXQIF = fi.FullName
                        Case Else
                            autoloadQFXQIF = Nothing
                    End Select
                End If
            End If
        End If
        ' The left panel stays 165 pixels wide when the form is resized.
        SplitContainer1.SplitterDistance = 165
        SplitContainer1.FixedPanel = FixedPanel.Panel1

        ' RunWorkerAsync returns at once, so the rest of this method and any events raised
        ' meanwhile run alongside the worker.
        StartWorker.RunWorkerAsync()

        SPLabel.StrapLine = "Loading. Please wait ..."
        ToolStripStatusLabel2.Text = "Version: " & My.Application.Info.Version.ToString
        Try
            If Not Directory.Exists(DebugLogDir) Then Directory.CreateDirectory(DebugLogDir)
            ' Both steps share one Try, so if the log directory cannot be created the clipboard
            ' step, which only a Debug build has, is skipped. All errors here are ignored.
#If DEBUG Then
            Clipboard.SetText(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath)
#End If
        Catch ecb As Exception
        End Try

    End Sub

    ''' <summary>
    ''' CheckedChanged fires both for the button being cleared and for the one being chosen, so only
    ''' the newly checked button is acted on. SGMB is enabled only for exactly "1.02". Choosing
    ''' another version leaves SGMB's checked state and OFXType as they were. Any exception,
    ''' including a sender that is not a RadioButton, is ignored.
    ''' </summary>
    Private Sub OFX_rbClicked(sender As Object, e As EventArgs)
        Try
            If CType(sender, RadioButton).Checked Then
                OFXVersion = CType(sender, RadioButton).Text
                SGMB.Enabled = CType(sender, RadioButton).Text.Equals("1.02")
                My.Settings.OFXVersionSetting = OFXVersion
                ' Form1_Shown gets here while StartWorker's plug-ins save their own settings to the
                ' same user.config; saving then can leave them a half-written file, so the value
                ' waits for the next save (at the latest on exit).
                If Not StartWorker.IsBusy Then My.Settings.Save()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every toggle is stored and saved at once as "SGML" or "XML". Errors are ignored, so a failed
    ''' save leaves OFXType already changed.
    ''' </summary>
    Private Sub SGMB_ChechChanged(sender As Object, e As EventArgs)
        Try
            OFXType = If(CType(sender, CheckBox).Checked, "SGML", "XML")
            My.Settings.OFXTypeSetting = OFXType : My.Settings.Save()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True on every path that does not throw; the status label, not the return value,
    ''' reports the outcome.
    ''' </summary>
    Public Function OnloadQFXQIF() As Boolean
        If IsNothing(autoloadQFXQIF) Then Return True
        ' The path is tested for a trailing "qif" ignoring case; any other queued extension
        ' selects the OFXFile type.
        Dim Prefix = If(autoloadQFXQIF.ToLower.Trim.EndsWith("qif"), "QIFFile", "OFXFile")
        For Each A In AppDomain.CurrentDomain.GetAssemblies
            ' Takes the first type in this assembly whose full name ends with the prefix, so
            ' "Plugins.QIFFile" and "MyQIFFile" both match.
            Dim uType As Type = A.GetTypes.Where(Function(t) t.FullName.EndsWith(Prefix)).Select(Function(t) t).FirstOrDefault
            If IsNothing(uType) = False Then
                ' rP is the same object passed to the loader as "balances" and later to
                ' LoadCleanup, so anything the loader adds reaches LoadCleanup.
                Dim rP As New Dictionary(Of String, Double)
                ' The loader reads its inputs by these keys and gets the live HostTable,
                ' ActsTable, status label and grid cell, not copies. DataGridView2(1, 2) means
                ' column 1 of row 2, which is the primary currency value cell.
                Dim pp As New Dictionary(Of String, Object) From {{"table", HostTable},
                                                                  {"filePath", autoloadQFXQIF},
                                                                  {"dateFormat", ToolStripComboBox1.Text},
                                                                  {"currency", My.Settings.Currency},
                                                                  {"progress", ToolStripStatusLabel1},
                                                                  {"balances", rP},
                                                                  {"FXDictionary", serialFX},
                                                                  {"accounts", ActsTable},
                                                                  {"defAccount", "1234567890"},
                                                                  {"priCur", DataGridView2(1, 2)},
                                                                  {"payeeTable", payeeTable},
                                                                  {"fileMap", Nothing}}

                ' CreateInstance by full name needs a public parameterless constructor on the
                ' type.
                Dim a1 As Object = Reflection.Assembly.GetAssembly(uType).CreateInstance(uType.FullName)
                Dim rpp As Dictionary(Of String, Object) = uType.InvokeMember("LoadFile", BindingFlags.InvokeMethod, Nothing, a1, {pp})
                ' An empty HostTable or a Nothing result both count as failure. Both branches
                ' leave the loop, so only the first assembly with a matching type is tried.
                If HostTable.Rows.Count = 0 OrElse IsNothing(rpp) Then
                    ToolStripStatusLabel1.Text = "Error loading file contents. No transactions found."
                    Exit For
                Else
                    ToolStripStatusLabel1.Text = "Ready ..."
                    DataGridView1.Refresh()
                    ' LoadCleanup gets the loader's result, a label of "QIF File" or "OFX File",
                    ' the path and the balances dictionary.
                    LoadCleanup(rpp, If(autoloadQFXQIF.ToLower.Trim.EndsWith("qif"), "QIF", "OFX") & " File", autoloadQFXQIF, rP)
                    Exit For
                End If
            End If
        Next A
        Return True
    End Function

#End Region

End Class
