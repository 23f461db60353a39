' Stand-in for the Bitcoin address API (btc.blockr.io/api/v1) that Bitcoin's SelectAccounts
' calls: exchangerate/current, address/txs/<address> and address/balance/<address>, answered as
' JSON over plain http on 127.0.0.1 from the data file BitcoinApi.txt beside this program.
' Start: mono BitcoinApi.exe [port, default 18332] [data file]; point the Bitcoin plug-in's
' setting ApiBase at http://127.0.0.1:<port>/api/v1/.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Module BitcoinApi

    Private ReadOnly inv As CultureInfo = CultureInfo.InvariantCulture

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "18332")
        Dim dataFile As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BitcoinApi.txt"))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("BitcoinApi stand-in on http://127.0.0.1:" & port & "/api/v1/ serving " & dataFile)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As String = Answer(ctx.Request.Url.AbsolutePath, ctx.Request.QueryString("confirmations"), File.ReadAllLines(dataFile))
            ctx.Response.StatusCode = If(body Is Nothing, 404, 200)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(body, "{""status"":""fail"",""code"":404,""message"":""Not found""}"))
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>The JSON for one request path, or Nothing when the path is not one of the three calls.</summary>
    Function Answer(urlPath As String, confirmations As String, lines As String()) As String
        Dim items = lines.Where(Function(l) l.Trim.Length > 0 AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToList
        If urlPath.EndsWith("/exchangerate/current") Then
            Return "{""status"":""success"",""data"":[{""base"":""USD"",""rates"":{" & String.Join(",", items.Where(Function(i) i(0) = "rate").Select(Function(i) """" & i(1) & """:""" & Decimal.Parse(i(2), inv).ToString(inv) & """")) & "}}]}"
        End If
        Dim m = RegularExpressions.Regex.Match(urlPath, "/address/(txs|balance)/([^/]+)$")
        If Not m.Success Then Return Nothing
        Dim address As String = m.Groups(2).Value
        ' Only transactions with at least the asked number of confirmations count (1 when none is asked).
        Dim minConf As Integer = If(String.IsNullOrEmpty(confirmations), 1, CInt(confirmations))
        Dim txs = items.Where(Function(i) i(0) = "tx" AndAlso i(1) = address AndAlso CInt(i(4)) >= minConf).ToList
        If m.Groups(1).Value = "balance" Then
            Return "{""status"":""success"",""data"":{""address"":""" & address & """,""balance"":" & txs.Sum(Function(i) Decimal.Parse(i(5), inv)).ToString(inv) & "}}"
        End If
        Return "{""status"":""success"",""data"":{""address"":""" & address & """,""nb_txs"":" & txs.Count & ",""txs"":[" &
            String.Join(",", txs.Select(Function(i) "{""tx"":""" & i(2) & """,""time_utc"":""" & i(3) & """,""confirmations"":" & i(4) & ",""amount"":" & Decimal.Parse(i(5), inv).ToString(inv) & "}")) & "]}}"
    End Function

End Module
