' Handles the main window's importer buttons, its startup background loading and the OFX export. A
' plugin button's Tag holds an assembly's full name; clicking it finds that assembly's class
' implementing IBasicInterface, obtains an input file (or lets the importer choose one) and hands
' both to FinalLoad. StartWorker gathers currency codes, date patterns, plugin buttons and script
' names on a background thread and passes each to the UI thread as a ReportProgress code; its
' completion handler fills the date list and currency cell, then starts V5Worker. OFX_Click checks
' for unfinished grid edits, builds an XElement tree through RegularOFX.GetRoot from rows whose
' "cb" is false, and writes it as an SGML-style 1.02 file or an XML 2.02 file.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml
Partial Public Class Form1
    Inherits Form

#Region " Form fields "

#End Region

#Region " Dynamic load button "

    Private Sub DynamicButton(sender As Object, e As EventArgs)
        Dim targ As Type = Nothing
        Dim errs As String = Nothing
        ' The log sits in the user's application data folder and is deleted on every click, so
        ' after this click it holds only errors from this attempt.
        Dim errLogFile As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "loaderr.txt")
        If IO.File.Exists(errLogFile) Then IO.File.Delete(errLogFile)
        For Each asm In AppDomain.CurrentDomain.GetAssemblies
            Try
                ' Only the assembly whose FullName equals the button's Tag is searched; GetTypes
                ' may throw ReflectionTypeLoadException, which is handled below.
                If Not CType(sender, ToolStripButton).Tag?.ToString.Equals(asm.FullName) Then Continue For
                ' The importer type is the assembly's class implementing its IBasicInterface.
                targ = (From t In asm.GetTypes Where t.IsClass AndAlso Not IsNothing(t.GetInterface("IBasicInterface"))).FirstOrDefault
                If targ IsNot Nothing Then
                    ' An importer type with a field named "ownDialog" gets Nothing instead of a
                    ' path, so no file dialog is shown for it.
                    If Not IsNothing(targ.GetField("ownDialog")) Then
                        FinalLoad(sender, targ, Nothing)
                        ' Column formats are set after each load: "n2" shows 1234.5 as 1,234.50
                        ' under an English culture, and "n5" gives Rate five decimals.
                        DataGridView1.Columns("Amount").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "n2", .Alignment = DataGridViewContentAlignment.MiddleRight}
                        DataGridView3.Columns("Balance").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "n2", .Alignment = DataGridViewContentAlignment.MiddleRight}
                        DataGridView3.Columns("Rate").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "n5", .Alignment = DataGridViewContentAlignment.MiddleRight}
                    Else
                        ' The filter depends on the button text: "OFX File", "QIF File" and "IIF
                        ' File" get their own extensions, and any other text gets the CSV/Excel
                        ' filter.
                        Dim ext As String = If(CType(sender, ToolStripButton).Text = "OFX File", "OFX Files (*.ofx,*.qfx,*.qbo,*.ofc)|*.ofx;*.qfx;*.qbo;*.ofc", If(CType(sender, ToolStripButton).Text = "QIF File", "QIF Files (*.qif)|*.qif", If(CType(sender, ToolStripButton).Text = "IIF File", "IIF Files (*.iif)|*.iif", "CSV Files (*.csv, *.xls, *.xlsx)|*.csv;*.xls;*.xlsx")))
                        Using openDialog As New OpenFileDialog With {.Title = "Select " & CType(sender, ToolStripButton).Text & " file", .Filter = ext}
                            If openDialog.ShowDialog(Me) = DialogResult.OK Then
                                FinalLoad(sender, targ, openDialog.FileName)
                                DataGridView1.Columns("Amount").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "n2", .Alignment = DataGridViewContentAlignment.MiddleRight}
                                DataGridView3.Columns("Balance").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "n2", .Alignment = DataGridViewContentAlignment.MiddleRight}
                                DataGridView3.Columns("Rate").DefaultCellStyle = New DataGridViewCellStyle With {.Format = "n5", .Alignment = DataGridViewContentAlignment.MiddleRight}
                            End If
                        End Using
                    End If
                End If
            Catch ex As ReflectionTypeLoadException
                ' Builds one block per loader exception: its message, plus the fusion log when it
                ' is a FileNotFoundException carrying one, then a blank line.
                Dim sb As New StringBuilder()
                For Each loaderEx In ex.LoaderExceptions
                    sb.AppendLine(loaderEx.Message)
                    Try
                        Dim fileNotFoundException As FileNotFoundException = TryCast(loaderEx, FileNotFoundException)
                        If fileNotFoundException IsNot Nothing Then
                            If Not String.IsNullOrEmpty(fileNotFoundException.FusionLog) Then
                                sb.AppendLine("Fusion log:")
                                sb.AppendLine(fileNotFoundException.FusionLog)
                            End If
                        End If
                    Catch innerEx As Exception
                        ' A failure while reading the fusion log is written as a line of its own,
                        ' so the remaining loader exceptions are still recorded.
                        sb.AppendLine(String.Join(" : ", "Fusion log errs", ex.Message, innerEx.Message))
                    End Try
                    sb.AppendLine()
                Next
                errs = sb.ToString
            End Try
        Next
        ' The status bar points to the log only when some assembly's types failed to load.
        If Not String.IsNullOrEmpty(errs) Then
            File.WriteAllText(errLogFile, errs)
            ToolStripStatusLabel1.Text = "Error loading. Press F9 to see message."
        End If
    End Sub

