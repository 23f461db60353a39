' Handles two application-level events for this single-instance program. When a second launch
' passes a path to an existing .qfx or .qif file, that path is handed to the open main form, which
' then loads it. When an exception escapes, stored settings are reset if configuration caused it,
' and the error is appended to a shared text log. Failures inside either handler go to the
' application log and are not rethrown.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Configuration
Imports System.IO

Namespace My
Partial Friend Class MyApplication
    Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
        Try
            ' The arguments are rejoined with spaces so that a path containing spaces, split
            ' across several arguments, becomes one path again; several separate paths would form
            ' a name that does not exist and be ignored.
            Dim Cmd = String.Join(" ", e.CommandLine.ToArray)
            If String.IsNullOrEmpty(Cmd.Trim) Then Exit Sub
            Dim autoload As New FileInfo(Cmd)
            If autoload.Exists = False Then Exit Sub
            ' A file is loaded only while this toolbar is enabled; otherwise the request is
            ' dropped, not queued.
            If Form1.ToolStrip2.Enabled = False Then Exit Sub
            Select Case autoload.Extension.ToLower()
                Case ".qfx", ".qif"
                    Form1.autoloadQFXQIF = autoload.FullName
                    Form1.OnloadQFXQIF()
                Case Else
                    ' Any other extension clears a previously stored path.
                    Form1.autoloadQFXQIF = Nothing
            End Select
        Catch ane As ArgumentNullException
            My.Application.Log.WriteException(ane, TraceEventType.[Error], $"ArgumentNullException autoloading file. {My.Application.Info.Version}, {My.Computer.Clock.GmtTime}, {vbCrLf} {ane.StackTrace}")

        Catch ex As IOException
            My.Application.Log.WriteException(ex, TraceEventType.[Error], $"IOException autoloading file. {My.Application.Info.Version}, {My.Computer.Clock.GmtTime}, {vbCrLf} {ex.StackTrace}")
        Catch exx As Exception
            My.Application.Log.WriteException(exx, TraceEventType.[Error], $"Exception autoloading file. {My.Application.Info.Version}, {My.Computer.Clock.GmtTime}, {vbCrLf} {exx.StackTrace}")
        End Try
    End Sub

    Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs) Handles Me.UnhandledException
        Try
            ' Only the exception and its immediate inner exception are checked; a configuration
            ' error nested deeper leaves the settings untouched.
            If TypeOf e.Exception Is ConfigurationErrorsException OrElse TypeOf e.Exception.InnerException Is ConfigurationErrorsException Then
                My.Settings.Reset()
                My.Settings.Save()
            End If
        Catch ex As ConfigurationErrorsException
            My.Application.Log.WriteException(ex, TraceEventType.Warning, $"Error resetting configuraion in iCreateOFX Basic {My.Application.Info.Version.ToString()} at {My.Computer.Clock.GmtTime.ToString()} {vbCrLf}StackTrace=> {ex.StackTrace}.")
        End Try
        Try
            Dim logPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "iCreateOFX Logs")
            If Directory.Exists(logPath) = False Then Directory.CreateDirectory(logPath)
            File.AppendAllText(Path.Combine(logPath, $"{My.Application.Info.AssemblyName}_Unhandled.txt"), $"{My.Computer.Clock.GmtTime} - Unhandled Exception ({My.Application.Info.Version.ToString()}): {e.Exception.Message} - {e.Exception.StackTrace}{vbCrLf}")
            Form1.UnExcLbl.Text = "T"
        Catch ex2 As Exception
            ' If writing the log file fails, the original exception, not the file error, is
            ' recorded.
            My.Application.Log.WriteException(e.Exception, TraceEventType.Critical, $"Unhandled Exception in iCreateOFX Basic {My.Application.Info.Version.ToString()} at {My.Computer.Clock.GmtTime.ToString()} {vbCrLf}StackTrace=> {e.Exception.StackTrace}.")
        Finally
            ' Set in Finally so the program keeps running whether or not logging succeeded.
            e.ExitApplication = False
        End Try

    End Sub

End Class
End Namespace
