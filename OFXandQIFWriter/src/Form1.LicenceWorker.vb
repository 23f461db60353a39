' Checks the application's license on a background worker, turns the result into window state, and
' holds helpers for file associations and for custom painting of tool strips, the form and a payee
' tooltip. V5Worker's DoWork either validates a license file or works out the trial days left,
' then sends one "CODE,text" string through ReportProgress. ProgressChanged splits that string on
' the comma and shows, hides, enables or disables controls to match. RunWorkerCompleted then
' offers script download, runs a periodic update check and removes the splash label. The tooltip
' Draw handler stores xTooltip_Width and xTooltip_Height, and the Popup handler sizes the tooltip
' from the values left by the last draw.
Imports System.Globalization
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.ComponentModel
Imports Microsoft.Win32
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'V5 SubRoutines
    <Obfuscation(Feature:="msil encryption", Exclude:=False)>
    Private Sub V5Worker_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles V5Worker.DoWork
        ' PKGen builds key values from a name plus PKGen.GetMB, and OFXIP is created with such a
        ' key to encrypt and decrypt the stored license and trial text.
        Dim PKGen As New V5FX.V5IP, OFXIP As V5FX.OFXIP = Nothing
        ' A V5 license file wins over a V4 one, and with neither present the trial path below
        ' runs.
        If File.Exists(Path.Combine(Application.StartupPath, "V5License.dat")) Then
            OFXIP = New V5FX.OFXIP(PKGen.PKFunction(My.Application.Info.AssemblyName, PKGen.GetMB))
            ' The decrypted file must equal the key recomputed for this assembly name; the
            ' computed key is trimmed but the decrypted text is not, so stray whitespace in the
            ' file fails the match.
            Dim KeyValue As String = OFXIP.DecryptData(File.ReadAllText(Path.Combine(Application.StartupPath, "V5License.dat")))
            If KeyValue = PKGen.PKFunction(My.Application.Info.AssemblyName, PKGen.GetMB).ToString.Trim Then
                'Personal Key
                CType(sender, BackgroundWorker).ReportProgress(0, "OK,Personal License.")
            ElseIf KeyValue = PKGen.PKFunction(My.Application.Info.AssemblyName & "BIZ", PKGen.GetMB).ToString.Trim Then
                'Business Key
                CType(sender, BackgroundWorker).ReportProgress(0, "OK,Business License.")
            Else
                ' The text before the comma is the status code; ProgressChanged sends every code
                ' other than TP and OK to its unpaid branch.
                CType(sender, BackgroundWorker).ReportProgress(0, "UP,Unable to verify license to this computer.")
            End If
            KeyValue = Nothing
        ElseIf File.Exists(Path.Combine(Application.StartupPath, "V4License.dat")) Then
            ' V4 license files are checked against a fixed product string rather than the assembly
            ' name, with the same BIZ suffix marking a business key.
            OFXIP = New V5FX.OFXIP(PKGen.PKFunction("galriNor Basic", PKGen.GetMB))
            Dim KeyValue As String = OFXIP.DecryptData(File.ReadAllText(Path.Combine(Application.StartupPath, "V4License.dat")))
            If KeyValue = PKGen.PKFunction("galriNor Basic", PKGen.GetMB).ToString.Trim Then
                'Personal Key
                CType(sender, BackgroundWorker).ReportProgress(0, "OK,Personal License.")
            ElseIf KeyValue = PKGen.PKFunction("galriNor BasicBIZ", PKGen.GetMB).ToString.Trim Then
                'Business Key
                CType(sender, BackgroundWorker).ReportProgress(0, "OK,Business License.")
            Else
                CType(sender, BackgroundWorker).ReportProgress(0, "UP,Unable to verify license to this computer.")
            End If
            KeyValue = Nothing
        Else
            ' Trial path: the earliest of several recorded dates is taken as the trial start.
            OFXIP = New V5FX.OFXIP(PKGen.PKFunction("galriNor Basic", PKGen.GetMB))

            'NEW V5 User
            Dim ConfigDir As String = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData.Replace("\" & String.Join(Of Integer)(".", {My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.MinorRevision}), String.Empty)
            Dim BinDir As String = String.Join(Of Integer)(".", {My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.MinorRevision})
            ' Falls back to the versioned all-users data folder when the version-stripped folder
            ' does not exist.
            If Not Directory.Exists(ConfigDir) Then ConfigDir = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
            ' SortedSet keeps values ascending, so First is always the earliest date seen; it
            ' starts with now and the startup folder's creation time.
            Dim FoldersDates As New SortedSet(Of Double) From {DateTime.Now.ToOADate, New DirectoryInfo(Application.StartupPath).CreationTime.ToOADate}
            Try
                ' Adds the creation time of every folder under both application data roots with
                ' the version text removed; any error is swallowed and the set keeps what it
                ' already has.
                For Each currentFolder As String In IO.Directory.GetDirectories(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData.Replace(My.Application.Info.Version.ToString, String.Empty)).Union(IO.Directory.GetDirectories(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData.Replace(My.Application.Info.Version.ToString, String.Empty)))
                    FoldersDates.Add(New DirectoryInfo(currentFolder).CreationTime.ToOADate)
                Next
            Catch ex As Exception

            End Try
            'Write Trial code if it doesn't exist.....
            If Not File.Exists(Path.Combine(ConfigDir, "msssc2.config")) Then
                ' First run stores the earliest date found so far, encrypted, in the config file.
                File.WriteAllText(Path.Combine(ConfigDir, "msssc2.config"), OFXIP.EncryptData(FoldersDates.First))
            Else
                'Config trial code exists use that
                Try
                    ' The decrypted text is converted to Double on Add; a failed decrypt or
                    ' conversion lands in the catch, which rebuilds the file.
                    FoldersDates.Add(OFXIP.DecryptData(File.ReadAllText(Path.Combine(ConfigDir, "msssc2.config"))))
                Catch ex As Exception
                    ' Rebuild uses the config folder's own creation time as one more candidate
                    ' before rewriting the earliest date.
                    File.Delete(Path.Combine(ConfigDir, "msssc2.config"))
                    FoldersDates.Add(New DirectoryInfo(ConfigDir).CreationTime.ToOADate)
                    File.WriteAllText(Path.Combine(ConfigDir, "msssc2.config"), OFXIP.EncryptData(FoldersDates.First))
                End Try
            End If

            'ASSUGGSst most restrictive for trial version
            If String.IsNullOrEmpty(My.Settings.OtherScripts) Then
                ' A second encrypted copy of the start date lives in user settings, written only
                ' when empty.
                My.Settings.OtherScripts = OFXIP.EncryptData(FoldersDates.First)
            End If
            ' A settings value that does not decrypt to a number throws here; the exception leaves
            ' DoWork and no progress is reported.
            FoldersDates.Add(Double.Parse(OFXIP.DecryptData(My.Settings.OtherScripts)))
            ' The config file's creation time is also a candidate, so deleting the file only moves
            ' the start later if no older date exists.
            FoldersDates.Add(New FileInfo(Path.Combine(ConfigDir, "msssc2.config")).CreationTime.ToOADate)
            ' Example: earliest date ten days before today gives DateDiff 10, which is under 31,
            ' so "TP,21" is reported; 31 or more days means expired.
            If DateDiff(DateInterval.Day, Date.FromOADate(FoldersDates.First), Date.Today) < 31 Then
                ' Subtraction binds tighter than &, so the remaining day count is computed before
                ' it is appended.
                CType(sender, BackgroundWorker).ReportProgress(0, "TP," & 31 - DateDiff(DateInterval.Day, Date.FromOADate(FoldersDates.First), Date.Today))
            Else
                CType(sender, BackgroundWorker).ReportProgress(0, "UP,Your trial period has expired.")
            End If
            ConfigDir = Nothing
            FoldersDates = Nothing
        End If
        PKGen = Nothing
        OFXIP = Nothing
    End Sub
    ''' <summary>
    ''' Runs on the UI thread for each ReportProgress call; the first comma field selects the branch
    ''' and the last field supplies the displayed text.
    ''' </summary>
    <Obfuscation(Feature:="msil encryption", Exclude:=False)>
    Private Sub V5Worker_ProgressChanged(sender As System.Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles V5Worker.ProgressChanged
        ' For "OK,Personal License." Last is "Personal License."; a message with more commas would
        ' show only its final field.
        Dim UserState() As String = CType(e.UserState, String).Split(","c)
        Try
            Dim TrialKey As String = Nothing
            Try
                ' The trial key shown in the title is derived from a fixed name and GetMB,
                ' upper-cased.
                Dim PKGen As New V5FX.V5IP, strTrialCode As String = PKGen.PKFunction("V4TrialKey", PKGen.GetMB).ToString.Trim.ToUpperInvariant
                ' Takes at most 20 characters and inserts a hyphen before positions 4, 8, 12 and
                ' 16, so "ABCDEFGHIJKLMNOPQRST" becomes "ABCD-EFGH-IJKL-MNOP-QRST"; a shorter code
                ' throws on indexing and the catch keeps the partial key.
                For intChar = 0 To strTrialCode.Length
                    If intChar = 20 Then Exit For
                    If New Integer() {4, 8, 12, 16}.Contains(intChar) Then
                        TrialKey &= "-"
                    End If
                    TrialKey &= strTrialCode(intChar)
                Next
            Catch ex As Exception
                'Do Nothing 
            End Try
            Select Case UserState.First
                Case "TP"
                    'Trial period issue
                    TrialLabel.Visible = True
                    TrialLabel.Text = "Trial period has " & UserState.Last & " days remaining."
                    BuyButton.Visible = True
                    ' Both TP and OK re-enable ToolStrip2 in case an earlier UP report disabled
                    ' it.
                    If Not ToolStrip2.Enabled Then ToolStrip2.Enabled = True
                    Me.Text = "galriNor Basic Version 5" & " - " & "Trial Key: " & TrialKey
                    If Licence.Visible Then Licence.Close()
                    ' Trial and licensed states both go on to OnloadQFXQIF; the unpaid branch does
                    ' not.
                    OnloadQFXQIF()
                Case "OK"
                    TrialLabel.Visible = False
                    BuyButton.Visible = False
                    If Not ToolStrip2.Enabled Then ToolStrip2.Enabled = True
                    Me.Text = "galriNor Basic Version 5" & " - " & UserState.Last
                    If Licence.Visible Then Licence.Close()
                    OnloadQFXQIF()
                Case Else 'UP - Unpaid
                    'Unpaid license 
                    TrialLabel.Visible = True
                    TrialLabel.Text = "Trial period has expired." & vbNewLine & "Press F6 for license dialog."
                    BuyButton.Visible = True
                    ' Unpaid state disables ToolStrip2 so its script buttons cannot be used.
                    ToolStrip2.Enabled = False
                    Me.Text = "galriNor Basic Version 5" & " - " & UserState.Last
                    ' The explanation box appears only when a license file exists but failed to
                    ' verify; it names Version 4 when only the V4 file is present, and its Help
                    ' button opens the given help path.
                    If IO.File.Exists(Path.Combine(Application.StartupPath, "V4License.dat")) OrElse IO.File.Exists(Path.Combine(Application.StartupPath, "V5License.dat")) Then
                        MessageBox.Show("Unable to verify " & If(File.Exists(IO.Path.Combine(Application.StartupPath, "V5License.dat")), Nothing, "Version 4 ") & "License." & vbNewLine & vbNewLine & "1. Re-enter your license details in the ensuing dialog." & vbNewLine & "2. You can get your license details by clicking on the Help button below, a new browser will open the code retrieval page, simply enter your email." & vbNewLine & "3. You can browse to the above noted page by entering:" & vbNewLine & " http://www.vendor.example/RetrieveCODE" & vbNewLine, "galriNor Basic Version 5", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, 0, "http://www.vendor.example/RetrieveCODE", "Index")
                    End If
                    ' The license dialog is shown modally only if it is not already open;
                    ' otherwise just its cancel caption changes.
                    If Not Licence.Visible Then
                        Licence.Cancel_Button.Text = "Close"
                        Licence.ShowDialog(Me)
                    Else
                        Licence.Cancel_Button.Text = "Close"
                    End If
            End Select
        Catch ex As Exception
            ' Errors are shown in the status bar with the state fields joined by spaces.
            ToolStripStatusLabel1.Text = "Er:VLDN " & Join(UserState) & ": " & ex.Message.Replace(vbNewLine, String.Empty)
        End Try
    End Sub
    ''' <summary>
    ''' Runs once DoWork ends, whether it finished normally or threw.
    ''' </summary>
    Private Sub V5Worker_RunWorkerCompleted(sender As System.Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles V5Worker.RunWorkerCompleted
        Try

            ' Counts the visible ToolStripButtons on ToolStrip2, which stand for installed
            ' scripts.
            Dim AutoInstall As Integer = (From N As Object In ToolStrip2.Items.Cast(Of Object) Where TypeOf N Is ToolStripButton AndAlso CType(N, ToolStripButton).Visible).Select(Function(x) x).ToList.Count
            ' The Scripts dialog opens in auto-download mode when no non-empty installed script is
            ' recorded or no script button is visible.
            If (From N As Object In My.Settings.InstalledScripts.Cast(Of Object) Where Not String.IsNullOrEmpty(N)).Select(Function(x) x).ToList.Count = 0 OrElse AutoInstall = 0 Then
                Dim SDis As New Scripts With {.autoDnld = True}
                SDis.ShowDialog(Me)
            End If
            'Reset count to 0
            AutoInstall = 0
            ' A missing or non-numeric UpdateCheck setting is reset to now, so the first run does
            ' not trigger an update.
            If String.IsNullOrEmpty(My.Settings.UpdateCheck) OrElse Not IsNumeric(My.Settings.UpdateCheck) Then My.Settings.UpdateCheck = Date.Now.ToOADate.ToString
            ' Checks every two days while the trial label shows and every two weeks otherwise;
            ' CInt rounds the stored date to a whole day first.
            If DateDiff(If(TrialLabel.Visible, DateInterval.DayOfYear, DateInterval.WeekOfYear), Date.FromOADate(CInt(My.Settings.UpdateCheck)), Date.Now) >= 2 Then
                GetUpdate()
                My.Settings.UpdateCheck = Date.Now.ToOADate.ToString
                My.Settings.Save()
            End If
        Catch ex As Exception
            ' Any failure is only logged, so the Finally block still clears the splash.
            My.Application.Log.WriteException(ex, TraceEventType.Error, $"Error autoloading in V5Worker.RunWorkerCompleted: {ex.Message} at {My.Computer.Clock.GmtTime.ToString} {vbNewLine}StackTrace=> {ex.StackTrace}.")
        Finally
            'latest v5 
            SPLabel.Visible = False
            ' Finally always hides and removes the splash label and sets the status to ready.
            SPLabel.StrapLine = String.Empty
            Me.Controls.Remove(SPLabel)
            ToolStripStatusLabel1.Text = "Ready ..."
            'V5 END
        End Try
    End Sub

    ''' <summary>
    ''' Follows the registry from extension to file type to its shell\open\command and returns the
    ''' executable path from that command.
    ''' </summary>
    Function GetAssociatedProgram(ByVal FileExtension As String) As String
        Try
            ' Adds a leading dot when missing; an empty extension throws in Substring and ends in
            ' the catch.
            FileExtension = If(FileExtension.Substring(0, 1) = ".", FileExtension, String.Format(".{0}", FileExtension))
            Dim key As RegistryKey = Registry.ClassesRoot.OpenSubKey(FileExtension.Trim)
            If key Is Nothing Then
                ' With no association, returns "money" if that importer exists under Program Files
                ' (x86), otherwise an empty string.
                Return If(File.Exists(IO.Path.Combine(ProgramFilesx86(), "Microsoft Money 2005\MNYCoreFiles\mnyimprt.exe")), "money", String.Empty)
            End If
            ' The key's default value holds the file type name.
            Dim fileType As String = key.GetValue("")
            key.Close()
            If IsNothing(fileType) Then
                'fileType contains the name of the associated file type
                Return If(File.Exists(IO.Path.Combine(ProgramFilesx86(), "Microsoft Money 2005\MNYCoreFiles\mnyimprt.exe")), "money", String.Empty)
            End If
            Dim key2 As RegistryKey = Registry.ClassesRoot.OpenSubKey(fileType & "\shell\open\command")
            If key2 Is Nothing Then
                Return If(File.Exists(IO.Path.Combine(ProgramFilesx86(), "Microsoft Money 2005\MNYCoreFiles\mnyimprt.exe")), "money", String.Empty)
            End If
            ' Splitting on quotes: a command written as the quoted exe path followed by a quoted
            ' %1 gives an empty first part, so part 1, the path, is returned; an unquoted
            ' "C:\app.exe %1" returns part 0 as "C:\app.exe " with its trailing space.
            Dim strPath As String() = Split(key2.GetValue(Nothing), Chr(34))
            key2.Close()
            If strPath(0).Trim.Length > 0 Then
                Return strPath(0).Replace("%1", "")
            Else
                Return strPath(1).Replace("%1", "")
            End If
        Catch ex As Exception
            ' Any failure is reported as an unassociated extension and yields an empty string.
            ToolStripStatusLabel1.Text = "INFO:  " & FileExtension & " files not associated ...."
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A 64-bit process (8-byte IntPtr) or a 32-bit process on 64-bit Windows, which has
    ''' PROCESSOR_ARCHITEW6432 set, reads ProgramFiles(x86); otherwise ProgramFiles.
    ''' </summary>
    Private Shared Function ProgramFilesx86() As String
        If 8 = IntPtr.Size OrElse (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))) Then
            Return Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        End If
        Return Environment.GetEnvironmentVariable("ProgramFiles")
    End Function
    'TOOLTIP control CODE
    Private Sub XTooltip_OnDraw(sender As System.Object, e As System.Windows.Forms.DrawToolTipEventArgs) Handles XTooltip.Draw
        ' Fills the tooltip with a diagonal gradient before the border and text.
        Using brush As LinearGradientBrush = New LinearGradientBrush(e.Bounds, Color.AntiqueWhite, Color.CornflowerBlue, LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(brush, e.Bounds)
        End Using
        e.DrawBorder()
        Dim maxStrLen As Integer = 0
        Dim ToolTipTextFontLen As Integer
        Using TTTBoldFont As Font = New Font(e.Font, FontStyle.Regular)
            ' The label column width comes from the widest label, "Payee Name: ".
            ToolTipTextFontLen = CInt(e.Graphics.MeasureString("Payee Name: ", TTTBoldFont).Width)
            Using TTTFont As Font = New Font(e.Font, FontStyle.Regular)
                Dim dataStrLen As Integer
                ' The tooltip text must hold six carriage-return separated fields; fewer makes the
                ' indexing below throw.
                For Each PI As String In e.ToolTipText.Split(vbCr.First)
                    dataStrLen = CInt(e.Graphics.MeasureString(PI, TTTBoldFont).Width)
                    maxStrLen = If(ToolTipTextFontLen + dataStrLen > maxStrLen, ToolTipTextFontLen + dataStrLen, maxStrLen)
                Next
                ' Width is the larger of the widest label-plus-value line and the label width,
                ' plus 10 pixels of padding.
                xTooltip_Width = If(maxStrLen > ToolTipTextFontLen, maxStrLen, ToolTipTextFontLen) + 10
                ' Height is a 54-pixel header allowance plus six text lines.
                xTooltip_Height = 54 + CInt(e.Graphics.MeasureString("Payee Name: ", TTTBoldFont).Height) * 6
                ' The header band is 40 pixels tall and the heading is centred inside it.
                Dim y_L1 As Integer = 40
                e.Graphics.DrawLine(Pens.Black, 0, y_L1, e.Bounds.Width, y_L1)
                Using HeadFont = New Font(e.Font, FontStyle.Bold)
                    Dim x_points As Integer = CInt((e.Bounds.Width - e.Graphics.MeasureString("Payee Details:", HeadFont).Width)) \ 2
                    Dim y_points As Integer = CInt((y_L1 - e.Graphics.MeasureString("Payee Details:", HeadFont).Height)) \ 2
                    e.Graphics.DrawString("Payee Details:", HeadFont, Brushes.Black, x_points, y_points)
                End Using
                Dim dataStrHght As Integer = CInt(e.Graphics.MeasureString("Payee Name: ", TTTBoldFont).Height)
                ' Rows start at y = 45 and each following row is one text height lower, labels at
                ' x = 3 and values in the label column.
                e.Graphics.DrawString("Payee Name: ", TTTBoldFont, Brushes.Blue, 3, 45)
                e.Graphics.DrawString(e.ToolTipText.Split(vbCr.First)(0), TTTFont, Brushes.Black, ToolTipTextFontLen, 45)
                e.Graphics.DrawString("Address: ", TTTBoldFont, Brushes.Blue, 3, 45 + dataStrHght)
                e.Graphics.DrawString(e.ToolTipText.Split(vbCr.First)(1), TTTFont, Brushes.Black, ToolTipTextFontLen, 45 + dataStrHght)
                e.Graphics.DrawString("City: ", TTTBoldFont, Brushes.Blue, 3, 45 + dataStrHght * 2)
                e.Graphics.DrawString(e.ToolTipText.Split(vbCr.First)(2), TTTFont, Brushes.Black, ToolTipTextFontLen, 45 + dataStrHght * 2)
                e.Graphics.DrawString("State: ", TTTBoldFont, Brushes.Blue, 3, 45 + dataStrHght * 3)
                e.Graphics.DrawString(e.ToolTipText.Split(vbCr.First)(3), TTTFont, Brushes.Black, ToolTipTextFontLen, 45 + dataStrHght * 3)
                e.Graphics.DrawString("Post Code: ", TTTBoldFont, Brushes.Blue, 3, 45 + dataStrHght * 4)
                e.Graphics.DrawString(e.ToolTipText.Split(vbCr.First)(4), TTTFont, Brushes.Black, ToolTipTextFontLen, 45 + dataStrHght * 4)
                e.Graphics.DrawString("Phone: ", TTTBoldFont, Brushes.Blue, 3, 45 + dataStrHght * 5)
                e.Graphics.DrawString(e.ToolTipText.Split(vbCr.First)(5), TTTFont, Brushes.Black, ToolTipTextFontLen, 45 + dataStrHght * 5)
            End Using
        End Using
    End Sub
    Private Sub XTooltip_PopoUp(sender As System.Object, e As System.Windows.Forms.PopupEventArgs) Handles XTooltip.Popup
        ' Uses the size stored by the last Draw, since Popup fires before the tooltip is drawn.
        e.ToolTipSize = New Size(xTooltip_Width, xTooltip_Height)
    End Sub
    ''' <summary>
    ''' Every button added to ToolStrip2 gets the shared DynamicButton click handler and a 150 by 50
    ''' size.
    ''' </summary>
    Private Sub ToolStrip2_ItemAdded(sender As Object, e As ToolStripItemEventArgs) Handles ToolStrip2.ItemAdded
        If (TypeOf (e.Item) Is ToolStripButton) Then
            AddHandler CType(e.Item, ToolStripButton).Click, AddressOf DynamicButton
            CType(e.Item, ToolStripButton).Size = New Size(150, 50)
        End If
    End Sub
    Private Sub ToolStrip2_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles ToolStrip2.Paint
        ' Paints the whole strip with a two-tone hatch and disposes the brush afterwards.
        Dim b As New HatchBrush(HatchStyle.Percent70, Color.SaddleBrown, Color.SandyBrown)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        e.Graphics.FillRectangle(b, 0, 0, ToolStrip2.Width, ToolStrip2.Height)
        b.Dispose()
    End Sub
    ''' <summary>
    ''' ToolStrip1 turns grey when disabled and brown otherwise; ToolStrip3 is always brown.
    ''' </summary>
    Private Sub ToolStrip_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles ToolStrip1.Paint, ToolStrip3.Paint
        Dim rect As New Rectangle(Point.Empty, CType(sender, ToolStrip).Size)
        Dim lgb As New LinearGradientBrush(rect, Color.Khaki, Color.SaddleBrown, LinearGradientMode.Vertical)
        With lgb
            ' Three colour stops at 0, 0.5 and 1 make the ends dark and the middle light.
            .InterpolationColors = New ColorBlend With {.Positions = {0.0F, 0.5F, 1.0F},
               .Colors = If(CType(sender, ToolStrip).Name.Equals("ToolStrip1"), If(CType(sender, ToolStrip).Enabled, New Color() {
                     Color.SaddleBrown, Color.SandyBrown,
                     Color.SaddleBrown}, New Color() {
                     Color.LightGray, Color.Gray,
                     Color.LightGray}), New Color() {
                     Color.SaddleBrown, Color.SandyBrown,
                     Color.SaddleBrown})}

            .GammaCorrection = True
        End With
        e.Graphics.FillRectangle(lgb, rect)
        lgb.Dispose()
    End Sub

    Private Sub Form1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Paint errors are ignored, such as the gradient brush rejecting an empty rectangle when
        ' the form has no size.
        Try
            With e.Graphics
                Dim R As New Rectangle(Point.Empty, CType(sender, Form).Size),
                    c1 As Color = Color.Khaki,
                    c2 As Color = Color.SaddleBrown
                Using lgb As New LinearGradientBrush(R, c1, c2, LinearGradientMode.Vertical)
                    .FillRectangle(lgb, R)
                    lgb.Dispose()
                End Using
            End With
        Catch ex As Exception
        End Try

    End Sub
End Class
