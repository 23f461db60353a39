' Turns a payments export into transaction rows in a table the caller supplies, plus one summary
' row per account and currency. The export can be an Excel workbook or a delimited text file, with
' English or French column headings. LoadFile drives the import: it picks a reader by file
' extension, finds the heading by matching at least 11 known column names, and works out which
' culture each amount column is written in. It then maps every data row into the Date, FITID,
' Amount, Memo, Payee, cb and type columns. GetConnection supplies the workbook connection and
' DetectDelimiter picks the separator for text files. Errors are tallied by message in one
' dictionary and shown only when no transaction survives.
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.OleDb
Imports SD = System.Drawing
Imports IO = System.IO

''' <summary>
''' Keeps no fields, so every call works only from its own arguments.
''' </summary>
Public Class PayPlug
    Implements IBasicInterface

    ''' <summary>
    ''' Reads the keys table, filePath, currency, accounts, defAccount, progress and balances from
    ''' args; dateFormat is optional. A missing required key throws before any work starts. Both
    ''' tables are emptied first, so each call replaces earlier results. Returns the first and last
    ''' transaction dates with fixed account settings. Returns Nothing when the workbook can't be
    ''' opened or no transaction was loaded.
    ''' </summary>
    Public Function LoadFile(args As Generic.Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim dt As DataTable = args("table")
        Dim filePath As String = args("filePath")
        Dim currency As String = args("currency")
        Dim accounts As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim progress As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")

        Dim requiredFields As New Dictionary(Of String, Integer) From {
            {"Date", 1}, {"Amount", 3}
        }
        Dim processed As New Dictionary(Of Date, Integer)
        Dim dr As DataRow = Nothing
        Dim splated As String() = Nothing
        ' "Default" selects the built-in date masks for text files; any other value becomes the
        ' only exact mask. The Excel path doesn't use it.
        Dim dateFormat As String = If(args.ContainsKey("dateFormat"), args("dateFormat"), "Default")
        ' Tallies each distinct error message, plus a few diagnostic keys. A failing row is
        ' counted here and skipped, so one bad row never aborts the import.
        Dim temp As New Dictionary(Of String, Integer)
        Dim prevDate As DateTime = DateTime.MinValue
        dt.Rows.Clear()
        accounts.Rows.Clear()
        ' Both lists name the same 16 columns in the same order. A line counts as the heading when
        ' it shares at least 11 names with either list, which tolerates a few missing or extra
        ' columns.
        Dim knownHeaderEN = {"ID", "Date", "Time", "Channel", "Status", "Recipient", "Amount", "Refunded Amount", "Description", "First name", "Last name", "Comment", "Number of attempts", "Platform", "Browser", "Failure reason"}
        Dim knownHeaderFR = {"ID", "Date", "Heure", "Canal", "Statut", "Destinataire", "Montant", "Montant Remboursé", "Description", "Prénom", "Nom", "Commentaire", "Nombre de tentatives", "Plateforme", "Navigateur", "Raison d'échec"}

        Dim header As String() = Nothing
        Dim delimiter As String = Nothing
        Dim sReports As New System.Text.StringBuilder

        ' These characters are stripped from both ends of amount cells before parsing. They are
        ' the first character of each neutral culture's currency symbol, a space, and the code
        ' points listed in sChars, with duplicates removed.
        Dim sChars = {36, 163, 165, 8354, 8355, 8356, 8359, 8361, 8364, 8366}
        Dim separators_chars = (From ci In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.NeutralCultures)
                               Select CChar(ci.NumberFormat.CurrencySymbol)).Union({CChar(Space(1))})
        Dim separators = separators_chars.Union((From x In sChars Select ChrW(x)).ToArray).Distinct.ToArray

        ' The extension test ignores case; any other name goes down the delimited-text path.
        If filePath.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
            ' Nothing means no usable OLE DB provider was found. The user is told how to get one,
            ' and the call ends after only clearing the tables.
            Dim con = GetConnection(filePath)
            Dim excelData = New DataTable
            If IsNothing(con) Then
                MessageBox.Show("Cannot load Excel file without either:" &
                                "" & vbCrLf &
                                "1. Excel being installed." & vbCrLf &
                                "OR:" & vbCrLf &
                                "2. Access DB Engine driver installed." & vbCrLf &
                                "" & vbCrLf &
                                "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                Return Nothing
            End If

            ' Only the first table the schema lists is read, so other sheets are ignored. HDR=YES
            ' in the connection string turns the first sheet row into the column captions used as
            ' the heading below.
            Try
                con.Open()
                Dim schema = con.GetOleDbSchemaTable(OleDbSchemaGuid.Tables,
                                                         New Object() {Nothing, Nothing, Nothing, "TABLE"})

                Using adap As New OleDbDataAdapter(String.Format("SELECT * FROM [{0}]", CStr(schema.Rows(0)("TABLE_NAME"))), con)
                    adap.Fill(excelData)
                End Using
                con.Close()
            Catch ex As Exception
                ' Any failure while opening or reading ends the import with Nothing after a
                ' message, rather than going on with an empty table.
                con.Dispose()
                MessageBox.Show("Error connecting to Excel file." & vbCrLf &
                                ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try

            header = (From x As DataColumn In excelData.Columns Select x.Caption).ToArray


            ' Without a recognised heading no row is read, and the empty-table branch at the end
            ' reports that the file has no transactions.
            If header.Intersect(knownHeaderFR).Count >= 11 _
                    OrElse header.Intersect(knownHeaderEN).Count >= 11 Then

                Dim amountCulture As Globalization.CultureInfo = Nothing
                Dim refundedCulture As Globalization.CultureInfo = Nothing
                Dim amntCol = {"Montant", "Amount", "Refunded Amount", "Montant Remboursé"}
                Dim ar = amntCol.Intersect((From x As DataColumn In excelData.Columns Select x.Caption).ToArray).Distinct.ToArray

                ' For a text-typed amount column, cultures are tried in order: current, then
                ' fr-FR, then en-US. The first one under which every non-null cell parses is kept.
                ' Order matters, because a cell like 1,50 reads as 1.5 under fr-FR but also passes
                ' en-US as 150. For a numeric column the current culture is merely recorded, since
                ' such cells are later converted with CDec.
                For Each i In ar
                    Try
                        If excelData.Columns(i).DataType.Name.Equals("String") Then
                            Dim tempCulture As Globalization.CultureInfo = Nothing
                            For Each c In {System.Globalization.CultureInfo.CurrentCulture, New Globalization.CultureInfo("fr-FR"), New Globalization.CultureInfo("en-US")}
                                tempCulture = c
                                Dim dec As Decimal = 0
                                For Each l As DataRow In excelData.Rows
                                    If Not IsDBNull(l(i)) AndAlso Not Decimal.TryParse(l(i).ToString.Trim(separators), Globalization.NumberStyles.Number Or Globalization.NumberStyles.AllowCurrencySymbol, c, dec) Then
                                        tempCulture = Nothing
                                        Exit For
                                    End If
                                Next
                                If Not IsNothing(tempCulture) Then
                                    If {"Montant", "Amount"}.Contains(i) Then
                                        amountCulture = c
                                    Else
                                        refundedCulture = c
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            If {"Montant", "Amount"}.Contains(i) Then
                                amountCulture = System.Globalization.CultureInfo.CurrentCulture
                            Else
                                refundedCulture = System.Globalization.CultureInfo.CurrentCulture
                            End If
                        End If
                    Catch ex As Exception
                        If temp.ContainsKey(ex.Message) Then
                            temp(ex.Message) += 1
                        Else
                            temp.Add(ex.Message, 1)
                        End If
                    End Try
                Next
                ' If no culture fitted, or the column was absent, the current culture is used.
                If IsNothing(amountCulture) Then amountCulture = System.Globalization.CultureInfo.CurrentCulture
                If IsNothing(refundedCulture) Then refundedCulture = System.Globalization.CultureInfo.CurrentCulture

                ' These flags choose between parsing text with the detected culture and a direct
                ' CDec of an already numeric cell. They look up the English heading when present,
                ' else the French one.
                Dim notDecimalA As Boolean =
                    excelData.Columns(Array.IndexOf(header,
                                                    If(header.Contains("Amount"), "Amount", "Montant"))).DataType.Name.Equals("String")

                Dim notDecimalR As Boolean =
                    excelData.Columns(Array.IndexOf(header,
                                                    If(header.Contains("Refunded Amount"), "Refunded Amount", "Montant Remboursé"))).DataType.Name.Equals("String")

                ' Rows whose Date cell fails IsDate are skipped without a tally, which drops blank
                ' or summary lines. An exception inside a row drops just that row and counts its
                ' message.
                For Each item As DataRow In excelData.Rows
                    Try
                        If IsDate(item(Array.IndexOf(header, "Date"))) Then
                            dr = dt.NewRow
                            For Each x In header
                                If Not IsDBNull(item(Array.IndexOf(header, x))) Then
                                    Select Case x
                                        Case "Date"
                                            dr("Date") = item(Array.IndexOf(header, x))

                                        Case "ID"
                                            dr("FITID") = item(Array.IndexOf(header, x))

                                        Case "Amount", "Montant"
                                            ' Amounts are sign-flipped, so 20 in the file is
                                            ' stored as -20 and typed DEBIT below.
                                            dr("Amount") = If(notDecimalA,
                                                              Decimal.Parse(item(Array.IndexOf(header, x)), Globalization.NumberStyles.Any, amountCulture),
                                                              CDec(item(Array.IndexOf(header, x)))) * -1

                                        Case "Status", "Statut"
                                            ' The match is exact and case-sensitive. Any status
                                            ' outside these completed or partly refunded values,
                                            ' including an unknown one, sets cb to True.
                                            dr("cb") = Not {"Terminé", "Remboursé partiellement", "Finished", "Completed", "Partially reimbursed"}.Contains(CType(item(Array.IndexOf(header, x)), String))

                                        Case "Recipient", "Destinataire"
                                            ' Recipient starts Memo with its heading name, for
                                            ' example "Recipient: X". Description, Comment and the
                                            ' failure text are then appended with a space, and
                                            ' Trim keeps an empty Memo from gaining a leading
                                            ' space.
                                            dr("Memo") = $"{x}: {item(Array.IndexOf(header, x))}"

                                        Case "Description"
                                            dr("Memo") = $"{If(IsDBNull(dr("Memo")), Nothing, dr("Memo"))} {item(Array.IndexOf(header, x))}".Trim

                                        Case "Comment", "Commentaire"
                                            dr("Memo") = $"{If(IsDBNull(dr("Memo")), Nothing, dr("Memo"))} {item(Array.IndexOf(header, x))}".Trim

                                        Case "Failure reason ", "Raison d'échec"
                                            dr("Memo") = $"{If(IsDBNull(dr("Memo")), Nothing, dr("Memo"))} {item(Array.IndexOf(header, x))}".Trim

                                        Case "Refunded Amount", "Montant Remboursé"
                                            ' The refund is added to the already negated amount:
                                            ' 20 with 5 refunded gives -20 + 5 = -15. This needs
                                            ' the amount column to come before the refund column
                                            ' in the heading. Otherwise CDec of the still-empty
                                            ' Amount throws and the row is dropped.
                                            dr("Amount") = CDec(dr("Amount")) + If(notDecimalR,
                                                               Decimal.Parse(item(Array.IndexOf(header, x)).ToString.Trim(separators), Globalization.NumberStyles.Any, refundedCulture),
                                                               CDec(item(Array.IndexOf(header, x))))
                                    End Select
                                End If
                            Next
                            ' Payee joins first name and last name with a space, turning DBNull
                            ' parts into empty text. If neither name heading exists, the lookup
                            ' index is -1 and the row fails into the tally.
                            dr("Payee") = $"{If(IsDBNull(item(Array.IndexOf(header, If(header.Contains("Prénom"), "Prénom", "First name")))), Nothing, item(Array.IndexOf(header, If(header.Contains("Prénom"), "Prénom", "First name"))))} {If(IsDBNull(item(Array.IndexOf(header, If(header.Contains("Nom"), "Nom", "Last name")))), Nothing, item(Array.IndexOf(header, If(header.Contains("Nom"), "Nom", "Last name"))))}"
                            dr("Currency") = currency
                            dr("Account") = defAccount
                            ' A zero amount is typed DEBIT but never kept. A fully refunded row,
                            ' -20 + 20 = 0, is dropped by the next line.
                            dr("TRNTYPE") = If(CDec(dr("Amount")) > 0, "CREDIT", "DEBIT")
                            If CDec(dr("Amount")) <> 0 Then dt.Rows.Add(dr)
                        End If
                    Catch ex As Exception
                        If temp.ContainsKey(ex.Message) Then
                            temp(ex.Message) += 1
                        Else
                            temp.Add(ex.Message, 1)
                        End If
                    End Try
                Next
            End If
        Else
            Dim amntCulture As Globalization.CultureInfo = Nothing
            Dim refCulture As Globalization.CultureInfo = Nothing
            ' This first pass always splits on commas, whatever DetectDelimiter later finds, and
            ' takes the very first line as the heading. If the file uses another separator or has
            ' lines above its heading, no amount column matches and both cultures fall back to the
            ' current culture.
            Dim rawLines = New TextFieldParser(filePath, System.Text.Encoding.UTF8) With {
                .HasFieldsEnclosedInQuotes = True,
                .Delimiters = {","}
            }
            Using rl As TextFieldParser = rawLines
                header = rl.ReadFields
                ' The inner loop drains the file, so this loop repeats only when a read throws.
                ' The error is then tallied and the scan restarts on the remaining lines. Only
                ' cultures found in that later scan replace earlier choices.
                While Not rl.EndOfData
                    Try
                        Dim cAmntCols = {"Montant", "Amount", "Refunded Amount", "Montant Remboursé"}.Intersect(header).Distinct.ToArray
                        ' The rows are all read once here, so that every culture below is tried
                        ' on each of them.
                        Dim rows As New List(Of String())
                        While Not rl.EndOfData
                            rows.Add(rl.ReadFields)
                        End While
                        For Each i In cAmntCols
                            Dim tempCulture As Globalization.CultureInfo = Nothing
                            ' Trial order here starts with fr-FR. The first culture under which the
                            ' column's every non-empty cell parses is chosen; if none fits, the
                            ' current culture is used below.
                            For Each c In {New Globalization.CultureInfo("fr-FR"), System.Globalization.CultureInfo.CurrentUICulture, System.Globalization.CultureInfo.CurrentCulture, New Globalization.CultureInfo("en-US")}
                                tempCulture = c
                                Dim dec As Decimal = 0
                                For Each splated In rows
                                    ' Skip and Take yield the cell at the column's position, or
                                    ' nothing for a short row, so short rows never index out of
                                    ' range. Blank cells don't count against a culture.
                                    For Each l In splated.Skip(Array.IndexOf(header, i)).Take(1)
                                        If Not String.IsNullOrEmpty(l.Trim) _
                                                AndAlso Not Decimal.TryParse(l.ToString.Trim.Trim(separators).Trim, Globalization.NumberStyles.Number Or Globalization.NumberStyles.AllowCurrencySymbol, c, dec) Then
                                            tempCulture = Nothing
                                            ' Exit For leaves only this one-cell loop. Later rows
                                            ' are still scanned, but tempCulture stays Nothing, so
                                            ' the culture is rejected all the same.
                                            Exit For
                                        End If
                                    Next
                                Next
                                If Not IsNothing(tempCulture) Then
                                    If {"Montant", "Amount"}.Contains(i) Then
                                        amntCulture = c
                                        Exit For
                                    Else
                                        refCulture = c
                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                    Catch ex As Exception
                        If temp.ContainsKey(ex.Message) Then
                            temp(ex.Message) += 1
                        Else
                            temp.Add(ex.Message, 1)
                        End If
                    End Try
                End While
                If IsNothing(amntCulture) Then amntCulture = System.Globalization.CultureInfo.CurrentCulture
                If IsNothing(refCulture) Then refCulture = System.Globalization.CultureInfo.CurrentCulture
            End Using

            ' The report text is built now but shown only if the load ends with no rows.
            sReports.Append($"Applied cultures: Amount => {amntCulture.Name}, Refunds =>{refCulture.Name}{vbCrLf}")
            ' The second pass reads the file again with the detected separator and does the actual
            ' import.
            delimiter = DetectDelimiter(filePath)
            Dim parser = New TextFieldParser(filePath, System.Text.Encoding.UTF8) With {
                .HasFieldsEnclosedInQuotes = True,
                .Delimiters = {delimiter}
            }
            Using fieldReader As TextFieldParser = parser
                While Not parser.EndOfData
                    Try
                        splated = parser.ReadFields()
                        ' Lines before the first one sharing 11 known names are skipped, such as
                        ' titles or export notes. Everything after it is data, and the inner loop
                        ' below consumes the rest of the file.
                        If splated.Intersect(knownHeaderFR).Count >= 11 OrElse splated.Intersect(knownHeaderEN).Count >= 11 Then
                            header = splated
                            Dim timeExists = {"Time", "Heure"}.Intersect(header).Count > 0
                            ' In Default mode the masks are yyyy-M-d and yyyy-MM-dd, each followed
                            ' by " HH:mm:ss" when a Time or Heure column exists. A custom
                            ' dateFormat replaces both masks and must include any time part
                            ' itself.
                            Dim dateMasks = If(dateFormat.Equals("Default"),
                                               {$"yyyy-M-d{If(timeExists, " HH:mm:ss", Nothing)}",
                                                $"yyyy-MM-dd{If(timeExists, " HH:mm:ss", Nothing)}"}, {dateFormat})
                            Dim timeStr As String
                            While Not parser.EndOfData
                                splated = parser.ReadFields
                                ' The English Time cell is trimmed, the French Heure cell is not,
                                ' and with no time column the string is empty. When a time column
                                ' exists but a cell is blank, the combined text lacks the time the
                                ' masks require, so that row is dropped.
                                timeStr = $"{If(Array.IndexOf(header, "Time") <> -1, splated(Array.IndexOf(header, "Time")).Trim, If(Array.IndexOf(header, "Heure") <> -1, splated(Array.IndexOf(header, "Heure")), Nothing))}"
                                ' Hyphens become colons, so 14-05-09 turns into 14:05:09 to fit
                                ' HH:mm:ss.
                                If dateFormat.Equals("Default") Then timeStr = timeStr.Replace("-", ":")
                                If Array.IndexOf(header, "Date") <> -1 Then
                                    ' Parsing uses the invariant culture.
                                    ' prevDate receives the parsed value, and the row is dropped
                                    ' if parsing fails.
                                    If Date.TryParseExact($"{splated(Array.IndexOf(header, "Date")).Trim} {timeStr}".Trim, dateMasks, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, prevDate) Then
                                        Try
                                            dr = dt.NewRow
                                            dr("Date") = prevDate
                                            For Each x In header
                                                ' The index check protects against rows shorter than
                                                ' the heading. Blank cells are skipped and leave
                                                ' their columns DBNull.
                                                If Array.IndexOf(header, x) <= splated.Count - 1 AndAlso
                                                    Not String.IsNullOrEmpty(splated(Array.IndexOf(header, x)).Trim) Then
                                                    Select Case x
                                                        Case "ID"
                                                            dr("FITID") = splated(Array.IndexOf(header, x)).Trim

                                                        Case "Amount", "Montant"
                                                            ' The amount is stripped of separators, parsed with
                                                            ' NumberStyles.Any in the detected culture, and
                                                            ' negated as in the Excel path.
                                                            dr("Amount") = Decimal.Parse(splated(Array.IndexOf(header, x)).Trim.Trim(separators).Trim, Globalization.NumberStyles.Any, amntCulture) * -1

                                                        Case "Description"
                                                            ' Runs of whitespace, line breaks included, collapse
                                                            ' to single spaces. Description and Recipient assign
                                                            ' Memo outright, while Comment and the failure text
                                                            ' append to it. With the usual heading order, where
                                                            ' Recipient precedes Description, the description
                                                            ' therefore replaces the recipient.
                                                            dr("Memo") = Text.RegularExpressions.Regex.Replace(splated(Array.IndexOf(header, x)).Trim, "\s+", " ")

                                                        Case "Status", "Statut"
                                                            ' The cell is compared untrimmed and
                                                            ' case-sensitively, so padded or differently cased
                                                            ' values set cb to True.
                                                            dr("cb") = Not {"Terminé", "Remboursé partiellement", "Finished", "Completed", "Partially reimbursed"}.Contains(splated(Array.IndexOf(header, x)))

                                                        Case "Recipient", "Destinataire"
                                                            dr("Memo") = splated(Array.IndexOf(header, x)).Trim

                                                        Case "Comment", "Commentaire"
                                                            dr("Memo") = $"{If(IsDBNull(dr("Memo")), Nothing, dr("Memo"))} {splated(Array.IndexOf(header, x))}".Trim

                                                        Case "Failure reason ", "Raison d'échec"
                                                            dr("Memo") = $"{If(IsDBNull(dr("Memo")), Nothing, dr("Memo"))} {splated(Array.IndexOf(header, x))}".Trim

                                                        Case "Refunded Amount", "Montant Remboursé"
                                                            ' As in the Excel path, this needs Amount already
                                                            ' set. An empty Amount cell makes CDec of DBNull
                                                            ' throw, and the row is tallied and dropped.
                                                            dr("Amount") = CDec(dr("Amount")) + Decimal.Parse(splated(Array.IndexOf(header, x)).Trim.Trim(separators).Trim, Globalization.NumberStyles.Any, refCulture)

                                                        Case "Prénom", "First name"
                                                            dr("Payee") = splated(Array.IndexOf(header, x))

                                                        Case "Nom", "Last name"
                                                            ' The last name is appended to any first name. With
                                                            ' only a last name, Trim leaves just that name.
                                                            dr("Payee") = $"{If(IsDBNull(dr("Payee")), String.Empty, CStr(dr("Payee")))} {splated(Array.IndexOf(header, x))}".Trim

                                                    End Select
                                                End If
                                            Next
                                            ' A row with no amount at all throws here and is
                                            ' tallied instead of added.
                                            dr("TRNTYPE") = If(CDec(dr("Amount")) > 0, "CREDIT", "DEBIT")
                                            dr("Currency") = currency
                                            dr("Account") = defAccount
                                            If CDec(dr("Amount")) <> 0 Then dt.Rows.Add(dr)
                                        Catch ex As Exception
                                            ' LineNumber becomes -1 once the stream is exhausted.
                                            ' This check adds an extra Source key only for errors
                                            ' raised while the first lines are still being read.
                                            If fieldReader.LineNumber >= 0 AndAlso fieldReader.LineNumber < 3 Then
                                                If temp.ContainsKey($"Source:{ex.Source}") Then
                                                    temp($"Source:{ex.Source}") += 1
                                                Else
                                                    temp.Add($"Source:{ex.Source}", 1)
                                                End If
                                            End If
                                            If temp.ContainsKey(ex.Message) Then
                                                temp(ex.Message) += 1
                                            Else
                                                temp.Add(ex.Message, 1)
                                            End If
                                        End Try
                                    Else
                                        If fieldReader.LineNumber >= 0 AndAlso fieldReader.LineNumber < 3 Then
                                            temp.Add($"Line {fieldReader.LineNumber}:", $"Mask:=> {dateMasks}, String:=> {timeStr}")
                                        End If
                                    End If
                                End If
                            End While
                        End If
                    Catch ex As Exception
                        ' Catches failures from reading or matching heading candidates, so a
                        ' malformed line before the heading doesn't stop the search.
                        If temp.ContainsKey(ex.Message) Then
                            temp(ex.Message) += 1
                        Else
                            temp.Add(ex.Message, 1)
                        End If
                    End Try
                End While
            End Using
        End If
        If dt.Rows.Count = 0 Then
            progress.Text = "ERROR: File does not contain any transactions."
            If temp.Count > 0 Then
                ' In the Excel path the delimiter is still Nothing, so String.Join puts nothing
                ' between the heading names.
                sReports.Append($"Header: => {String.Join(delimiter, header)}{vbCrLf}")
                sReports.Append($"Delimiter: => {delimiter}{vbCrLf}{vbCrLf}")
                Array.ForEach(temp.Keys.ToArray,
                                  Sub(x)
                                      sReports.Append(x & " (" & CStr(temp(x)) & ")" & vbCrLf)
                                  End Sub)
                MessageBox.Show(sReports.ToString, "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Clearing the builder drops the culture line and the tallies once they have been
                ' shown.
                sReports.Length = 0
            End If
        Else
            ' Only the default view is sorted; row order inside dt stays as loaded.
            dt.DefaultView.Sort = "Date, FITID ASC"
            ' Every row received defAccount, so this normally yields one account, but the loops
            ' work for several.
            Dim accts As String() = (From x In dt.Rows Select CStr(CType(x, DataRow)("Account")) Distinct).ToArray
            Dim currencies As List(Of String) = Nothing
            Dim r As DataRow = Nothing
            Dim dateList As List(Of Date)
            For Each item In accts
                currencies = (From x In dt.Rows Where CStr(CType(x, DataRow)("Account")).Equals(item)
                              Select CStr(CType(x, DataRow)("Currency")) Distinct).ToList
                For Each c In currencies
                    r = accounts.NewRow
                    ' One summary row per account and currency. The account fills the first two
                    ' cells, followed by a fixed type, the currency and the summed signed amounts;
                    ' rows of -20, -15 and +5 give -30. The cell order must match the accounts
                    ' table's columns.
                    r.ItemArray = {item, item, "Current / Checking", c, (From x In dt.Rows Where CStr(CType(x, DataRow)("Account")).Equals(item) AndAlso CStr(CType(x, DataRow)("Currency")).Equals(c) Select CDec(CType(x, DataRow)("Amount"))).Sum}
                    accounts.Rows.Add(r)
                Next
            Next
            ' Column index 1 of dt is taken as the date. After the ascending sort, First and Last
            ' give the range, and this branch guarantees the list isn't empty.
            dateList = (From x In dt.Rows Select q = CDate(CType(x, DataRow)(1)) Order By q Ascending).ToList

            progress.Text = "Ready ..."
            ' The balances dictionary from args is handed back as received, and no account number
            ' is set.
            Return New Dictionary(Of String, Object) From {
                {"startDate", dateList.First}, {"endDate", dateList.Last}, {"acType", "CR"}, {"multiCurrency", False},
                {"accountNumber", Nothing}, {"balances", balances}
            }
        End If
        ' Reached only when no transaction was loaded.
        Return Nothing
    End Function

    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        ' Text-only button with a fixed 140 by 35 size, which AutoSize off preserves. Tag carries
        ' args("version") as a string, and a missing key throws.
        Return New ToolStripButton With {.Text = "PayPlug", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New SD.Size(140, 35), .AutoSize = False, .ForeColor = SD.Color.Transparent, .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Picks an OLE DB provider able to read the workbook and returns an unopened connection, or
    ''' Nothing when none fits. LoadFile opens the connection itself.
    ''' </summary>
    Private Function GetConnection(filePath As String) As OleDbConnection
        Try
            Dim fi As New IO.FileInfo(filePath)
            ' The first column of each enumerator row is the provider name, and this list drives
            ' which connection string is built.
            Dim drivers As List(Of String) = (From x In (New OleDbEnumerator).GetElements.Rows Select CStr(CType(x, DataRow)(0))).ToList
            ' The preference order is ACE 12.0, then any other ACE provider in the order the
            ' enumerator lists them, then Jet 4.0.
            If drivers.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";" & "Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf Not IsNothing((From x In drivers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")) Select x).FirstOrDefault) Then
                Return New OleDbConnection("Provider=" & (From x In drivers.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")) Select x).FirstOrDefault.Trim & ";Data Source=" & filePath & ";" & "Extended Properties=""Excel 12.0;HDR=YES;""")
            ElseIf fi.Extension.Equals(".xls") AndAlso drivers.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' IMEX=1 makes Jet read mixed-type columns as text, which LoadFile then parses
                ' with the detected culture.
                Return New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";" & "Extended Properties=""Excel 8.0;HDR=YES;IMEX=1""")
            Else
                Return Nothing
            End If
        Catch ex As OleDbException
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Guesses the separator by counting, over the whole file, how many pieces each line splits
    ''' into on comma, tab and semicolon, and returns the separator with the highest total.
    ''' </summary>
    Private Shared Function DetectDelimiter(filepath As String)
        Dim usageMap As New Dictionary(Of String, Integer) From {
            {"cm", 0}, {"tb", 0}, {"sc", 0}
            }
        Dim line As String = Nothing
        Using sr As New System.IO.StreamReader(filepath)
            While Not sr.EndOfStream
                Try
                    line = sr.ReadLine
                    ' Split returns one more piece than there are separators, so every line adds
                    ' at least 1 to each count and only the totals' differences matter. For the
                    ' line ID,Date,Amount the comma gets 3, tab 1 and semicolon 1.
                    usageMap("cm") += line.Split(",").Count
                    usageMap("tb") += line.Split(vbTab).Count
                    usageMap("sc") += line.Split(";").Count
                Catch ex As Exception
                End Try
            End While
        End Using
        ' Aggregate keeps the right-hand entry when counts are equal, so a tie goes to the entry
        ' enumerated later.
        Select Case usageMap.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
            Case "cm"
                Return ","
            Case "tb"
                Return vbTab
            Case Else
                Return ";"
        End Select
    End Function

End Class
