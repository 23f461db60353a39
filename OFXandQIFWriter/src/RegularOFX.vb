' Builds the signon and statement-response elements of an OFX document from transaction rows and
' an accounts table, and adds them to a root element the caller supplies. GetRoot is the entry
' point: it adds the SIGNONMSGSRSV1 block first, then the bank and credit-card message sets that
' MSGSRSV1 assembles, one statement per distinct account. Each transaction becomes an STMTTRN
' through TransactionTag, which takes payee details from the settings payee table and, for
' foreign-currency rows, a CURRENCY element from CurrencyTag. The public fields must be set before
' GetRoot is called, and failures are reported as text through the ByRef errorMsg instead of being
' thrown.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Class RegularOFX
    Public TranRows As DataRow()
    Public AccountsTable As DataTable
    ''' <summary>
    ''' Payee names are read and trimmed once, when the object is created. TransactionTag checks
    ''' this list to decide whether a payee has address details on file.
    ''' </summary>
    Private ReadOnly PayeeTable As IEnumerable(Of String) = (From x In SerializedSettings.PayeeTable.Rows
                                                             Select CStr(CType(x, DataRow)("NAME")).Trim())
    ''' <summary>
    ''' The same STATUS element is embedded in the signon and in every statement response. Once it
    ''' has a parent, LINQ to XML adds a copy each time it is embedded again.
    ''' </summary>
    Private ReadOnly status As XElement = <STATUS>
                                                  <CODE>0</CODE>
                                                  <SEVERITY>INFO</SEVERITY>
                                              </STATUS>
    Public startDate As Date
    Public endDate As Date
    Public currency As String
    Public ledgerBal As Decimal
    Public ledgerDate As Date
    ''' <summary>
    ''' The version of OFX to write
    ''' </summary>
    Public ofxver As String
    ''' <summary>
    ''' Each pattern matches at most the first N characters, so Match(...).Value truncates: a
    ''' 40-character payee keeps only its first 32. Because "." does not match a newline, the match
    ''' also stops at the first line break.
    ''' </summary>
    Private ReadOnly limit_32 As New Regex(".{0,32}")
    Private ReadOnly limit_22 As New Regex(".{0,22}")
    Private ReadOnly cheque_12 As New Regex(".{0,12}")
    Private ReadOnly state_5 As New Regex(".{0,5}")
    Private ReadOnly postcode_11 As New Regex(".{0,11}")
    Private ReadOnly country_3 As New Regex(".{0,3}")
    ''' <summary>
    ''' CurrencyTag fills this from AccountsTable on first use and reuses it for every later row.
    ''' </summary>
    Private rates As List(Of CURrateBorse)

    ''' <summary>
    ''' Stamps the server time with the local clock at the moment of the call. On failure it returns
    ''' Nothing, and GetRoot stops before any statements are built.
    ''' </summary>
    Private Function SIGNONMSGSRSV1(ByRef errorMsg As String) As XElement
        Try
            Dim signonElement As XElement = <SIGNONMSGSRSV1>
                                                    <SONRS>
                                                        <%= status %>
                                                        <DTSERVER><%= FormatDates(Date.Now) %></DTSERVER>
                                                        <LANGUAGE>ENG</LANGUAGE>
                                                    </SONRS>
                                                </SIGNONMSGSRSV1>
            Return signonElement
        Catch ex As Exception
            errorMsg = String.Format("{0}{1}{2}", ex.Message, vbCrLf, ex.StackTrace.Replace("C:\Users\gallelia\source\repos\OFX and QIF Writer\OFX and QIF Writer", String.Empty))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' "z" writes the hour offset from UTC and the brackets are literal, so a local time at UTC+1
    ''' ends in "[+1]". If formatting throws FormatException, the value is converted to UTC and
    ''' written with no offset.
    ''' </summary>
    Private Shared Function FormatDates(value As Date) As String
        Try
            Return value.ToString("yyyyMMddHHmmss[z]")
        Catch ex As FormatException
            Return value.ToUniversalTime().ToString("yyyyMMddHHmmss")
        End Try
    End Function

    ''' <summary>
    ''' Builds one statement per account and returns the bank and credit-card message sets that hold
    ''' at least one statement. An exception on any account returns Nothing, which discards the
    ''' statements already built.
    ''' </summary>
    Private Function MSGSRSV1(ByRef errorMsg As String, OFXver As String) As List(Of XElement)
        Dim MSGSRSV1List As New List(Of XElement)
        Dim bankacctfrom As XElement = Nothing
        Dim ledgerbalTag As XElement = Nothing
        Dim balList As XElement = Nothing
        ' Accounts come from the transactions themselves, trimmed and deduplicated. Rows with a
        ' null Account are never written.
        Dim accounts = (From x In TranRows
                        Where Not IsDBNull(x("Account"))
                        Select CStr(x("Account")).Trim()).Distinct().ToList()
        ' Currencies of account rows flagged "cb". BAL entries are left out for these currencies.
        Dim curs = (From x In AccountsTable.Rows
                    Where CBool(CType(x, DataRow)("cb"))
                    Select CType(x, DataRow)("Currency").ToString().Trim()).Distinct().ToArray()
        Dim ccmsgsrsv1 As New XElement("CREDITCARDMSGSRSV1")
        Dim bankmsgsrsv1 As New XElement("BANKMSGSRSV1")
        ' These counts decide which message sets reach the returned list, so an empty set is never
        ' emitted.
        Dim counts As New Dictionary(Of String, Integer) From {{"CC", 0}, {"BK", 0}}
        For Each _Account In accounts
            Try
                ' All account rows with this name. Several rows with the same name, for example
                ' one per currency, feed the BALLIST below.
                Dim result = (From x In AccountsTable.Rows
                              Where CType(x, DataRow)("Name").ToString().Trim().Equals(_Account)
                              Select CType(x, DataRow)).ToArray()
                Dim newacc As DataRow
                Try
                    ' A fallback row is built every time but used only when no account row
                    ' matches. Its AcType makes the account CHECKING.
                    newacc = AccountsTable.NewRow()
                    newacc.ItemArray = {"1234567890", "1234567890", "Current / Checking", "USD"}
                    If result.Length = 0 Then
                        result = {newacc}
                    End If
                Catch ex As Exception
                End Try
                Dim _bankacctto = (From x In result
                                   Select CStr(x("AcType")).Trim()).FirstOrDefault()
                ' "Current / Checking" and "Current Account" map to CHECKING, "Credit Card"
                ' maps to CREDITCARD, and any other type maps to SAVINGS. If no account row
                ' has this name, the default row above stands in, a Current / Checking account.
                Dim _actype = If(_bankacctto.Equals("Current / Checking") OrElse _bankacctto.Equals("Current Account"), "CHECKING",
                           If(_bankacctto = "Credit Card",
                              "CREDITCARD", "SAVINGS"))
                ' A credit card gets CCACCTFROM holding only ACCTID. Nothing passed to the
                ' XElement constructor adds no content, so BANKID and ACCTTYPE disappear. The
                ' account id is truncated to 22 characters.
                bankacctfrom = New XElement(If(_actype = "CREDITCARD", "CCACCTFROM", "BANKACCTFROM"),
                    If(_actype = "CREDITCARD", Nothing,
                                    <BANKID>12-34-56</BANKID>),
                                    <ACCTID><%= limit_22.Match(_Account).Value %></ACCTID>,
                                    If(_actype = "CREDITCARD", Nothing,
                                    <ACCTTYPE><%= _actype %></ACCTTYPE>))
                Dim bankTranList As New XElement("BANKTRANLIST",
                                        <DTSTART><%= FormatDates(startDate) %></DTSTART>,
                                        <DTEND><%= FormatDates(endDate) %></DTEND>)
                For Each row In (From x In TranRows
                                 Where Not IsDBNull(x("Account")) AndAlso CStr(x("Account")).Trim() = _Account
                                 Select x).ToArray()
                    If CStr(row("Account")).Trim() = _Account Then
                        bankTranList.Add(TransactionTag(row))
                    End If
                Next
                ledgerbalTag = New XElement("LEDGERBAL")
                balList = Nothing
                ' The balance defaults to the ledgerBal field and is overridden below only when
                ' that field is zero.
                Dim acctBal As Decimal = Me.ledgerBal
                ' BALLIST is written only when the account has more than one row and the version
                ' is not 1.02. For example, USD and EUR rows with neither currency flagged give
                ' two BAL entries, each with its balance and rate.
                If result.Count > 1 AndAlso Not OFXver.Equals("1.02") Then
                    balList = New XElement("BALLIST")
                    For Each row In result
                        If IsNothing(curs) OrElse Not curs.Contains(CStr(row("Currency")).Trim()) Then
                            balList.Add(New XElement("BAL",
                                                       <NAME><%= "Cash Balance " & CStr(row("Currency")).Trim() %></NAME>,
                                                       <DESC><%= "Cash Balance " & CStr(row("Currency")).Trim() %></DESC>,
                                                       <BALTYPE>DOLLAR</BALTYPE>,
                                                       <VALUE><%= FormatNumber(CDec(row("Balance")), 2, TriState.False, TriState.False, TriState.False) %></VALUE>,
                                                       <DTASOF><%= FormatDates(ledgerDate) %></DTASOF>,
                                                       <CURRENCY>
                                                               <CURRATE><%= FormatNumber(CDec(row("Rate")), 5, TriState.False, TriState.False, TriState.False) %></CURRATE>
                                                               <CURSYM><%= CStr(row("Currency")).Trim() %></CURSYM>
                                                           </CURRENCY>))
                        End If
                    Next
                End If
                Try
                    ' With a zero ledgerBal and more than one account row, the balance is the sum
                    ' of Total over the rows with this name. Totals of 100 and 50 give 150.
                    If AccountsTable.Rows.Count > 1 AndAlso Me.ledgerBal.Equals(0D) Then
                        acctBal = (From x In AccountsTable.Rows
                                        Where CType(x, DataRow)("Name").ToString().Trim().Equals(_Account)
                                        Select CDec(CType(x, DataRow)("Total"))).Sum()
                    End If

                Catch ex As ArgumentNullException
                    errorMsg = String.Format("{0}{1}{2}{3}{4}", errorMsg, vbCrLf, ex.Message, vbCrLf, ex.StackTrace.Replace("C:\Users\gallelia\source\repos\OFX and QIF Writer\OFX and QIF Writer", String.Empty)).Trim()
                Catch ex As OverflowException
                    errorMsg = String.Format("{0}{1}{2}{3}{4}", errorMsg, vbCrLf, ex.Message, vbCrLf, ex.StackTrace.Replace("C:\Users\gallelia\source\repos\OFX and QIF Writer\OFX and QIF Writer", String.Empty)).Trim()
                End Try

                ' The TriState.False arguments drop the leading zero, parentheses and digit
                ' grouping: 0.5 becomes ".50" and -1234.5 becomes "-1234.50".
                ledgerbalTag.Add(New XElement("BALAMT", FormatNumber(acctBal, 2, TriState.False, TriState.False, TriState.False)),
                                    <DTASOF><%= FormatDates(ledgerDate) %></DTASOF>)
                ' Each statement goes into exactly one message set: credit cards into
                ' CREDITCARDMSGSRSV1, every other type into BANKMSGSRSV1.
                If Not _actype = "CREDITCARD" Then
                    bankmsgsrsv1.Add(<STMTTRNRS>
                                             <TRNUID>0</TRNUID>
                                             <%= status %>
                                             <STMTRS>
                                                 <CURDEF><%= currency.Trim() %></CURDEF>
                                                 <%= bankacctfrom %>
                                                 <%= bankTranList %>
                                                 <%= ledgerbalTag %>
                                                 <%= If(IsNothing(balList), Nothing, balList) %>
                                             </STMTRS>
                                         </STMTTRNRS>)
                End If
                If _actype = "CREDITCARD" Then
                    ccmsgsrsv1.Add(<CCSTMTTRNRS>
                                           <TRNUID>0</TRNUID>
                                           <%= status %>
                                           <CCSTMTRS>
                                               <CURDEF><%= currency.Trim() %></CURDEF>
                                               <%= bankacctfrom %>
                                               <%= bankTranList %>
                                               <%= ledgerbalTag %>
                                               <%= If(IsNothing(balList), Nothing, balList) %>
                                           </CCSTMTRS>
                                       </CCSTMTTRNRS>)

                End If
                If _actype = "CREDITCARD" Then
                    counts("CC") += 1
                Else
                    counts("BK") += 1
                End If
            Catch ex As Exception
                errorMsg = String.Format("{0}{1}{2}{3}{4}", errorMsg, vbCrLf, ex.Message, vbCrLf, ex.StackTrace.Replace("C:\Users\gallelia\source\repos\OFX and QIF Writer\OFX and QIF Writer", String.Empty)).Trim()
                ' Returning Nothing makes GetRoot report failure. errorMsg keeps any earlier
                ' messages with this one appended.
                Return Nothing
            End Try
        Next
        ' Bank statements always precede credit-card statements in the output, whatever the order
        ' of the accounts.
        If counts("BK") > 0 Then MSGSRSV1List.Add(bankmsgsrsv1)
        If counts("CC") > 0 Then MSGSRSV1List.Add(ccmsgsrsv1)
        Return MSGSRSV1List
    End Function

    ''' <summary>
    ''' Optional children are left out by embedding Nothing, so an absent value produces no empty
    ''' tag.
    ''' </summary>
    Private Function TransactionTag(row As DataRow) As XElement
        Dim PAYEE As XElement = Nothing
        ' The payee is compared untrimmed against trimmed names, so a payee with trailing spaces
        ' gets only a NAME element.
        If Not IsDBNull(row("Payee")) AndAlso Not String.IsNullOrEmpty(CStr(row("Payee"))) AndAlso PayeeTable.Contains(CStr(row("Payee"))) Then
            Dim NAME = (From x In SerializedSettings.PayeeTable.Rows
                        Where CStr(CType(x, DataRow)("NAME")) = CStr(row("Payee"))
                        Select CType(x, DataRow)).FirstOrDefault()
            If Not IsNothing(NAME) Then
                ' Blank or null address fields become "N/A", and each is truncated to its limit
                ' (state 5, postcode 11, country 3 characters). The phone number is not truncated.
                PAYEE = <PAYEE>
                                <NAME><%= limit_32.Match(CStr(row("Payee"))).Value %></NAME>
                                <ADDR1><%= If(IsDBNull(NAME("ADDR1")) OrElse String.IsNullOrEmpty(CStr(NAME("ADDR1")).Trim()), "N/A", limit_32.Match(CStr(NAME("ADDR1"))).Value) %></ADDR1>
                                <CITY><%= If(IsDBNull(NAME("CITY")) OrElse String.IsNullOrEmpty(CStr(NAME("CITY")).Trim()), "N/A", limit_32.Match(CStr(NAME("CITY"))).Value) %></CITY>
                                <STATE><%= If(IsDBNull(NAME("STATE")) OrElse String.IsNullOrEmpty(CStr(NAME("STATE")).Trim()), "N/A", state_5.Match(CStr(NAME("STATE"))).Value) %></STATE>
                                <POSTALCODE><%= If(IsDBNull(NAME("POSTALCODE")) OrElse String.IsNullOrEmpty(CStr(NAME("POSTALCODE")).Trim()), "N/A", postcode_11.Match(CStr(NAME("POSTALCODE"))).Value) %></POSTALCODE>
                                <COUNTRY><%= If(IsDBNull(NAME("COUNTRY")) OrElse String.IsNullOrEmpty(CStr(NAME("COUNTRY")).Trim()), "N/A", country_3.Match(CStr(NAME("COUNTRY"))).Value) %></COUNTRY>
                                <PHONE><%= If(IsDBNull(NAME("PHONE")) OrElse String.IsNullOrEmpty(CStr(NAME("PHONE")).Trim()), "N/A", CStr(NAME("PHONE"))) %></PHONE>
                            </PAYEE>
            End If
        End If
        Return <STMTTRN>
                       <TRNTYPE><%= row("TRNTYPE") %></TRNTYPE>
                       <DTPOSTED><%= FormatDates(CDate(row("Date"))) %></DTPOSTED>
                       <%= If(row.Table.Columns.Contains("valueDate") AndAlso Not IsDBNull(row("valueDate")), <DTAVAIL><%= FormatDates(CDate(row("valueDate"))) %></DTAVAIL>, Nothing) %>
                       <TRNAMT><%= FormatNumber(CDec(row("Amount")), 2, TriState.False, TriState.False, TriState.False) %></TRNAMT>
                       <FITID><%= row("FITID") %></FITID>
                       <%= If(CStr(row("TRNTYPE")) = "CHECK" AndAlso Not IsDBNull(row("Reference")) AndAlso CStr(row("Reference")).Length > 0, <CHECKNUM><%= cheque_12.Match(CStr(row("Reference"))).Value %></CHECKNUM>, Nothing) %>
                       <%= If(CheckNull(row), <REFNUM><%= limit_32.Match(CStr(row("Reference"))).Value %></REFNUM>, Nothing) %>
                       <%= If(IsDBNull(row("Payee")) OrElse CStr(row("Payee")).Length = 0, Nothing, If(IsNothing(PAYEE), <NAME><%= limit_32.Match(CStr(row("Payee"))).Value %></NAME>, PAYEE)) %>
                       <%= If(IsDBNull(row("Memo")) OrElse CStr(row("Memo")).Length = 0, Nothing, <MEMO><%= row("Memo") %></MEMO>) %>
                       <%= If(IsDBNull(row("Currency")) OrElse CStr(row("Currency")) = currency, Nothing, CurrencyTag(row)) %>
                   </STMTTRN>
    End Function

    ''' <summary>
    ''' Returns True only when a REFNUM should be written: the row is not a CHECK and its Reference
    ''' is non-null and not blank. An InvalidCastException also gives False.
    ''' </summary>
    Private Shared Function CheckNull(cell As DataRow) As Boolean
        If CStr(cell("TRNTYPE")) = "CHECK" Then Return False
        Try
            If IsDBNull(cell("Reference")) OrElse String.IsNullOrEmpty(CStr(cell("Reference")).Trim()) Then Return False
        Catch ex As ArgumentNullException
        Catch ex As InvalidCastException
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Chooses the exchange rate for a foreign-currency transaction and wraps it with the currency
    ''' symbol.
    ''' </summary>
    Private Function CurrencyTag(row As DataRow) As XElement
        Dim currate As Decimal = 0
        If IsNothing(rates) Then rates = (From x In AccountsTable.Rows
                                          Select New CURrateBorse With {.Rate = CDec(CType(x, DataRow)("Rate")), .Currency = CStr(CType(x, DataRow)("Currency"))}).ToList()
        Dim currencyElement As New XElement("CURRENCY")
        If Not row("Currency").Equals(currency) Then
            ' A row rate other than 1 wins. Otherwise the first account-table rate for that
            ' currency is used, and 1 if none matches.
            If Not CDec(row("Rate")).Equals(1D) Then
                currate = CDec(row("Rate"))
            Else
                currate = (From r In rates
                           Where r.Currency.Equals(row("Currency"))
                           Select r.Rate).DefaultIfEmpty(1D).FirstOrDefault()
            End If
        Else
            currate = 1
        End If
        ' The rate is rounded to five places before FormatNumber rewrites it without grouping or a
        ' leading zero, so 1.2345678 becomes "1.23457" and 0.8 becomes ".80000".
        Dim c = currate.ToString("N5")
        currencyElement.Add(New XElement("CURRATE", FormatNumber(c, 5, TriState.False, TriState.False, TriState.False)))
        currencyElement.Add(New XElement("CURSYM", row("Currency")))
        Return currencyElement
    End Function

    ''' <summary>
    ''' Returns False if the signon block or the statement list fails, or if no statements were
    ''' produced. In the latter case the signon block has already been added to rootElement.
    ''' </summary>
    Public Function GetRoot(ByRef rootElement As XElement, ByRef errorMsg As String, OFXver As String) As Boolean
        Dim SIGNONMSGSRSV1 = Me.SIGNONMSGSRSV1(errorMsg)
        If IsNothing(SIGNONMSGSRSV1) Then Return False
        rootElement.Add(SIGNONMSGSRSV1)
        Dim MSGSRSV1 = Me.MSGSRSV1(errorMsg, OFXver)
        If IsNothing(MSGSRSV1) OrElse MSGSRSV1.Count = 0 Then Return False
        rootElement.Add(MSGSRSV1)
        Return True
    End Function

End Class
