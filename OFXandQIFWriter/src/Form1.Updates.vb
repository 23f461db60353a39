' Checks for a newer program version and for newer installed scripts, and reports progress on
' SPLabel. GetUpdate reads a version list synchronously. When the user accepts a newer version, it
' downloads update.exe asynchronously; UpdateCallback then sets rebootBool and calls CheckScripts
' whether or not the download succeeded, and GetUpdate does the same when no update is found.
' CheckScripts fetches a script list asynchronously, and ScriptUpdateCallback compares it with the
' visible ToolStrip2 buttons, shows the Scripts dialog for any changes and closes the form when
' rebootBool is set. Form1_FormClosing then saves the installed script names, starts any
' update.exe in downDir and deletes the text logs in DebugLogDir.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Management
Imports System.ServiceModel
Imports System.ComponentModel

Partial Public Class Form1
    Inherits Form
#Region "Variables"
#End Region
#Region "Form events and functioms"
#End Region
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try

            ' Installed scripts are saved as the texts of the visible ToolStrip2 buttons,
            ' replacing the whole stored collection rather than adding to it.
            My.Settings.InstalledScripts = New System.Collections.Specialized.StringCollection
            My.Settings.InstalledScripts.AddRange((From x In ToolStrip2.Items Where TypeOf x Is ToolStripButton AndAlso CType(x, ToolStripButton).Visible Select CType(x, ToolStripButton).Text).ToArray)
            My.Settings.Save()
            ' Any update.exe in downDir is launched as the form closes, with /S plus /currentuser
            ' when the program runs from under the local application data folder and /allusers
            ' otherwise.
            If File.Exists(Path.Combine(downDir, "update.exe")) Then
                System.Diagnostics.Process.Start(Path.Combine(downDir, "update.exe"), $"/S {If(My.Application.Info.DirectoryPath.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)), "/currentuser", "/allusers")}")
            End If
            ' Each text log is deleted on its own, so a file that cannot be removed is skipped and
            ' the loop goes on with the next.
            For Each logFile In Directory.GetFiles(DebugLogDir, "*.txt").ToArray
                Try
                    If File.Exists(logFile) Then
                        File.Delete(logFile)
                    End If
                Catch ex1 As ArgumentNullException

                Catch ex2 As ArgumentException

                Catch ex3 As IO.PathTooLongException

                Catch ex6 As IO.DirectoryNotFoundException

                Catch ex7 As IO.IOException

                Catch ex8 As NotSupportedException

                Catch ex9 As UnauthorizedAccessException

                End Try
            Next

        Catch ex1 As ArgumentNullException

        Catch ex2 As ArgumentException

        End Try
    End Sub
    Public Sub UpdateProgressCallback(sender As Object, e As DownloadProgressChangedEventArgs)
        SPLabel.StrapLine = "Downloading update ... " & CStr(e.ProgressPercentage) & "% Completed."
    End Sub
    Public Sub UpdateCallback(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        ' After a cancelled or failed download the partial update.exe is deleted so FormClosing
        ' will not launch it, and rebootBool stays False so the script check does not close the
        ' form.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            Try
                If File.Exists(Path.Combine(downDir, "update.exe")) Then
                    File.Delete(Path.Combine(downDir, "update.exe"))
                End If
            Catch ex1 As IO.IOException

            Catch ex2 As UnauthorizedAccessException

            End Try
            SPLabel.StrapLine = "Update download did not complete ... "
            rebootBool = False
            CheckScripts()
            Return
        End If
        SPLabel.StrapLine = "Ready to install update ... "
        ' With rebootBool set, ScriptUpdateCallback closes the form once the script check ends,
        ' and closing launches the downloaded installer from FormClosing.
        rebootBool = True
        CheckScripts()
    End Sub
    Public Sub ScriptUpdateProgressCallback(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        SPLabel.StrapLine = $"Fetching list ... {e.ProgressPercentage} % Completed."
    End Sub
    ''' <summary>
    ''' ChangedList collects rows of four strings (name, local value, remote value, action) for the
    ''' Scripts dialog, and ReplaceDict maps common script names to their new remote value. Reading
    ''' e.Result after a failed download throws TargetInvocationException, which is caught below
    ''' like the other listed errors; the Finally block and the closing steps run either way.
    ''' </summary>
    Public Sub ScriptUpdateCallback(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
        Dim ChangedList As New List(Of String())
        Dim ReplaceDict As New Dictionary(Of String, String)
        Try
            If Not Controls.Contains(SPLabel) Then
                Controls.Add(SPLabel)
            End If
            SPLabel.Visible = True
            SPLabel.BringToFront()
            SPLabel.StrapLine = $"Checking for changes in installed scripts ... "

            Dim ResponseList As New List(Of String)
            Dim CommonCsvVersion As String = Nothing
            ' The response is a list of entries separated by "~"; empty entries are dropped.
            ResponseList.AddRange(e.Result.Split(New String() {"~"}, StringSplitOptions.RemoveEmptyEntries))
            Dim LocalToolStrip2 As List(Of ToolStripButton) = (From x In ToolStrip2.Items Where TypeOf x Is ToolStripButton AndAlso CType(x, ToolStripButton).Visible Select CType(x, ToolStripButton)).ToList
            For Each sl In ResponseList
                For Each sb In LocalToolStrip2
                    ' Entries containing "^" describe common scripts as name|value: the name is
                    ' the text before the first "|" and the value the text after the last. A value
                    ' that differs from the one in SerializedSettings.CommonDictionary marks an
                    ' Update, and a name missing from the dictionary is ignored.
                    If sl.Contains("^") AndAlso sb.Text.Equals(sl.Split("|"c).First) Then
                        CommonCsvVersion = (From x In SerializedSettings.CommonDictionary.Keys Where x.Equals(sb.Text) Select SerializedSettings.CommonDictionary(x)).FirstOrDefault
                        If Not IsNothing(CommonCsvVersion) AndAlso Not CommonCsvVersion.Equals(sl.Split("|"c).Last) Then
                            ChangedList.Add({sb.Text.Trim, "Common Sript", "Changed ...", "Update"})
                            ReplaceDict.Add(sb.Text.Trim, sl.Split("|"c).Last.Trim)
                        End If
                    ElseIf sb.Text.Equals(sl.Split(","c).First) Then
                        ' Other entries are name,version. The local version comes from the button
                        ' Tag: its second comma field, taking the text after the last "=". For
                        ' example, a Tag whose second field is "v=1.1.0" against an entry ending
                        ' ",1.2.0" gives 1.1.0 < 1.2.0 and adds an Upgrade row; an equal or older
                        ' remote version adds nothing.
                        If New Version(CStr(sb.Tag).Split(","c)(1).Split("="c).Last.Trim) < New Version(sl.Split(","c).Last) Then
                            ChangedList.Add({sb.Text, CStr(sb.Tag).Split(","c)(1).Split("="c).Last.Trim, sl.Split(","c).Last, "Upgrade"})
                        End If
                    End If
                Next

            Next
            ' Common CSV is checked even when its button is hidden. It is then found among all
            ' ToolStrip2 items and compared, the same way, with the first response entry starting
            ' with Common CSV.
            If Not LocalToolStrip2.Select(Function(c) c.Text).ToArray.Contains("Common CSV") Then
                Dim CommonCSV As ToolStripButton = (From c In ToolStrip2.Items Where TypeOf c Is ToolStripButton AndAlso CType(c, ToolStripButton).Text.Equals("Common CSV") Select c).FirstOrDefault
                Dim c1 As String = (From c In ResponseList Where c.StartsWith("Common CSV") Select c).FirstOrDefault
                If New Version(CStr(CommonCSV.Tag).Split(","c)(1).Split("="c).Last.Trim) < New Version(c1.Split(","c).Last) Then
                    ChangedList.Add({CommonCSV.Text, CStr(CommonCSV.Tag).Split(","c)(1).Split("="c).Last.Trim, c1.Split(","c).Last, "Upgrade"})
                End If
            End If
        Catch ex1 As System.ArgumentNullException
            ' Each of these errors only writes its message to the strap line; the Finally block
            ' still decides whether to show the dialog.
            SPLabel.StrapLine = String.Join(" ", "Script update ER:", ex1.Message)
        Catch ex2 As System.ArgumentOutOfRangeException
            SPLabel.StrapLine = String.Join(" ", "Script update ER:", ex2.Message)
        Catch ex3 As System.ArgumentException
            SPLabel.StrapLine = String.Join(" ", "Script update ER:", ex3.Message)
        Catch ex5 As System.Collections.Generic.KeyNotFoundException
            SPLabel.StrapLine = String.Join(" ", "Script update ER:", ex5.Message)
        Catch ex6 As System.FormatException
            SPLabel.StrapLine = String.Join(" ", "Script update ER:", ex6.Message)
        Catch ex7 As System.OverflowException
            SPLabel.StrapLine = String.Join(" ", "Script update ER:", ex7.Message)
        Catch ex8 As System.Reflection.TargetInvocationException
            SPLabel.StrapLine = String.Join(" ", "Script update ER:", ex8.Message)
        Finally
            ' The Scripts dialog opens only when something changed; commonHeads is Nothing when no
            ' common script needs replacing.
            If ChangedList.Count > 0 Then
                Try
                    Using t As New Scripts With {.updateFlag = ChangedList, .commonHeads = If(ReplaceDict.Keys.Count > 0, ReplaceDict, Nothing), .StartPosition = FormStartPosition.CenterParent}
                        t.ShowDialog(Me)
                    End Using

                Catch ex1 As System.ArgumentNullException

                Catch ex2 As InvalidOperationException

                Catch ex3 As InvalidEnumArgumentException

                End Try
            Else
                SPLabel.StrapLine = $"No Script updates available ... "
                Threading.Thread.Sleep(500)
            End If
        End Try

        SPLabel.Visible = False
        If Controls.Contains(SPLabel) Then
            Controls.Remove(SPLabel)
        End If
        ' Closing here runs Form1_FormClosing, which starts the downloaded update.exe.
        If rebootBool Then
            Close()
        End If
    End Sub
    ''' <summary>
    ''' The version list is downloaded synchronously, so the UI waits for it; only the installer
    ''' download is asynchronous.
    ''' </summary>
    Private Sub GetUpdate()
        rebootBool = False
        ' flag stays True only when no line names a newer program version, and it then leads
        ' straight on to the script check. After the user declines an update, neither the download
        ' nor the script check runs.
        Dim flag As Boolean = True
        Using webupdate As New WebClient
            Try
                If Not Controls.Contains(SPLabel) Then
                    Controls.Add(SPLabel)
                End If
                SPLabel.Visible = True
                SPLabel.BringToFront()
                SPLabel.StrapLine = $"Checking for updates ... "
                Dim Response As Byte() = webupdate.DownloadData(New Uri("http://updates.example/Downloads/Versions.txt"))
                For Each ln In Encoding.ASCII.GetString(Response).Split(New Char() {vbLf})
                    ' A line with the program's prefix is compared by its last comma field, so a
                    ' listed 5.2.0 is newer than a running 5.1.0. The Exit For below means only
                    ' the first newer line is acted on.
                    If ln.StartsWith("galriNor Basic v5") AndAlso New Version(ln.Split(","c).Last.Trim) > My.Application.Info.Version Then
                        SPLabel.StrapLine = $"Update available ... "
                        flag = False
                        Dim Title As String = $"galriNor Basic v5 Updates."
                        Select Case MessageBox.Show($"An update is available for galriNor Basic v5.{vbCr}Would you like to download and install the update now?", Title, MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                            Case DialogResult.Yes
                                SPLabel.StrapLine = $"Downloading update ... "
                                flag = False
                                If Not Directory.Exists(downDir) Then
                                    Directory.CreateDirectory(downDir)
                                End If
                                ' The handlers are attached to the same WebClient, so
                                ' UpdateCallback and the progress callback receive this download's
                                ' events.
                                AddHandler webupdate.DownloadFileCompleted, AddressOf UpdateCallback
                                AddHandler webupdate.DownloadProgressChanged, AddressOf UpdateProgressCallback
                                ' A stale update.exe is removed before the new file is written to
                                ' the same path.
                                If File.Exists(Path.Combine(downDir, "update.exe")) Then
                                    File.Delete(Path.Combine(downDir, "update.exe"))
                                End If
                                ' The computer name is sent as a query value, falling back to
                                ' V5Update when it is empty.
                                Dim uname As String = If(String.IsNullOrEmpty(My.Computer.Name), "V5Update", My.Computer.Name)
                                webupdate.DownloadFileAsync(New Uri($"http://updates.example/Downloadv5.php?Upd={uname}"), Path.Combine(downDir, "update.exe"))
                            Case Else
                                SPLabel.Visible = False
                                If Controls.Contains(SPLabel) Then
                                    Controls.Remove(SPLabel)
                                End If
                        End Select
                        Exit For
                    End If
                Next

                If flag Then
                    SPLabel.StrapLine = $"No updates available ... "
                    CheckScripts()
                End If

            Catch ex1 As System.ArgumentNullException
                MessageBox.Show(ex1.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex2 As System.UriFormatException
                MessageBox.Show(ex2.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex3 As System.Text.DecoderFallbackException
                MessageBox.Show(ex3.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex4 As System.ComponentModel.InvalidEnumArgumentException
                MessageBox.Show(ex4.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex5 As System.ArgumentOutOfRangeException
                MessageBox.Show(ex5.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex6 As System.ArgumentException
                MessageBox.Show(ex6.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex7 As System.FormatException
                MessageBox.Show(ex7.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex8 As System.OverflowException
                MessageBox.Show(ex8.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex9 As System.InvalidOperationException
                MessageBox.Show(ex9.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex7 As System.IO.DirectoryNotFoundException
                MessageBox.Show(ex7.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex8 As System.IO.PathTooLongException
                MessageBox.Show(ex8.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex3 As System.IO.IOException
                MessageBox.Show(ex3.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex5 As System.NotSupportedException
                MessageBox.Show(ex5.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex9 As System.UnauthorizedAccessException
                MessageBox.Show(ex9.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub
    Private Sub CheckScripts()
        SPLabel.StrapLine = $"Checking for script updates ... "
        Try
            Using script = New WebClient() With {.Encoding = System.Text.Encoding.UTF8}
                AddHandler script.DownloadStringCompleted, AddressOf ScriptUpdateCallback
                AddHandler script.DownloadProgressChanged, AddressOf ScriptUpdateProgressCallback
                ' The list downloads asynchronously, and the handlers attached above receive its
                ' progress and result. Only argument and web errors raised while starting the
                ' download are caught here.
                script.DownloadStringAsync(New Uri("http://updates.example/Downloads/BasicV5dlls/getscript.php"))
            End Using

        Catch ex1 As ArgumentNullException

        Catch ex2 As Net.WebException

        End Try
    End Sub
End Class
