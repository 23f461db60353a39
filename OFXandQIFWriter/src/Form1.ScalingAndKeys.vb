' Handles DPI rescaling of the form and a set of function-key commands. ProcessCmdKey catches the
' listed function keys before child controls see them and routes them into Form1_KeyDown.
' Form1_KeyDown dispatches on the key code to reload common scripts from a pipe-delimited file,
' clear saved accounts, open or delete debug logs, show load errors, or toggle the QFX and QIF
' file associations in the registry. The scaling handler keeps appliedDPIScale as the factor
' already applied, so each display change scales only by the difference. The script reload and the
' association toggle both write to My.Settings, and they share the SPLabel overlay with the F2
' toggle.
Imports System.IO
Imports System.Text
Imports System.Globalization

Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Permissions

Imports Microsoft.Win32

Partial Public Class Form1
    Inherits Form

#Region " Form Scaling "
    ''' <summary>
    ''' Cumulative scale factor already applied to the form; it starts at 1,1 so the first rescale
    ''' applies the full target factor.
    ''' </summary>
    Private appliedDPIScale As New SizeF(1, 1)

    ''' <summary>
    ''' Reads the horizontal and vertical DPI of the device the form's window is on; reading
    ''' frm.Handle creates the window handle if it doesn't exist yet, and the Graphics object is
    ''' disposed after the read.
    ''' </summary>
    Public Shared Function GetDPIForHost(ByVal frm As Form) As PointF
        Using g As Graphics = Graphics.FromHwnd(frm.Handle)
            Return New PointF(g.DpiX, g.DpiY)
        End Using
    End Function

    ''' <summary>
    ''' Divides the screen DPI by the design DPI on each axis; for example, a 144 DPI screen against
    ''' a 120 DPI design gives 1.2, and a 96 DPI screen gives 0.8.
    ''' </summary>
    Public Shared Function DPIScaleFactor(ByVal frm As Form, ByVal designDPI As PointF) As SizeF
        Dim screenDpi As PointF = GetDPIForHost(frm)
        Dim scaleX = screenDpi.X / designDPI.X
        Dim scaleY = screenDpi.Y / designDPI.Y
        Return New SizeF(scaleX, scaleY)
    End Function

    Private Sub SystemEvents_DisplaySettingsChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This event helps detect when a display is changed.
        Try
            ' The form is treated as laid out at 120 DPI, so target is the total factor the form
            ' should now have.
            Dim target As SizeF = DPIScaleFactor(Me, New PointF(120, 120))
            ' Form.Scale multiplies the current size, so scaling by target divided by what was
            ' already applied avoids compounding: going from 1.25 back to 1.0 scales by 1.0 / 1.25
            ' = 0.8, which returns the form to its design size.
            Me.Scale(New SizeF(target.Width / appliedDPIScale.Width, target.Height / appliedDPIScale.Height))
            ' Recorded only after Scale succeeds; if anything throws, the catch swallows it and
            ' the old factor stays, so the next change still computes from the form's real current
            ' scale.
            appliedDPIScale = target
        Catch ex As Exception
        End Try
    End Sub
#End Region

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Starts from the base class parameters so the standard styles are kept, then ORs one
            ' extra extended window style bit on top.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ' Mono's grids take function keys for themselves before the form's KeyPreview sees them.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' keyData includes modifier bits, so only the bare keys match; Shift+F2 and similar
        ' combinations go to the base handling unchanged.
        If Not {Keys.F2, Keys.F4, Keys.F6, Keys.F7, Keys.F8, Keys.F9, Keys.F12}.Contains(keyData) Then Return MyBase.ProcessCmdKey(msg, keyData)
        Form1_KeyDown(Me, New KeyEventArgs(keyData))
        ' Returning True marks the key as handled, so it doesn't travel on to the focused control.
        Return True
    End Function

    ''' <summary>
    ''' Dispatches on e.KeyCode, which ignores modifiers, although calls coming through
    ''' ProcessCmdKey have already been filtered to bare keys.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.F2
                ' F2 toggles the splash label: the first press adds and shows it with a test strap
                ' line, and the next press hides and removes it.
                If Me.Controls.Contains(Me.SPLabel) = False Then
                    Me.Controls.Add(Me.SPLabel)
                    Me.SPLabel.Visible = True
                    Me.SPLabel.StrapLine = "Splash Screen test."
                    Me.SPLabel.BringToFront()
                Else
                    Me.SPLabel.Visible = False
                    Me.Controls.Remove(Me.SPLabel)
                End If
            Case Keys.F4
                ' BKList.inf sits next to the executable; each line is pipe-delimited, with the
                ' script name in the first field and its value in the last.
                Dim l As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "BKList.inf")
                Dim block As String() = Nothing
                Dim last As String = Nothing
                ' This snapshot is taken before the file is read. Buttons added by this loop are
                ' appended to it, so a later line in the file with the same name is matched against
                ' them.
                Dim arr As List(Of Object) = (From e1 In Me.ToolStrip2.Items.Cast(Of Object)()
                                              Where TypeOf e1 Is ToolStripButton
                                              Select e1).ToList
                ' crr collects added names, nrr collects updated names, and cli collects names of
                ' existing buttons that are not common scripts; each list is made distinct only
                ' when the summary is built.
                Dim crr As New List(Of String)
                Dim nrr As New List(Of String)
                Dim cli As New List(Of String)
                Dim tsb As ToolStripButton = Nothing
                If IO.File.Exists(l) Then
                    ' Fields are split on "|" and decoded with the fixed code page given; if the
                    ' file is missing, the whole branch, including the settings save, is skipped.
                    Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(l, Encoding.GetEncoding(1252)) With {.Delimiters = New String() {"|"}}
                        While parser.EndOfData = False
                            ' A malformed line, or an empty field array that makes First throw
                            ' InvalidOperationException, skips just that line, and the loop
                            ' continues with the next one.
                            Try
                                block = parser.ReadFields
                                ' Removing any existing equal entry before adding moves the name
                                ' to the end of instScript instead of listing it twice.
                                last = (From x In instScript Where x = block.First Select x).FirstOrDefault
                                If Not IsNothing(last) Then
                                    instScript.Remove(last)
                                End If
                                instScript.Add(block.First)
                                ' A name with no matching button gets a new fixed-size button that
                                ' borrows the Tag of the first toolbar button whose Tag starts
                                ' with "CommonCSV", or Nothing when there is none; the name counts
                                ' as added.
                                If (From y In arr Select CType(y, ToolStripButton).Text).ToList.Contains(block.First) = False Then
                                    Dim tag As String = (From z In Me.ToolStrip2.Items.Cast(Of Object)()
                                                         Where TypeOf z Is ToolStripButton AndAlso If(CStr(CType(z, ToolStripButton).Tag), "").StartsWith("CommonCSV")
                                                         Select CStr(CType(z, ToolStripButton).Tag)).FirstOrDefault
                                    tsb = New ToolStripButton With {.Text = block.First, .Tag = tag, .Visible = True, .Size = New Size(150, 40), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
                                    Me.ToolStrip2.Items.Add(tsb)
                                    arr.Add(tsb)
                                    crr.Add(block.First)
                                Else
                                    ' An existing button is always made visible; if its Tag
                                    ' doesn't start with "CommonCSV", the name is only listed as
                                    ' available and the dictionary is left alone.
                                    tsb = (From y In arr Where CType(y, ToolStripButton).Text = block.First Select CType(y, ToolStripButton)).FirstOrDefault
                                    tsb.Visible = True
                                    If Not If(CStr(tsb.Tag), "").StartsWith("CommonCSV") Then
                                        cli.Add(block.First)
                                        Continue While
                                    Else
                                        nrr.Add(block.First())
                                    End If
                                End If
                                ' Stores the last field under the first, overwriting any earlier
                                ' value; a line with a single field maps the name to itself.
                                If SerializedSettings.CommonDictionary.ContainsKey(block.First) Then
                                    SerializedSettings.CommonDictionary(block.First) = block.Last
                                Else
                                    SerializedSettings.CommonDictionary.Add(block.First, block.Last)
                                End If
                            Catch Ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                            Catch ex2 As ArgumentNullException
                            Catch ex3 As InvalidOperationException
                            End Try
                        End While
                    End Using
                    ' The summary shows distinct counts and names for each list; answering Yes
                    ' empties the file, so the next F4 finds no lines to apply.
                    If MessageBox.Show("Added scripts (" & (From arg In crr Distinct).Count & ")" & vbCrLf & String.Join(", ", (From arg In crr Distinct).ToArray) & vbCrLf & vbCrLf & "Updated scripts (" & (From arg In nrr Distinct).Count & ")" & vbCrLf & String.Join(", ", (From arg In nrr Distinct).ToArray) & vbCrLf & vbCrLf & "Available scripts (" & (From arg In cli Distinct).Count & ")" & vbCrLf & String.Join(", ", (From arg In cli Distinct).ToArray) & vbCrLf & vbCrLf & "Would you like to purge all scripts from the file?", "Common scripts' update.", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                        Try
                            ' Truncate mode already empties the file and SetLength(0) repeats it;
                            ' any failure in opening or truncating is swallowed silently.
                            Using fs As New FileStream(l, FileMode.Truncate)
                                fs.SetLength(0)
                            End Using
                        Catch ex4 As ArgumentNullException
                        Catch ex5 As ArgumentOutOfRangeException
                        Catch ex6 As ArgumentException
                        Catch ex7 As NotSupportedException
                        Catch ex8 As SecurityException
                        Catch ex9 As FileNotFoundException
                        Catch ex10 As DirectoryNotFoundException
                        Catch ex11 As PathTooLongException
                        Catch ex12 As IOException
                        End Try
                    End If
                    ' Saved whether or not the file was purged.
                    My.Settings.Save()
                End If
                l = Nothing
                block = Nothing
                crr = Nothing
                nrr = Nothing
                cli = Nothing
            Case Keys.F6
                Licence.ShowDialog(Me)
            Case Keys.F7
                Try
                    ' Lists store keys whose "Number" entry differs from the literal "1234567890";
                    ' a missing key or entry throws, and the catch drops the whole command.
                    Dim scripts As String() = (From nm In accountsStore.Keys Where accountsStore.Item(nm)("Number").Equals("1234567890") = False Select nm).ToArray
                    ' The confirmation appears only when at least one script qualifies.
                    If scripts.Count > 0 Then
                        If MessageBox.Show(String.Format("The following scipts will have all saved account numbers associated with them cleared.{0}{1}{2}Do you wish to clear all saved accounts?", vbCrLf & vbCrLf, String.Join(vbCrLf, scripts).Trim, vbCrLf & vbCrLf), "Clear saved accounts.", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                            ' Clear empties the entire store, including the entries left out of
                            ' the list shown.
                            accountsStore.Clear()
                        End If
                    End If
                Catch ex As Exception

                End Try
            Case Keys.F8
                ' DBGLabel's text acts as a toggle: "T" opens every .txt log in DebugLogDir with
                ' its associated program and flips to "F"; any other text deletes those logs and
                ' flips back to "T".
                Dim Folder As String = DebugLogDir
                Dim Files As String()
                If Me.DBGLabel.Text.Equals("T") Then
                    Files = Directory.GetFiles(Folder, "*.txt").ToArray
                    For Each f As String In Files
                        Try
                            If File.Exists(f) Then
                                ' Each file is started on its own, so a failure on one is caught
                                ' and the rest still open.
                                Process.Start(f)
                            End If
                        Catch ex1 As Win32Exception
                        Catch ex2 As FileNotFoundException
                        Catch ex3 As ObjectDisposedException
                        End Try
                    Next
                    Me.DBGLabel.Text = "F"
                Else
                    Files = Directory.GetFiles(Folder, "*.txt").ToArray
                    For Each f As String In Files
                        Try
                            If File.Exists(f) Then
                                ' Delete failures are caught per file, so a locked log stays while
                                ' the others are still deleted.
                                File.Delete(f)
                            End If
                        Catch ex1 As ArgumentNullException
                        Catch ex2 As ArgumentException
                        Catch ex3 As PathTooLongException
                        Catch ex4 As DirectoryNotFoundException
                        Catch ex5 As IOException
                        Catch ex6 As NotSupportedException
                        Catch ex7 As UnauthorizedAccessException
                        End Try
                    Next
                    Me.DBGLabel.Text = "T"
                End If
            Case Keys.F9
                ' Opens loaderr.txt from the current user's application data folder in Notepad
                ' when it exists; the status text is reset either way.
                Dim f As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "loaderr.txt")
                If IO.File.Exists(f) Then
                    Process.Start("notepad.exe", f)
                End If
                Me.ToolStripStatusLabel1.Text = "Ready ... "
            Case Keys.F12
                GetUpdate()
            Case Keys.None
                ' This branch runs only when the key code part is None; its Else part toggles the
                ' QFX and QIF associations under HKEY_CLASSES_ROOT, showing progress on the splash
                ' label.
                If e.KeyData = (Keys.F16 Or Keys.F17) Then
                Else
                    If Me.Controls.Contains(Me.SPLabel) = False Then
                        Me.Controls.Add(Me.SPLabel)
                    End If
                    Me.SPLabel.Visible = True
                    Me.SPLabel.StrapLine = "Associating files ..."
                    Me.SPLabel.BringToFront()
                    Dim msg As New List(Of String)
                    Dim Ext As String, Key As String, ValName As String
                    For Each ext In {"qfx", "qif"}
                        ' For each extension the code uses an ext.Document class whose open
                        ' command passes the file as %1 to this executable and whose icon is the
                        ' executable's first icon.
                        Key = String.Format("{0}.Document\Shell\Open\Command", ext)
                        ValName = String.Format("""{0}"" %1", Application.ExecutablePath)
                        Dim IKey As String
                        Dim IKeyName As String
                        IKey = String.Format("{0}.Document\DefaultIcon", ext)
                        IKeyName = String.Format("""{0}"",0", Application.ExecutablePath)
                        Dim TKey As String = String.Format(".{0}", ext)
                        Try
                            ' Opening the command key for writing decides the path: a missing key
                            ' means the class is created from scratch, and an existing one is
                            ' toggled.
                            Using RootKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(Key, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.QueryValues Or RegistryRights.SetValue Or RegistryRights.EnumerateSubKeys Or RegistryRights.Notify Or RegistryRights.ReadPermissions Or RegistryRights.ChangePermissions)
                            If IsNothing(RootKey) Then
                                ' The command and icon keys are created first; the .ext type key
                                ' is created only when absent, so an existing type key keeps its
                                ' current class mapping.
                                Using CmdKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(Key)
                                    CmdKey.SetValue("", ValName, RegistryValueKind.String)
                                End Using
                                Using IconKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(IKey)
                                    IconKey.SetValue("", IKeyName, RegistryValueKind.String)
                                End Using
                                Dim TypeKeyExists As Boolean
                                Using Probe As RegistryKey = Registry.ClassesRoot.OpenSubKey(TKey)
                                    TypeKeyExists = Not IsNothing(Probe)
                                End Using
                                If Not TypeKeyExists Then
                                    'Create "Type Key"
                                    Using TypeKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(TKey)
                                        TypeKey.SetValue("", String.Format("{0}.Document", ext))
                                        TypeKey.SetValue("Content Type", String.Format("text/{0}", ext))
                                    End Using
                                End If
                                msg.Add(String.Format("Added file Association for {0} Files.", ext.ToUpper))
                                Me.SPLabel.StrapLine = String.Format("Added file Association for {0} Files.", ext.ToUpper)
                            Else
                                ' The default value is read with "" as the fallback; if it already
                                ' contains this executable's path, the association is undone,
                                ' otherwise this executable takes it over.
                                Dim ValCount As String = CStr(RootKey.GetValue(Nothing, ""))
                                Dim BackUp As String = If(ext.Equals("qfx"), My.Settings.QFXFlag, My.Settings.QIFFlag)
                                If ValCount.Contains(Application.ExecutablePath) Then
                                    ' Undoing restores the value saved in QFXFlag or QIFFlag; an
                                    ' empty or "None" backup deletes the default value instead,
                                    ' without error if the value is already gone.
                                    If String.IsNullOrEmpty(BackUp) OrElse BackUp.Equals("None") Then
                                        RootKey.DeleteValue("", False)
                                        msg.Add(String.Format("De-associated {0} Files.", ext.ToUpper))
                                        Me.SPLabel.StrapLine = String.Format("De-associated {0} Files.", ext.ToUpper)
                                    Else
                                        RootKey.SetValue("", BackUp, RegistryValueKind.String)
                                        msg.Add(String.Format("Reverted {0} Files' association.", ext.ToUpper))
                                        Me.SPLabel.StrapLine = String.Format("Reverted {0} Files' association.", ext.ToUpper)
                                    End If
                                Else
                                    ' The previous command is kept in the per-extension setting so
                                    ' a later run can restore it; for example, a command "X" is
                                    ' replaced by this executable's command, the flag holds "X",
                                    ' and the next run writes "X" back.
                                    RootKey.SetValue("", ValName, RegistryValueKind.String)
                                    If ext.Equals("qfx") Then
                                        My.Settings.QFXFlag = ValCount
                                    Else
                                        My.Settings.QIFFlag = ValCount
                                    End If
                                    msg.Add(String.Format("Set Association for {0} Files.", ext.ToUpper))
                                    Me.SPLabel.StrapLine = String.Format("Set Association for {0} Files.", ext.ToUpper)
                                End If
                            End If
                            End Using
                        Catch ex1 As ArgumentNullException
                            ' Each caught failure adds the same error line for this extension, and
                            ' the loop moves on to the next extension.
                            msg.Add(String.Format("Error executing {0} Files' association.", ext.ToUpper))
                        Catch ex2 As ArgumentException
                            msg.Add(String.Format("Error executing {0} Files' association.", ext.ToUpper))
                        Catch ex3 As UnauthorizedAccessException
                            msg.Add(String.Format("Error executing {0} Files' association.", ext.ToUpper))
                        Catch ex4 As IO.IOException
                            msg.Add(String.Format("Error executing {0} Files' association.", ext.ToUpper))
                        Catch ex5 As ObjectDisposedException
                            msg.Add(String.Format("Error executing {0} Files' association.", ext.ToUpper))
                        Catch ex6 As SecurityException
                            msg.Add(String.Format("Error executing {0} Files' association.", ext.ToUpper))
                        End Try
                    Next
                    ' All results are joined for the splash label and the message box; the label
                    ' is removed once the box is dismissed.
                    Me.SPLabel.StrapLine = String.Join(vbCr, msg.ToArray)
                    MessageBox.Show(String.Join(vbCrLf, msg.ToArray), "File association.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Me.SPLabel.Visible = False
                    Me.Controls.Remove(Me.SPLabel)
                End If
        End Select
    End Sub
End Class
