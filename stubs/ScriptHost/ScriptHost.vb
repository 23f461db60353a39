' Stand-in for the script/update host the program (003) calls over plain http: Versions.txt and
' Downloadv5.php (updates), and Downloads/BasicV5dlls/getscript.php (script list, ?file=, ?script=,
' ?common=). Answers on 127.0.0.1 as the http proxy (http_proxy=http://127.0.0.1:<port>/), from the
' plug-in DLLs of a folder, the common-script maps in ScriptHost.txt beside it and the program's exe.
' Start: mono ScriptHost.exe [port, default 18088] [plug-in folder, default ../../../../bin/plugins]
'        [program exe, default ../../../../bin/OFXandQIFWriter.exe]
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text

Module ScriptHost

    Private plugins As String
    Private exe As String
    Private ReadOnly seen As New Dictionary(Of String, String()) ' DLL path -> {written, button text, version}

    Sub Main(args As String())
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim port As String = If(args.Length > 0, args(0), "18088")
        plugins = Path.GetFullPath(If(args.Length > 1, args(1), Path.Combine(here, "..", "..", "..", "..", "bin", "plugins")))
        exe = Path.GetFullPath(If(args.Length > 2, args(2), Path.Combine(here, "..", "..", "..", "..", "bin", "OFXandQIFWriter.exe")))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Beside
        Dim listener As New HttpListener
        ' Requests come as a proxy's, naming the program's hosts, which Mono's HttpListener matches only
        ' with a wildcard prefix (it then listens on all interfaces); callers other than 127.0.0.1 are refused.
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Console.WriteLine("ScriptHost stand-in on http://127.0.0.1:" & port & "/ serving " & plugins)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As Byte() = Nothing
            Try
                If IPAddress.IsLoopback(ctx.Request.RemoteEndPoint.Address) Then body = Answer(ctx.Request.Url.AbsolutePath, ctx.Request.QueryString)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
            ctx.Response.StatusCode = If(body Is Nothing, 404, 200)
            If body IsNot Nothing Then ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>The answer to one request, or Nothing when there is none.</summary>
    Function Answer(urlPath As String, query As Specialized.NameValueCollection) As Byte()
        Console.WriteLine(urlPath & " " & String.Join(" ", query.AllKeys.Select(Function(k) k & "=" & query(k))))
        If urlPath.EndsWith("/Downloads/Versions.txt") Then
            Return Encoding.ASCII.GetBytes("galriNor Basic v5," & AssemblyName.GetAssemblyName(exe).Version.ToString & vbLf)
        ElseIf urlPath.EndsWith("/Downloadv5.php") Then
            Return File.ReadAllBytes(exe)
        ElseIf Not urlPath.EndsWith("/getscript.php") Then
            Return Nothing
        End If
        Dim commons = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScriptHost.txt")).Where(Function(l) l.Contains("|") AndAlso Not l.StartsWith("#")).ToList
        If query("common") IsNot Nothing Then
            Dim line = commons.FirstOrDefault(Function(l) l.Split("|"c).First = query("common"))
            Return If(line Is Nothing, Nothing, Encoding.UTF8.GetBytes(line))
        End If
        Dim scripts = Listed()
        If query("file") IsNot Nothing OrElse query("script") IsNot Nothing Then
            Dim script As String() = Nothing
            If Not scripts.TryGetValue(If(query("file"), query("script")), script) Then Return Nothing
            Return If(query("file") IsNot Nothing, Encoding.UTF8.GetBytes(Path.GetFileName(script(0))), File.ReadAllBytes(script(0)))
        End If
        Return Encoding.UTF8.GetBytes(String.Join("~", scripts.Keys.Select(Function(k) k & "," & scripts(k)(1)).Concat(commons)))
    End Function

    ''' <summary>Button text -> {DLL path, version} of every plug-in in the folder (the class implementing IBasicInterface makes the button).</summary>
    Function Listed() As Dictionary(Of String, String())
        Dim found As New Dictionary(Of String, String())
        For Each dll In Directory.GetFiles(plugins, "*.dll").OrderBy(Function(f) f)
            Try
                Dim written As String = File.GetLastWriteTimeUtc(dll).Ticks.ToString
                If Not seen.ContainsKey(dll) OrElse seen(dll)(0) <> written Then
                    ' Read from its bytes, so a DLL rebuilt since is read again (Mono keeps the first image of a path).
                    Dim asm As Assembly = Assembly.Load(File.ReadAllBytes(dll))
                    Dim type As Type = asm.GetTypes.FirstOrDefault(Function(t) t.IsClass AndAlso t.IsPublic AndAlso t.GetInterface("IBasicInterface") IsNot Nothing)
                    Dim text As String = Nothing
                    If type IsNot Nothing Then
                        Dim button As Object = type.InvokeMember("GetButton", BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(type), {New Dictionary(Of String, Object) From {{"version", asm.FullName}}})
                        text = CStr(button.GetType.GetProperty("Text").GetValue(button))
                    End If
                    seen(dll) = {written, text, asm.GetName.Version.ToString}
                End If
                If seen(dll)(1) IsNot Nothing AndAlso Not found.ContainsKey(seen(dll)(1)) Then found.Add(seen(dll)(1), {dll, seen(dll)(2)})
            Catch ex As Exception
                Console.WriteLine(Path.GetFileName(dll) & ": " & If(ex.InnerException, ex).ToString)
            End Try
        Next
        Return found
    End Function

    ''' <summary>A plug-in's own references are found beside it.</summary>
    Function Beside(sender As Object, e As ResolveEventArgs) As Assembly
        Dim dll As String = Path.Combine(plugins, New AssemblyName(e.Name).Name & ".dll")
        Return If(File.Exists(dll), Assembly.LoadFrom(dll), Nothing)
    End Function

End Module
