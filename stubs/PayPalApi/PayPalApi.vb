' Stand-in for the PayPal classic SOAP API (API signature credentials) that PayPalDirectAPI posts to:
' TransactionSearch, GetTransactionDetails and GetBalance, answered over plain http on 127.0.0.1 from
' the data file PayPalApi.txt beside this program. The credentials in each request's header must
' match an "account" line; the search returns that account's transactions between StartDate and
' EndDate, and the balance is the opening balance plus every transaction's gross and fee.
' Start: mono PayPalApi.exe [port, default 18443] [data file]; point the PayPalDirectAPI plug-in's
' setting ApiUrl at http://127.0.0.1:<port>/2.0/.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Module PayPalApi

    Private ReadOnly inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly ns As XNamespace = "urn:ebay:api:PayPalAPI"
    Private ReadOnly ebl As XNamespace = "urn:ebay:apis:eBLBaseComponents"

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "18443")
        Dim dataFile As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PayPalApi.txt"))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("PayPalApi stand-in on http://127.0.0.1:" & port & "/2.0/ serving " & dataFile)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As XElement
            Try
                Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = Answer(XElement.Parse(reader.ReadToEnd()), File.ReadAllLines(dataFile).Where(Function(l) l.Trim.Length > 0 AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split("|"c)).ToList)
                End Using
                ctx.Response.StatusCode = 200
            Catch ex As Exception
                body = Envelope(New XElement(soap + "Fault", New XElement("faultcode", "SOAP-ENV:Client"), New XElement("faultstring", ex.Message)))
                ctx.Response.StatusCode = 500
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body.ToString)
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Envelope(content As XElement) As XElement
        Return New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "SOAP-ENV", soap), New XAttribute(XNamespace.Xmlns + "ns", ns), New XAttribute(XNamespace.Xmlns + "ebl", ebl),
                            New XElement(soap + "Header"), New XElement(soap + "Body", content))
    End Function

    Private Function Money(name As XName, value As String, currency As String) As XElement
        Return New XElement(name, New XAttribute("currencyID", currency), Decimal.Parse(If(value = "", "0", value), inv).ToString("0.00", inv))
    End Function

    ''' <summary>The response envelope for one request envelope, from the data lines (fields split by "|").</summary>
    Function Answer(request As XElement, items As List(Of String())) As XElement
        Dim call_ As XElement = request.Element(soap + "Body").Elements.First
        Dim name As String = call_.Name.LocalName.Replace("Req", "")
        Dim value As Func(Of String, String) = Function(n) request.Descendants.Where(Function(w) w.Name.LocalName = n).Select(Function(w) w.Value.Trim).FirstOrDefault
        Dim result As New XElement(ns + (name & "Response"), New XElement(ebl + "Timestamp", Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")))
        Dim user As String = value("Username")
        If Not items.Any(Function(i) i(0) = "account" AndAlso i(1) = user AndAlso i(2) = value("Password") AndAlso i(3) = value("Signature")) Then
            result.Add(New XElement(ebl + "Ack", "Failure"), New XElement(ebl + "Errors", New XElement(ebl + "ShortMessage", "Authentication/Authorization Failed"),
                       New XElement(ebl + "LongMessage", "You do not have permissions to make this API call"), New XElement(ebl + "ErrorCode", "10002"), New XElement(ebl + "SeverityCode", "Error")))
            Return Envelope(result)
        End If
        result.Add(New XElement(ebl + "Ack", "Success"), New XElement(ebl + "Version", If(value("Version"), "")))
        Dim txs = items.Where(Function(i) i(0) = "tx" AndAlso i(1) = user).ToList
        Select Case name
            ' Only StartDate and EndDate filter the search here, and every match is returned;
            ' PayPal also honours the other search fields, such as TransactionID and Status, and
            ' stops at 100 results.
            Case "TransactionSearch"
                Dim first As Date = Date.Parse(value("StartDate"), inv, DateTimeStyles.AdjustToUniversal)
                Dim last As Date = If(String.IsNullOrEmpty(value("EndDate")), Date.MaxValue, Date.Parse(value("EndDate"), inv, DateTimeStyles.AdjustToUniversal))
                ' Newest first, as the search answers.
                For Each t In txs.Where(Function(i) Date.Parse(i(3), inv, DateTimeStyles.AdjustToUniversal) >= first AndAlso Date.Parse(i(3), inv, DateTimeStyles.AdjustToUniversal) <= last).OrderByDescending(Function(i) i(3))
                    result.Add(New XElement(ns + "PaymentTransactions", New XElement(ebl + "Timestamp", t(3)), New XElement(ebl + "Timezone", "GMT"), New XElement(ebl + "Type", t(4)),
                        New XElement(ebl + "Payer", t(9)), New XElement(ebl + "PayerDisplayName", t(10)), New XElement(ebl + "TransactionID", t(2)), New XElement(ebl + "Status", t(5)),
                        Money(ebl + "GrossAmount", t(6), t(8)), Money(ebl + "FeeAmount", t(7), t(8)), Money(ebl + "NetAmount", (Decimal.Parse(t(6), inv) + Decimal.Parse(t(7), inv)).ToString(inv), t(8))))
                Next
            Case "GetTransactionDetails"
                Dim t As String() = txs.FirstOrDefault(Function(i) i(2) = value("TransactionID"))
                If t Is Nothing Then
                    result.Element(ebl + "Ack").Value = "Failure"
                    result.Add(New XElement(ebl + "Errors", New XElement(ebl + "ShortMessage", "Transaction refused because of an invalid argument."),
                        New XElement(ebl + "LongMessage", "The transaction id is not valid"), New XElement(ebl + "ErrorCode", "10004"), New XElement(ebl + "SeverityCode", "Error")))
                Else
                    ' PayerStatus, PaymentType and the item Quantity are fixed values here,
                    ' whatever the transaction; PayPal reports each transaction's own.
                    result.Add(New XElement(ebl + "PaymentTransactionDetails",
                        New XElement(ebl + "ReceiverInfo", New XElement(ebl + "Business", user), New XElement(ebl + "Receiver", user)),
                        New XElement(ebl + "PayerInfo", New XElement(ebl + "Payer", t(9)), New XElement(ebl + "PayerStatus", "verified"),
                            New XElement(ebl + "PayerName", New XElement(ebl + "FirstName", t(10).Split(" "c).First), New XElement(ebl + "LastName", String.Join(" ", t(10).Split(" "c).Skip(1)))),
                            New XElement(ebl + "PayerCountry", t(20)),
                            New XElement(ebl + "Address", New XElement(ebl + "Name", t(10)), New XElement(ebl + "Street1", t(16)), New XElement(ebl + "CityName", t(17)),
                                New XElement(ebl + "StateOrProvince", t(18)), New XElement(ebl + "Country", t(20)), New XElement(ebl + "PostalCode", t(19)))),
                        New XElement(ebl + "PaymentInfo", New XElement(ebl + "TransactionID", t(2)), New XElement(ebl + "ParentTransactionID", If(t.Length > 21, t(21), "")), New XElement(ebl + "TransactionType", t(11)),
                            New XElement(ebl + "PaymentType", "instant"), New XElement(ebl + "PaymentDate", t(3)), Money(ebl + "GrossAmount", t(6), t(8)), Money(ebl + "FeeAmount", t(7), t(8)),
                            New XElement(ebl + "PaymentStatus", t(5))),
                        New XElement(ebl + "PaymentItemInfo", New XElement(ebl + "InvoiceID", t(15)), New XElement(ebl + "Custom"), New XElement(ebl + "Memo", t(14)),
                            New XElement(ebl + "PaymentItem", New XElement(ebl + "Name", t(12)), New XElement(ebl + "Number", t(13)), New XElement(ebl + "Quantity", "1")))))
                End If
            ' Every currency's holding is listed here whatever ReturnAllCurrencies asks; PayPal
            ' adds BalanceHoldings only when ReturnAllCurrencies is 1.
            Case "GetBalance"
                Dim held = items.Where(Function(i) i(0) = "opening" AndAlso i(1) = user).Select(Function(i) New With {.cur = i(2), .amt = Decimal.Parse(i(3), inv) +
                    txs.Where(Function(t) t(8) = i(2)).Sum(Function(t) Decimal.Parse(t(6), inv) + Decimal.Parse(t(7), inv))}).ToList
                result.Add(Money(ns + "Balance", held.First.amt.ToString(inv), held.First.cur), New XElement(ns + "BalanceTimeStamp", Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")))
                For Each h In held
                    result.Add(Money(ns + "BalanceHoldings", h.amt.ToString(inv), h.cur))
                Next
            Case Else
                Throw New NotSupportedException("This stand-in answers TransactionSearch, GetTransactionDetails and GetBalance, not " & name & ".")
        End Select
        Return Envelope(result)
    End Function

End Module
