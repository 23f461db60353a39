' Tests the Scripts dialog, the F12 update check and the Payees dialog against a local ScriptHost
' process. Host starts that process on a plug-in folder, rebuilds the default web proxy so the
' program's web requests go to it, and waits until its port accepts connections; disposing it
' kills the process and restores the proxy. ListScripts, ClickAction and Button reach the dialog
' and toolbar as a user would, and TheProgram.Pump runs the message loop until a condition holds
' or time runs out. Tests that change plug-in files, settings or the payee table restore them in
' Finally blocks.
Imports System.IO
Imports System.Net
Imports System.Reflection

''' <summary>
''' The Scripts dialog, the update check and the Payees dialog, with the script/update host played by
''' the stand-in stubs/ScriptHost, reached through http_proxy as the program's WebClients reach it.
''' </summary>
Public Class ScriptsAndPayeesTests

    ''' <summary>
    ''' The folder four levels above the test binaries; Host finds the ScriptHost build under it.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' The program's own plug-in folder. Tests copy DLLs from it into temp folders for the host to
    ''' serve, and the F12 test serves it directly.
    ''' </summary>
    Private Shared ReadOnly Plugins As String = Path.Combine(Application.StartupPath, "plugins")
    ''' <summary>
    ''' Set just before a Payees button opens a file dialog. Answer types it into the dialog and
    ''' clears it, so it answers only one dialog.
    ''' </summary>
    Private answerFile As String

    ''' <summary>Starts the stand-in on the given plug-in folder and points http_proxy at it; Dispose stops it.</summary>
    Private Class Host
        Implements IDisposable
        Private ReadOnly process As Process

        Public Sub New(folder As String)
            ' The same port feeds the host's arguments, http_proxy and the readiness probe. Two
            ' hosts cannot run at once, which suits the assembly's disabled test parallelization.
            Dim port As Integer = 18090
            ' The host gets its exe path, the port, the folder to serve and the program assembly's
            ' location, each path quoted so spaces survive. Without the shell, the Process object
            ' can later be killed.
            process = Diagnostics.Process.Start(New ProcessStartInfo("mono", String.Join(" ", """" & Path.Combine(Root, "stubs", "ScriptHost", "bin", "Debug", "ScriptHost.exe") & """", port, """" & folder & """", """" & GetType(Form1).Assembly.Location & """")) With {.UseShellExecute = False})
            ' Mono reads http_proxy when the default proxy is made, once a process: it is made again here.
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port & "/")
            WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy()
            ' The host gets up to 20 seconds to listen. Each try opens and closes a TCP
            ' connection, and a refused one raises SocketException and is retried 200 ms later.
            ' Past the deadline the constructor returns anyway, and the test fails on its own
            ' requests.
            Dim until As Date = Date.Now.AddSeconds(20)
            Do
                Try
                    Using c As New Sockets.TcpClient("127.0.0.1", port)
                    End Using
                    Exit Do
                Catch ex As Sockets.SocketException
                    Threading.Thread.Sleep(200)
                End Try
            Loop Until Date.Now > until
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill runs only while the process is alive, since killing an exited process throws.
            ' The wait is capped at 5 seconds.
            If Not process.HasExited Then process.Kill()
            process.WaitForExit(5000)
            ' Clearing the variable and rebuilding the proxy lets requests made after this go
            ' direct again.
            Environment.SetEnvironmentVariable("http_proxy", Nothing)
            WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy()
        End Sub
    End Class

    Private Shared Function Row(grid As DataGridView, name As String) As DataGridViewRow
        ' Matches the first column's text exactly. It gives Nothing when no row matches, which
        ' ListScripts' wait reads as not listed yet.
        Return grid.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) CStr(r.Cells(0).Value) = name)
    End Function

    ''' <summary>Clicks the action button of a script row, as the user does.</summary>
    Private Shared Sub ClickAction(grid As DataGridView, r As DataGridViewRow)
        ' Column 3 holds the row's action, such as Install, Download or Hide. OnCellClick is
        ' protected, so it is invoked through reflection with the column and row a mouse click
        ' would give, and the dialog's click handler runs.
        grid.CurrentCell = r.Cells(3)
        GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(grid, {New DataGridViewCellEventArgs(3, r.Index)})
    End Sub

    ''' <summary>Opens the Scripts dialog and presses Get Scripts until the named script is listed.</summary>
    Private Shared Function ListScripts(form As Form1, name As String) As Scripts
        ' Shown modeless with the main window as owner, so the test keeps control and pumps
        ' messages itself.
        Dim s As New Scripts With {.StartPosition = FormStartPosition.CenterParent}
        s.Show(form)
        ' Button2 is Get Scripts. After it is clicked, the wait needs both the named row and the
        ' button enabled again, which marks the list as complete.
        Pump(Function() s.Button2.Enabled)
        s.Button2.PerformClick()
        Pump(Function() Row(s.DataGridView1, name) IsNot Nothing AndAlso s.Button2.Enabled)
        Return s
    End Function

    Private Shared Function Button(form As Form1, text As String) As ToolStripButton
        ' Plug-in buttons are found on ToolStrip2 by their text; Nothing when there is none.
        Return form.ToolStrip2.Items.OfType(Of ToolStripButton).FirstOrDefault(Function(b) b.Text = text)
    End Function

    <Fact>
    Public Sub GetScriptsListsTheHostsScripts()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "scripthost-list")).FullName
        File.Copy(Path.Combine(Plugins, "AIBIE.dll"), Path.Combine(folder, "AIBIE.dll"), True)
        Using host As New Host(folder), form = TheProgram.Start(), s = ListScripts(form, "Amount First CSV")
            Dim aib = Row(s.DataGridView1, "AIB (IE)")
            ' The version shown is the one read from the DLL in the served folder.
            Assert.Equal(AssemblyName.GetAssemblyName(Path.Combine(folder, "AIBIE.dll")).Version.ToString, CStr(aib.Cells(2).Value))
            Dim common = Row(s.DataGridView1, "Amount First CSV")
            ' A common script has no version of its own and is offered for install.
            Assert.Equal({"Common Script", "Not Applicable", "Install"}, {common.Cells(1).Value, common.Cells(2).Value, common.Cells(3).Value})
        End Using
    End Sub

    <Fact>
    Public Sub DownloadedPluginGetsItsButtonAndLoads()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "scripthost-download")).FullName
        Dim dll = Path.Combine(Plugins, "AIBIE.dll")
        File.Copy(dll, Path.Combine(folder, "AIBIE.dll"), True)
        Using host As New Host(folder), form = TheProgram.Start()
            ' The program has not got the plug-in: its file is moved aside (not rewritten: it is loaded) and its button goes.
            form.ToolStrip2.Items.Remove(Button(form, "AIB (IE)"))
            ' Finally deletes the downloaded copy before moving the original back, because
            ' File.Move fails when the target exists.
            File.Move(dll, dll & ".aside")
            Try
                Using s = ListScripts(form, "AIB (IE)")
                    ' With neither its button nor its file present, the row offers Download.
                    Assert.Equal("Download", CStr(Row(s.DataGridView1, "AIB (IE)").Cells(3).Value))
                    ClickAction(s.DataGridView1, Row(s.DataGridView1, "AIB (IE)"))
                    ' The download and plug-in load get up to 30 seconds. After that the row
                    ' switches to Hide.
                    Pump(Function() Button(form, "AIB (IE)") IsNot Nothing, 30)
                    Assert.True(Button(form, "AIB (IE)").Visible)
                    Assert.Equal("Hide", CStr(Row(s.DataGridView1, "AIB (IE)").Cells(3).Value))
                End Using
                ' The download wrote the DLL back into the plugins folder. Loading a CSV through
                ' it then gives two rows and the file's account name.
                Assert.True(File.Exists(dll))
                TheProgram.Load(form, "AIBIE.dll", TheProgram.Data("011/aib.csv"))
                Dim rows = TheProgram.Rows(form).Rows
                Assert.Equal(2, rows.Count)
                Assert.Equal(New Date(2023, 3, 15), CDate(rows(0)("Date")))
                Assert.Equal(-12.5D, CDec(rows(0)("Amount")))
                Assert.Equal("12345-678", CStr(TheProgram.Accounts(form).Rows(0)("Name")))
            Finally
                If File.Exists(dll) Then File.Delete(dll)
                File.Move(dll & ".aside", dll)
            End Try
        End Using
    End Sub

    ''' <summary>With the host gone, a Download or Install click is reported, and the row can be clicked again.</summary>
    <Fact>
    Public Sub UnreachableHostIsReportedOnEveryClick()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "scripthost-gone")).FullName
        File.Copy(Path.Combine(Plugins, "BBandT.dll"), Path.Combine(folder, "BBandT.dll"), True)
        Using form = TheProgram.Start()
            Dim s As Scripts
            ' The list is filled while the host runs. The host is then disposed, so every later
            ' click finds nothing listening.
            Using host As New Host(folder)
                s = ListScripts(form, "BB and T (US)")
            End Using
            Using s
                ' Clears the dialogs recorded by Start, so the counts below cover only these
                ' clicks.
                TheProgram.Dialogs.Clear()
                ' The same Download row is clicked twice, so the second click shows that the row
                ' still responds after an error. Answering closes each message box and records its
                ' text.
                For Each name In {"BB and T (US)", "BB and T (US)", "Amount First CSV"}
                    TheProgram.Answering(Nothing, Sub() ClickAction(s.DataGridView1, Row(s.DataGridView1, name)))
                Next
                ' The two BB and T clicks report download errors, and the common script's click
                ' reports a script error.
                Assert.Equal(2, TheProgram.Dialogs.Where(Function(d) d.Contains("Error downloading:")).Count)
                Assert.Contains(TheProgram.Dialogs, Function(d) d.Contains("Error getting script:"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub InstalledCommonScriptLoadsWithItsMap()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "scripthost-empty")).FullName
        Dim settings = OFX_and_QIF_Writer.My.MySettingsProperty.Settings
        Using host As New Host(folder), form = TheProgram.Start()
            ' CommonScripts is removed from user.config, so the script is unknown as on a first
            ' run.
            TheProgram.FirstRun(settings, "CommonScripts")
            Try
                Using s = ListScripts(form, "Amount First CSV")
                    ClickAction(s.DataGridView1, Row(s.DataGridView1, "Amount First CSV"))
                    Assert.Equal("Hide", CStr(Row(s.DataGridView1, "Amount First CSV").Cells(3).Value))
                    ' Button1 is OK, which saves the settings that are reloaded below.
                    s.Button1.PerformClick()
                End Using
                Dim script = Button(form, "Amount First CSV")
                Assert.StartsWith("CommonCSV,", CStr(script.Tag))
                ' OK saved the settings: started again, the program finds the script in user.config.
                settings.Reload()
                Assert.Contains("Amount First CSV|Date;1,MEMO;3,Details;2,Transaction ID;4,Amount (Single);0^CT,5,X", settings.CommonScripts.Cast(Of String))
                ' The button's click: FinalLoad with the Common CSV class, as DynamicButton finds it from the Tag.
                Dim type = AppDomain.CurrentDomain.GetAssemblies.First(Function(a) a.FullName = CStr(script.Tag)).GetTypes.First(Function(t) t.IsClass AndAlso t.GetInterface("IBasicInterface") IsNot Nothing)
                ' Calling FinalLoad with the file path skips the file dialog. Pump with a
                ' condition that is never true then waits the full 2 seconds for the load.
                GetType(Form1).GetMethod("FinalLoad", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {script, type, TheProgram.Data("003/amountfirst.csv")})
                Pump(Function() False, 2)
                Dim rows = TheProgram.Rows(form).Rows
                Assert.Equal(2, rows.Count)
                Assert.Equal(New Date(2024, 3, 4), CDate(rows(0)("Date")))
                Assert.Equal(-7.25D, CDec(rows(0)("Amount")))
                Assert.Equal("CORNER SHOP", CStr(rows(0)("Payee")))
                Assert.Equal("Snacks", CStr(rows(0)("Memo")))
                Assert.Equal(250D, CDec(rows(1)("Amount")))
                Assert.Equal("CREDIT", CStr(rows(1)("TRNTYPE")))
            Finally
                ' ToList copies the matches first, because removing from a collection while
                ' enumerating it throws. Save writes the cleaned settings back so later tests
                ' start without the script.
                For Each entry In settings.CommonScripts.Cast(Of String).Where(Function(c) c.StartsWith("Amount First CSV")).ToList
                    settings.CommonScripts.Remove(entry)
                Next
                settings.InstalledScripts.Remove("Amount First CSV")
                OFX_and_QIF_Writer.SerializedSettings.CommonDictionary.Remove("Amount First CSV")
                settings.Save()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub F12ReportsNoUpdateForTheSameVersion()
        Using host As New Host(Plugins), form = TheProgram.Start()
            ' Form1_KeyDown is private, so F12 is delivered through reflection.
            GetType(Form1).GetMethod("Form1_KeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {form, New KeyEventArgs(Keys.F12)})
            ' The script check that follows answers through its WebClient's callback.
            Pump(Function() form.SPLabel.StrapLine.StartsWith("No Script updates"), 30)
            ' The host serves the program's own plugins folder, so every version matches and no
            ' update is offered.
            Assert.Equal("No Script updates available ... ", form.SPLabel.StrapLine)
            Assert.DoesNotContain(TheProgram.Dialogs, Function(d) d.Contains("update is available"))
        End Using
    End Sub

    <Fact>
    Public Sub PayeesExportAndImportRoundTrip()
        ' A GUID in the name keeps runs from sharing a file.
        Dim csv = Path.Combine(Path.GetTempPath(), "payees-" & Guid.NewGuid.ToString("N") & ".csv")
        Dim table = OFX_and_QIF_Writer.SerializedSettings.PayeeTable
        ' Copies each row's values, so Finally can rebuild the table as it was.
        Dim kept = table.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray).ToList
        ' PerformClick on an export or import button blocks in a modal file dialog. This timer's
        ' Tick, handled by Answer, fills that dialog in meanwhile.
        Using form = TheProgram.Start(), answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick, AddressOf Answer
            answerer.Start()
            Try
                table.Rows.Clear()
                ' The first column is left Nothing, and every comparison skips it.
                table.Rows.Add(Nothing, "CORNER SHOP", "1 High St", "Leeds", "WYK", "LS1 1AA", "GBR", "0113 000")
                table.Rows.Add(Nothing, "REFUND LTD", "N/A", "N/A", "N/A", "N/A", "GBR", "N/A")
                Dim expected = table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Skip(1))).ToList
                Using p As New OFX_and_QIF_Writer.Payees
                    p.Show(form)
                    Pump(Function() False, 1)
                    answerFile = csv
                    ' Button3 exports to the file. Button2 then imports it into the emptied table,
                    ' and answerFile is set again because Answer cleared it.
                    p.Button3.PerformClick()
                    Assert.True(File.Exists(csv))
                    table.Rows.Clear()
                    answerFile = csv
                    p.Button2.PerformClick()
                End Using
                ' The round trip has to give back the same rows in the same order.
                Assert.Equal(expected, table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Skip(1))).ToList)
            Finally
                table.Rows.Clear()
                kept.ForEach(Sub(r) table.Rows.Add(r))
                File.Delete(csv)
            End Try
        End Using
    End Sub

    ''' <summary>Types the chosen file into Mono's file dialog and presses its Open/Save button.</summary>
    Private Sub Answer(sender As Object, e As EventArgs)
        If answerFile Is Nothing Then Exit Sub
        ' Each modal form is checked for an editable combo box, which is the file-name field.
        ' Forms without one, such as message boxes, are left open.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
            Dim controls = All(dialog)
            Dim fileName = controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If fileName Is Nothing Then Continue For
            fileName.Text = answerFile
            answerFile = Nothing
            ' The button's text is compared with & removed, so Open or Save matches whatever
            ' mnemonic it has.
            controls.OfType(Of Button).First(Function(b) {"Open", "Save"}.Contains(b.Text.Replace("&", ""))).PerformClick()
        Next
    End Sub
End Class
