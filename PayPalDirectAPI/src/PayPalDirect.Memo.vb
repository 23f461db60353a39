' Fills the Reference, Memo and cb columns of a transaction row from a basic XML record and a
' details XML record, and builds a SOAP balance request. GetMemo finds elements by local name
' only, so namespaces are ignored, and it passes item text through MonthDay to shorten dates. It
' uses class-level lists as scratch space and clears them on exit. disTypes and disStats must be
' filled before it runs. GetBalancePayload puts the stored credentials into an envelope and
' returns it as text.
Imports System.Math
Imports System.Data.SqlTypes
Imports System.Collections.Concurrent
Imports System.Xml.XPath
Imports System.Xml.Linq

Partial Public Class PayPalDirect : Inherits System.Windows.Forms.Form
#Region "Global Variables"
    Dim UserID, UserWord, UserSig As String
    ''' <summary>
    ''' Scratch lists that each GetMemo branch reuses for whatever element values it needs; their
    ''' names do not tell what they hold.
    ''' </summary>
    Dim retString, testVar, valueVar, othVar As List(Of String)
    Dim exRate As Decimal
    ''' <summary>
    ''' disTypes is compared with a lowercased Type, so only lowercase entries can match; disStats
    ''' is compared with the Status value exactly as it appears.
    ''' </summary>
    Dim disTypes, disStats As ConcurrentBag(Of String)
