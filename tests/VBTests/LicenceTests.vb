Imports System.IO

''' <summary>
''' The licence and trial check (V5Worker) as the program runs it at start. Tests that change the
''' trial state move the real trial file and setting aside and put them back, so the other tests keep
''' their trial. No test makes a valid key.
''' </summary>
Public Class LicenceTests
    Private Shared ReadOnly Settings As OFX_and_QIF_Writer.My.MySettings = OFX_and_QIF_Writer.My.MySettings.Default

    ''' <summary>The trial file where V5Worker keeps it (the all-users data folder).</summary>
    Private Shared Function TrialFile() As String
        Dim v = GetType(Form1).Assembly.GetName.Version
        Dim dir As String = FileIO.SpecialDirectories.AllUsersApplicationData.Replace("\" & String.Join(Of Integer)(".", {v.Major, v.Minor, v.Build, v.MinorRevision}), String.Empty)
        Return Path.Combine(If(Directory.Exists(dir), dir, FileIO.SpecialDirectories.AllUsersApplicationData), "msssc2.config")
    End Function

    ''' <summary>Starts the program with the trial file written by <paramref name="writeTrial"/> (Nothing: a new machine).</summary>
    Private Shared Sub WithTrial(writeTrial As Action(Of String), check As Action(Of Form1))
        Dim real As String = TrialFile(), aside As String = TrialFile() & ".aside", otherScripts As String = Settings.OtherScripts
        If File.Exists(real) Then File.Move(real, aside)
        Try
            Settings.OtherScripts = String.Empty
            writeTrial?.Invoke(real)
            Using form = TheProgram.Start()
                check(form)
            End Using
        Finally
            If File.Exists(real) Then File.Delete(real)
            If File.Exists(aside) Then File.Move(aside, real)
            Settings.OtherScripts = otherScripts
            Settings.Save()
        End Try
    End Sub

    <Fact>
    Public Sub NewMachineGetsTrialAndEnabledImporters()
        WithTrial(Nothing, Sub(form)
                               Assert.Matches("^galriNor Basic Version 5 - Trial Key: \w{4}-\w{4}-\w{4}-\w{4}-\w{4}$", form.Text)
                               Assert.Matches("^Trial period has \d+ days remaining\.$", form.TrialLabel.Text)
                               Assert.True(form.ToolStrip2.Enabled)
                               Assert.True(File.Exists(TrialFile()))
                           End Sub)
    End Sub

    <Fact>
    Public Sub TrialStartedLongAgoHasExpired()
        WithTrial(Sub(file)
                      Dim PKGen As New V5FX.V5IP
                      IO.File.WriteAllText(file, New V5FX.OFXIP(PKGen.PKFunction("galriNor Basic", PKGen.GetMB)).EncryptData(CStr(Date.Today.AddDays(-32).ToOADate)))
                  End Sub,
                  Sub(form)
                      Assert.Equal("galriNor Basic Version 5 - Your trial period has expired.", form.Text)
                      Assert.False(form.ToolStrip2.Enabled)
                  End Sub)
    End Sub

    <Fact>
    Public Sub MadeUpCodeIsRefused()
        Dim licenceFile As String = Path.Combine(Application.StartupPath, "V5License.dat")
        ' Writing the file touches the folder the trial is dated from; its date is put back.
        Dim folderTime As Date = Directory.GetLastWriteTime(Application.StartupPath)
        Dim refused As String = "galriNor Basic Version 5 - Unable to verify license to this computer."
        Using form = TheProgram.Start()
            Dim dialog = OFX_and_QIF_Writer.My.MyProject.Forms.Licence, entered As Boolean = False, until As Date = Date.Now.AddSeconds(60)
            Try
                ' The code is typed into the dialog F6 opens; other message boxes are closed, and the
                ' dialog too once the check has answered.
                Using answerer As New Timer With {.Interval = 100}
                    AddHandler answerer.Tick, Sub()
                                                  For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                                      If f Is dialog AndAlso Not entered Then
                                                          entered = True
                                                          dialog.CodeBox.Text = "ABCD-1234-EFGH-5678-IJKL"
                                                          dialog.OK_Button.PerformClick()
                                                      ElseIf f IsNot dialog OrElse form.Text = refused OrElse Date.Now > until Then
                                                          f.Close()
                                                      End If
                                                  Next
                                              End Sub
                    answerer.Start()
                    dialog.ShowDialog(form)
                End Using
                Assert.Equal(refused, form.Text)
                Assert.False(form.ToolStrip2.Enabled)
            Finally
                dialog.Dispose()
                File.Delete(licenceFile)
                Directory.SetLastWriteTime(Application.StartupPath, folderTime)
            End Try
        End Using
    End Sub
End Class
