' Manages the plugin scripts of the main form in a dialog whose grid lists every script with its
' installed version, its offered version and an action button. On load the grid is filled from
' Form1's ToolStrip2 buttons, or from the prepared rows in updateFlag when those are supplied. A
' BackgroundWorker fetches the server's script list as "~"-separated entries, and its completion
' handler merges those entries into the grid as Download, Upgrade, Install or Update actions.
' Clicking an action cell shows or hides a toolbar button, starts an async plugin download that
' DownloadFileCallback2 finishes, or installs a common script entry. Installed names and
' common-script entries are kept in My.Settings, and the Show/Hide choice is saved when Button1
' closes the dialog.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security

''' <summary>
''' Grid columns are used by index throughout: 0 is the script name, 1 the installed version or
''' "Common Script", 2 the offered version, "Not Applicable" or a status text, and 3 the action
''' button whose text selects what a click does.
''' </summary>
Public Class Scripts
    ''' <summary>
    ''' When True, Scripts_Load starts the server check on its own, without waiting for Button2 or
    ''' F8.
    ''' </summary>
    Public autoDnld As Boolean = False
    ''' <summary>
    ''' Overlay that shows progress text while the server check runs; the constructor and
    ''' Scripts_Shown add it to Controls.
    ''' </summary>
    Private WithEvents SPLabel As New SplashLabel With {.Visible = False}
    ''' <summary>
    ''' Common-script name mapped to its stored data, taken from the "name|data" entries in
    ''' My.Settings.CommonScripts; CellClick reads it when a common script is shown again.
    ''' </summary>
    Private DynamicMaps As New Dictionary(Of String, String)
    ''' <summary>
    ''' When set before loading, each array becomes one grid row and the toolbar is not read, and
    ''' Button2 is disabled.
    ''' </summary>
    Public updateFlag As List(Of String())
    ''' <summary>
    ''' Common-script name mapped to its data; when it holds the clicked name, the install builds
    ''' "name|data" from it and does not ask the server.
    ''' </summary>
    Public commonHeads As Dictionary(Of String, String)
    ''' <summary>
    ''' Row indexes that already have a download or install in progress, so repeated clicks on the
    ''' same row start nothing new until the index is removed.
    ''' </summary>
    Private clickedList As New List(Of Integer)
    ''' <summary>
    ''' Row most recently clicked or added; RowsAdded and CellClick both overwrite it, so it is only
    ''' valid inside the handler that just set it.
    ''' </summary>
    Private addedRow As DataGridViewRow = Nothing

    ''' <summary>
    ''' Requires at least one visible toolbar button, then replaces InstalledScripts with the names
    ''' of the rows whose button reads "Hide", which are the scripts currently shown, and saves.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Counts the visible ToolStripButtons only; other toolbar item types are ignored.
        If (From tlStrip In Form1.ToolStrip2.Items.Cast(Of Object)() Where TypeOf tlStrip Is ToolStripButton AndAlso DirectCast(tlStrip, ToolStripButton).Visible Select tlStrip).ToList.Count = 0 Then
            MessageBox.Show("Install at least one script before continuing.", "Script error.", MessageBoxButtons.OK, MessageBoxIcon.Error) : Exit Sub
        End If
        My.Settings.InstalledScripts = New System.Collections.Specialized.StringCollection

        ' Column 3 reading "Hide" means the toolbar button is visible, so those rows are the ones
        ' kept as installed.
        My.Settings.InstalledScripts.AddRange((From rv In DataGridView1.Rows.Cast(Of Object)() Where CStr(DirectCast(rv, DataGridViewRow).Cells.Item(3).Value) = "Hide" Select CStr(DirectCast(rv, DataGridViewRow).Cells.Item(0).Value)).ToArray)

        My.Settings.Save()
        Close()
    End Sub

    ''' <summary>
    ''' Styles the grid, fills it, applies the first splitter layout and may start the background
    ''' check; the listed exceptions are swallowed, and only an ArgumentException shows a message.
    ''' </summary>
    Private Sub Scripts_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Enabled = True
            DataGridView1.DefaultCellStyle.SelectionBackColor = Color.Gainsboro
            DataGridView1.DefaultCellStyle.SelectionForeColor = Color.Black
            DirectCast(DataGridView1.Columns("Column4"), DataGridViewButtonColumn).DefaultCellStyle = New DataGridViewCellStyle With {.SelectionForeColor = Color.White, .SelectionBackColor = Color.Gray, .ForeColor = Color.White, .BackColor = Color.Gray, .Alignment = DataGridViewContentAlignment.MiddleCenter}

            DataGridView1.ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle With {.BackColor = Color.DarkGray, .ForeColor = Color.White}

            DynamicMaps.Clear()
            DataGridView1.Rows.Clear()
            ' Without prepared rows, one row per toolbar button is built from the button's Tag,
            ' and the common-script map is reloaded.
            If IsNothing(updateFlag) Then
                ' Hidden buttons are included too, so scripts that are switched off still get a
                ' row offering "Show".
                Dim conLocker = (From tlStrips In Form1.ToolStrip2.Items.Cast(Of Object)() Where TypeOf tlStrips Is ToolStripButton Select DirectCast(tlStrips, ToolStripButton)).ToList
                Dim ScriptTagMap = New SortedDictionary(Of String, String())
                For Each BTN As ToolStripButton In conLocker
                    If Not IsNothing(BTN.Tag) Then
                        Try
                            ' The Tag is read as comma-separated parts; a Tag with a single part
                            ' throws IndexOutOfRangeException here, which these catches do not
                            ' handle.
                            Dim tags = BTN.Tag.ToString.Split(CChar(","))
                            ' Column 1 is "Common Script" when the first Tag part is "CommonCSV"
                            ' and the button is not the "Common CSV" plugin itself; otherwise it
                            ' is the text after the last "=" of the second part, so for a second
                            ' part " v=2.1" it is "2.1". Duplicate button texts make Add throw
                            ' ArgumentException, and that button is skipped.
                            ScriptTagMap.Add(BTN.Text, {If(tags(0) = "CommonCSV" AndAlso BTN.Text <> "Common CSV", "Common Script", tags(1).Trim.Split(CChar("=")).Last), "Not Applicable", If(BTN.Visible, "Hide", "Show")})
                        Catch ex As ArgumentNullException
                        Catch ex As ArgumentException
                        End Try
                    End If
                Next
                ' The SortedDictionary yields names in ordinal order; each row becomes the name
                ' followed by the three mapped values.
                Array.ForEach(ScriptTagMap.Keys.ToArray, Sub(item)
                                                           Try
                                                               DataGridView1.Rows.Add(DirectCast(New String() {item}, String()).Union(ScriptTagMap.Item(item)).ToArray)
                                                           Catch nErr As ArgumentNullException
                                                           Catch valErr As InvalidOperationException
                                                           Catch keyErr As KeyNotFoundException
                                                           End Try
                                                       End Sub)
                ' Each setting is split on "|" into a key (first segment) and a value (last
                ' segment); the first occurrence of a key wins.
                Array.ForEach(My.Settings.CommonScripts.Cast(Of String)().ToArray, Sub(item)
                                                                                     Try
                                                                                         If Not DynamicMaps.ContainsKey(item.Split(CChar("|")).First) Then DynamicMaps.Add(item.Split(CChar("|")).First, item.Split(CChar("|")).Last)
                                                                                     Catch nErr As ArgumentNullException
                                                                                     Catch aErr As ArgumentException
                                                                                     Catch valErr As InvalidOperationException
                                                                                     End Try
                                                                                 End Sub)
            Else
                ' Each prepared array must match the grid's column order.
                For Each up In updateFlag
                    Try
                        DataGridView1.Rows.Add(up)
                    Catch ex As ArgumentNullException
                    Catch ex As InvalidOperationException
                    End Try
                Next
                ' With prepared rows, the splash is hidden and a manual refresh is turned off.
                SPLabel.Visible = False : Button2.Enabled = False
            End If
            ' Sorting works here even though ColumnAdded sets every column to NotSortable, because
            ' that setting only stops the user from sorting by clicking headers.
            DataGridView1.Sort(DataGridView1.Columns.Item(0), System.ComponentModel.ListSortDirection.Ascending)
            Label2.Text = Nothing
            ' RunWorkerAsync throws InvalidOperationException if the worker is already busy; that
            ' case is ignored and the running check carries on.
            If autoDnld Then
                Try
                    Button2.Enabled = False
                    SPLabel.Visible = True : SPLabel.BringToFront() : SPLabel.StrapLine = "Checking for script updates ..."
                    BackgroundWorker1.RunWorkerAsync()
                Catch ex As InvalidOperationException
                End Try
            End If
            ' Preliminary splitter positions; Scripts_Shown sets them again once the real control
            ' sizes are known.
            SplitContainer1.SplitterDistance = 35
            SplitContainer2.SplitterDistance = SplitContainer2.Height - (Button1.Height * 2)
        Catch ex As InvalidOperationException
        Catch ex As ArgumentNullException
        Catch ex As InvalidCastException
        Catch ex As ArgumentOutOfRangeException
        Catch argE As ArgumentException
            MessageBox.Show(argE.Message, "Encountered error loading scripts' dialog.")
        End Try
    End Sub

    ''' <summary>
    ''' Handles clicks on the action column; what happens depends on the cell's text, and the
    ''' Show/Hide case is tested before the clickedList guard so toggling is never blocked.
    ''' </summary>
    Private Sub DataGridView1_CellClick(ByVal EventSender As Object, ByVal CellEventArgs As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellClick
        ' Header clicks (row -1) and clicks on other columns are ignored.
        If CellEventArgs.RowIndex < 0 OrElse CellEventArgs.ColumnIndex <> 3 Then Exit Sub
        addedRow = DirectCast(EventSender, DataGridView).Rows.Item(CellEventArgs.RowIndex)
        Dim selButCell = DirectCast(DirectCast(EventSender, DataGridView).CurrentCell, DataGridViewButtonCell)
        ' Locks the button cell so that the click is not also taken as an edit while its text is
        ' being rewritten below.
        selButCell.ReadOnly = True
        ' The toolbar button is matched by its Text equalling column 0; it is Nothing when no
        ' button has that text.
        Dim selButton As ToolStripButton = (From x As Object In Form1.ToolStrip2.Items Where TypeOf x Is ToolStripButton AndAlso DirectCast(x, ToolStripButton).Text = CStr(DirectCast(EventSender, DataGridView).Item(0, CellEventArgs.RowIndex).Value) Select DirectCast(x, ToolStripButton)).FirstOrDefault
        ' "Show"/"Hide" rows belong to scripts that are already installed: the click switches
        ' toolbar visibility and flips the label.
        If (New String() {"Show", "Hide"}).Contains(CStr(selButCell.Value).Trim) Then
            Try
                ' The label names the action still to do, so "Show" makes the button visible; a
                ' missing toolbar button throws NullReferenceException, which is not caught here.
                selButton.Visible = (CStr(selButCell.Value) = "Show")
                selButCell.Style = New DataGridViewCellStyle With {.SelectionForeColor = Color.White, .SelectionBackColor = Color.Gray, .ForeColor = Color.White, .BackColor = Color.Gray, .Alignment = DataGridViewContentAlignment.MiddleCenter}
                ' RowsAdded sets the Tag to "Common" for rows tied to a CommonCSV plugin, and only
                ' those rows update SerializedSettings.CommonDictionary, adding on Show and
                ' removing on Hide.
                If Not IsNothing(selButCell.Tag) Then
                    Dim scrpt As String = CStr(addedRow.Cells.Item(0).Value)
                    If CStr(selButCell.Value) = "Show" Then
                        If Not SerializedSettings.CommonDictionary.ContainsKey(scrpt) Then
                            ' The value comes from DynamicMaps; a name with no entry there throws
                            ' KeyNotFoundException, and that exception is not caught by this Try.
                            SerializedSettings.CommonDictionary.Add(scrpt, DynamicMaps.Item(scrpt))
                        End If
                    Else
                        If SerializedSettings.CommonDictionary.ContainsKey(scrpt) Then SerializedSettings.CommonDictionary.Remove(scrpt)
                    End If
                End If
                ' Flipped last, so the tests above saw the label as it was before the click.
                selButCell.Value = If(CStr(selButCell.Value) = "Show", "Hide", "Show")
            Catch ex As ArgumentOutOfRangeException
            Catch excep As ArgumentNullException
            Catch err As InvalidOperationException
            Catch argExc As ArgumentException
                ' Argument errors are shown for every row except "Common CSV", whose errors stay
                ' silent.
                If Not CStr(addedRow.Cells.Item(0).Value).Equals("Common CSV") Then
                    MessageBox.Show("Error toggling:" & vbCr & argExc.Message)
                End If
            End Try
        ElseIf Not clickedList.Contains(selButCell.RowIndex) Then
            clickedList.Add(selButCell.RowIndex)
            Using wClient As New WebClient
                ' "Download" and "Upgrade", plus any click on the "Common CSV" row, fetch a plugin
                ' file; every other label (Install, Update) installs a common-script entry.
                If (New String() {"Download", "Upgrade"}).Contains(CStr(selButCell.Value)) OrElse CStr(DataGridView1.Item(0, selButCell.RowIndex).Value).Equals("Common CSV") Then
                    Try
                        Dim scriptName As String = CStr(addedRow.Cells.Item(0).Value).Trim
                        ' The server answers with the plugin's file name, which becomes the local
                        ' file name below.
                        Dim scriptFile = wClient.DownloadString("http://scripthost.example/Downloads/BasicV5dlls/getscript.php?file=" & scriptName)
                        Dim downloadloc As New Uri("http://scripthost.example/Downloads/BasicV5dlls/getscript.php?script=" & scriptName)
                        Dim saveloc As String = My.Application.Info.DirectoryPath
                        saveloc = Path.Combine(saveloc, "plugins")
                        saveloc = If(CStr(selButCell.Value) = "Download", saveloc, Path.Combine(saveloc, "upgrades"))
                        If Not Directory.Exists(saveloc) Then Directory.CreateDirectory(saveloc)
                        ' Path.GetFileName keeps only the last segment of the server's answer, so
                        ' the file is always written inside the chosen folder.
                        saveloc = Path.Combine(saveloc, Path.GetFileName(scriptFile))
                        ' Removing before adding keeps exactly one DownloadFileCompleted
                        ' subscription on this client.
                        Try
                            RemoveHandler wClient.DownloadFileCompleted, AddressOf DownloadFileCallback2
                        Catch ex As Exception
                        Finally
                            AddHandler wClient.DownloadFileCompleted, AddressOf DownloadFileCallback2
                        End Try
                        ' The user state carries the saved path and the row name, which
                        ' DownloadFileCallback2 reads as the first and last elements.
                        wClient.DownloadFileAsync(downloadloc, saveloc, New String() {saveloc, CStr(addedRow.Cells.Item(0).Value)})
                    Catch ex As WebException
                        ' After a web failure the row is released so the user can click it again;
                        ' for the other listed exceptions the index stays in clickedList.
                        clickedList.Remove(selButCell.RowIndex)
                        MessageBox.Show(String.Format("Error downloading: {0}{1}", vbCr, ex.Message))
                    Catch ex As UriFormatException
                    Catch ex As ArgumentOutOfRangeException
                    Catch ex As ArgumentNullException
                    Catch ex As InvalidOperationException
                    Catch exNot As NotSupportedException
                        MessageBox.Show(String.Format("Error downloading: {0}{1}", vbCr, exNot.Message))
                    End Try
                Else
                    ' Common-script install: builds a "name|data" entry, stores it in
                    ' Form1.instScript and My.Settings.CommonScripts, and updates the grid row.
                    Dim ScriptEntry As String = Nothing
                    Dim oldCommonVers As String = Nothing
                    Dim csvName As String = Nothing
                    Try
                        ' When commonHeads is missing or lacks the name, the entry is fetched from
                        ' the server and the old entry is matched by the name the server returns.
                        If IsNothing(commonHeads) OrElse Not commonHeads.ContainsKey(CStr(addedRow.Cells.Item(0).Value).Trim) Then
                            ScriptEntry = wClient.DownloadString("http://scripthost.example/Downloads/BasicV5dlls/getscript.php?common=" & CStr(addedRow.Cells.Item(0).Value).Trim)
                            oldCommonVers = (From vers In Form1.instScript Where vers.Split(CChar("|")).First = ScriptEntry.Split(CChar("|")).First Select vers).FirstOrDefault
                        Else
                            ' Otherwise the entry is built locally, e.g. name "Tax" with data " x
                            ' " gives "Tax|x".
                            ScriptEntry = String.Join("|", {CStr(addedRow.Cells.Item(0).Value).Trim, commonHeads.Item(CStr(addedRow.Cells.Item(0).Value).Trim).Trim})
                            oldCommonVers = (From vers In Form1.instScript Where vers.Split(CChar("|")).First.Equals(CStr(addedRow.Cells.Item(0).Value).Trim) Select vers).FirstOrDefault
                        End If
                        ' Replacing instead of appending keeps at most one instScript entry per
                        ' name from this path.
                        If Not IsNothing(oldCommonVers) Then Form1.instScript.Remove(oldCommonVers)
                        Form1.instScript.Add(ScriptEntry)
                        ' Only "Install" adds a toolbar button; "Update" just refreshes the stored
                        ' entry.
                        If CStr(selButCell.Value).Equals("Install") Then
                            ' The new button borrows the Tag of the first toolbar button tagged
                            ' CommonCSV, so it loads through that plugin. If there is none,
                            ' csvName stays Nothing and StartsWith on a button without a Tag
                            ' throws; the message below reflects this.
                            csvName = (From x As Object In Form1.ToolStrip2.Items Where TypeOf x Is ToolStripButton AndAlso CStr(DirectCast(x, ToolStripButton).Tag).StartsWith("CommonCSV") Select CStr(DirectCast(x, ToolStripButton).Tag)).FirstOrDefault
                            Form1.ToolStrip2.Items.Add(New ToolStripButton With {.Text = ScriptEntry.Split(CChar("|")).First, .Tag = csvName, .Visible = True, .Size = New Size(150, 50), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False})
                            If SerializedSettings.CommonDictionary.ContainsKey(ScriptEntry.Split(CChar("|")).First) Then
                                SerializedSettings.CommonDictionary.Item(ScriptEntry.Split(CChar("|")).First) = ScriptEntry.Split(CChar("|")).Last
                            Else
                                SerializedSettings.CommonDictionary.Add(ScriptEntry.Split(CChar("|")).First, ScriptEntry.Split(CChar("|")).Last)
                            End If
                        End If
                        ' The row is found again by the entry's name; if none matches, taGridR is
                        ' Nothing and the With block throws NullReferenceException, which is not
                        ' caught.
                        Dim taGridR = (From gridR As Object In DataGridView1.Rows Where CStr(DirectCast(gridR, DataGridViewRow).Cells.Item(0).Value) = ScriptEntry.Split(CChar("|")).First Select DirectCast(gridR, DataGridViewRow)).FirstOrDefault
                        With taGridR
                            .Cells.Item(2).Value = "Not Applicable"
                            .Cells.Item(2).Style.BackColor = Color.White
                            ' After a click the row offers Show/Hide: an "Install" click gives
                            ' "Hide" (shown), while "Update" keeps "Hide" only when the name is
                            ' already in InstalledScripts.
                            .Cells.Item(3).Value = If(CStr(.Cells.Item(3).Value).Equals("Install"), "Hide", If(My.Settings.InstalledScripts.Contains(ScriptEntry.Split(CChar("|")).First), "Hide", "Show"))
                        End With
                        If Not My.Settings.InstalledScripts.Contains(ScriptEntry.Split(CChar("|")).First) Then My.Settings.InstalledScripts.Add(ScriptEntry.Split(CChar("|")).First)
                        ' The old stored entry is matched by prefix, so with names "Tax" and
                        ' "TaxPlus" the first entry starting with "Tax" is removed, whichever that
                        ' is.
                        Dim oldCommVers = (From vers As Object In My.Settings.CommonScripts Where CStr(vers).StartsWith(ScriptEntry.Split(CChar("|")).First) Select CStr(vers)).FirstOrDefault
                        If Not IsNothing(oldCommVers) Then My.Settings.CommonScripts.Remove(oldCommVers)
                        My.Settings.CommonScripts.Add(ScriptEntry)
                    Catch ex As WebException
                        clickedList.Remove(selButCell.RowIndex)
                        MessageBox.Show("Error getting script:" & vbCr & ex.Message)
                    Catch ex As ArgumentNullException
                    Catch err As InvalidOperationException
                    Catch argExc As ArgumentOutOfRangeException
                        ' When no CommonCSV plugin was found (csvName is Nothing), the user is
                        ' told to install Common CSV first instead of seeing the raw exception
                        ' text.
                        MessageBox.Show("Error getting script:" & vbCr & If(IsNothing(csvName), "Please install the Common CSV script first, then restart the program.", argExc.Message))
                    End Try
                End If
            End Using
        End If
        selButCell = Nothing
    End Sub

    ''' <summary>
    ''' Runs when the async plugin download finishes; it loads the saved file into a toolbar button
    ''' and marks the grid row as installed.
    ''' </summary>
    Private Sub DownloadFileCallback2(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' UserState is the {saved path, row name} array passed to DownloadFileAsync.
            Dim DownloadArgs As String() = CType(e.UserState, String())
            ' Form1.LoadPlugins builds the button from the saved file; when it returns Nothing,
            ' nothing below runs and the row stays in clickedList.
            Dim nwButton = Form1.LoadPlugins(DownloadArgs.First)
            If Not IsNothing(nwButton) Then
                Dim pluginBtn = (From x As Object In Form1.ToolStrip2.Items Where TypeOf x Is ToolStripButton AndAlso DirectCast(x, ToolStripButton).Text = DownloadArgs.Last Select DirectCast(x, ToolStripButton)).FirstOrDefault
                Dim scrptRow = (From scrp As Object In DataGridView1.Rows Where CStr(DirectCast(scrp, DataGridViewRow).Cells.Item(0).Value).Equals(DownloadArgs.Last) Select DirectCast(scrp, DataGridViewRow)).FirstOrDefault
                ' A new script gets the loaded button added to the toolbar; an existing button
                ' keeps its place and only takes the new Tag and becomes visible.
                If IsNothing(pluginBtn) Then
                    nwButton.Visible = True
                    Form1.ToolStrip2.Items.Add(nwButton)
                Else
                    pluginBtn.Tag = nwButton.Tag
                    pluginBtn.Visible = True
                End If
                ' When the loaded plugin is a CommonCSV one, every button tagged CommonCSV gets
                ' the new Tag, so common-script buttons follow the newest plugin.
                If CStr(nwButton.Tag).StartsWith("CommonCSV") OrElse (Not IsNothing(pluginBtn) AndAlso CStr(pluginBtn.Tag).StartsWith("CommonCSV")) Then
                    Dim old_Coms As ToolStripButton() = (From com As Object In Form1.ToolStrip2.Items Where TypeOf com Is ToolStripButton AndAlso Not IsNothing(DirectCast(com, ToolStripButton).Tag) AndAlso CStr(DirectCast(com, ToolStripButton).Tag).StartsWith("CommonCSV") Select DirectCast(com, ToolStripButton)).ToArray
                    For Each olCom In old_Coms
                        If IsNothing(olCom) Then Continue For
                        If Not olCom.Equals(nwButton) Then olCom.Tag = nwButton.Tag
                    Next
                End If
                ' Frees the row for later clicks; scrptRow is looked up by name, and a missing row
                ' throws NullReferenceException, which is not caught.
                clickedList.Remove(scrptRow.Index)
                With scrptRow
                    Try
                        .Cells.Item(0).Style.BackColor = Color.White
                        .Cells.Item(1).Style.BackColor = Color.White
                        .Cells.Item(2).Style.BackColor = Color.White
                        .Cells.Item(3).ReadOnly = False
                        .Cells.Item(3).Value = "Hide"
                        ' A row marked "Changed ..." by the server check becomes "Updated ...";
                        ' otherwise the offered version is copied into the installed column, e.g.
                        ' "1.2" in column 2 makes column 1 "1.2".
                        If .Cells.Item(2).Value.Equals("Changed ...") Then
                            .Cells.Item(2).Value = "Updated ..."
                        Else
                            .Cells.Item(1).Value = .Cells.Item(2).Value
                        End If
                    Catch ex As InvalidOperationException
                    Catch argExc As ArgumentOutOfRangeException
                    End Try
                End With
            End If
        Catch argExc As ArgumentNullException
        End Try
    End Sub

    ''' <summary>
    ''' Loads an assembly file by reflection and asks its plugin class for a ToolStripButton; every
    ''' listed failure shows a message and returns Nothing.
    ''' </summary>
    Private Function NewPlugins(ByVal AssemblyFilePath As String) As ToolStripButton
        Dim pGet As ToolStripButton = Nothing
        Try
            Dim classVersion As AssemblyName = AssemblyName.GetAssemblyName(AssemblyFilePath)
            Dim ThePlugIns As Assembly = Assembly.LoadFile(AssemblyFilePath)
            ' The plugin class must implement an interface named IBasicInterface or
            ' BasicInterface, and the file name must start with the class's short name, e.g.
            ' "Payroll.dll" matches class "Payroll"; only the first match is used.
            Dim APIClasses = (From types In ThePlugIns.GetTypes Where types.IsClass AndAlso (Not IsNothing(types.GetInterface("IBasicInterface")) OrElse Not IsNothing(types.GetInterface("BasicInterface"))) AndAlso (Path.GetFileName(AssemblyFilePath).StartsWith(types.Name)) Select types).FirstOrDefault
            ' When no type matches, APIClasses is Nothing and this line throws
            ' NullReferenceException, which none of the catches below handle.
            Dim Typ As Object = ThePlugIns.CreateInstance(APIClasses.FullName)
            ' GetButton is called with one dictionary argument whose "version" key holds the
            ' assembly's full display name.
            Dim parameters As New Dictionary(Of String, Object) From {{"version", classVersion.FullName}}
            pGet = DirectCast(APIClasses.InvokeMember("GetButton", BindingFlags.InvokeMethod, Nothing, Typ, New Object() {parameters}), ToolStripButton)
        Catch argEx As ArgumentNullException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, argEx.Message))
            Return Nothing
        Catch secEx As SecurityException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, secEx.Message))
            Return Nothing
        Catch fnfEx As FileNotFoundException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, fnfEx.Message))
            Return Nothing
        Catch floadExc As FileLoadException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, floadExc.Message))
            Return Nothing
        Catch badF As BadImageFormatException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, badF.Message))
            Return Nothing
        Catch argExc As ArgumentException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, argExc.Message))
            Return Nothing
        Catch typError As ReflectionTypeLoadException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, typError.Message))
            Return Nothing
        Catch ambig As System.Reflection.AmbiguousMatchException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, ambig.Message))
            Return Nothing
        Catch accE As MethodAccessException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, accE.Message))
            Return Nothing
        Catch missE As MissingFieldException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, missE.Message))
            Return Nothing
        Catch misMeth As MissingMethodException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, misMeth.Message))
            Return Nothing
        Catch targetErr As TargetException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, targetErr.Message))
            Return Nothing
        Catch notSup As NotSupportedException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, notSup.Message))
            Return Nothing
        Catch invOP As InvalidOperationException
            MessageBox.Show(String.Format("Error loading {0}.{1}Err: {2}", AssemblyFilePath, vbCrLf, invOP.Message))
            Return Nothing
        End Try
        Return pGet
    End Function

    ''' <summary>
    ''' Each added column is made NotSortable so header clicks never re-sort; the code still calls
    ''' Sort itself after loading and after merging.
    ''' </summary>
    Private Sub DataGridView1_ColumnAdded(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles DataGridView1.ColumnAdded
        e.Column.SortMode = DataGridViewColumnSortMode.NotSortable
    End Sub

    ''' <summary>
    ''' Paints the panel with a vertical Khaki-to-SaddleBrown gradient across its whole client size.
    ''' </summary>
    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint
        Try
            Dim g As Graphics = e.Graphics
            Dim rec As New Rectangle(Point.Empty, CType(sender, Panel).Size)
            Dim br As New LinearGradientBrush(rec, Color.Khaki, Color.SaddleBrown, LinearGradientMode.Vertical)
            g.FillRectangle(br, rec)
            br.Dispose()
        Catch argE As ArgumentNullException
        End Try
    End Sub

    ''' <summary>
    ''' Marks the new row's action cell as common when its toolbar button's Tag contains
    ''' "CommonCSV"; CellClick relies on this Tag to update CommonDictionary.
    ''' </summary>
    Private Sub DataGridView1_RowsAdded(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles DataGridView1.RowsAdded
        Try
            ' Only the first new row of the batch is read, which covers every row because the code
            ' adds rows one at a time.
            addedRow = DirectCast(sender, DataGridView).Rows.Item(e.RowIndex)
            Dim pluginBtn = (From plugin As Object In Form1.ToolStrip2.Items Where TypeOf plugin Is ToolStripButton AndAlso DirectCast(plugin, ToolStripButton).Text = CStr(addedRow.Cells.Item(0).Value) Select plugin).FirstOrDefault
            ' Rows without a matching toolbar button are left untagged, and a matched button
            ' without CommonCSV clears the Tag to Nothing.
            If Not IsNothing(pluginBtn) Then _
            DirectCast(addedRow.Cells.Item(3), DataGridViewButtonCell).Tag = If(Not IsNothing(DirectCast(pluginBtn, ToolStripButton).Tag) AndAlso CStr(DirectCast(pluginBtn, ToolStripButton).Tag).Contains("CommonCSV"), "Common", Nothing)
        Catch argE As ArgumentNullException
        End Try
    End Sub

    ''' <summary>
    ''' Double buffering reduces flicker when the gradient panel and grid repaint; the splash
    ''' overlay is added once here, and Scripts_Shown adds it again only if it is missing.
    ''' </summary>
    Public Sub New()
        InitializeComponent() : SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                                 ControlStyles.AllPaintingInWmPaint, True)
        If Not Controls.Contains(SPLabel) Then Controls.Add(SPLabel)
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        RunWorker()
    End Sub

    ''' <summary>
    ''' Starts a server check from Button2 or F8, showing the splash first.
    ''' </summary>
    Private Sub RunWorker()
        Try
            ' CancelAsync only sets CancellationPending, so a busy worker is still busy when
            ' Finally runs and no second run starts during this call.
            If BackgroundWorker1.IsBusy AndAlso BackgroundWorker1.WorkerSupportsCancellation Then BackgroundWorker1.CancelAsync()
            Button2.Enabled = False : SPLabel.Visible = True : SPLabel.BringToFront() : SPLabel.StrapLine = "Checking for scripts ..."
        Catch exw As InvalidOperationException
            Label2.Text = String.Format("Err: {0}", exw.Message)
        Finally
            ' Placed in Finally so a new run starts even if updating the controls threw.
            If Not BackgroundWorker1.IsBusy Then BackgroundWorker1.RunWorkerAsync()
        End Try
    End Sub

    ''' <summary>
    ''' Makes the label visible when its text changes, so a hidden label shows new messages.
    ''' </summary>
    Private Sub Label2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not DirectCast(sender, Label).Visible Then _
                    DirectCast(sender, Label).Visible = True
    End Sub

    ''' <summary>
    ''' Runs off the UI thread and touches no controls: it reports text through ReportProgress and
    ''' hands the outcome back as e.Result.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' Cancellation is checked once, before the download; a request made later does not stop
        ' the running call.
        If BackgroundWorker1.CancellationPending Then e.Cancel = True : Exit Sub
        ' Sends Nothing first, which ProgressChanged turns into its fallback text.
        DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, Nothing)
        Dim ResVersions As New List(Of String)
        If autoDnld Then _
        DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, "Updating script list ...")
        Try
            If My.Computer.Network.IsAvailable Then
                Dim wClient As New WebClient With {.Encoding = System.Text.Encoding.UTF8}
                Using dl = wClient
                    DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, "Calling server ...")
                    Dim res = dl.DownloadString("http://scripthost.example/Downloads/BasicV5dlls/getscript.php")
                    ' The response is split on "~" and empty pieces are dropped, so "A,1.0~~B|x^"
                    ' gives two entries.
                    ResVersions.AddRange(res.Split(New System.String() {"~"}, StringSplitOptions.RemoveEmptyEntries))
                    DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, "Formatting response ...")
                End Using
                DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, "Sending result ...") : e.Result = ResVersions
            Else
                DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, "Network not available.") : e.Result = Nothing
            End If
        Catch ex As WebException
            DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, ex.Message) : e.Result = ex.Message
        Catch invOp As InvalidOperationException
            DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, invOp.Message) : e.Result = invOp.Message
        Catch ArgNuLeX As ArgumentNullException
            DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, ArgNuLeX.Message) : e.Result = ArgNuLeX.Message
        Catch noSup As NotSupportedException
            DirectCast(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, noSup.Message) : e.Result = noSup.Message
        End Try
    End Sub

    ''' <summary>
    ''' Shows each progress text on the splash, with a fallback when the state is Nothing.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        SPLabel.StrapLine = If(IsNothing(e.UserState), "Script update un-known response.", CStr(e.UserState))
    End Sub
    ''' <summary>
    ''' Merges the server's entries into the grid on the UI thread, then hides the splash and
    ''' re-enables Button2.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Try
            ' A Nothing or String result means failure, and its message goes to Label2.
            If IsNothing(e.Result) OrElse e.Result.GetType.Name.Equals("String") Then
                SPLabel.Visible = False : Button2.Enabled = True : Label2.Text = String.Format("{0}", If(IsNothing(e.Result), "Error downloading scripts. Please try again.", "Error: " & e.Result.ToString))
            Else
                ' Label2 holds this marker text during the merge and is cleared at the end unless
                ' something has replaced it.
                Label2.Text = "Updating script list ..."
                Dim versions As List(Of String) = CType(e.Result, List(Of String))
                Dim csvVersion As String() = Nothing
                Dim ScriptName As String = Nothing
                ' Entries without "|" are plugin entries of the form "name,version", and their
                ' names are collected so that a common entry with the same name is skipped.
                Dim csvKeys = (From vers In versions Where Not vers.Contains("|") Select vers.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries).First).ToArray
                For Each cskey In versions
                    Try
                        ' Entries containing "^" are common-script entries whose name is the text
                        ' before the first "|"; all others are treated as "name,version" plugin
                        ' entries.
                        If cskey.Contains("^") Then
                            ScriptName = cskey.Split(CChar("|")).First.Trim
                            If csvKeys.Contains(ScriptName) Then Continue For
                            ' An unknown common script gets an "Install" row, unless some row's
                            ' name already starts with that name.
                            If IsNothing((From dset In My.Settings.CommonScripts Where CStr(dset).StartsWith(ScriptName) Select dset).FirstOrDefault) Then
                                If IsNothing((From Row As Object In DataGridView1.Rows Where Not IsDBNull(DirectCast(Row, DataGridViewRow).Cells.Item(0).Value) AndAlso CStr(DirectCast(Row, DataGridViewRow).Cells.Item(0).Value).StartsWith(ScriptName) Select Row).FirstOrDefault) Then
                                    DataGridView1.Rows.Add({ScriptName, "Common Script", "Not Applicable", "Install"})
                                End If
                            Else
                                ' A stored entry that differs from the server's means a change.
                                ' With no row of that exact name, an Install row is added and the
                                ' server entry is stored; an existing "Common Script" row is
                                ' marked "Changed ..." with an Update action.
                                If Not (From ds In My.Settings.CommonScripts Where CStr(ds).StartsWith(ScriptName) Select ds).FirstOrDefault.Equals(cskey) Then
                                    Dim taGR = (From gridR As Object In DataGridView1.Rows Where Not IsDBNull(DirectCast(gridR, DataGridViewRow).Cells.Item(0).Value) AndAlso CStr(DirectCast(gridR, DataGridViewRow).Cells.Item(0).Value).Trim.Equals(ScriptName) Select DirectCast(gridR, DataGridViewRow)).FirstOrDefault
                                    If IsNothing(taGR) Then
                                        DataGridView1.Rows.Add({ScriptName, "Common Script", "Not Applicable", "Install"})
                                        If Not My.Settings.CommonScripts.Contains(cskey) Then My.Settings.CommonScripts.Add(cskey)
                                    Else
                                        If CStr(taGR.Cells.Item(1).Value).Equals("Common Script") Then
                                            With taGR.Cells.Item(2)
                                                .Value = "Changed ..." : .Style.BackColor = Color.LightGreen
                                            End With
                                            taGR.Cells.Item(3).Value = "Update"
                                        End If
                                    End If
                                End If
                            End If
                            ScriptName = Nothing
                        Else
                            ' Plugin entry, e.g. "Payroll, 1.4.0" gives name "Payroll" and offered
                            ' version "1.4.0".
                            csvVersion = cskey.Split(CChar(","))
                            ScriptName = csvVersion.First.Trim
                            ' A script with no exact-name row gets a new Download row.
                            If IsNothing((From Row As Object In DataGridView1.Rows Where Not IsDBNull(DirectCast(Row, DataGridViewRow).Cells.Item(0).Value) AndAlso CStr(DirectCast(Row, DataGridViewRow).Cells.Item(0).Value).Equals(ScriptName) Select Row).FirstOrDefault) Then
                                DataGridView1.Rows.Add({ScriptName, "Not Applicable", csvVersion.Last.Trim, "Download"})
                                Dim bfRows As DataGridViewRow = Nothing
                                bfRows = (From chR As Object In DataGridView1.Rows Where CStr(DirectCast(chR, DataGridViewRow).Cells.Item(0).Value).Trim.Equals(ScriptName) Select DirectCast(chR, DataGridViewRow)).FirstOrDefault
                                ' The whole new row is tinted green except its last column, the
                                ' action button.
                                For Each dCell As DataGridViewCell In bfRows.Cells
                                    If dCell.ColumnIndex <> bfRows.Cells.Count - 1 Then dCell.Style.BackColor = Color.LightGreen
                                Next
                                bfRows = Nothing
                            Else
                                ' Existing rows are matched by prefix, so the first row whose name
                                ' starts with the plugin name is the one updated.
                                Dim returnRow = (From ret As Object In DataGridView1.Rows Where CStr(DirectCast(ret, DataGridViewRow).Cells.Item(0).Value).StartsWith(ScriptName) Select DirectCast(ret, DataGridViewRow)).FirstOrDefault
                                With returnRow.Cells.Item(2)
                                    Try
                                        ' Upgrade is offered only when an installed version exists
                                        ' and is lower, e.g. Version("1.3.0") < Version("1.4.0")
                                        ' sets column 2 to "1.4.0", tints it green and sets the
                                        ' action to "Upgrade". An equal or higher installed
                                        ' version only records the offered version.
                                        If Not (CStr(returnRow.Cells.Item(1).Value).Equals("Not Applicable")) AndAlso New System.Version(CStr(returnRow.Cells.Item(1).Value)) < (New System.Version(csvVersion.Last)) Then
                                            .Value = csvVersion.Last : .Style.BackColor = Color.LightGreen : returnRow.Cells.Item(3).Value = "Upgrade"
                                        Else
                                            .Value = csvVersion.Last
                                        End If
                                    Catch aNgi As ArgumentNullException
                                    Catch argOO As ArgumentOutOfRangeException
                                    Catch ioe As InvalidOperationException
                                    End Try
                                End With
                            End If
                            ScriptName = Nothing
                            csvVersion = Nothing
                        End If
                    Catch nErr As ArgumentNullException
                    End Try
                Next
                ' Saves the CommonScripts entries added during the merge.
                My.Settings.Save()
                Dim comSCRT As DataGridViewRow = (From x As Object In DataGridView1.Rows Where CStr(DirectCast(x, DataGridViewRow).Cells.Item(0).Value).Equals("Common CSV") Select DirectCast(x, DataGridViewRow)).FirstOrDefault
                If Not IsNothing(comSCRT) Then
                    With comSCRT
                        ' The Common CSV row always gets an "Update" action, and it stays visible
                        ' only while its installed and offered versions differ.
                        .Cells.Item(3).Value = "Update" : .Visible = Not .Cells.Item(1).Value.Equals(.Cells.Item(2).Value)
                    End With
                End If
                ' Keeps any message other than the marker on the splash for the pause below.
                SPLabel.StrapLine = If(Label2.Text = "Updating script list ...", Nothing, Label2.Text)
                ' This pause blocks the UI thread for one second before the splash is hidden.
                System.Threading.Thread.Sleep(1000)
                SPLabel.Visible = False : Button2.Enabled = True : Label2.Text = If(Label2.Text = "Updating script list ...", Nothing, Label2.Text)
                DataGridView1.Sort(DataGridView1.Columns.Item(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
        Catch aNgi As ArgumentNullException
        Catch argOO As ArgumentOutOfRangeException
        Catch exArgE As ArgumentException
        Catch Ioe As InvalidOperationException
        Catch rtExc As Reflection.TargetInvocationException
            MessageBox.Show(String.Format("{0}{1}{2}", rtExc.Message, vbCrLf, rtExc.StackTrace), "Script update worker end.")
        Finally
            If SPLabel.Visible Then SPLabel.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Once the form is shown and sized, the splitters are placed relative to the buttons' heights,
    ''' e.g. a 30-pixel Button2 gives a top pane of 36.
    ''' </summary>
    Private Sub Scripts_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            SplitContainer1.SplitterDistance = CInt(Button2.Height * 1.2)
            SplitContainer2.SplitterDistance = CInt(SplitContainer2.Height - (Button1.Height * 1.5))
            Dim splashStyle = New DataGridViewCellStyle With {.BackColor = Color.DarkGray, .ForeColor = Color.White, .SelectionBackColor = Color.DarkGray}
            DataGridView1.ColumnHeadersDefaultCellStyle = splashStyle
            ' Columns 0 to 2 are read-only, which leaves the action column as the only one that
            ' reacts to editing.
            DataGridView1.Columns.Item(0).ReadOnly = True
            DataGridView1.Columns.Item(1).ReadOnly = True
            DataGridView1.Columns.Item(2).ReadOnly = True
            DataGridView1.Refresh()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            If Not Controls.Contains(SPLabel) Then Controls.Add(SPLabel)
        End Try
    End Sub

    ''' <summary>
    ''' F8 starts the same server check as Button2.
    ''' </summary>
    Private Sub Scripts_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.F8 : RunWorker()
        End Select
    End Sub

    ''' <summary>
    ''' Copies a non-empty message to the clipboard and clears the label; clipboard failures are
    ''' ignored.
    ''' </summary>
    Private Sub Label2_DoubleClick(sender As Object, e As EventArgs) Handles Label2.DoubleClick
        Try
            With DirectCast(sender, Label)
                If .Text?.Length > 0 Then Clipboard.SetText(.Text) : .Text = String.Empty
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Having any handler attached stops the grid's default error dialog, so cell value errors are
    ''' dropped silently.
    ''' </summary>
    Private Sub DataGridView1_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError
    End Sub

End Class