#End Region
    Private Sub GetMemo(ByVal basicXML As XElement, ByVal detailsXML As XElement, ByVal GRow As DataRow)

        ' Without a details record the row is left unchanged and only the scratch fields are
        ' cleared.
        If IsNothing(detailsXML) = False Then
            ' cb is True when the lowercased first Type is in disTypes; otherwise it says whether
            ' the first Status is in disStats. basicXML must contain a Type element.
            GRow("cb") = If(disTypes.Contains(
                    (From w As XElement In basicXML.Descendants
                     Where w.Name.LocalName = "Type"
                     Select w.Value).FirstOrDefault.ToLower) = False, disStats.Contains((From w As XElement In basicXML.Descendants
                                                                                          Where w.Name.LocalName = "Status"
                                                                                          Select w.Value).FirstOrDefault), True)

            retString = (From w As XElement In detailsXML.Descendants Where w.Name.LocalName = "TransactionSubject" Select w.Value).ToList
            othVar = (From w As XElement In detailsXML.Descendants Where w.Name.LocalName = "Subject" Select w.Value).ToList

            ' Reference is written only when some subject exists. TransactionSubject values win
            ' over Subject values, e.g. subjects "A" and "B" give "A, B".
            If retString.Count > 0 OrElse othVar.Count > 0 Then
                GRow("Reference") = If(retString.Count = 0, If(othVar.Count = 0, Nothing, String.Join(", ", othVar.ToArray)), String.Join(", ", retString.ToArray))
            End If

            ' Requires a TransactionType element and matches it case-insensitively. This runs
            ' after Reference is set because the later branches overwrite othVar.
            Select Case (From w As XElement In detailsXML.Descendants Where w.Name.LocalName = "TransactionType" Select w.Value).FirstOrDefault.ToUpper
                Case "MERCHTPMT"
                    If CDec((From w As XElement In basicXML.Descendants Where w.Name.LocalName = "GrossAmount" Select w.Value).FirstOrDefault) < 0 Then
                        testVar = (From w As XElement In basicXML.Descendants Where w.Name.LocalName = "PayerDisplayName" Select w.Value).ToList
                        valueVar = (From w As XElement In detailsXML.Descendants Where w.Name.LocalName = "PaymentItem" Select MonthDay(w.Value)).ToList

                        ' Joins the PaymentItem texts with ", " and adds the prefix "PayPal Access
                        ' Card - " when the first display name is exactly that text. With no
                        ' items, the Memo is just the prefix or an empty string.
                        GRow("Memo") = If(testVar.FirstOrDefault = "PayPal Access Card", "PayPal Access Card - ", String.Empty) & String.Join(", ", valueVar.ToArray)

                    Else
                        testVar = (From w As XElement In detailsXML.Descendants Where w.Name.LocalName = "PaymentInfo" Select MonthDay(w.Value)).ToList
                        valueVar = (From w As XElement In detailsXML.Descendants Where w.Name.LocalName = "PaymentItemInfo" Select MonthDay(w.Value)).ToList

                        ' PaymentInfo texts take precedence over PaymentItemInfo texts; with
                        ' neither present, Memo becomes Nothing.
                        GRow("Memo") = If(testVar.Count = 0, If(valueVar.Count = 0, Nothing, String.Join(", ", valueVar.ToArray)), String.Join(", ", testVar.ToArray))
                    End If
                Case "SENDMONEY"
                    testVar = (From w As XElement In basicXML.Descendants Where w.Name.LocalName = "PayerDisplayName" Select w.Value).ToList
                    valueVar = (From w As XElement In basicXML.Descendants Where w.Name.LocalName = "PayerDisplayName" Select w.Value).ToList
                    othVar = (From w As XElement In basicXML.Descendants Where w.Name.LocalName = "Payer" Select w.Value).ToList

                    ' For example, Amount 25 with display name "Shop" gives "Payment from: Shop",
                    ' and Amount -25 gives "Payment to: Shop". Without a PayerDisplayName the
                    ' first Payer is used, and one of them must exist.
                    GRow("Memo") = If(testVar.FirstOrDefault = "Refund", "Refund ", "Payment ") & If(CDec(GRow("Amount")) > 0, "from: ", "to: ") &
                        If(valueVar.Count = 0, othVar.First, valueVar.First)
                ' Every other type builds the Memo exactly as SENDMONEY does.
                Case Else
                    testVar = (From w As XElement In basicXML.Descendants Where w.Name.LocalName = "PayerDisplayName" Select w.Value).ToList
                    valueVar = (From w As XElement In basicXML.Descendants Where w.Name.LocalName = "PayerDisplayName" Select w.Value).ToList
                    othVar = (From w As XElement In basicXML.Descendants Where w.Name.LocalName = "Payer" Select w.Value).ToList

                    GRow("Memo") = If(testVar.FirstOrDefault = "Refund", "Refund ", "Payment ") & If(CDec(GRow("Amount")) > 0, "from: ", "to: ") &
                        If(valueVar.Count = 0, othVar.First, valueVar.First)
            End Select
        End If
        ' Runs after every call, including calls without details. Assigning Nothing to the Decimal
        ' exRate sets it to 0.
        retString = Nothing : testVar = Nothing : valueVar = Nothing : othVar = Nothing : exRate = Nothing
    End Sub
    ''' <summary>
    ''' Shows each ISO time stamp in the text as month and day, e.g. "2024-03-01T09:15:00Z" as "Mar 01".
    ''' </summary>
    Private Function MonthDay(value As String) As String
        ' Date.Parse converts a stamp ending in Z to local time, so the day can shift:
        ' "2024-03-01T00:30:00Z" shows as "Feb 29" at UTC-5. Month names follow the current
        ' culture, and text without a stamp comes back unchanged.
        Return System.Text.RegularExpressions.Regex.Replace(value, "\d{4}-\d{2}-\d{2}T[\d:.]+Z?", Function(m) Date.Parse(m.Value).ToString("MMM dd"))
    End Function
    Public Function GetBalancePayload() As String
        Dim doc As New XDocument(New XDeclaration("1.0", "UTF-8", vbNullString))

        With doc
            ' The xmlns attributes bind SOAP-ENV, ns1 and ns2 so the envelope uses those prefixes
            ' rather than generated ones. ReturnAllCurrencies 1 asks for balances in every
            ' currency.
            .Add(
                        New XElement(XName.Get("Envelope", "http://schemas.xmlsoap.org/soap/envelope/"),
                            New XAttribute(XName.Get("SOAP-ENV", "http://www.w3.org/2000/xmlns/"), "http://schemas.xmlsoap.org/soap/envelope/"),
                            New XAttribute(XName.Get("ns1", "http://www.w3.org/2000/xmlns/"), "urn:ebay:apis:eBLBaseComponents"),
                            New XAttribute(XName.Get("ns2", "http://www.w3.org/2000/xmlns/"), "urn:ebay:api:PayPalAPI"),
                                New XElement(XName.Get("Header", "http://schemas.xmlsoap.org/soap/envelope/"),
                                    New XElement(XName.Get("RequesterCredentials", "urn:ebay:api:PayPalAPI"),
                                        New XElement(XName.Get("Credentials", "urn:ebay:apis:eBLBaseComponents"),
                                                New XElement(XName.Get("Username", "urn:ebay:apis:eBLBaseComponents"), UserID),
                                                New XElement(XName.Get("Password", "urn:ebay:apis:eBLBaseComponents"), UserWord),
                                                New XElement(XName.Get("Signature", "urn:ebay:apis:eBLBaseComponents"), UserSig)))),
                                New XElement(XName.Get("Body", "http://schemas.xmlsoap.org/soap/envelope/"),
                                    New XElement(XName.Get("GetBalanceReq", "urn:ebay:api:PayPalAPI"),
                                        New XElement(XName.Get("GetBalanceRequest", "urn:ebay:api:PayPalAPI"),
                                        New XElement(XName.Get("Version", "urn:ebay:apis:eBLBaseComponents"), "65.1"),
                                        New XElement(XName.Get("ReturnAllCurrencies", "urn:ebay:api:PayPalAPI"), "1")))))
                        )

        End With
        ' XDocument.ToString omits the declaration, so the UTF-8 declaration built above is not in
        ' the returned text.
        Return doc.ToString
    End Function

End Class