#End Region

#Region " Post array add complete event "

    ''' <summary>
    ''' Reports its argument straight back, so AcmpProgress runs on the UI thread and may touch the
    ''' TextBox.
    ''' </summary>
    Private Sub AcmpDoWork(sender As Object, e As DoWorkEventArgs) Handles AcmpWorker.DoWork
        CType(sender, BackgroundWorker).ReportProgress(1, e.Argument)
    End Sub

    Private Sub AcmpProgress(sender As Object, e As ProgressChangedEventArgs) Handles AcmpWorker.ProgressChanged
        ' UserState must be a List(Of Object) whose item at index 1 is the TextBox; the shared
        ' acmp collection becomes its suggestion source.
        Dim ctrl As TextBox = CType(CType(e.UserState, List(Of Object))(1), TextBox)
        ctrl.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        ctrl.AutoCompleteSource = AutoCompleteSource.CustomSource
        ctrl.AutoCompleteCustomSource = acmp
    End Sub
#End Region

#Region " Get installed regions (for currency) "
    ''' <summary>
    ''' Progress codes: 0 is a currency code, 1 a date-pattern array, 3 a plugin button or Nothing,
    ''' 4 a saved script string; code 2 is never sent here.
    ''' </summary>
    Private Sub StartWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles StartWorker.DoWork
        Dim cultureRegInfo As RegionInfo = Nothing
        For Each culture As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)
            ' Neutral cultures and the invariant culture (empty name) are skipped, and a culture
            ' whose RegionInfo constructor throws is passed over.
            If (Not culture.IsNeutralCulture) AndAlso (Not String.IsNullOrEmpty(culture.Name)) Then
                cultureRegInfo = Nothing
                Try
                    cultureRegInfo = New RegionInfo(culture.Name)
                Catch ex As Exception
                    Continue For
                End Try
                If (cultureRegInfo Is Nothing) Then Continue For
                CType(sender, BackgroundWorker).ReportProgress(0, cultureRegInfo.ISOCurrencySymbol)
            End If
        Next
        ' BTC is added by hand because no region reports it as its currency.
        CType(sender, BackgroundWorker).ReportProgress(0, "BTC")
        For Each ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
            ' Sends every short-date ("d") pattern of each specific culture; duplicates are
            ' removed only at completion.
            CType(sender, BackgroundWorker).ReportProgress(1, ci.DateTimeFormat.GetAllDateTimePatterns("d"c))
        Next
        ' Each DLL in the plugins folder reports the button LoadPlugins makes for it (Nothing when
        ' it holds no importer); the button is made on the window's thread, as Mono's drawing needs.
        Array.ForEach(IO.Directory.GetFiles(IO.Path.Combine(My.Application.Info.DirectoryPath, "plugins"), "*.dll"), Sub(s)
                                                                                                                        CType(sender, BackgroundWorker).ReportProgress(3, Invoke(New Func(Of ToolStripButton)(Function() LoadPlugins(s))))
                                                                                                                    End Sub)
        ' Each saved common-script entry is sent whole; its text before the first "|" is the
        ' script's name.
        Array.ForEach(My.Settings.CommonScripts.Cast(Of String).ToArray, Sub(s)
                                                                             CType(sender, BackgroundWorker).ReportProgress(4, s)
                                                                         End Sub)
    End Sub

    Private Sub StartWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles StartWorker.ProgressChanged
        Select Case e.ProgressPercentage
            ' Many cultures share one currency (EUR, for example), so a code already in
            ' CurrencyList is not added again.
            Case 0 : If Not CurrencyList.Contains(e.UserState) Then CurrencyList.Add(e.UserState)
            Case 1 : DatePatternList.AddRange(e.UserState)
            Case 3
                If IsNothing(e.UserState) Then Exit Sub
                ' The "Common CSV" button's Tag is kept in GenScr and reused as the Tag of every
                ' script button from case 4; DoWork reports all plugins before any script, so
                ' GenScr is set first.
                If CType(e.UserState, ToolStripButton).Text = "Common CSV" Then GenScr = CType(e.UserState, ToolStripButton).Tag
                ' Without an InstalledScripts setting the button keeps its default visibility;
                ' otherwise it shows only if its text is listed.
                If Not IsNothing(My.Settings.InstalledScripts) Then CType(e.UserState, ToolStripButton).Visible = My.Settings.InstalledScripts.Contains(CType(e.UserState, ToolStripButton).Text)
                ToolStrip2.Items.Add(CType(e.UserState, ToolStripButton))
                ' Recording the name lets case 4 skip a script whose name matches an existing
                ' button.
                instScript.Add(CType(e.UserState, ToolStripButton).Text)
            Case 4
                ' For an entry "Bank A | rest" the name is "Bank A"; a name already in instScript
                ' gets no second button.
                If Not instScript.Contains(CType(e.UserState, String).Split("|"c).First.Trim()) Then
                    With ToolStrip2.Items
                        .Add(New ToolStripButton With {
                             .Tag = GenScr,
                             .Text = CType(e.UserState, String).Split("|"c).First.Trim(),
                             .Visible = My.Settings.InstalledScripts.Contains(CType(e.UserState, String).Split("|"c).First.Trim),
                             .Size = New Size(150, 50),
                             .AutoSize = False,
                             .ForeColor = Color.Transparent,
                             .AutoToolTip = False
                             })
                        instScript.Add(CType(e.UserState, String).Split("|"c).First.Trim())
                    End With
                End If
            Case 2
        End Select
    End Sub

    Private Sub StartWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles StartWorker.RunWorkerCompleted
        ' Sorting first and then inserting "Default" at index 0 keeps it first; Distinct keeps
        ' first occurrences in order, so SelectedIndex 0 is "Default".
        CurrencyList.Sort()
        DatePatternList.Sort()
        DatePatternList.Insert(0, "Default")
        ToolStripComboBox1.ComboBox.DataSource = DatePatternList.Distinct.ToArray
        ToolStripComboBox1.SelectedIndex = 0
        ' With no saved currency, _regionInfo's ISO code becomes the default and is saved.
        If String.IsNullOrEmpty(My.Settings.Currency) Then
            My.Settings.Currency = _regionInfo.ISOCurrencySymbol.ToString()
            My.Settings.Save()
        End If
        ' Row 2 of the settings grid is the primary currency, the same row OFX_Click reads as
        ' currency.
        DataGridView2.Rows(2).Cells(1).Value = My.Settings.Currency
        ' V5Worker starts only once the lists and currency are in place.
        V5Worker.RunWorkerAsync()
    End Sub
