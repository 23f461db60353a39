' Builds a dictionary with "memo", "payee" and "reference" entries from two PayPal XML responses:
' bXML supplies GrossAmount and PayerDisplayName, and dXML supplies payer, item, invoice and
' transaction details. The dictionary is kept in a class field, so a call whose dXML is Nothing
' returns the one built by the last full call. When the payer display name is "PayPal Access
' Card", the code also adds a row to payeeTable from the item name and country elements. Most
' lookups sit in Try blocks with empty Catch handlers, so many lookup failures leave an entry
' empty or missing instead of raising an error.
#Region "Imports statements"

Imports System.Security.Cryptography
Imports System.Data.SqlTypes
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Reflection.Emit

#End Region

Partial Public Class PayPalDirect
    Inherits Form
#Region "Private"
    ''' <summary>
    ''' Holds the result of the last call that had a dXML. It stays Nothing until such a call is
    ''' made.
    ''' </summary>
    Private genericMemPayRefDict As Dictionary(Of String, String)


    Private Function GenericMemPayRef(bXML As XElement, dXML As XElement, Optional mem As Boolean = False) _
    As Dictionary(Of String, String)
        ' With no dXML nothing is rebuilt. The cached dictionary is returned as it is, and that
        ' may be Nothing.
        If IsNothing(dXML) Then
            Return genericMemPayRefDict
        Else
            ' A new dictionary is made on each full call. Callers that kept the earlier one still
            ' see its old values.
            genericMemPayRefDict = New Dictionary(Of String, String)
            Dim paymentPageType As String = Nothing
            Dim itemSet As New List(Of String)
            ' The numeric string is compared against zero. For example, "12.50" passes. Only a
            ' positive gross amount adds the first memo and payee.
            If bXML.Descendants.Where(Function(w) w.Name.LocalName = "GrossAmount").Select(Function(w) w.Value).FirstOrDefault > 0 Then
                Try
                    ' First name, last name and memo are joined. For example, " Ann ", "Lee" and
                    ' "rent" become "Ann Lee rent". The memo value itself is not trimmed here.
                    itemSet.Add(dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PayerName" AndAlso w.Name.LocalName = "FirstName" AndAlso
                    Not String.IsNullOrEmpty(w.Value.Trim)).Select(Function(w) w.Value.Trim).FirstOrDefault)
                    itemSet.Add(dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PayerName" AndAlso w.Name.LocalName = "LastName" AndAlso
                    Not String.IsNullOrEmpty(w.Value.Trim)).Select(Function(w) w.Value.Trim).FirstOrDefault)
                    itemSet.Add(dXML.Descendants.Where(Function(w) w.Name.LocalName = "Memo" AndAlso
                                 Not String.IsNullOrEmpty(w.Value.Trim)).Select(Function(w) w.Value).FirstOrDefault)
                Catch ex As Exception

                Finally
                    ' This runs in Finally, so the "memo" key is added even if a lookup throws.
                    ' Missing parts are dropped, and if every part is missing the memo is an empty
                    ' string.
                    genericMemPayRefDict.Add("memo", String.Join(" ", (From x In itemSet Where Not IsNothing(x)).ToArray).Trim)
                    itemSet.Clear()
                End Try

                Try
                    ' The payee here is the first PaymentItem Name followed by its Number, with
                    ' either one skipped when absent.
                    itemSet.Add(dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PaymentItem" AndAlso
                        w.Name.LocalName = "Name" AndAlso Not String.IsNullOrEmpty(w.Value)).Select(Function(w) w.Value).FirstOrDefault)
                    itemSet.Add(dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PaymentItem" AndAlso
                        w.Name.LocalName = "Number" AndAlso Not String.IsNullOrEmpty(w.Value)).Select(Function(w) w.Value).FirstOrDefault)
                Catch ex As Exception

                Finally
                    genericMemPayRefDict.Add("payee", String.Join(" ", (From x In itemSet Where Not IsNothing(x)).ToArray).Trim)
                    itemSet.Clear()
                End Try

            End If
            ' The payer display name from bXML decides which branch below sets memo and payee.
            paymentPageType = bXML.Descendants.Where(Function(w) w.Name.LocalName = "PayerDisplayName" AndAlso
                        Not String.IsNullOrEmpty(w.Value)).Select(Function(w) w.Value).FirstOrDefault
            If paymentPageType = "PayPal Access Card" Then
                Dim payeeRow As DataRow = payeeTable.NewRow
                Dim paymentDescription As String = dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PaymentItem" AndAlso
                                                                          w.Name.LocalName = "Name" AndAlso
                                                                          Not String.IsNullOrEmpty(w.Value)).Select(Function(w) w.Value).FirstOrDefault
                ' Runs of whitespace collapse to one space. For example, "Cafe   Main  St" gives
                ' "PayPal Access Card (Cafe Main St)".
                genericMemPayRefDict("memo") = $"{paymentPageType} ({Regex.Replace(paymentDescription, "\s+", " ").Trim})"
                ' The item name must be at least 22 characters long; otherwise Substring throws
                ' outside any Try block.
                genericMemPayRefDict("payee") = paymentDescription.Substring(0, 22).Trim
                Try
                    ' The receiver value is read from inside the first ReceiverInfo element. If
                    ' there is no ReceiverInfo, the call throws and no row is added.
                    Dim countryCode As String = dXML.Descendants.Where(Function(q) q.Name.LocalName = "ReceiverInfo").Select(Function(q) q).FirstOrDefault.Descendants.Where(Function(q) q.Name.LocalName = "Receiver").Select(Function(q) q.Value).FirstOrDefault
                    ' PayerCountry is tried first, and Country is used only when PayerCountry is
                    ' empty or missing.
                    Dim paymentLocationCode As String = dXML.Descendants.Descendants.Where(Function(q) q.Name.LocalName = "PayerCountry").Select(Function(q) CStr(q).Trim).FirstOrDefault
                    If String.IsNullOrEmpty(paymentLocationCode) Then
                        paymentLocationCode = dXML.Descendants.Descendants.Where(Function(q) q.Name.LocalName = "Country").Select(Function(q) CStr(q).Trim).FirstOrDefault
                    End If
                    ' RegionInfo expects a region code such as "US", whose
                    ' ThreeLetterISORegionName is "USA". With an empty or unknown code the row
                    ' takes the COUNTRY column's default.
                    Dim paymentCountry As String = Nothing
                    Try
                        paymentCountry = New RegionInfo(paymentLocationCode).ThreeLetterISORegionName
                    Catch ex As ArgumentException
                    End Try
                    ' Column order is: left-empty first column, first 22 characters, "N/A", the
                    ' text after index 22, location code, "N/A", three-letter country, receiver.
                    ' The character at index 22 is dropped.
                    payeeRow.ItemArray = {Nothing, paymentDescription.Substring(0, 22).Trim, "N/A", paymentDescription.Substring(23), paymentLocationCode, "N/A", paymentCountry, countryCode}
                    ' If anything in this block throws, no row is added, but the memo and payee
                    ' set above remain.
                    payeeTable.Rows.Add(payeeRow)
                Catch ex As Exception

                End Try

            Else
                Try
                    ' Trimmed item name followed by the memo. These replace any memo built in the
                    ' gross-amount block.
                    itemSet.Add(dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PaymentItem" _
                                                       AndAlso w.Name.LocalName = "Name" _
                                                       AndAlso Not String.IsNullOrEmpty(w.Value.Trim)).Select(Function(w) w.Value.Trim).FirstOrDefault)

                    itemSet.Add(dXML.Descendants.Where(Function(w) w.Name.LocalName = "Memo" _
                     AndAlso Not String.IsNullOrEmpty(w.Value.Trim)).Select(Function(w) w.Value).FirstOrDefault)

                Catch ex As Exception

                Finally
                    ' Set, not added: a gross above zero has already put a memo and payee, which these replace.
                    genericMemPayRefDict("memo") = String.Join(" ", (From x In itemSet Where Not IsNothing(x)).ToArray).Trim
                    itemSet.Clear()
                End Try
                Try
                    ' The payee becomes the payer display name alone, and a blank name leaves the
                    ' payee empty.
                    itemSet.Add(bXML.Descendants.Where(Function(w) w.Name.LocalName = "PayerDisplayName" AndAlso
                        Not String.IsNullOrEmpty(w.Value)).Select(Function(w) w.Value).FirstOrDefault)
                Catch ex As Exception

                Finally
                    genericMemPayRefDict("payee") = String.Join(" ", (From x In itemSet Where Not IsNothing(x) AndAlso Not String.IsNullOrEmpty(x.Trim)).ToArray).Trim
                    itemSet.Clear()
                End Try

            End If

            ' InvoiceID and Custom are joined. For example, "INV-7" and "" give "INV-7", because
            ' blank parts are filtered out.
            Try
                itemSet.Add(dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PaymentItemInfo" AndAlso
                    w.Name.LocalName = "InvoiceID").Select(Function(w) w.Value).FirstOrDefault)
                itemSet.Add(dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PaymentItemInfo" AndAlso
                    w.Name.LocalName = "Custom").Select(Function(w) w.Value).FirstOrDefault)
            Catch ex As Exception

            Finally
                Try
                    ' The "reference" key is added after these lookups, even if one of them
                    ' throws, and its value can be empty when neither element has text.
                    genericMemPayRefDict.Add("reference",
                    String.Join(" ", (From x In itemSet Where Not IsNothing(x) AndAlso Not String.IsNullOrEmpty(x.Trim)).ToArray).Trim)
                Catch ex1 As Exception

                Finally
                    itemSet.Clear()
                End Try
            End Try

            Try
                Dim transactionID As String = dXML.Descendants.Where(Function(w) w.Parent.Name.LocalName = "PaymentInfo" AndAlso
                    w.Name.LocalName = "ParentTransactionID").Select(Function(w) w.Value).FirstOrDefault
                ' ParentTransactionID becomes the reference only when no reference, or an empty
                ' one, was added above.
                If Not IsNothing(transactionID) OrElse Not String.IsNullOrEmpty(transactionID) Then
                    If Not genericMemPayRefDict.ContainsKey("reference") OrElse String.IsNullOrEmpty(genericMemPayRefDict("reference")) Then
                        genericMemPayRefDict("reference") = transactionID
                    End If
                End If
            Catch ex As Exception
            End Try


            ' The same instance is stored in the field, so a later call with no dXML returns it.
            Return genericMemPayRefDict
        End If
    End Function


#End Region

End Class
