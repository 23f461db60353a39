' Reads semicolon-delimited bank transaction exports, either as text files or as the first sheet
' of an .xls/.xlsx workbook read through OLE DB, and fills the caller's transaction table and
' account table with the result. Each row is handled by one of two layouts chosen by its field
' count: a short layout with date, payee, amount and memo, and a long layout that also has an id,
' currency, rate and account. Rows that fail to parse are counted by exception message and shown
' together once the whole file is read. The shared accounts table is then rebuilt from the
' distinct account values, and a summary dictionary of the date range and currency mix goes back
' to the host.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports System.Text

''' <summary>
''' Plug-in for the host's IBasicInterface: the host takes the toolbar button from GetButton and
''' later hands LoadFile a dictionary of shared objects to fill.
''' </summary>
Public Class StarMoney
    Implements IBasicInterface

    ''' <summary>
    ''' Builds a fixed-size 140x35 text-only button whose Tag holds args("version") as a string; a
    ''' missing "version" key throws KeyNotFoundException.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton() With {
            .Text = "Star Money (DE)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args("version")),
            .Size = New Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False
        }
    End Function

    ''' <summary>
    ''' Picks an OLE DB provider in this order: the exact ACE 12.0 provider, then any other ACE
    ''' provider, then Jet 4.0 but only for .xls files. It returns Nothing when none fits or when
    ''' anything throws, and LoadFile treats Nothing as "no driver available".
    ''' </summary>
    Private Function getConnection(filePath As String) As OleDbConnection
        Try
            Dim fi As New FileInfo(filePath)
            Dim dt = New OleDbEnumerator().GetElements()
            ' Column 0 of each enumerator row holds the provider name, so this list is compared
            ' against the provider names below.
            Dim oldbProvider = (From x In dt.Rows.Cast(Of Object) Select CStr(CType(x, DataRow)(0))).ToList()
            If oldbProvider.Contains("Microsoft.ACE.OLEDB.12.0") Then
                ' HDR=NO makes the sheet's first row come back as data, with default column names
                ' instead of header names.
                Return New OleDbConnection(String.Concat("Provider=Microsoft.ACE.OLEDB.12.0;", "Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=NO;"""))
            ElseIf Not IsNothing((From x In oldbProvider Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault()) Then
                ' The first matching ACE name is trimmed and used as the provider; with HDR=YES
                ' the first sheet row becomes column names and is not returned as a data row.
                Return New OleDbConnection(String.Concat("Provider=", (From x In oldbProvider Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault().Trim(), ";",
                                      "Data Source=" & filePath & ";Extended Properties=""Excel 12.0;HDR=YES;"""))
            ElseIf fi.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) AndAlso oldbProvider.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' IMEX=1 asks the Jet driver to read mixed-type columns as text, so numbers and
                ' dates may arrive as strings and are parsed further down.
                Return New OleDbConnection(String.Concat("Provider=Microsoft.Jet.OLEDB.4.0;",
                                      "Data Source=" & filePath & ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1"""))
            Else
                Return Nothing
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects the keys table, filePath, currency, accounts, defAccount, progress and payeeTable in
    ''' args; a missing key throws. It returns Nothing when the driver is missing, the workbook
    ''' cannot be read, or no transaction row was produced.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim tbl As DataTable = CType(args("table"), DataTable)
        Dim filePath As String = CStr(args("filePath"))
        Dim currency As String = CStr(args("currency"))
        Dim accounts As DataTable = CType(args("accounts"), DataTable)
        Dim defAccount = CStr(args("defAccount"))
        Dim progress As ToolStripStatusLabel = CType(args("progress"), ToolStripStatusLabel)

        ' Counts transactions per date so that generated FITIDs are unique within a load.
        Dim dupCode As New Dictionary(Of Date, Integer)

        Dim amount As Decimal

        Dim payeeTable As DataTable = CType(args("payeeTable"), DataTable)

        Dim availBalance As Decimal = 0

        ' Both tables are cleared first, so each load replaces what an earlier load put there.
        tbl.Rows.Clear()
        accounts.Rows.Clear()
        ' The passed currency is overwritten: EUR is the default for short-layout rows and for
        ' accounts, unless a currency is detected from the data later.
        currency = "EUR"
        Dim str As String() = Nothing
        Dim row As DataRow = Nothing
        ' dt is shared across rows; it is set either by TryParseExact's out parameter or by the
        ' explicit conversion when IsDate succeeds.
        Dim dt As DateTime = Nothing
        Dim errors As New Dictionary(Of String, Integer)
        Dim accountLines As New List(Of String)
        Dim avaiableBalance As New Decimal
        Dim currencyHeaderList As New List(Of String)

        Dim currencyConversion As New Dictionary(Of String, String)
        ' Maps each currency symbol to its ISO code from all specific cultures; because of the
        ' ContainsKey check, the first culture listed for a symbol decides the code.
        For Each culture As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)
            If Not culture.IsNeutralCulture AndAlso (Not String.IsNullOrEmpty(culture.Name)) Then
                Dim cInfo As NumberFormatInfo = culture.NumberFormat
                If Not currencyConversion.ContainsKey(culture.NumberFormat.CurrencySymbol) Then
                    currencyConversion.Add(culture.NumberFormat.CurrencySymbol, New RegionInfo(culture.Name).ISOCurrencySymbol)
                End If
            End If
        Next

        'read using fileio
        If filePath.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
            Dim cn As OleDbConnection = getConnection(filePath)
            Dim tblExcel As New DataTable
            If IsNothing(cn) Then
                MessageBox.Show("Cannot load Excel file without either:" & vbCrLf &
                               "1. Excel being installed." & vbCrLf &
                               "OR:" & vbCrLf &
                               "2. Access DB Engine driver installed." & vbCrLf & vbCrLf &
                               "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                               "Excel Error", MessageBoxButtons.OK,
                               MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions),
                               "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                Return Nothing
            End If
            Try
                cn.Open()
                ' Only the first table in the schema list is read, so a workbook's other sheets
                ' are ignored.
                Dim sheetListTable = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                Using mydata As New OleDbDataAdapter("SELECT * FROM [" & CStr(sheetListTable.Rows(0)("TABLE_NAME")) & "]", cn)
                    mydata.Fill(tblExcel)
                End Using
                cn.Close()
            Catch ex As Exception
                cn.Dispose()
                MessageBox.Show("Error connecting to Excel file." & vbCrLf & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try
            Dim dr1 As DataRow = Nothing
            Dim xLines As DataTable
            For Each row In tblExcel.Rows
                progress.Text = "Loading Star Money file .... line: " & CStr(tblExcel.Rows.IndexOf(row))
                ' A sheet with a single column holds each whole text line in one cell, so that
                ' cell is split on semicolons (quotes respected) into a temporary one-row table.
                If row.ItemArray.Count < 2 Then
                    Using tf As New Microsoft.VisualBasic.FileIO.TextFieldParser(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(CStr(row(0)))), System.Text.Encoding.UTF8)
                        tf.Delimiters = New String() {";"}
                        tf.HasFieldsEnclosedInQuotes = True
                        Dim fields As String() = tf.ReadFields
                        xLines = New DataTable
                        ' One untyped column is added per field, so dr1 has exactly as many items
                        ' as the line had fields.
                        For i As Integer = 1 To fields.Length
                            xLines.Columns.Add()
                        Next
                        dr1 = xLines.NewRow
                        dr1.ItemArray = fields
                    End Using
                Else
                    dr1 = row
                End If

                ' The layout is chosen by field count: 5 or 6 fields means the short layout.
                ' Because this test comes first, a 6-field row whose second field is not a date is
                ' skipped rather than tried as the long layout.
                If {5, 6}.Contains(dr1.ItemArray.Count) Then ' First line
                    If IsDate(dr1(1)) OrElse DateTime.TryParseExact(CStr(dr1(1)), "d.M.yyyy", Nothing, DateTimeStyles.AssumeLocal, dt) Then
                        If IsDate(dr1(1)) Then
                            dt = CType(dr1(1), DateTime)
                        End If
                        Try
                            Dim tr As DataRow = tbl.NewRow
                            ' Non-string cells (numeric cells from the driver) are converted
                            ' directly; strings are parsed with German formatting, so "-1.234,56"
                            ' becomes -1234.56.
                            amount = If(TypeOf dr1(3) IsNot String, CType(dr1(3), Decimal), Decimal.Parse(CStr(dr1(3)), NumberStyles.Any, CultureInfo.GetCultureInfo("de-DE")))
                            If dupCode.ContainsKey(dt) Then
                                dupCode(dt) += 1
                            Else
                                dupCode.Add(dt, 1)
                            End If
                            tr("Date") = dt
                            ' The generated id is "FITID", the date as yyyyMMdd, then a
                            ' three-digit per-date counter, so the third row on one day ends in
                            ' 003.
                            tr("FITID") = "FITID" & Format(dt, "yyyyMMdd") & dupCode(dt).ToString("D3")
                            ' A zero amount counts as CREDIT; only negative amounts are DEBIT.
                            tr("TRNTYPE") = If(amount < 0, "DEBIT", "CREDIT")
                            tr("Currency") = currency
                            ' With 6 fields the memo is taken from index 5; with 5 fields from
                            ' index 4.
                            If dr1.ItemArray.Count = 6 Then
                                tr("Memo") = If(IsDBNull(dr1(5)), Nothing, CStr(dr1(5)))
                            End If
                            If dr1.ItemArray.Count = 5 Then
                                tr("Memo") = If(IsDBNull(dr1(4)), Nothing, CStr(dr1(4)))
                            End If
                            tr("Payee") = If(IsDBNull(dr1(2)), Nothing, CStr(dr1(2)))
                            tr("Amount") = amount
                            tbl.Rows.Add(tr)
                        Catch ex As Exception
                            ' Failures are grouped by message text so the summary shows each
                            ' distinct error once with its count.
                            If errors.ContainsKey(ex.Message) Then
                                errors.Item(ex.Message) += 1
                            Else
                                errors.Add(ex.Message, 1)
                            End If
                        End Try
                    End If
                ElseIf dr1.ItemArray.Count > 5 AndAlso (TypeOf dr1(5) Is Date OrElse DateTime.TryParseExact(Convert.ToString(dr1(5)), "d.M.yyyy", Nothing, DateTimeStyles.AssumeLocal, dt)) Then
                    If TypeOf dr1(5) Is Date Then
                        dt = CType(dr1(5), DateTime)
                    End If
                    Try
                        ' Fields 9, 10, 11 and 14 are read below, so a matching row with fewer
                        ' than 15 fields throws and is counted as an error.
                        amount = If(TypeOf dr1(9) IsNot String, CType(dr1(9), Decimal), Decimal.Parse(CStr(dr1(9)), NumberStyles.Any, CultureInfo.GetCultureInfo("de-DE")))
                        Dim tr As DataRow = tbl.NewRow
                        ' The per-date counter is still advanced here, so short-layout rows on the
                        ' same date continue the same numbering.
                        If dupCode.ContainsKey(dt) Then
                            dupCode(dt) += 1
                        Else
                            dupCode.Add(dt, 1)
                        End If
                        tr("Date") = dt
                        tr("FITID") = CStr(dr1(0)).Trim
                        tr("TRNTYPE") = If(amount < 0, "DEBIT", "CREDIT")
                        tr("Currency") = CStr(dr1(10)).Trim
                        ' An empty rate field becomes 1; otherwise the trimmed text is stored.
                        tr("Rate") = If(String.IsNullOrEmpty(CStr(dr1(11)).Trim), 1, CStr(dr1(11)).Trim)
                        ' Memo is field 14 with every "<BR>" replaced by a space; the value is
                        ' only trimmed when no "<BR>" is present.
                        tr("Memo") = If(CStr(dr1(14)).Contains("<BR>"), CStr(dr1(14)).Replace("<BR>", " "), CStr(dr1(14)).Trim)
                        ' Payee is the text before the first '<', cut after the first '*' if there
                        ' is one: "SHOP*Store<BR>Ref 42" gives payee "Store" and memo "SHOP*Store
                        ' Ref 42".
                        tr("Payee") = If(CStr(dr1(14)).Contains("<BR>"),
                                         If(CStr(CStr(dr1(14)).Split("<"c).First).Contains("*"),
                                            CStr(dr1(14)).Split("<"c).First.Substring(CStr(dr1(14)).Split("<"c).First.IndexOf("*") + 1),
                                            CStr(dr1(14)).Split("<"c).First
                                            ),
                                         CStr(dr1(14)).Trim
                                         )
                        ' Reference is the first space-separated memo token that IsNumeric
                        ' accepts, or Nothing; in the example above it is "42".
                        tr("Reference") = (From x In CStr(tr("Memo")).Split(" "c) Where IsNumeric(x.Trim) Select x).FirstOrDefault()
                        tr("Amount") = amount
                        ' Only long-layout rows set Account, so only they produce entries in the
                        ' accounts table.
                        tr("Account") = CStr(dr1(3)).Trim
                        tbl.Rows.Add(tr)
                    Catch ex As Exception
                        'Title text row
                        If errors.ContainsKey(ex.Message) Then
                            errors.Item(ex.Message) += 1
                        Else
                            errors.Add(ex.Message, 1)
                        End If
                    End Try
                End If
            Next row
        Else
            ' Text files are read with Windows code page 1252, semicolon-delimited with quoted
            ' fields, and passed through the same two layouts as workbook rows.
            Dim tf As New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
            tf.HasFieldsEnclosedInQuotes = True
            tf.Delimiters = New String() {";"}
            ' The Using block disposes the parser even when a row throws outside the inner Try
            ' blocks.
            Using tfp As Microsoft.VisualBasic.FileIO.TextFieldParser = tf
                Do While Not tfp.EndOfData
                    str = tfp.ReadFields()
                    progress.Text = "Loading Star Money file .... line: " & CStr(tfp.LineNumber)
                    If {5, 6}.Contains(str.Count) Then ' First line
                        ' Here every field is a string, so the date is tested on the trimmed text
                        ' and IsDate depends on the current culture.
                        If IsDate(str(1).Trim) OrElse DateTime.TryParseExact(str(1).Trim, "d.M.yyyy", Nothing, DateTimeStyles.AssumeLocal, dt) Then
                            If IsDate(str(1).Trim) Then
                                dt = CType(str(1).Trim, DateTime)
                            End If
                            ' Unlike the other branches, exceptions in this block are discarded
                            ' without adding to the errors count.
                            Try
                                Dim tr As DataRow = tbl.NewRow
                                amount = Decimal.Parse(str(3).Trim, NumberStyles.Any, CultureInfo.GetCultureInfo("de-DE"))
                                If dupCode.ContainsKey(dt) Then
                                    dupCode(dt) += 1
                                Else
                                    dupCode.Add(dt, 1)
                                End If
                                tr("Date") = dt
                                tr("FITID") = "FITID" & Format(dt, "yyyyMMdd") & dupCode(dt).ToString("D3")
                                tr("TRNTYPE") = If(amount < 0, "DEBIT", "CREDIT")
                                tr("Currency") = currency
                                If str.Count = 6 Then
                                    tr("Memo") = If(IsDBNull(str(5).Trim), Nothing, str(5).Trim)
                                End If
                                If str.Count = 5 Then
                                    tr("Memo") = If(IsDBNull(str(4).Trim), Nothing, str(4).Trim)
                                End If
                                tr("Payee") = If(IsDBNull(str(2).Trim), Nothing, str(2).Trim)
                                tr("Amount") = amount
                                tbl.Rows.Add(tr)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf str.Count > 5 AndAlso DateTime.TryParseExact(str(5).Trim, "d.M.yyyy", Nothing, DateTimeStyles.AssumeLocal, dt) Then
                        Try
                            ' Fields here are always text, so the amount is always parsed with
                            ' German formatting.
                            amount = Decimal.Parse(str(9).Trim, NumberStyles.Any, CultureInfo.GetCultureInfo("de-DE"))
                            Dim tr As DataRow = tbl.NewRow
                            If dupCode.ContainsKey(dt) Then
                                dupCode(dt) += 1
                            Else
                                dupCode.Add(dt, 1)
                            End If
                            tr("Date") = dt
                            tr("FITID") = str(0).Trim
                            tr("TRNTYPE") = If(amount < 0, "DEBIT", "CREDIT")
                            'str(10) is account currency
                            tr("Currency") = str(10).Trim
                            'str(11 is € fixed rate String
                            tr("Rate") = If(String.IsNullOrEmpty(str(11).Trim), 1, str(11).Trim)
                            tr("Memo") = If(str(14).Contains("<BR>"), str(14).Replace("<BR>", " "), str(14).Trim)
                            tr("Payee") = If(str(14).Contains("<BR>"),
                                                         If(CStr(str(14).Split("<"c).First).Contains("*"),
                                                            str(14).Split("<"c).First.Substring(CStr(str(14).Split("<"c).First).IndexOf("*") + 1),
                                                            str(14).Split("<"c).First
                                                            ),
                                                         str(14).Trim
                                                         )
                            tr("Reference") = (From x In CStr(tr("Memo")).Split(" "c) Where IsNumeric(x.Trim) Select x).FirstOrDefault()
                            tr("Amount") = amount
                            tr("Account") = CStr(str(3).Trim)
                            tbl.Rows.Add(tr)
                        Catch ex As Exception
                            'Title text row
                            If errors.ContainsKey(ex.Message) Then
                                errors.Item(ex.Message) += 1
                            Else
                                errors.Add(ex.Message, 1)
                            End If
                        End Try
                    End If
                Loop
            End Using
        End If

        'ERRORROR bad file error
        If tbl.Rows.Count = 0 Then
            ' With no transactions the only feedback is the status text; no message box is shown.
            progress.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        If errors.Count > 0 Then
            'Display errors 
            Dim sb As New StringBuilder
            ' Each error becomes one line of the form "message (count)".
            Array.ForEach(Of String)(errors.Keys.ToArray, Sub(x As String) sb.Append(x & " (" & errors.Item(x) & ")" & vbCrLf))

            MessageBox.Show(sb.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            sb.Length = 0
        End If

        'get possible currency from data set
        Dim currenyTest = (From x In tbl.Rows.Cast(Of Object) Where Not IsDBNull(x("Rate")) AndAlso Not IsDBNull(x("Currency")) AndAlso CDec(x("Rate")).Equals(Decimal.One) Select CStr(x("Currency"))).FirstOrDefault
        If Not IsNothing(currenyTest) Then currency = currenyTest

        'Setup main transaction account 
        Dim dataRow As DataRow = Nothing
        Dim currencyFound As String = Nothing
        Dim accountName As String = Nothing
        ' One account row is added per distinct non-null Account value, in the order accounts
        ' first appear.
        For Each accountName In (From x As DataRow In tbl.Rows.Cast(Of Object)() Where Not IsDBNull(x("Account")) Select CStr(x("Account"))).ToList.Distinct
            dataRow = accounts.NewRow
            currencyFound = (From x In tbl.Rows.Cast(Of Object)() Where Not IsDBNull(x("Account")) AndAlso CStr(x("Account")) = accountName Select CStr(x("Currency"))).FirstOrDefault
            ' The item order is id, name, type, currency, balance, flag; the balance is always 0,
            ' formatted "N2" with the current culture.
            dataRow.ItemArray = {accountName, accountName, "Current / Checking", If(IsNothing(currencyFound), currency, currencyFound), availBalance.ToString("N2"), 1}
            accounts.Rows.Add(dataRow)
        Next

        ' Only the DefaultView is sorted; the order of tbl.Rows, which the queries below read, is
        ' not changed.
        tbl.DefaultView.Sort = "Date, FITID ASC"
        ' Distinct non-null currencies; more than one sets multiCurrency in the result.
        Dim currencyList = (From x As DataRow In tbl.Rows.Cast(Of Object)() Where Not IsDBNull(x("Currency")) Select CStr(x("Currency"))).ToList.Distinct
        ' Dates are read by position from column index 1 of each row and sorted, so First and Last
        ' give the earliest and latest dates.
        Dim dateList = (From x In tbl.Rows.Cast(Of Object)() Select q = CDate(CType(x, DataRow)(1)) Order By q).ToList
        ' The returned dictionary holds startDate, endDate, acType "CR", multiCurrency, and a
        ' Nothing accountNumber.
        progress.Text = "Ready ..."

        'returns important info to the main form
        Return New Dictionary(Of String, Object) From {
            {"startDate", dateList.First},
            {"endDate", dateList.Last},
            {"acType", "CR"},
            {"multiCurrency", currencyList.Count() > 1},
            {"accountNumber", Nothing}
        }
    End Function

End Class
