' Builds a payee row in the shared payeeTable from two PayPal transaction XML documents, one basic
' and one detailed. GetInvoicePayee takes the display name and email from the basic document and
' the address from the detailed document's PayerInfo element. It skips names already listed,
' reshapes the state, city and street values, and appends one row.
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports System.Deployment.Application
Imports System.Globalization

Partial Public Class PayPalDirect
    Inherits Form

    ''' <summary>
    ''' Must exist with its columns before GetInvoicePayee runs, which reads its NAME values and
    ''' appends to it.
    ''' </summary>
    Public payeeTable As DataTable

    Private Function GetInvoicePayee(ByVal detailXML As XElement, ByVal basicXML As XElement) As Boolean

        Try

            ' Elements are matched by local name only, so XML namespaces do not affect the lookup.
            Dim PayerDisplayName = (From w In basicXML.Descendants() Where w.Name.LocalName = "PayerDisplayName" AndAlso Not String.IsNullOrEmpty(w.Value) Select w.Value).FirstOrDefault()

            Dim PayerName = (From q In detailXML.Descendants() Where q.Name.LocalName = "PayerInfo" Select q).FirstOrDefault()

            If Not IsNothing(PayerDisplayName) AndAlso Not IsNothing(PayerName) Then

                ' Compares the display name with every non-null NAME value using exact,
                ' case-sensitive equality.
                If Not (From x In payeeTable.Rows
                        Where Not IsDBNull(CType(x, DataRow)("NAME"))
                        Select CType(CType(x, DataRow)("NAME"), String)).ToList.Contains(PayerDisplayName) Then


                    ' DefaultIfEmpty yields an empty string rather than Nothing when no Payer
                    ' element exists, so the fallback below covers both cases.
                    Dim PayerEmail = (From w In basicXML.Descendants() Where w.Name.LocalName = "Payer" Select w.Value).DefaultIfEmpty(String.Empty).FirstOrDefault

                    If IsNothing(PayerEmail) OrElse String.IsNullOrEmpty(PayerEmail) Then
                        Dim emailNode = (From q In detailXML.Descendants() Where q.Name.LocalName = "ReceiverInfo" Select q).FirstOrDefault.Descendants

                        PayerEmail = (From q In emailNode Where q.Name.LocalName = "Receiver" Select q.Value).FirstOrDefault
                    End If

                    ' A row is added only if PayerInfo contains a Name element, even an empty one.
                    If (From q In PayerName.Descendants() Where q.Name.LocalName = "Name" Select q.Value).Count > 0 Then
                        Try
                            Dim _SEP = ", "
                            ' For example, Street1 "1 Main St" and Street2 "Apt 4" give "1 Main
                            ' St, Apt 4".
                            Dim _Street = String.Join(_SEP, (From q In PayerName.Descendants() Where q.Name.LocalName.StartsWith("Street") AndAlso Not String.IsNullOrEmpty(q.Value) Select q.Value).ToArray)
                            Dim _City = (From q In PayerName.Descendants() Where q.Name.LocalName = "CityName" Select q.Value).DefaultIfEmpty("N/A").FirstOrDefault
                            Dim _State = (From q In PayerName.Descendants() Where q.Name.LocalName = "StateOrProvince" Select q.Value).DefaultIfEmpty("N/A").FirstOrDefault
                            Dim _Country = (From q In PayerName.Descendants() Where (q.Name.LocalName = "Country" OrElse q.Name.LocalName = "PayerCountry") AndAlso Not String.IsNullOrEmpty(q.Value) Select q.Value).FirstOrDefault
                            Dim _PostalCode = (From q In PayerName.Descendants() Where q.Name.LocalName = "PostalCode" Select q.Value).DefaultIfEmpty("N/A").FirstOrDefault

                            Dim itm = payeeTable.NewRow
                            ' When _Country is missing or not a known region code, iso stays
                            ' Nothing and the row takes the COUNTRY column's default.
                            Dim iso As String = Nothing
                            Try
                                iso = New System.Globalization.RegionInfo(_Country).ThreeLetterISORegionName
                            Catch ex As ArgumentException
                            End Try

                            ' A state longer than five characters counts as a full name. City
                            ' "Springfield" with State "Illinois" becomes "Springfield, Illinois",
                            ' and State takes the country value, while "N/A" stays.
                            _City = _City & If(_State.Length > 5, ", " & _State, Nothing)
                            _State = If(_State.Length > 5, _Country, _State)

                            ' Reached only when CityName exists but is blank. "1 Main St, Apt 4"
                            ' gives City " Apt 4" and Street "1 Main St,".
                            If _City.Trim.Length = 0 AndAlso _Street.Contains(",") Then
                                _City = _Street.Split(",").Last
                                _Street = _Street.Substring(0, _Street.Length - _City.Length)
                            End If

                            ' Values are assigned by position, so this order must match the
                            ' table's columns.
                            itm.ItemArray = {
                                Nothing,
                                PayerDisplayName,
                                If(String.IsNullOrEmpty(_Street.Trim), "N/A", _Street),
                                If(String.IsNullOrEmpty(_City.Trim), "N/A", _City),
                                If(String.IsNullOrEmpty(_State), _Country, _State),
                                If(String.IsNullOrEmpty(_PostalCode), "N/A", _PostalCode),
                                iso,
                                PayerEmail}

                            ' If Add throws, the inner handler swallows the error.
                            payeeTable.Rows.Add(itm)

                        Catch ex As Exception

                        End Try

                    End If

                End If

            End If
        Catch ex As Exception
            ' Reached only for errors raised before the row is built.
            Return False
        End Try

        ' True also when the payer was already listed or its row was skipped.
        Return True

    End Function


End Class
