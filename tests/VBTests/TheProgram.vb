Imports System.IO
Imports System.Reflection

' Tests run one at a time: every test starts the program's own window.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as My.MyApplication does and loads files through its own plug-in path;
''' message boxes and file dialogs that appear meanwhile are answered. Tests leave My.Application
''' to the program: outside its own exe, My.Application.Info is made per thread for the first
''' assembly that asks, so a test asking first would change the name the licence is keyed by.
''' </summary>
Public Module TheProgram
    Public ReadOnly Dialogs As New List(Of String)
    Private answerFile As String
    <ThreadStatic> Private windowThread As WindowsFormsSynchronizationContext

    Public Function Start() As Form1
        ' As under Application.Run, the workers report back on the window's thread.
        If windowThread Is Nothing Then windowThread = New WindowsFormsSynchronizationContext
        Threading.SynchronizationContext.SetSynchronizationContext(windowThread)
        Dim form As Form1 = OFX_and_QIF_Writer.My.MyProject.Forms.Form1
        Dim checked As Boolean = False
        AddHandler form.V5Worker.RunWorkerCompleted, Sub() checked = True
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick, AddressOf Answer
            answerer.Start()
            form.Show()
            ' Mono may report the check's end before its result reaches the title.
            Pump(Function() checked AndAlso form.Text.Contains(" - "))
        End Using
        Return form
    End Function

    Public Function Load(form As Form1, dll As String, file As String) As ToolStripButton
        Dialogs.Clear()
        ' As for a user, importers can be used only while the trial or licence check allows it.
        If Not form.ToolStrip2.Enabled Then Throw New InvalidOperationException("The importer toolbar is disabled: " & form.Text)
        Dim button As ToolStripButton = Form1.LoadPlugins(Path.Combine(Application.StartupPath, "plugins", dll))
        Dim type As Type = AppDomain.CurrentDomain.GetAssemblies.Where(Function(a) a.FullName = CStr(button.Tag)).First.GetTypes.First(Function(t) t.IsClass AndAlso t.GetInterface("IBasicInterface") IsNot Nothing)
        Dim own As Boolean = type.GetField("ownDialog") IsNot Nothing
        Answering(If(own, file, Nothing), Sub() GetType(Form1).GetMethod("FinalLoad", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {button, type, If(own, Nothing, file)}))
        Return button
    End Function

    ''' <summary>Runs the action while dialogs are answered; the first file dialog gets the file.</summary>
    Public Sub Answering(file As String, action As Action)
        answerFile = file
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick, AddressOf Answer
            answerer.Start()
            action()
            Pump(Function() True)
        End Using
        answerFile = Nothing
    End Sub

    Public Function Rows(form As Form1) As DataTable
        Return CType(form.DataGridView1.DataSource, DataTable)
    End Function

    Public Function ByFitid(form As Form1) As Dictionary(Of String, DataRow)
        Return Rows(form).Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("FITID")))
    End Function

    ''' <summary>Loads the file from tests/data and gives its rows in the table's order.</summary>
    Public Function LoadRows(form As Form1, dll As String, relativePath As String) As List(Of DataRow)
        Load(form, dll, Data(relativePath))
        Return Rows(form).Rows.Cast(Of DataRow).ToList
    End Function

    Public Function Accounts(form As Form1) As DataTable
        Return CType(form.DataGridView3.DataSource, DataTable)
    End Function

    ''' <summary>The only account row.</summary>
    Public Function Account(form As Form1) As DataRow
        Return Accounts(form).Rows.Cast(Of DataRow).Single()
    End Function

    Public Function Status(form As Form1) As String
        Return form.StatusStrip1.Items(0).Text
    End Function

    Public Function Data(relativePath As String) As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "data", relativePath))
    End Function

    ''' <summary>
    ''' As on a first run, user.config holds none of the named settings (none of the class's, when no
    ''' name is given): they are taken out of the file its settings provider uses (known once a value
    ''' has been read), and it is reloaded.
    ''' </summary>
    Public Sub FirstRun(settings As Configuration.ApplicationSettingsBase, ParamArray names As String())
        Dim provider As Object = settings.Providers.Cast(Of Object).Single, read As Object = settings(settings.Properties.Cast(Of Configuration.SettingsProperty).First.Name)
        Dim impl As Object = provider.GetType.GetField("impl", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(provider)
        Dim file As String = CType(impl.GetType.GetField("exeMapCurrent", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(impl), Configuration.ExeConfigurationFileMap).LocalUserConfigFilename
        If IO.File.Exists(file) Then
            Dim config As XDocument = XDocument.Load(file)
            config.Descendants(settings.GetType.FullName).Elements.Where(Function(s) names.Length = 0 OrElse names.Contains(s.@name)).Remove()
            config.Save(file)
        End If
        settings.Reload()
    End Sub

    Public Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop Until done() OrElse Date.Now > until
        For i = 1 To 10
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>Closes the topmost modal dialog; a file dialog gets the file the test chose.</summary>
    Private Sub Answer(sender As Object, e As EventArgs)
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
            Dim text = dialog.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dialogs.Add(dialog.Text & If(text Is Nothing, "", ": " & CStr(text.GetValue(dialog))))
            Dim controls = All(dialog)
            Dim fileName = controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If answerFile IsNot Nothing AndAlso fileName IsNot Nothing Then
                fileName.Text = answerFile
                answerFile = Nothing
                controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
            Else
                dialog.Close()
            End If
        Next
    End Sub

    Public Function All(parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(All(child))
        Next
        Return found
    End Function
End Module
