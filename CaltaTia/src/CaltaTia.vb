' Imports a bank or card statement from an Excel .xls file, or an HTML page saved with that
' extension, into the caller's transaction and account tables, and makes the import button for the
' host. LoadFile asks for the file, opens it through GetConnection and reads the first sheet into
' a scratch table. It works out which column holds which field, then turns each dated row into a
' transaction row. Finally it builds one account row per account and currency pair and returns the
' statement period and currency facts. CreateUserDSN stands apart and only registers an ODBC data
' source.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Public Class CaltaTia
    Implements IBasicInterface
    Public ownDialog As Boolean = True
    ' Constant for the NULL handle, used when creating the DSN
    Private Const vbAPINull As Integer = 0&

    ' For creating a User DSN
    Private Const ODBC_ADD_DSN As Short = 1
    ''' <summary>
    ''' Declared Ansi, so the driver and attribute strings are passed to the ODBC installer API as
    ''' single-byte text.
    ''' </summary>
    Private Declare Ansi Function SQLConfigDataSource Lib "ODBCCP32.DLL" (ByVal hwndParent As Integer, ByVal ByValfRequest As Integer, ByVal lpszDriver As String, ByVal lpszAttributes As String) As Integer
    ''' <summary>
    ''' Registers a SQL Server data source. Passing a zero window handle means the call gets no
    ''' parent window, so it runs without prompting and the result is reported only by message box.
    ''' </summary>
    Public Shared Sub CreateUserDSN()
        Dim nRet As Integer
        Dim sDriver As String
        Dim sAttributes As String

        ' Set the driver
        sDriver = "SQL Server"

        ' Set the attributes, including 
        ' Server = name of server
        ' DSN = name of DSN
        ' Description = description of DSN

        sAttributes = "SERVER=" & "ServerName" & Chr(0)
        sAttributes = sAttributes & "DESCRIPTION=" & "galriNor DSN" & Chr(0)
        sAttributes = sAttributes & "DSN=" & "DSN_NAME" & Chr(0)
        sAttributes = sAttributes & "DATABASE=pubs" & Chr(0)

        ' Create the DSN
        nRet = SQLConfigDataSource(vbAPINull, ODBC_ADD_DSN, sDriver, sAttributes)

        ' Check the return value 
        If nRet <> 0 Then
            MsgBox("DSN Created")
        Else
            MsgBox("Create Failed")
        End If

    End Sub
    ''' <summary>
    ''' One balance read from a Balance column, tagged with the row's date, currency and account.
    ''' The account table step later picks the latest one per account and currency.
    ''' </summary>
    Private Structure DBalance
        Public tDate As Date
        Public bCur As String
        Public act As String
        Public Balance As Decimal
    End Structure
    ''' <summary>
    ''' Expects the args keys table, currency, dateFormat, accounts, defAccount, progress and
    ''' payeeTable. The filePath value is replaced by the user's pick in the dialog. Clears both
    ''' output tables before loading. Returns Nothing if the dialog is cancelled, the file cannot be
    ''' opened or no rows are loaded.
    ''' </summary>
    Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim DataTab As DataTable = CType(args.Item("table"), DataTable)
        Dim inFilePath As String = CStr(args.Item("filePath"))
        Dim curCcy As String = CStr(args.Item("currency"))
        Dim dFmt As String = CStr(args.Item("dateFormat"))
        Dim AccountTable As DataTable = CType(args.Item("accounts"), DataTable)
        Dim defAccount As String = CStr(args.Item("defAccount"))
        Dim progress As ToolStripStatusLabel = CType(args.Item("progress"), ToolStripStatusLabel)
        Dim balances As Dictionary(Of String, Double) = CType(args.Item("balances"), Dictionary(Of String, Double))

        Dim dT As DataTable = CType(args.Item("payeeTable"), DataTable)
        Dim Payees As IEnumerable(Of String) = (From x In dT.Rows Select CStr(CType(x, DataRow)("NAME")))

        Dim readBalances As New List(Of DBalance)
        Dim errDict As New Dictionary(Of String, Integer)
        Dim dFmts As New List(Of String)
        ' Gathers the general, long and short date patterns of both the current culture and the UI
        ' culture. After de-duplication they are tried in turn when dateFormat is "Default".
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(w) dFmts.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList))
        Array.ForEach({"g"c, "D"c, "d"c}, Sub(w) dFmts.AddRange(CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList))
        dFmts = dFmts.Distinct.ToList

        Dim tRow As DataRow = Nothing
        Dim acRow As DataRow = Nothing
        Dim fields() As String = Nothing
        Dim tDte As Date = Nothing
        ' Counts the rows on each date that needed a made-up FITID, so those IDs stay unique
        ' within the day.
        Dim FITIDs As New Dictionary(Of Date, Integer)
        Dim tAmount As Double = 0
        DataTab.Rows.Clear()
        AccountTable.Clear()
        ' Rows with no account value take this default until a "Conta:" line in the file replaces
        ' it.
        DataTab.Columns("Account").DefaultValue = "0123456789"
        ' Zero-based column positions for a fixed layout, used when no header is recognised. Its
        ' largest index, 7, becomes rCt, the highest column position that is read.
        Dim mapFields As New Dictionary(Of String, Integer) From {{"Date", 1}, {"Details", 4}, {"Reference", 5}, {"Amount", 6}, {"Balance", 7}}
        Dim mFields() As String = {"Date", "FITID", "ID", "Memo", "Details", "Description", "Payee", "Reference", "TRNTYPE", "Currency", "Account", "Amount", "Amount (Credit)", "Amount (Debit)", "Amount (Single)", "Balance"}
        Using openFile As New OpenFileDialog With {.Title = "Select CaltaTia file", .Filter = "Excel 1997 - 2003 Files (*.xls,*.XLS)|*.xls;*.XLS"}
            If openFile.ShowDialog = DialogResult.OK Then
                inFilePath = openFile.FileName
            Else
                Return Nothing
            End If
        End Using

        ' GetConnection returns Nothing when no suitable provider is listed, and that leads to the
        ' help message below.
        Dim ExcelCn As OleDb.OleDbConnection = GetConnection(inFilePath)
        Dim dta As New DataTable
        If IsNothing(ExcelCn) Then
            MessageBox.Show("Cannot load Excel file without either:" & Chr(13) & Chr(10) & "1. Excel being installed." & Chr(13) & Chr(10) & "OR:" & Chr(13) & Chr(10) & "2. Access DB Engine driver installed." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error",
            MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")

            Return Nothing
        Else
            Try
                ExcelCn.Open()
                ' Only the first table reported by the schema, in practice the first sheet, is
                ' read into dta.
                Dim ExcelSch As DataTable = ExcelCn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                Using dba As New OleDb.OleDbDataAdapter("SELECT * FROM [" & CStr(ExcelSch.Rows(0).Item("TABLE_NAME")) & "]", ExcelCn)
                    dba.Fill(dta)
                End Using
                ExcelCn.Close()
            Catch ex As Exception
                ExcelCn.Dispose()
                MessageBox.Show("Error connecting to Excel file." & Chr(13) & Chr(10) & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try
        End If
        Dim rCt As Integer = (From x In mapFields.Values Select x).Max
        Dim ctr As Integer = 0
        Try
            ' Looks for a row whose cells include all three of "data", "lançamento" and "valor". A
            ' count of 3 means every one was found, and that row's positions then define the Date,
            ' Memo and Amount columns.
            Dim rVal() As Object = (From x In dta.Rows Where CType(x, DataRow).ItemArray.Intersect({"data", "lançamento", "valor"}).Count = 3
                                    Select CType(x, DataRow).ItemArray).FirstOrDefault
            Dim rHeads() As String = (From x In dta.Columns Select CType(x, DataColumn).Caption).ToArray
            If rVal IsNot Nothing AndAlso rVal.Length > 0 Then
                mapFields.Clear()
                mapFields.Add("Date", Array.IndexOf(rVal, "data"))
                mapFields.Add("Memo", Array.IndexOf(rVal, "lançamento"))
                mapFields.Add("Amount", Array.IndexOf(rVal, "valor"))
                rCt = rVal.Length
            ElseIf (rHeads.Intersect(mFields).Count) > 0 Then
                'Case where first row is a header row.
                mapFields.Clear()
                For Each k As String In rHeads
                    If mFields.Contains(k) Then
                        mapFields.Add(k, Array.IndexOf(rHeads, k))
                    End If
                Next
                rCt = (From x In mapFields.Values Select x).Max
            Else
                Dim itms As Integer = (rHeads.Intersect(mFields)).Count
                ' A layout with "Date" as its first caption is taken over whole only if 8 or 9
                ' captions are known fields, or every caption is. Otherwise the default mapping
                ' stays.
                If rHeads(0).Trim.Equals("Date") Then
                    If {8, 9}.Contains((rHeads.Intersect(mFields)).Count) = False Then
                        Dim itCount As Integer = (rHeads.Intersect(mFields)).Count
                        If itCount.Equals(rHeads.Count) = False Then GoTo exitThis
                    End If
                    mapFields.Clear()
                    Array.ForEach(rHeads, Sub(x) mapFields.Add(x, Array.IndexOf(rHeads, x)))
                    rCt = (From x In mapFields.Values Select x).Max
                End If
            End If
' Any error while detecting the layout is ignored, and the mapping built so far is kept.
exitThis:
        Catch ex As Exception

        End Try
        Dim rDates As New List(Of Date)

        For Each rD As DataRow In dta.Rows
            ' A row whose first cell is "Conta:" carries the account number in column 1. It is
            ' left-padded with asterisks to nine characters, so "1234" becomes "*****1234".
            If rD.ItemArray.First.Equals("Conta:") Then
                defAccount = rD(1)?.ToString.Trim.PadLeft(9, "*"c)
                DataTab.Columns("Account").DefaultValue = defAccount
            End If
            ' Counts rows wider than the mapped columns. The count is only reported if nothing
            ' loads.
            If rD.ItemArray.Count > rCt Then
                ctr += 1
            End If
            If IsDBNull(rD(mapFields("Date"))) = False Then
                ' A cell that is already a date, or converts to one, is used directly. Otherwise
                ' the text is tried against the chosen format, or all the gathered patterns, with
                ' the current culture.
                If IsDate(rD(mapFields("Date"))) = True OrElse Date.TryParseExact(CStr(rD(mapFields("Date"))), If(dFmt = "Default", dFmts.ToArray, {dFmt}), Nothing, DateTimeStyles.None, tDte) = True Then
                    tRow = DataTab.NewRow
                    tRow("Date") = If(IsDate(rD(mapFields("Date"))), CDate(rD(mapFields("Date"))), tDte)
                    ' A date in the future, or one after the end of a statement period already
                    ' read, is taken to belong to the year before and moved back one year.
                    If CDate(tRow("Date")) > Date.Now OrElse (rDates.Count = 2 AndAlso CDate(tRow("Date")) > rDates.Last) Then
                        tRow("Date") = CDate(tRow("Date")).AddYears(-1)
                    End If
                Else
                    ' Rows with an unreadable date are treated as header lines. "Conta:" in column
                    ' 2 sets the default account, and "Extrato de" in column 1 gives the statement
                    ' period. Any failure here is ignored and the row is skipped.
                    Try
                        If Not IsDBNull(rD(2)) Then
                            If CStr(rD(2)).Contains("Conta:") Then
                                DataTab.Columns("Account").DefaultValue = CStr(rD(2)).Split(":"c).Last.Trim
                            End If
                        End If
                        If Not IsDBNull(rD(1)) Then
                            If CStr(rD(1)).StartsWith("Extrato de") Then
                                ' After the prefix is removed, only the first and last
                                ' space-separated words are parsed as day/month/year, so any words
                                ' between them are ignored.
                                Dim dParts() As String = CStr(rD(1)).Replace("Extrato de", String.Empty).Trim.Split(" "c)
                                If dParts.Count >= 2 Then
                                    rDates.Add(Date.ParseExact(dParts.First, "d/M/yyyy", CultureInfo.InvariantCulture))
                                    rDates.Add(Date.ParseExact(dParts.Last, "d/M/yyyy", CultureInfo.InvariantCulture))
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    Continue For
                End If
                Dim rCulture As CultureInfo = CultureInfo.CurrentCulture
                ' Fills the new row field by field from the mapped columns. Each field's error is
                ' counted in errDict by its message, so one bad cell does not drop the row.
                For Each k As String In mapFields.Keys
                    If mapFields(k) <= rCt Then

                        Try
                            ' The date was set above, and empty cells leave the row's column
                            ' unset, so defaults can apply later.
                            If k.Equals("Date") OrElse IsDBNull(rD(mapFields(k))) OrElse IsDBNull(rD(mapFields(k))) OrElse Not mapFields(k) <= rD.ItemArray.Count Then
                                Continue For
                                'If the key is Date or the current entry in the row = DbNull then ignore the entry
                            End If
                            Select Case k
                                Case "ID"
                                    Try
                                        tRow("FITID") = rD(mapFields(k))
                                    Catch ex As Exception
                                        tRow("FITID") = Nothing
                                    End Try
                                Case "Amount (Credit)", "Amount (Debit)", "Amount (Single)", "Amount"
                                    ' The amount is parsed with the current culture and its sign
                                    ' is flipped. For example, 12.5 becomes -12.5 and is marked
                                    ' DEBIT, while -8 becomes 8 and is marked CREDIT. When several
                                    ' amount columns are mapped, the last one that parses wins.
                                    If Double.TryParse(CStr(rD(mapFields(k))), Globalization.NumberStyles.Any, rCulture, tAmount) Then
                                        tRow("Amount") = tAmount * -1
                                        tRow("TRNTYPE") = If(CDec(tRow("Amount")) > 0, "CREDIT", "DEBIT")
                                    End If
                                Case "MEMO", "MEMO1", "MEMO2", "Details"
                                    ' Memo-like columns are joined with a space in mapping order.
                                    ' Text before the first "*" is taken as the payee, so
                                    ' "SHOP*CITY" gives the payee "SHOP".
                                    tRow("Memo") = If(IsDBNull(tRow("Memo")), CStr(rD(mapFields(k))), String.Join(" ", {tRow("Memo"), CStr(rD(mapFields(k))).Trim}))
                                    If CStr(rD(mapFields(k))).Contains("*") Then tRow("Payee") = CStr(rD(mapFields(k))).Split("*"c).FirstOrDefault?.Trim
                                Case "FITID", "Currency", "Account", "Reference", "Payee", "Memo", "TRNTYPE", "Description"
                                    ' A Description column goes to Memo when a Payee column is
                                    ' mapped, and to Payee otherwise. The other keys go to the
                                    ' column of the same name.
                                    tRow(If({"Description", "Details"}.Contains(k), If(mapFields.ContainsKey("Payee"), "Memo", "Payee"), k)) = CStr(rD(mapFields(k))).Trim
                                    ' A plain Memo sets the payee from its text before "*" only if
                                    ' no payee has been set yet.
                                    If k.Equals("Memo") AndAlso IsDBNull(tRow("Payee")) AndAlso CStr(rD(mapFields(k))).Contains("*") Then
                                        tRow("Payee") = CStr(rD(mapFields(k))).Split("*"c).FirstOrDefault?.Trim
                                    End If

                                Case "CheckNo"
                                    If String.IsNullOrEmpty(fields(mapFields(k)).Trim) OrElse IsNumeric(fields(mapFields(k)).Trim) = False Then Continue For
                                    tRow("Memo") = $"Check No. {fields(mapFields(k))}"
                                    tRow("Reference") = fields(mapFields(k)).Trim
                                    tRow("TRNTYPE") = "CHECK"
                                Case "Balance"
                                    Dim dec As Decimal = 0
                                    If Decimal.TryParse(CStr(rD(mapFields(k))).Trim, Globalization.NumberStyles.Any, rCulture, dec) Then
                                        ' The balance is tagged with the Currency and Account
                                        ' already set by keys handled before Balance. If they are
                                        ' still unset, the conversion fails and the error is
                                        ' counted instead.
                                        readBalances.Add(New DBalance With {.tDate = CDate(tRow("Date")), .bCur = CStr(tRow("Currency")), .act = CStr(tRow("Account")), .Balance = dec})
                                    End If
                            End Select
                        Catch ex As Exception
                            If errDict.ContainsKey(ex.Message) Then
                                errDict(ex.Message) += 1
                            Else
                                errDict.Add(ex.Message, 1)
                            End If
                        End Try
                    End If
                Next
                ' Only rows with a non-zero amount are added.
                If IsNothing(tRow) = False AndAlso CDec(tRow("Amount")) <> 0 Then

                    Try
                        If IsDBNull(tRow("FITID")) Then
                            If FITIDs.ContainsKey(CDate(tRow("Date"))) Then
                                FITIDs(CDate(tRow("Date"))) += 1
                            Else
                                FITIDs.Add(CDate(tRow("Date")), 1)
                            End If
                            ' Made-up IDs are the date plus a three-digit counter for that day.
                            ' The second such row on a day ends in "002".
                            tRow!FITID = "FITID" & CDate(tRow("Date")).ToString("yyyyMMdd") & FITIDs(CDate(tRow("Date"))).ToString("D3")
                        End If
                        ' The account and currency are filled last, so values from the file take
                        ' priority over defAccount and the caller's currency.
                        tRow("Account") = If(IsDBNull(tRow("Account")), defAccount, CStr(tRow("Account")))
                        tRow("Currency") = If(IsDBNull(tRow("Currency")), curCcy, CStr(tRow("Currency")))
                    Catch ex As Exception
                        If errDict.ContainsKey(ex.Message) Then
                            errDict(ex.Message) += 1
                        Else
                            errDict.Add(ex.Message, 1)
                        End If
                    End Try
                    Try
                        DataTab.Rows.Add(tRow)
                    Catch ex As Exception
                        If errDict.ContainsKey(ex.Message) Then
                            errDict(ex.Message) += 1
                        Else
                            errDict.Add(ex.Message, 1)
                        End If
                    End Try

                End If
                tRow = Nothing
            End If
        Next
        dta = Nothing
        ' The field-count message appears only when wide rows were seen and nothing was loaded. It
        ' lists the active mapping as name => column.
        If ctr > 0 AndAlso DataTab.Rows.Count = 0 Then MessageBox.Show(CStr(ctr) & " Script Map errors were encountered while loading the file." & Chr(13) & Chr(10) & "You are using an incorrect script to load your file. Select the right script from the Scripts dialog." & Chr(13) & Chr(10) & "Active layout is:" & Chr(13) & Chr(10) & String.Join(Chr(13) & Chr(10), mapFields.Keys.Select(Function(key) key & " => " & CStr(mapFields(key))).ToArray), "Script field count error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        If DataTab.Rows.Count > 0 Then
            progress.Text = "Ready ... "
            DataTab.DefaultView.Sort = "Date, FITID ASC"
            ' Builds one account row for each distinct account and currency pair found in the
            ' loaded transactions.
            Dim balKeys() As String = (From x In DataTab.Rows Where Not IsDBNull(CType(x, DataRow).Item("Account")) Select CStr(CType(x, DataRow).Item("Account"))).ToArray.Distinct.ToArray
            For i = 0 To balKeys.Length - 1
                Dim ac As String = balKeys(i)
                Dim ccyArray() As String = (From x In DataTab.Rows Where CType(x, DataRow).Item("Account").Equals(ac) Select CStr(CType(x, DataRow).Item("Currency"))).ToArray.Distinct.ToArray
                For c As Integer = 0 To ccyArray.Length - 1
                    Dim ccy As String = ccyArray(c)
                    ' Sum of the pair's amounts. It is used as the balance when the file gave no
                    ' Balance column, so amounts of -10 and 25 give 15.
                    Dim acVal As Decimal = (From x In DataTab.Rows Where CStr(CType(x, DataRow).Item("Account")).Equals(ac) AndAlso CStr(CType(x, DataRow).Item("Currency")).Equals(ccy) Select CDec(CType(x, DataRow).Item("Amount"))).Sum
                    Dim ddt As DBalance = readBalances.Where(Function(t) t.act.Equals(ac) AndAlso t.bCur.Equals(ccy)).OrderBy(Function(t) t.tDate).Select(Function(x) x).DefaultIfEmpty(New DBalance).Last
                    ' When several balances share that latest date, the first one read on that
                    ' date replaces the last one.
                    ddt = If(Not IsNothing(ddt), readBalances.Where(Function(q) q.act.Equals(ddt.act) AndAlso q.bCur.Equals(ddt.bCur) AndAlso q.tDate.Equals(ddt.tDate)).Select(Function(q) q).FirstOrDefault, New DBalance)
                    acRow = AccountTable.NewRow
                    ' The account value fills the first two columns, and the type is always
                    ' "Credit Card".
                    acRow.ItemArray = {ac, ac, "Credit Card", ccy, If(IsNothing(ddt) OrElse IsNothing(ddt.act), acVal, ddt.Balance)}
                    AccountTable.Rows.Add(acRow)
                Next
            Next
            ' Without a parsed "Extrato de" period, the loaded transaction dates sorted in order
            ' give the returned start and end dates.
            If rDates.Count <> 2 Then rDates = CType((From x In DataTab.Rows Where IsDBNull(CType(x, DataRow).Item("Date")) = False Select CDate(CType(x, DataRow).Item("Date"))).OrderBy(Function(q) q), IEnumerable(Of Date)).ToList
            Dim rCcys As List(Of String) = (From x In DataTab.Rows Where IsDBNull(CType(x, DataRow).Item("Currency")) = False Select CStr(CType(x, DataRow).Item("Currency"))).ToArray.Distinct.ToList
            ' If every loaded row has the same currency and it differs from the caller's, that
            ' currency is returned as the primary one.
            If rCcys.Count = 1 AndAlso rCcys.First.Equals(curCcy) = False Then curCcy = rCcys.First
            GC.WaitForPendingFinalizers()
            GC.Collect()
            ' multiCurrency is True when the file's currencies together with the primary one
            ' number more than one.
            Return New Dictionary(Of String, Object) From {{"startDate", rDates.First}, {"endDate", rDates.Last}, {"rates", Nothing}, {"acType", "CC"}, {"priCur", curCcy}, {"multiCurrency", rCcys.Union({curCcy}).Distinct.Count > 1}, {"accountNumber", Nothing}}
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds the text-only toolbar button that starts this import. Its Tag carries the "version"
    ''' value from args.
    ''' </summary>
    Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton() With {.Text = "CaltaTia xls", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args.Item("version")),
        .Size = New Size(140, 35), .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
    End Function

#Region "Helper Functions"
    ''' <summary>
    ''' Builds an OLE DB connection suited to the file, or returns Nothing when no ACE or Jet
    ''' provider is registered or the lookup fails.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDb.OleDbConnection
        Dim fileType As Integer = 0
        Try
            ' The whole file is read as text. Content with "<html" counts as an HTML page (0),
            ' anything else as a workbook (1), and an unreadable file gets 2, which the code then
            ' treats like a workbook.
            fileType = If(File.ReadAllText(filePath).Contains("<html"), 0, 1) '0 : html file, 1: excel file
        Catch ex As Exception
            fileType = 2
        Finally

        End Try
        Try
            Dim fInfo As New FileInfo(filePath)
            Dim oleEn As New OleDb.OleDbEnumerator
            ' The first column of the enumerator's table holds the registered provider names.
            Dim oleList As List(Of String) = (From x In oleEn.GetElements().Rows Select CStr(CType(x, DataRow)(0))).ToList
            ' Providers are tried in this order: the exact ACE 12.0 provider, then any ACE
            ' provider, then Jet 4.0, then any Jet provider. Only the first one switches to HTML
            ' Import for HTML content, and HDR=No makes every sheet row, headers included, come
            ' back as data.
            If oleList.Contains("Microsoft.ACE.OLEDB.12.0") = True Then
                Return New OleDb.OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;" & "Data Source={0};" & "Extended Properties={1}{2}{3};", filePath, Chr(34), If(fileType = 0, "HTML Import;HDR=No;IMEX=1", "Excel 12.0;HDR=No"), Chr(34)))

            ElseIf IsNothing((From x As String In oleList Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault) = False Then
                Return New OleDb.OleDbConnection("Provider=" & CStr((From x As String In oleList Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault).Trim &
                                                 ";Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;"""
                                                 )
            ElseIf oleList.Contains("Microsoft.Jet.OLEDB.4.0") = True Then
                Return New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;" &
                                                 "Data Source=" & filePath & ";" &
                                                 "Extended Properties=""Excel 8.0;HDR=NO;IMEX=1"""
                                                 )
            ElseIf IsNothing((From x As String In oleList Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault) = False Then
                Return New OleDb.OleDbConnection("Provider=" & CStr((From x As String In oleList Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault).Trim &
                                                 ";Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1;"""
                                                 )
            Else
                Return Nothing
            End If

        Catch ex As Exception

            Return Nothing
        End Try
    End Function
#End Region

End Class
