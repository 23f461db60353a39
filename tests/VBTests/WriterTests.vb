Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

''' <summary>
''' The output bar: rows loaded by a plug-in from a sample are written by the program's own OFX, QIF
''' and CSV click handlers; the save dialog (and the QIF settings dialog) are answered as a user would.
''' </summary>
Public Class WriterTests

    ''' <summary>Loads the ABN Amro sample (EUR, closing balance 2.222,06) and excludes its second row.</summary>
    Private Shared Function LoadAbn() As Form1
        Dim form As Form1 = TheProgram.Start()
        TheProgram.Load(form, "ABNAmroNL.dll", TheProgram.Data("010/abn.tab"))
        TheProgram.Rows(form).Rows.Cast(Of DataRow).Single(Function(r) CDec(r("Amount")) = 1000D)("cb") = True
        Return form
    End Function

    ''' <summary>Clicks the button and answers the dialogs it opens: the save dialog gets the file, the
    ''' QIF settings the M/d/yyyy style with the header, any message box is closed.</summary>
    Private Shared Function Save(button As ToolStripButton, extension As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & extension)
        Using answerer As New Timer With {.Interval = 200}
            AddHandler answerer.Tick, Sub()
                                          For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
                                              Dim settings = TryCast(dialog, QIF_Settings)
                                              Dim controls = All(dialog)
                                              Dim name = controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                                              If settings IsNot Nothing Then
                                                  settings.DateBox.SelectedIndex = 7
                                                  settings.HeadBox.Checked = True
                                                  settings.OK_Button.PerformClick()
                                              ElseIf name IsNot Nothing Then
                                                  name.Text = file
                                                  controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Save").PerformClick()
                                              Else
                                                  dialog.Close()
                                              End If
                                          Next
                                      End Sub
            answerer.Start()
            button.PerformClick()
        End Using
        Return file
    End Function

    ''' <summary>Rows whose account row the user deleted from the accounts grid are written under a checking account.</summary>
    <Fact>
    Public Sub OfxWritesRowsWhoseAccountRowWasDeleted()
        Using form As Form1 = LoadAbn()
            form.OFX2.Checked = True
            TheProgram.Accounts(form).Rows(0).Delete()
            Dim ofx = XDocument.Load(Save(form.OFX, ".ofx"))
            Assert.Equal("CHECKING", ofx.Descendants("ACCTTYPE").Single().Value)
            Assert.Equal("-12.50", ofx.Descendants("TRNAMT").Single().Value)
        End Using
    End Sub

    <Fact>
    Public Sub Ofx202HoldsIncludedRowsAndLedgerBalance()
        Using form As Form1 = LoadAbn()
            form.OFX2.Checked = True
            Dim ofx = XDocument.Load(Save(form.OFX, ".ofx"))
            Dim trn As XElement = ofx.Descendants("STMTTRN").Single()
            Assert.Equal("-12.50", trn.Element("TRNAMT").Value)
            Assert.StartsWith("20230315", trn.Element("DTPOSTED").Value)
            Assert.Equal("FITID20230315001", trn.Element("FITID").Value)
            Assert.Equal("ALBERT HEIJN 1234", trn.Element("NAME").Value)
            Assert.Equal("2222.06", ofx.Descendants("LEDGERBAL").Single().Element("BALAMT").Value)
            Assert.Equal("2.02", OFX_and_QIF_Writer.My.MySettings.Default.OFXVersionSetting)
        End Using
    End Sub

    ''' <summary>Two statements in one load whose totals cancel out, so no closing balance is set (0): each
    ''' statement's LEDGERBAL is its own account's total, and the bank's BALLIST stays with the bank.</summary>
    <Fact>
    Public Sub Ofx202GivesEachAccountItsOwnLedgerBalance()
        Using form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "OFXFile.dll", TheProgram.Data("007/two_accounts.ofx"))
            Assert.Equal(0D, CDec(form.DataGridView2(1, 3).Value))
            form.OFX2.Checked = True
            Dim ofx = XDocument.Load(Save(form.OFX, ".ofx"))
            Dim bank As XElement = ofx.Descendants("STMTRS").Single()
            Dim card As XElement = ofx.Descendants("CCSTMTRS").Single()
            Assert.Equal("350.00", bank.Element("LEDGERBAL").Element("BALAMT").Value)
            Assert.Equal(2, bank.Element("BALLIST").Elements("BAL").Count)
            Assert.Equal("-350.00", card.Element("LEDGERBAL").Element("BALAMT").Value)
            Assert.Null(card.Element("BALLIST"))
        End Using
    End Sub

    ''' <summary>1.02 with SGML: leaf values lose their closing tags; the file loads back through OFX File.</summary>
    <Fact>
    Public Sub Ofx102SgmlLoadsBackThroughOfxFile()
        Using form As Form1 = LoadAbn()
            form.OFX1.Checked = True
            form.SGMB.Checked = True
            Dim file As String = Save(form.OFX, ".ofx")
            Dim text As String = IO.File.ReadAllText(file)
            Assert.StartsWith("OFXHEADER:100", text)
            Assert.Matches("<TRNAMT>-12\.50\r?\n", text)
            Assert.Matches("<FITID>FITID20230315001\r?\n", text)
            Assert.Matches("<NAME>ALBERT HEIJN 1234\r?\n", text)
            Assert.Matches("<BALAMT>2222\.06\r?\n", text)
            Assert.DoesNotContain("</TRNAMT>", text)
            Assert.DoesNotContain("1000.00", text)
            Assert.Equal("SGML", OFX_and_QIF_Writer.My.MySettings.Default.OFXTypeSetting)
            TheProgram.Load(form, "OFXFile.dll", file)
            Dim row As DataRow = TheProgram.Rows(form).Rows.Cast(Of DataRow).Single()
            Assert.Equal(New Date(2023, 3, 15), CDate(row("Date")))
            Assert.Equal(-12.5D, CDec(row("Amount")))
            Assert.Equal("ALBERT HEIJN 1234", CStr(row("Payee")))
            Assert.Equal(2222.06D, CDec(TheProgram.Accounts(form).Rows(0)("Balance")))
        End Using
    End Sub

    ''' <summary>With no date style stored the QIF settings dialog is asked first; OK keeps its values. A "Current Account" is written as a bank account.</summary>
    <Fact>
    Public Sub QifAsksDateStyleAndWritesRecords()
        OFX_and_QIF_Writer.My.MySettings.Default.QIFDate = ""
        OFX_and_QIF_Writer.My.MySettings.Default.QIFHead = False
        Using form As Form1 = LoadAbn()
            Assert.False(form.ToolStripButton1.Visible)
            Dim qif As String = IO.File.ReadAllText(Save(form.QifButton, ".qif"))
            Assert.Equal("!Account" & vbCrLf & "N123456789" & vbCrLf & "TBank" & vbCrLf & "^" & vbCrLf & "!Type:Bank" & vbCrLf &
                         "D3/15/2023" & vbCrLf & "T-12.50" & vbCrLf, qif.Substring(0, qif.IndexOf("M")))
            Assert.Contains("PALBERT HEIJN 1234" & vbCrLf, qif)
            Assert.EndsWith("^" & vbCrLf, qif)
            Assert.DoesNotContain("D3/16/2023", qif)
            Assert.Equal("8", OFX_and_QIF_Writer.My.MySettings.Default.QIFDate)
            Assert.True(form.ToolStripButton1.Visible)
            ' USAA CL's account is a "Current Account", a bank account as in the OFX writer.
            TheProgram.Load(form, "USAACL.dll", TheProgram.Data("108/108.csv"))
            Assert.Contains("!Type:Bank" & vbCrLf, IO.File.ReadAllText(Save(form.QifButton, ".qif")))
        End Using
    End Sub

    <Fact>
    Public Sub CsvHoldsHeaderAndOneLinePerIncludedRow()
        Using form As Form1 = LoadAbn()
            Dim lines = IO.File.ReadAllLines(Save(form.CSV, ".csv"))
            Assert.Equal({"""Date"",""FITID"",""Memo"",""Payee"",""Reference"",""TRNTYPE"",""Amount"",""Currency""",
                          """15/03/2023"",""FITID20230315001"",""BEA    15.03.23/12.34 ,PAS123"",""ALBERT HEIJN 1234"",""ABC123"",""DEBIT"",""-12.50"",""EUR"""}, lines)
        End Using
    End Sub

    ''' <summary>A rate stored by a load (OFX File's balance list: EUR at 0.85 against GBP) is saved, read
    ''' again after a restart and applied when the primary currency changes; the FX button shows it.</summary>
    <Fact>
    Public Sub StoredFxRateSurvivesRestart()
        Dim fxField As FieldInfo = GetType(SerializedSettings).GetField("_fxDictionary", BindingFlags.Static Or BindingFlags.NonPublic)
        Try
            Dim form As Form1 = TheProgram.Start()
            TheProgram.Load(form, "OFXFile.dll", TheProgram.Data("003/fx.ofx"))
            form.Close()
            form.Dispose()
            ' A restart: nothing kept in memory, the settings read again from their file.
            fxField.SetValue(Nothing, Nothing)
            OFX_and_QIF_Writer.My.MySettings.Default.Reload()
            Using restarted As Form1 = TheProgram.Start()
                TheProgram.Load(restarted, "ABNAmroNL.dll", TheProgram.Data("010/abn.tab"))
                Assert.False(restarted.FXButton.Enabled)
                restarted.DataGridView2(1, 2).Value = "GBP"
                Assert.Equal(0.85D, CDec(TheProgram.Accounts(restarted).Rows(0)("Rate")))
                Assert.True(restarted.FXButton.Enabled)
                restarted.FXButton.PerformClick()
                Assert.True(restarted.DataGridView1.Columns("Rate").Visible)
                Assert.True(restarted.DataGridView1.Columns("Currency").Visible)
                Dim lines = IO.File.ReadAllLines(Save(restarted.CSV, ".csv"))
                Assert.EndsWith(",""EUR"",""0.85000""", lines(1))
                restarted.FXButton.PerformClick()
                Assert.False(restarted.DataGridView1.Columns("Rate").Visible)
            End Using
        Finally
            SerializedSettings.FXDictionary.Remove("EURGBP")
            OFX_and_QIF_Writer.My.MySettings.Default.Save()
        End Try
    End Sub

End Class