#End Region

#Region " Create OFX and Write to file "

    ''' <summary>
    ''' Removes every occurrence of each given string; fed leaf closing tags,
    ''' "&lt;TRNAMT&gt;12.50&lt;/TRNAMT&gt;" becomes "&lt;TRNAMT&gt;12.50", the SGML form without
    ''' end tags on data elements.
    ''' </summary>
    Public Shared Function SgmlOFX(OFXstr As String, tags As List(Of String)) As String
        SgmlOFX = OFXstr
        For Each tag As String In tags
            SgmlOFX = SgmlOFX.Replace(tag, String.Empty)
        Next
    End Function

    ''' <summary>
    ''' Returns False when the first grid found in edit mode cannot commit its cell. In
    ''' DataGridView3 and DataGridView2 an empty or DBNull value fails before EndEdit is tried, so
    ''' that cell stays in edit mode; DataGridView1 fails without a message.
    ''' </summary>
    Private Function CheckGridViewEdit() As Boolean
        If DataGridView3.IsCurrentCellInEditMode Then
            With DataGridView3.CurrentCell
                If IsDBNull(.FormattedValue) OrElse String.IsNullOrEmpty(.FormattedValue.ToString) OrElse Not DataGridView3.EndEdit Then
                    MessageBox.Show($"Balance(s) list is being edited.{vbCrLf}{vbCrLf}Complete the edit by selecting the cell and pressing enter before proceeding.", "Balances list error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            End With
        ElseIf DataGridView2.IsCurrentCellInEditMode Then
            With DataGridView2.CurrentCell
                If IsDBNull(.FormattedValue) OrElse String.IsNullOrEmpty(.FormattedValue.ToString) OrElse Not DataGridView2.EndEdit Then
                    ' Keys 0 to 3 are the settings grid rows, the same rows OFX_Click reads as
                    ' start date, end date, currency and closing balance.
                    Dim editReasons As New Dictionary(Of Integer, String) From {{0, "Start Date"}, {1, "End Date"}, {2, "Primary Currency"}, {3, "Closing Balance"}}
                    MessageBox.Show($"File setting(s) grid is in edit mode.{vbCrLf}{vbCrLf}Complete editing the {editReasons(.RowIndex)} to continue.", "File settings error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            End With
        ElseIf DataGridView1.IsCurrentCellInEditMode AndAlso Not DataGridView1.EndEdit Then
            Return False
        End If
        Return True
    End Function

    Private Sub OFX_Click(sender As Object, e As EventArgs) Handles OFX.Click
        If Not CheckGridViewEdit() Then Exit Sub
        ' Rows whose "cb" is false are the ones exported; with none there is nothing to write.
        If HostTable.Rows.Cast(Of Object).Where(Function(x) Not CBool(CType(x, DataRow).Item("cb"))).Select(Function(x) CType(x, DataRow)).ToArray.Count = 0 Then
            MessageBox.Show($"There are no transactions currently selected in the grid.{vbCrLf}Ensure you have de-selected at least one transaction before saving to OFX.", "No selected transactions", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' save file here
        Using SaveDialog As New SaveFileDialog With {.Filter = "OFX Files (*.ofx)|*.ofx",
                                                     .Title = "Enter / select name of OFX file to Write / Save",
                                                     .CheckFileExists = False,
                                                     .OverwritePrompt = True}
            If SaveDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' SPLabel is added on demand and removed again both when GetRoot fails and after
                ' writing.
                If Not Me.Controls.Contains(SPLabel) Then Me.Controls.Add(SPLabel)
                SPLabel.Visible = True
                SPLabel.BringToFront()
                SPLabel.StrapLine = $"Saving OFX file: {New IO.FileInfo(SaveDialog.FileName).Name}"
                Try
                    ' Failing to delete the old file is reported only under a debugger; the
                    ' writers below create the file anew either way.
                    If File.Exists(SaveDialog.FileName) Then File.Delete(SaveDialog.FileName)
                Catch ex As Exception
                    If Debugger.IsAttached Then MessageBox.Show(ex.Message, "Delete existing file err.")
                End Try
                Dim SelTrans() As DataRow = HostTable.Rows.Cast(Of Object).Where(Function(x) Not CBool(CType(x, DataRow).Item("cb"))).Select(Function(x) CType(x, DataRow)).ToArray
                Dim ofxData As New RegularOFX
                Dim head As New XElement("OFX")
                Dim ofxFilename As String = SaveDialog.FileName
                Dim errmsg As String = Nothing
                With ofxData
                    .TranRows = HostTable.Rows.Cast(Of Object).Where(Function(x) Not CBool(CType(x, DataRow).Item("cb"))).Select(Function(x) CType(x, DataRow)).ToArray()
                    .AccountsTable = CType(DataGridView3.DataSource, DataTable)
                    .startDate = DataGridView2(1, 0).Value
                    Try
                        ' End date is the latest column-1 date among DataGridView1 rows with
                        ' column 0 unticked; Max throws on an empty sequence, as CDate does on a
                        ' bad value, and either falls back to the settings end date.
                        .endDate = DataGridView1.Rows.Cast(Of Object).Where(Function(x) Not CBool(CType(x, DataGridViewRow).Cells(0).Value)).Select(Function(x) CDate(CType(x, DataGridViewRow).Cells(1).Value)).Max
                    Catch ex As Exception
                        .endDate = DataGridView2(1, 1).Value
                    End Try
                    ' The ledger date is always the settings end date, even when endDate came from
                    ' the transactions.
                    .ledgerDate = DataGridView2(1, 1).Value
                    .currency = DataGridView2(1, 2).Value
                    .ledgerBal = DataGridView2(1, 3).Value
                    .ofxver = OFXVersion
                    ' GetRoot fills head; on False errmsg may carry the reasons, or stay empty for
                    ' the generic message.
                    If Not .GetRoot(head, errmsg, OFXVersion) Then
                        MessageBox.Show(If(String.IsNullOrEmpty(errmsg), "Unknow error occured. Please inform support with details to replicate.", $"The following error(s) occured writing OFX file: {vbCrLf}{vbCrLf}{errmsg}"), "Error writing OFX file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        SPLabel.Visible = False
                        Me.Controls.Remove(SPLabel)
                        Exit Sub
                    End If
                End With
                If OFXVersion.Equals("1.02") Then ' ofx 1.02
                    Try
                        ' The 1.02 header is plain key:value lines ending in a blank line, written
                        ' before the body.
                        Dim ofxHead As String = $"OFXHEADER:100{vbCrLf}"
                        ofxHead &= $"DATA:OFXSGML{vbCrLf}"
                        ofxHead &= $"VERSION:102{vbCrLf}"
                        ofxHead &= $"SECURITY:NONE{vbCrLf}"
                        ofxHead &= $"ENCODING:USASCII{vbCrLf}"
                        ofxHead &= $"CHARSET:1252{vbCrLf}"
                        ofxHead &= $"COMPRESSION:NONE{vbCrLf}"
                        ofxHead &= $"OLDFILEUID:NONE{vbCrLf}"
                        ofxHead &= $"NEWFILEUID:NONE{vbCrLf}{vbCrLf}"
                        ' Names the closing tags of leaf elements (those with no child elements),
                        ' each once; they are stripped only when OFXType is "SGML", otherwise the
                        ' XML text follows the 1.02 header as is.
                        Dim toClose As List(Of String) = head.Descendants().Where(Function(x) x.Descendants.Count = 0).Select(Function(x) "</" & x.Name.LocalName & ">").Distinct.ToList
                        File.WriteAllText(ofxFilename, ofxHead & If(OFXType.Equals("SGML"), SgmlOFX(head.ToString, toClose), head.ToString))
                    Catch ex As Exception
                        MessageBox.Show("Please note the message below for support." & vbCr & ex.Message, "Error writing OFX 1.02 file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                    ' ofx 2.02
                Else
                    Try
                        ' A Nothing encoding makes XmlTextWriter write UTF-8; the two processing
                        ' instructions are written before indenting is switched on, with a raw
                        ' CRLF between them.
                        Using tw As New XmlTextWriter(ofxFilename, Nothing)
                        tw.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
                        tw.WriteRaw(vbCrLf)
                        tw.WriteProcessingInstruction("OFX", "OFXHEADER=""200"" VERSION=""202"" SECURITY=""NONE"" OLDFILEUID=""NONE"" NEWFILEUID=""NONE""")
                        tw.Formatting = Formatting.Indented
                        head.WriteTo(tw)
                        tw.Close()
                        End Using
                    Catch ex As Exception
                        MessageBox.Show("Please note the message below for support." & vbCr & ex.Message, "Error writing OFX 2.02 file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
                Try
                    ' When OFXCheck is ticked the file is opened with its associated program; any
                    ' failure doing so is ignored.
                    If OFXCheck.Checked Then Process.Start(ofxFilename)
                Catch ex As Exception
                Finally
                    head = Nothing
                End Try
                ' Holds the UI thread for one second with the saving label shown before it is
                ' removed.
                Threading.Thread.Sleep(1000)
                SPLabel.Visible = False
                Me.Controls.Remove(SPLabel)
            End If
        End Using
    End Sub

#End Region

End Class
