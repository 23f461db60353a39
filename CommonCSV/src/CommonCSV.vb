' Loads transactions from a delimited text file or a spreadsheet into caller-supplied DataTables
' and returns the date range, account type and currency of what was loaded. LoadFile drives the
' work: it reads the column map from the fileMap argument, then reads spreadsheets through the OLE
' DB connection picked by GetConnection, or text through a TextFieldParser whose delimiter may
' come from DetectDelimiter. Each record becomes a grid row with a date, a signed amount, a FITID
' (generated when absent), an account and a currency. Balance values found along the way are kept
' as DBalance entries, and each account row later takes its balance from them or, failing that,
' from the sum of its amounts. ParseDecimal, FillGridFromExcel and CheckForOLEDB are not called
' from within this class.
Imports System.Data.OleDb
Imports System.IO
Imports System.Globalization
Imports System.Drawing
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO
Imports System.Net.NetworkInformation

''' <summary>
''' One instance keeps DebugFlag and DebugLogFolder between calls, so GetConnection writes to the
''' log only after LoadFile has set them for the current load.
''' </summary>
Public Class CommonCSV

  Implements IBasicInterface

  ''' <summary>
  ''' Set at the start of every LoadFile call and read by every logging line, including those in
  ''' GetConnection.
  ''' </summary>
  Private DebugFlag As Boolean = False
  ''' <summary>
  ''' Holds the full path of the log file, not a folder; it stays Nothing until LoadFile sets it.
  ''' </summary>
  Private DebugLogFolder As String
  ''' <summary>
  ''' One balance reading from a Balance column, tagged with the date, currency and account of the
  ''' row it came from; LoadFile keeps the latest reading per account and currency as that account's
  ''' balance.
  ''' </summary>
  Public Structure DBalance : Dim tDate As Date : Dim bCur As String : Dim act As String : Dim Amount As Decimal : End Structure

  ''' <summary>
  ''' All specific cultures, built once per instance; ParseDecimal tries them in this order as its
  ''' last resort.
  ''' </summary>
  Private ReadOnly _cults As CultureInfo() = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
  ''' <summary>
  ''' Records start time, assembly GUID and a user id in the application settings before building
  ''' the button. Any failure while gathering them is swallowed, and only the values set before the
  ''' failure are saved.
  ''' </summary>
  Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
    Try
      ' 1.0.2 : 19/Oct/21 - Add appStart time to settings
      ' 1.0.1 : 13/Apr/21 - Initial
      My.Settings.AppStart = Date.Now.ToUniversalTime.ToString(New CultureInfo("en-US").DateTimeFormat.UniversalSortableDateTimePattern)
      ' Index (0) throws when the assembly carries no GuidAttribute; the empty Catch absorbs that
      ' and the UserId line is then skipped.
      My.Settings.AppGUID = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Runtime.InteropServices.GuidAttribute), True)(0), System.Runtime.InteropServices.GuidAttribute).Value
      ' 1.0.2.8 : 15/Mar/22 - User Id
      My.Settings.UserId = String.Join("", NetworkInterface.GetAllNetworkInterfaces.Select(Function(x) x.Id).ToList).GetHashCode
    Catch ex As Exception
    Finally
      ' Runs even after a failure, so settings assigned before the exception are still persisted.
      My.Settings.Save()
    End Try
    ' Sits outside the Try, so a missing "version" key in args throws to the caller.
    Return New ToolStripButton() With {.Text = "Common CSV", .DisplayStyle = ToolStripItemDisplayStyle.Text,
                                       .Tag = CStr(args("version")), .Size = New System.Drawing.Size(140, 35),
                                       .AutoSize = False, .ForeColor = Color.Transparent, .AutoToolTip = False}
  End Function

  ''' <summary>
  ''' Builds an unopened OLE DB connection for a spreadsheet, or returns Nothing when no suitable
  ''' provider is registered or the lookup fails. It reads the whole file as text first so that HTML
  ''' content saved with a spreadsheet extension gets the HTML import properties instead.
  ''' </summary>
  Private Function GetConnection(filePath As String) As OleDbConnection

    Dim fileIsHTML As Boolean = False

    Try
      ' Case-sensitive test on the full text; if the file cannot be read, the flag stays False and
      ' the normal spreadsheet properties are used.
      fileIsHTML = File.ReadAllText(filePath).Contains("<html")
    Catch XLex As Exception
      If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL Error Reading raw file - {XLex.Message} => {XLex.StackTrace}{vbCrLf}")
    Finally
    End Try

    Try
      Dim fileObj As IO.FileInfo = New IO.FileInfo(filePath)
      Dim oleDbEnumerator As OleDbEnumerator = New System.Data.OleDb.OleDbEnumerator()

      ' The first column of each enumerator row holds the provider name, so this list is compared
      ' against provider names below.
      Dim allSourcesList As List(Of String) = (From x As Object In oleDbEnumerator.GetElements().Rows Select CStr(CType(x, DataRow)(0))).ToList

      ' Checks in this order: exact ACE 12.0, any ACE, exact Jet 4.0, any Jet. ACE connections use
      ' HDR=No, so the first sheet row stays data, while Jet connections use HDR=YES. For a
      ' non-HTML C:\a.xls with ACE 12.0 this yields Provider=Microsoft.ACE.OLEDB.12.0;Data
      ' Source=C:\a.xls;Extended Properties="Excel 12.0;HDR=No";
      If allSourcesList.Contains("Microsoft.ACE.OLEDB.12.0") Then
        '   xls & xlsx : new
        Return New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties={1}{2}{3};", filePath, """", If(fileIsHTML, "HTML Import;HDR=No;IMEX=1", "Excel 12.0;HDR=No"), """"))
      ElseIf (Not IsNothing((From x In allSourcesList Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault)) Then
        '   xls & xlsx : recent (1706)
        Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}{3}{4};", (From x In allSourcesList Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault.Trim, filePath, """", If(fileIsHTML, "HTML Import;HDR=No;IMEX=1", "Excel 12.0;HDR=No"), """"))
      ElseIf allSourcesList.Contains("Microsoft.Jet.OLEDB.4.0") Then
        '   xls : older verisons
        Return New OleDbConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties={1}Excel 8.0;HDR=YES;IMEX=1{2}", filePath, """", """"))
      ElseIf (Not IsNothing((From x In allSourcesList Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault)) Then
        Dim strProvider As String = (From x In allSourcesList Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault.Replace("Microsoft.Jet.OLEDB", String.Empty).Trim
        ' The extended properties are wrapped in double quotes because they contain semicolons,
        ' which would otherwise end the property early.
        Return New OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}Excel 8.0;HDR=YES;IMEX=1{3}", (From x In allSourcesList Where x.StartsWith("Microsoft.Jet.OLEDB") Select x).FirstOrDefault.Trim, filePath, """", """"))
      Else
        ' No ACE or Jet provider is registered; LoadFile answers this with the driver-install
        ' message.
        Return Nothing
      End If
    Catch XLex As Exception
      ' An enumeration failure is only logged and falls through to the final Return Nothing.
      If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL Error getting OleDbConnector - {XLex.Message} => {XLex.StackTrace}{vbCrLf}")
    End Try

    '   Not been able to find a valid connection, return nothing
    Return Nothing

  End Function

  ''' <summary>
  ''' Fills args("table") with transactions and args("accounts") with one row per account and
  ''' currency, then returns a summary dictionary. It returns Nothing when the file map is missing
  ''' or malformed, the spreadsheet cannot be opened, or no rows were loaded; in the last two cases
  ''' the user has already been told through a message box.
  ''' </summary>
  Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile

    With args

      Dim grid As DataTable = CType(!table, DataTable)
      Dim filePath As String = CStr(!filePath)
      Dim currency As String = CStr(!currency)
      Dim dateFormat As String = CStr(!dateFormat)
      Dim accounts As DataTable = CType(!accounts, DataTable)
      Dim defAccount As String = CStr(!defAccount)
      Dim progress As ToolStripStatusLabel = CType(!progress, ToolStripStatusLabel)
      Dim balances As Dictionary(Of String, Double) = CType(!balances, Dictionary(Of String, Double))
      Dim payees As DataTable = CType(!payeeTable, DataTable)
      ' fileMap has "^"-separated parts: the first is the column map as "Name;index" pairs joined
      ' by commas, and the last starts with the delimiter code and ends with "CC" for a
      ' credit-card file.
      Dim fileMap As String() = If(args.ContainsKey("fileMap") AndAlso Not IsNothing(args("fileMap")), CStr(args("fileMap")).Split("^"c), Nothing)

      '   1.0.2.7 : 02/Feb/22 - Load pay
      Dim payeesList As IEnumerable(Of String) = From p In payees.Rows Select CStr(CType(p, DataRow).Item("NAME"))

      '   1.0.2.6 : 19/Jan/22 - Track balances
      Dim balanceList As New List(Of DBalance)

      ' Counts each distinct exception message; it is shown to the user only when a text load ends
      ' with no rows.
      Dim allErrors As New Dictionary(Of String, Integer)

      '   1.0.2.9 : 28/Mar/22 - Parse additional Date Formats
      Dim allDateFormats As New List(Of String)
      ' Collects every general and long/short date pattern of both the current culture and the UI
      ' culture. These are the formats tried when dateFormat is "Default".
      Array.ForEach({"g"c, "D"c, "d"c}, Sub(w) allDateFormats.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList))
      Array.ForEach({"g"c, "D"c, "d"c}, Sub(w) allDateFormats.AddRange(CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList))
      ' Removes patterns the two cultures share, so each is tried once.
      allDateFormats = allDateFormats.Distinct.ToList

      '   1.0.2.7 : 09/Feb/22 - Header maps
      Dim headerMap As Dictionary(Of String, Integer)

      ' Leaves before the debug settings are touched or the tables are cleared, so a missing map
      ' keeps the caller's data.
      If IsNothing(fileMap) Then Return Nothing

      '   Dictionary that contains the transaction count per date, used for the FITID
      Dim accFITIDCounter As New Dictionary(Of String, Integer)

      '   1.0.2.5 : 20/Sep/21 - Add debug logging option
      Try
        ' Debug logging is on only when args("debug") is exactly "T".
        DebugFlag = If(args.ContainsKey("debug") AndAlso CStr(args("debug")).Equals("T"), 1, 0)
        ' A fixed folder under the common application data path, created on demand. A failure
        ' here, such as a denied folder creation, turns logging off rather than stopping the load.
        Dim MyLogFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "galriNor Logs")
        If Not Directory.Exists(MyLogFolder) Then Directory.CreateDirectory(MyLogFolder)
        DebugLogFolder = Path.Combine(MyLogFolder, $"{Me.GetType.Name}.txt")
      Catch LFex As Exception
        DebugFlag = False
      End Try

      ' dStr is reused: it holds the delimiter choice in the text flow and the yyyyMMdd key while
      ' generating FITIDs. drow is reset to Nothing after each record.
      Dim drow, impRow As DataRow : Dim idx As Integer = 0 : Dim dStr As String = Nothing : Dim curDate As Date = Nothing
      Dim curFieldArray As String() = Nothing
      ' Both tables are emptied before anything is parsed, so a load that fails from here on
      ' leaves them empty.
      grid.Rows.Clear() : accounts.Clear()

      Const acctNa As String = "0123456789"
      ' Every new grid row starts with acctNa in Account because of this default, so the
      ' defAccount fallback further down applies only when Account has been set to DBNull.
      grid.Columns("Account").DefaultValue = acctNa

      '   1.0.1.7 : 30/Jan/21 - Change from Fixed to Map cfg
      '   1.0.1.5 : 13/Jan/21 - Validate filemap format
      headerMap = New Dictionary(Of String, Integer)
      ' "Date;0,Payee;2,Amount;4" becomes Date=>0, Payee=>2, Amount=>4. A repeated name or a
      ' non-integer index throws and ends the load below.
      Try
        '   1.0.2.7 : 05/Feb/22 - Fix out of range error
        Array.ForEach(fileMap.First.Split(","c), Sub(check)
                                                   headerMap.Add(check.Split(";"c).First.Trim, CInt(check.Split(";"c).Last.Trim))
                                                 End Sub)
      Catch selex As Exception
        ' Returns Nothing with the tables already cleared.
        MessageBox.Show($"Unable to load file with error:{vbCrLf}{selex.Message}", "Error parsing file map.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - Error Parsing filemap - {selex.Message} => {selex.StackTrace}{vbCrLf}")
        Return Nothing
      End Try

      '   1.0.2.7 : 09/Feb/22 - Amend to use full field list
      Dim supportFields As String() = New String() {"Date", "FITID", "ID", "Memo", "Details", "Description", "Payee", "Reference", "TRNTYPE", "Currency", "Account", "Amount", "Amount (Credit)", "Amount (Debit)", "Amount (Single)", "Debit", "Credit", "Balance"}

      ' The extension test ignores case; any other file goes through
      ' the CSV flow.
      If filePath.EndsWith("xls", StringComparison.OrdinalIgnoreCase) OrElse filePath.EndsWith("xlsx", StringComparison.OrdinalIgnoreCase) Then

        '   The source is an Excel spreadsheet

        Dim dtExcel As New DataTable
        ' The outer Catch covers provider lookup failures; the inner one covers opening and
        ' reading the file.
        Try
          Dim connection As OleDbConnection = Me.GetConnection(filePath)
          ' Returned when neither an ACE nor a Jet provider was found.
          If IsNothing(connection) Then
            '   1.0.1.7 : 30/Jan/21 - Add Excel file check
            MessageBox.Show("Cannot load Excel file without either:" & ControlChars.CrLf &
                            "1. Excel being installed." & ControlChars.CrLf &
                            "OR:" & ControlChars.CrLf &
                            "2. Access DB Engine driver installed." & ControlChars.CrLf &
                            ControlChars.CrLf & "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
            Return Nothing
          End If

          Try
            connection.Open()
            ' Restricting to "TABLE" entries, only the first one is read, so other sheets in the
            ' workbook are ignored.
            Dim dt As DataTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            ' Brackets are needed because sheet table names usually end in "$" and may contain
            ' spaces.
            Using oleAdapt As New OleDbDataAdapter("SELECT * FROM [" & CStr(dt.Rows(0)("TABLE_NAME")) & "]", connection)
              oleAdapt.Fill(dtExcel)
            End Using
            connection.Close()
          Catch se As Exception
            MessageBox.Show("Error connecting to Excel file." & vbCrLf & se.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL - Error Connecting to Excel file - {se.Message} => {se.StackTrace}{vbCrLf}")
            ' The connection is disposed only on this failure path; after a successful read it is
            ' just closed.
            connection.Dispose()
            Return Nothing
          End Try

        Catch acex As Exception
          MessageBox.Show("Cannot load Excel file without either:" & ControlChars.CrLf &
                          "1. Excel being installed." & ControlChars.CrLf &
                          "OR:" & ControlChars.CrLf &
                          "2. Access DB Engine driver installed." & ControlChars.CrLf &
                          ControlChars.CrLf & "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
          If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL - Access DB driver error - {acex.Message} => {acex.StackTrace}{vbCrLf}")
          Return Nothing
        End Try

        ' The largest mapped column index; fields mapped beyond it are skipped and rows wider than
        ' it are counted in rowErrors.
        Dim highestHeader As Integer = (From x In headerMap.Values Select x).Max

        Dim rowErrors As Integer = 0

        '   1.0.2.7 : 09/Feb/22 - Load header map
        Try
          '   Copied from CSV flow
          Dim sourceColumns As String() = (From x In dtExcel.Columns Select CType(x, DataColumn).Caption).ToArray

          ' When no mapped name is among the column captions, the map is rebuilt from captions
          ' that are supported field names, each at its position. If none are, Max on the empty
          ' map throws, and the Catch restores the fileMap layout while highestHeader keeps the
          ' value computed above from that same layout.
          If sourceColumns.Intersect(headerMap.Keys).Count = 0 Then

            headerMap.Clear()

            For Each f As String In sourceColumns
              If supportFields.Contains(f) Then headerMap.Add(f, Array.IndexOf(sourceColumns, f))
            Next

            highestHeader = (From x In headerMap.Values Select x).Max

          ElseIf sourceColumns(0).Trim.Equals("Date") Then

            '   Either the list length is between 8 & 9 or all fields in the header row should be standard
            If {8, 9}.Contains(sourceColumns.Intersect(supportFields).Count) OrElse sourceColumns.Intersect(supportFields).Count.Equals(sourceColumns.Count) Then
              ' With a leading "Date" caption and 8 or 9 supported captions, or only supported
              ' ones, every caption is mapped to its position, including unsupported ones, which
              ' the Select Case then ignores.
              headerMap.Clear()

              Array.ForEach(sourceColumns, Sub(f)
                                             headerMap.Add(f, Array.IndexOf(sourceColumns, f))
                                           End Sub)

              highestHeader = (From x In headerMap.Values Select x).Max
            End If

          End If

          If DebugFlag Then
            If headerMap.Count Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL INF Header map - {String.Join(", ", (From x In headerMap.Keys Select $"{x} => {headerMap(x)}").ToArray)}{vbCrLf}")
          End If
        Catch mex As Exception
          ' The default layout is reloaded only if the map was left empty, so a partly rebuilt map
          ' is kept as it is.
          If headerMap.Count = 0 Then

            MessageBox.Show($"Unable to get header row, using default header.{vbCrLf}{vbCrLf}{String.Join(",", fileMap)}", "Header error", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Array.ForEach(fileMap.First.Split(","c), Sub(check)
                                                       headerMap.Add(check.Split(";"c).First.Trim, CInt(check.Split(";"c).Last.Trim))
                                                     End Sub)

          End If

          If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL - Unable to parse header (default applied) - {mex.Message} => {mex.StackTrace}{vbCrLf}")
        End Try

        For Each datRow As DataRow In dtExcel.Rows

          ' Counted only to explain an empty result; see the message after the loop.
          If datRow.ItemArray.Count > highestHeader Then rowErrors += 1

          ' Rows without a mapped Date or with an empty date cell are skipped entirely, which also
          ' drops blank and trailing rows.
          If headerMap.ContainsKey("Date") AndAlso Not IsDBNull(datRow.Item(headerMap("Date"))) Then

            If Not IsDate(datRow.Item(headerMap("Date"))) Then
              ' A date cell that is not already a date is parsed against every collected pattern,
              ' or only the chosen dateFormat. The current culture is used, and a row that fails
              ' is skipped.
              If Not Date.TryParseExact(CStr(datRow.Item(headerMap("Date"))), If(dateFormat = "Default", allDateFormats.ToArray, {dateFormat}), Nothing, DateTimeStyles.None, curDate) Then Continue For
            End If

            drow = grid.NewRow
            ' A typed date cell is stored unchanged. A parsed date later than now is moved back
            ' one year, so one parsed as three days ahead is stored three days ahead a year
            ' earlier.
            drow("Date") = If(Not IsDate(datRow.Item(headerMap("Date"))),
                              If((curDate.ToOADate > Date.Now.ToOADate), curDate.AddYears(-1), curDate),
                              datRow.Item(headerMap("Date")))

            ' Date is excluded because it was handled above; fields mapped past highestHeader are
            ' never read.
            For Each key As String In headerMap.Keys.Where(Function(x) Not x.Equals("Date") AndAlso headerMap(x) <= highestHeader)
              Try
                If Not IsDBNull(datRow.Item(headerMap(key))) AndAlso Not IsDBNull(datRow.Item(headerMap(key))) AndAlso
                  headerMap(key) <= datRow.ItemArray.Count Then

                  Select Case key
                    Case "ID"
                      Try
                        drow("FITID") = datRow.Item(headerMap(key))
                      Catch idex As Exception
                        drow("FITID") = Nothing
                      End Try
                    ' Each non-empty amount column writes Amount, so when several are filled the
                    ' last one processed wins.
                    Case "Amount (Credit)", "Amount (Debit)", "Amount (Single)", "Amount", "Debit", "Credit"
                      '   Get amount as Decimal & correct for correct sign
                      Dim amt As Decimal
                      If Not Decimal.TryParse(CStr(datRow.Item(headerMap(key))), NumberStyles.Any, Nothing, amt) Then
                        If Not Decimal.TryParse(CStr(datRow.Item(headerMap(key))), NumberStyles.Any, Nothing, amt) Then
                          Continue For
                        End If
                      End If
                      ' Debit columns are made negative and credit columns positive. Debit 25
                      ' becomes -25, Credit -10 becomes 10, and an Amount of -5 stays -5. TRNTYPE
                      ' then follows the sign.
                      drow("Amount") = amt * If(key.ToLower.Contains("debit") AndAlso amt > 0 OrElse key.ToLower.Contains("credit") AndAlso amt < 0, -1, 1)
                      drow("TRNTYPE") = If(CDec(drow("Amount")) > 0, "CREDIT", "DEBIT")
                    ' Several memo-like columns are joined into Memo with single spaces, in map
                    ' order.
                    Case "MEMO", "MEMO1", "MEMO2", "Details" : drow("Memo") = If(IsDBNull(drow("Memo")), CStr(datRow.Item(headerMap(key))), String.Join(" ", {drow("Memo"), CStr(datRow.Item(headerMap(key))).Trim}))
                    Case "FITID", "Currency", "Account", "Reference", "Payee", "Memo", "TRNTYPE", "Description"
                      ' Description goes to Memo when a Payee column is also mapped, otherwise to
                      ' Payee; the other keys land in the grid column of the same name.
                      drow(If({"Description", "Details"}.Contains(key), If(headerMap.ContainsKey("Payee"), "Memo", "Payee"), key)) = CStr(datRow.Item(headerMap(key))).Trim
                    Case "CheckNo"
                      ' Only numeric check numbers count; they overwrite Memo and Reference and
                      ' force TRNTYPE to CHECK.
                      If Not String.IsNullOrEmpty(CStr(datRow.Item(headerMap(key))).Trim) AndAlso (IsNumeric(CStr(datRow.Item(headerMap(key))).Trim)) Then
                        drow("Memo") = $"Check No. {CStr(datRow.Item(headerMap(key)))}"
                        drow("Reference") = CStr(datRow.Item(headerMap(key))).Trim : drow("TRNTYPE") = "CHECK"
                      End If
                    Case "Balance"
                      Dim balance As Decimal = 0
                      If Decimal.TryParse(CStr(datRow.Item(headerMap(key))).Trim, NumberStyles.Any, Nothing, balance) Then
                        ' Reads the row's Currency and Account as they stand at this point. If
                        ' Currency is still DBNull, CStr throws and the error is counted instead
                        ' of the balance being recorded.
                        balanceList.Add(New DBalance With {.tDate = drow("Date"), .bCur = CStr(drow("Currency")), .act = drow("Account"), .Amount = balance})
                      End If
                  End Select
                End If
              Catch ex As Exception
                ' A failing field is counted by message and the rest of the row is still
                ' processed.
                If allErrors.ContainsKey(ex.Message) Then allErrors(ex.Message) += 1 Else allErrors.Add(ex.Message, 1)
                If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL - Parsing tx items - {ex.Message} => {ex.StackTrace}{vbCrLf}")
              End Try
            Next

            ' Rows whose amount is zero are dropped, so a date alone never creates a transaction.
            If Not IsNothing(drow) AndAlso CDec(drow("Amount")) <> 0 Then

              Try
                ' Generated ids are numbered per day across all accounts: the third row without an
                ' id on a given day gets "FITID", the eight-digit day, then "003". Counts above
                ' 999 print with all their digits.
                If IsDBNull(drow("FITID")) Then
                  '   Assign a FITID
                  curDate = CDate(drow("Date"))
                  dStr = curDate.ToString("yyyyMMdd")
                  If accFITIDCounter.ContainsKey(dStr) Then accFITIDCounter(dStr) += 1 Else accFITIDCounter.Add(dStr, 1)

                  drow("FITID") = String.Format("FITID{0}{1:D3}", dStr, accFITIDCounter(dStr))
                  dStr = Nothing
                End If

                ' The currency argument likewise fills Currency only where the file gave none.
                drow("Account") = If(IsDBNull(drow("Account")), defAccount, CStr(drow("Account")))
                drow("Currency") = If(IsDBNull(drow("Currency")), currency, CStr(drow("Currency")))

              Catch ex As Exception
                If allErrors.ContainsKey(ex.Message) Then allErrors(ex.Message) += 1 Else allErrors.Add(ex.Message, 1)
                If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL - Final items -FITID, Account & Currency - {ex.Message} => {ex.StackTrace}{vbCrLf}")
              End Try

              Try
                ' A rejected row, for example one breaking a grid constraint, is counted and
                ' skipped.
                grid.Rows.Add(drow)
              Catch ex As Exception
                If allErrors.ContainsKey(ex.Message) Then allErrors(ex.Message) += 1 Else allErrors.Add(ex.Message, 1)
                If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - XL - Adding tx to table - {ex.Message} => {ex.StackTrace}{vbCrLf}")
              End Try

            End If

            ' Clearing drow keeps the next sheet row from reusing this one.
            drow = Nothing
          End If
        Next

        dtExcel = Nothing

        ' Shown only when nothing loaded; in that case rows wider than the map suggest the wrong
        ' script was chosen.
        If rowErrors > 0 AndAlso grid.Rows.Count = 0 Then
          '   Possibly filemap errors here
          MessageBox.Show($"{rowErrors} Script Map errors were encountered while loading the file.{ControlChars.CrLf}You are using an incorrect script to load your file. Select the right script from the Scripts dialog.{ControlChars.CrLf}Active layout is:{ControlChars.CrLf}{String.Join(ControlChars.CrLf, (From x In headerMap.Keys Select x & " => " & headerMap(x)).ToArray)}", "Script field count error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

      Else
        '   The source is a CSV file

        Dim delim As String = fileMap.Last.Substring(0, 1)
        ' Computed from the fileMap layout and kept if the header fallback below restores that
        ' same layout.
        Dim highestHeader As Integer = (From x In headerMap.Values Select x).Max
        Dim lineErrors As Integer = 0, dateErrors As Integer = 0

        Dim inputList As Object

        ' Always scans the whole file, even when the map fixes the delimiter.
        inputList = DetectDelimiter(filePath)

        ' Code C gives a comma, V a tab and L a semicolon; any other code uses the delimiter
        ' DetectDelimiter found. The "G" branch would let the parser split on all three.
        dStr = If(delim = "C", ",", If(delim = "V", vbTab, If(delim = "L", ";", If(IsNothing(inputList), "G", CStr(inputList)))))

        ' Read as code page 1252, with quoted fields allowed to contain delimiters.
        Using reader As New TextFieldParser(filePath, Encoding.GetEncoding(1252)) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = If(dStr = "G", {",", vbTab, ";"}, New String() {dStr})}

          ' The first record read on each pass is treated as a header and never becomes a
          ' transaction. The inner loop normally consumes the rest of the file, so this loop
          ' repeats only after the Catch below ends a pass early.
          While Not reader.EndOfData
            Try
              '   1.0.2.7 - 08/Feb/22 - Load header map

              curFieldArray = reader.ReadFields

              Try

                ' Same rebuild rules as the spreadsheet flow: map supported names found in this
                ' record, or, when none are, fall back in the Catch to the fileMap layout.
                If curFieldArray.Intersect(headerMap.Keys).Count = 0 Then

                  headerMap.Clear()

                  Array.ForEach(curFieldArray, Sub(f)
                                                 If supportFields.Contains(f) Then headerMap.Add(f, Array.IndexOf(curFieldArray, f))
                                               End Sub)

                  highestHeader = (From x In headerMap.Values Select x).Max

                ElseIf curFieldArray(0).Trim.Equals("Date") Then
                  '   Either the list length is between 8 & 9 or all fields in the header row should be standard
                  If {8, 9}.Contains(curFieldArray.Intersect(supportFields).Count) OrElse curFieldArray.Intersect(supportFields).Count.Equals(curFieldArray.Count) Then
                    Dim expectedFieldCount As Integer = curFieldArray.Intersect(supportFields).Count
                    headerMap.Clear()

                    Array.ForEach(curFieldArray, Sub(f)
                                                   headerMap.Add(f, Array.IndexOf(curFieldArray, f))
                                                 End Sub)

                    highestHeader = (From x In headerMap.Values Select x).Max
                  End If

                End If

                ' These two header sets add day-month-name-year formats, for example "5 Jan 2021",
                ' on top of the culture patterns.
                If curFieldArray.Intersect({"Date", "Type", "Description", "Amount", "Balance"}).Count = 5 OrElse curFieldArray.Intersect({"Date", "Type", "Description", "Paid Out", "Paid In", "Balance"}).Count = 6 Then
                  allDateFormats.AddRange({"d MMM yyyy", "dd MMM yyyy"})
                End If

              Catch mex As Exception
                ' Reloads the fileMap layout only when the rebuild left the map empty.
                If headerMap.Keys.Count = 0 Then
                  Array.ForEach(fileMap.First.Split(","c), Sub(check)
                                                             headerMap.Add(check.Split(";"c).First.Trim, CInt(check.Split(";"c).Last.Trim))
                                                           End Sub)
                End If
                If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - Error Parsing filemap - {mex.Message} => {mex.StackTrace}{vbCrLf}")
              End Try

              ' Compares the header record only, not each data line.
              If curFieldArray.Count > highestHeader Then lineErrors += 1

              ' Each later record becomes at most one grid row.
              While Not reader.EndOfData

                curFieldArray = reader.ReadFields

                ' ToArray copies the keys so the loop does not depend on later changes to the map;
                ' a key equal to the delimiter code is skipped.
                For Each key As String In headerMap.Keys.Where(Function(x) Not x.Equals(delim)).ToArray

                  idx = headerMap(key)

                  Try

                    Select Case key
                      Case "Date"
                        ' Only the Date case creates drow, so Date must come before the other keys
                        ' in the map. Fields processed before it throw on the Nothing row and are
                        ' only logged.
                        If String.IsNullOrEmpty(curFieldArray(idx)) Then Exit For
                        If Date.TryParseExact(curFieldArray(idx).Trim, If(dateFormat = "Default", allDateFormats.ToArray, {dateFormat}), Nothing, DateTimeStyles.None, curDate) Then
                          drow = grid.NewRow
                          ' A date later than now is moved back one year, as in the spreadsheet
                          ' flow.
                          drow("Date") = If((curDate.ToOADate > Date.Now.ToOADate), curDate.AddYears(-1), curDate)
                        Else
                          ' A bad date stops the record, which is then dropped because drow is
                          ' Nothing.
                          dateErrors += 1
                          Exit For
                        End If
                      Case "Amount (Credit)", "Amount (Debit)", "Amount (Single)", "Amount", "Credit", "Debit"
                        Dim amt As Decimal
                        ' A missing or empty amount field leaves Amount untouched, so another
                        ' amount column can supply it.
                        If idx >= curFieldArray.Count OrElse String.IsNullOrEmpty(curFieldArray(idx)) Then Exit Select
                        ' The UI culture is tried first, then the current culture. With a French
                        ' current culture, "12.50" fails both tries and reaches the fallback
                        ' below.
                        If Decimal.TryParse(curFieldArray(idx), NumberStyles.Currency, CultureInfo.CurrentUICulture, amt) OrElse
                          Decimal.TryParse(curFieldArray(idx), NumberStyles.Currency, Nothing, amt) Then
                          drow("Amount") = amt * If(key.ToLower.Contains("debit") AndAlso amt > 0 OrElse key.ToLower.Contains("credit") AndAlso amt < 0, -1, 1)

                          '   1.0.1.6 : 17/Jan/21 => Add TRNTYPE support.
                          drow("TRNTYPE") = If(CDec(drow("Amount")) > 0, "CREDIT", "DEBIT")
                        Else
                          ' The separator guesses the culture: a "." selects en-US and a "," alone
                          ' selects fr-FR, so "12,50" becomes 12.50. A value that parses in
                          ' neither stays unset.
                          Dim curClture As CultureInfo = If(curFieldArray(idx).Contains("."), New CultureInfo("en-US"), If(curFieldArray(idx).Contains(","), New CultureInfo("fr-FR"), CultureInfo.CurrentCulture))
                          If Decimal.TryParse(curFieldArray(idx), NumberStyles.Currency, curClture, amt) OrElse
                            Decimal.TryParse(curFieldArray(idx), NumberStyles.Any, curClture, amt) OrElse
                            Decimal.TryParse(curFieldArray(idx), NumberStyles.Any, curClture, amt) Then
                            drow("Amount") = amt * If(key.ToLower.Contains("debit") AndAlso amt > 0 OrElse key.ToLower.Contains("credit") AndAlso amt < 0, -1, 1)
                            drow("TRNTYPE") = If(CDec(drow("Amount")) > 0, "CREDIT", "DEBIT")
                          End If
                        End If
                      Case "MEMO", "MEMO1", "MEMO2"
                        If String.IsNullOrEmpty(curFieldArray(idx)) OrElse idx >= curFieldArray.Count Then Exit Select
                        drow("Memo") = Regex.Replace(If(IsDBNull(drow("Memo")), curFieldArray(idx), String.Join(" ", {drow("Memo"), curFieldArray(idx)})), "\s+", " ")
                      Case "FITID", "Currency", "Account", "Reference", "Payee", "Memo", "Details", "TRNTYPE", "Description"
                        ' TRNTYPE, Currency and Account shift one field right when a record has
                        ' extra fields. With highestHeader 5, a seven-field record gives 6 > 5, so
                        ' Currency at index 3 is read from index 4.
                        If {"TRNTYPE", "Amount", "Currency", "Account"}.Contains(key) AndAlso (curFieldArray.Count - 1) > highestHeader Then idx += 1

                        If String.IsNullOrEmpty(curFieldArray(idx)) OrElse idx >= curFieldArray.Count Then Exit Select
                        ' Details goes to Payee; Description goes to Memo when Payee is mapped,
                        ' else to Payee. Runs of whitespace are collapsed to one space.
                        drow(If(key.Equals("Details"), "Payee", If(key.Equals("Description"), If(headerMap.ContainsKey("Payee"), "Memo", "Payee"), key))) = Regex.Replace(curFieldArray(idx).Trim, "\s+", " ")
                      Case "CheckNo"
                        If String.IsNullOrEmpty(curFieldArray(idx).Trim) OrElse Not IsNumeric(curFieldArray(idx).Trim) Then Exit Select
                        ' Overwrites any earlier Memo, Reference and TRNTYPE for this record.
                        drow("Memo") = $"Check No. {curFieldArray(idx)}" : drow("Reference") = curFieldArray(idx).Trim : drow("TRNTYPE") = "CHECK"
                      Case "Balance"
                        '   1.0.1.7 : 30/Jan/21 - Add support for Balance field
                        If Not String.IsNullOrEmpty(curFieldArray(idx)) AndAlso idx < curFieldArray.Count Then
                          Dim balance As Decimal = 0
                          If Decimal.TryParse(curFieldArray(idx).Trim, NumberStyles.Any, If(curFieldArray(idx).Contains("."), New CultureInfo("en-US"), If(curFieldArray(idx).Contains(","), New CultureInfo("fr-FR"), CultureInfo.CurrentCulture)), balance) Then
                            ' The culture is chosen from the separator, as for amounts; Currency
                            ' and Account must already be set on drow or the conversion throws.
                            balanceList.Add(New DBalance With {.tDate = drow("Date"), .bCur = CStr(drow("Currency")), .act = drow("Account"), .Amount = balance})
                          End If
                        End If
                    End Select

                  Catch lex As Exception
                    ' Unlike the spreadsheet flow, field errors here are only logged and not added
                    ' to allErrors, so they never reach the user.
                    If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - Error adding tx. Key: {key} - {lex.Message} => {lex.StackTrace}{vbCrLf}")
                  End Try
                Next

                ' Same finishing steps as the spreadsheet flow: nonzero amounts only, a FITID
                ' numbered per day, and account and currency fallbacks.
                If Not IsNothing(drow) AndAlso CDec(drow("Amount")) <> 0 Then
                  Try
                    If IsDBNull(drow("FITID")) Then
                      '   Assign a FITID
                      curDate = CDate(drow("Date"))
                      dStr = curDate.ToString("yyyyMMdd")
                      If accFITIDCounter.ContainsKey(dStr) Then accFITIDCounter(dStr) += 1 Else accFITIDCounter.Add(dStr, 1)

                      drow("FITID") = String.Format("FITID{0}{1:D3}", dStr, accFITIDCounter(dStr))
                      dStr = Nothing
                    End If
                    drow("Account") = If(IsDBNull(drow("Account")), defAccount, CStr(drow("Account")))
                    drow("Currency") = If(IsDBNull(drow("Currency")), currency, CStr(drow("Currency")))
                    grid.Rows.Add(drow)
                  Catch ex As Exception
                    If allErrors.ContainsKey(ex.Message) Then allErrors(ex.Message) += 1 Else allErrors.Add(ex.Message, 1)
                    If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - Final items -FITID, Account & Currency - {ex.Message} => {ex.StackTrace}{vbCrLf}")
                  End Try
                End If
                ' Reset so a record whose Date fails cannot add the previous row again.
                drow = Nothing
              End While
            Catch ex As Exception
              ' Exceptions escaping the inner loop, such as a malformed line from ReadFields, end
              ' this pass. The outer loop then reads the next record as a header again.
              If allErrors.ContainsKey(ex.Message) Then allErrors(ex.Message) += 1 Else allErrors.Add(ex.Message, 1)
              If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - Error in main loop - {ex.Message} => {ex.StackTrace}{vbCrLf}")
              drow = Nothing
            End Try
          End While
        End Using

        ' Only the first matching case is shown, and only when no rows loaded: header width errors
        ' when no date failed, then date errors, then collected exception messages, then a generic
        ' message.
        If lineErrors > 0 AndAlso grid.Rows.Count = 0 AndAlso dateErrors <= 0 Then
          '   Possibly filemap errors here
          MessageBox.Show($"{lineErrors} Script Map errors were encountered while loading the file. You are using an incorrect script to load your file. Select the correct script from the Scripts dialog.{vbCrLf}{vbCrLf}Active layout is:{vbCrLf}{vbCrLf} {String.Join(vbCrLf, (From x In headerMap.Keys Select x & " => " & headerMap(x)).ToArray)}", "Script field count error.", MessageBoxButtons.OK, If(grid.Rows.Count > 0, MessageBoxIcon.Information, MessageBoxIcon.Error))
        ElseIf dateErrors > 0 AndAlso grid.Rows.Count = 0 Then
          '   Date field errors
          MessageBox.Show($"{dateErrors} errors encountered parsing the date field while loading the file. Set the Date Format in the box above the script stack before loading the file.{vbCrLf}{vbCrLf}Active script layout is:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, (From x In headerMap.Keys Select x & " => " & headerMap(x)).ToArray)}", "Date parse error(s)", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf grid.Rows.Count = 0 AndAlso allErrors.Count > 0 Then
          '   1.0.0.5 : 10/Jun/20 - Show errors to user if no txs are captured in grid
          MessageBox.Show($"Error processing {allErrors.Count} transactions. Error messages:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, (From x In allErrors.Keys Select x & " => " & allErrors(x)).ToArray)}", "File does/may not contain any transactions.")
        ElseIf grid.Rows.Count = 0 Then

          MessageBox.Show("Could not parse file transactions. Please send sample file to support.",
                          "Unable to parse file.", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

      End If

      ' Both flows meet here; the caller's tables are only post-processed and a summary returned
      ' when at least one row loaded.
      If grid.Rows.Count > 0 Then

        progress.Text = "Ready ... "
        ' Sorts only the view; the rows keep their insertion order.
        grid.DefaultView.Sort = "Date, FITID ASC"

        ' One accounts row is written for each distinct account and currency pair found in the
        ' grid.
        Dim allAccounts() As String = (From x In grid.Rows Where Not IsDBNull(CType(x, DataRow)("Account")) Select CStr(CType(x, DataRow)("Account"))).ToArray.Distinct.ToArray
        For Each shAcc As String In allAccounts

          Dim accountCurrencies() As String = (From x In grid.Rows Where CType(x, DataRow)("Account").Equals(shAcc) Select CStr(CType(x, DataRow)("Currency"))).ToArray.Distinct.ToArray
          For Each accCurrency As String In accountCurrencies
            Try
              ' The summed amounts are used as the balance when the file gave no Balance reading
              ' for this pair.
              Dim accountTotal As Decimal = (From x In grid.Rows Where CStr(CType(x, DataRow)("Account")).Equals(shAcc) AndAlso CStr(CType(x, DataRow)("Currency")).Equals(accCurrency) Select CDec(CType(x, DataRow)("Amount"))).Sum
              ' Ordering by date keeps the order of equal dates, and DefaultIfEmpty yields an
              ' empty DBalance with a Nothing account when there are no readings.
              Dim lastBalance As DBalance = (From x In balanceList Where x.act.Equals(shAcc) AndAlso x.bCur.Equals(accCurrency) Order By x.tDate Select x).DefaultIfEmpty(New DBalance).Last
              ' When several readings share the latest date, this takes the first one added, which
              ' is the earliest of them in the file.
              lastBalance = If(Not IsNothing(lastBalance), (From q In balanceList Where q.act.Equals(lastBalance.act) AndAlso q.bCur.Equals(lastBalance.bCur) AndAlso q.tDate.Equals(lastBalance.tDate) Select q).FirstOrDefault, New DBalance)

              impRow = accounts.NewRow
              ' The columns are filled positionally as account, account again, type, currency and
              ' balance; the type follows the "CC" suffix of the map.
              impRow.ItemArray = {shAcc, shAcc, If(fileMap.Last.EndsWith("CC"), "Credit Card", "Current / Checking"), accCurrency, If(IsNothing(lastBalance) OrElse IsNothing(lastBalance.act), accountTotal, lastBalance.Amount)}
              accounts.Rows.Add(impRow)

            Catch ex As Exception
              If DebugFlag Then File.AppendAllText(DebugLogFolder, $"{My.Computer.Clock.GmtTime} - Error adding account - {ex.Message} => {ex.StackTrace}{vbCrLf}")
            End Try
          Next
        Next

        ' Sorted so that First and Last in the result are the earliest and latest transaction
        ' dates.
        Dim allDates As List(Of Date) = (From x In grid.Rows Where Not IsDBNull(CType(x, DataRow)("Date")) Select CDate(CType(x, DataRow)("Date"))).OrderBy(Function(q) q).ToList
        '   May return multiple currencies if transactions for multiple currencies are present in the input file
        Dim allCurrencies As List(Of String) = (From x In grid.Rows Where Not IsDBNull(CType(x, DataRow)("Currency")) Select CStr(CType(x, DataRow)("Currency"))).ToArray.Distinct.ToList
        ' A file holding a single currency other than the supplied one makes that currency the
        ' primary one.
        If allCurrencies.Count = 1 AndAlso Not allCurrencies.First.Equals(currency) Then
          '   Fix single currency correctly captured in the input file
          currency = allCurrencies.First
        End If

        GC.WaitForPendingFinalizers()
        GC.Collect()

        ' multiCurrency compares the file's currencies with the primary one. A file with only USD
        ' and a supplied EUR gives USD and False; USD and GBP keep EUR and give True.
        Return New Dictionary(Of String, Object) From {
          {"startDate", allDates.First}, {"endDate", allDates.Last},
          {"rates", Nothing}, {"acType", If(fileMap.Last.EndsWith("CC"), "CC", "CR")},
          {"priCur", currency},
          {"multiCurrency", allCurrencies.Union({currency}).Distinct.Count > 1},
          {"accountNumber", Nothing}
        }

      End If
      '   1.0.2.6 : 19/Jan/22 - Amend method to a function and return a null Dictionary
      Return Nothing

    End With

  End Function

  '   1.0.0.5 : Amend to allow detection of 3 common delimiters
  Private Shared Function DetectDelimiter(filepath As String) As Object

    'create counters
    Dim counters As New Dictionary(Of String, Integer)() From {{"cm", 0}, {"tb", 0}, {"sc", 0}}
    ' Sums, over every line of the file, how many pieces a comma, a tab and a semicolon split it
    ' into, and returns the delimiter with the largest total. A line with three commas adds 4 to
    ' the comma count and 1 to each of the others.
    Dim currline As String = Nothing

    'read line and count fields per delimiter
    Using reader As New StreamReader(filepath)
      While Not reader.EndOfStream
        Try
          currline = reader.ReadLine()
          counters("cm") += currline.Split(","c).Count
          counters("tb") += currline.Split(ControlChars.Tab).Count
          counters("sc") += currline.Split(";"c).Count
        Catch ex As Exception
        End Try
      End While
    End Using
    'Return delimiter
    Dim positionOfBiggestValue As String = counters.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
    ' On ties the later counter wins, so a file with no delimiters at all, where every total is
    ' equal, returns ";".
    If positionOfBiggestValue = "cm" Then
      Return ","
    ElseIf positionOfBiggestValue = "tb" Then
      Return vbTab
    Else
      Return ";"
    End If

  End Function

  ''' <summary>
  ''' Parses an amount, first with the current culture and then with every specific culture. A value
  ''' in parentheses is made negative when the first step succeeds on a value that came out
  ''' positive. If nothing parses, it returns 0.
  ''' </summary>
  Public Function ParseDecimal(value As String) As Double

    '   Parse the number string into a number/string array
    '   1.0.2.3 : 15/Sep/21 => Improves decimal string clean.

    Dim amt As Double = 0
    Dim strapp As String = String.Empty
    Dim intArray As String() = New String(0) {}
    ' Keeps only digits, ".", "," and spaces, so "USD (12.50)" becomes " 12.50" for the second
    ' attempt.
    intArray(0) = New String(value.ToCharArray.Where(Function(x) IsNumeric(x) OrElse {".", ",", " "}.Contains(CStr(x))).Select(Function(w) w).ToArray)
    Dim ds As String = String.Join(strapp, intArray)

    ' "USD (12.50)" fails as written under en-US, the cleaned " 12.50" gives 12.50, and the "(" in
    ' the original turns it into -12.50. A value like "(12.50)" already parses as -12.50 and stays
    ' negative.
    If Double.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, amt) OrElse
      Double.TryParse(ds, NumberStyles.Currency, CultureInfo.CurrentCulture, amt) Then

      '   Debit values have typically been recorded as negative values
      '   1.0.0.6 : 18/Aug/20 => Improve negative value parsing
      Return If(value.Contains("(") AndAlso amt > 0, -1, 1) * amt

    End If

    '   Check against all local cultures
    For Each cult In _cults
      ' The first culture that accepts the original value wins; the parentheses rule is not
      ' applied on this path.
      If Double.TryParse(value, NumberStyles.Currency, cult, amt) Then Return amt
    Next

    ' A failed TryParse sets amt to 0, so an unparsable value returns 0.
    Return amt

  End Function

  ''' <summary>
  ''' Reads the first sheet of a workbook through the ACE 12.0 provider and returns it as
  ''' pipe-separated text lines in a memory stream. Opening and reading errors are not caught here
  ''' and reach the caller.
  ''' </summary>
  Public Function FillGridFromExcel(filepath As String) As MemoryStream

    Dim dtExcel As New DataTable
    Dim cnnCSV As New OleDbConnectionStringBuilder
    cnnCSV.Provider = "Microsoft.ACE.OLEDB.12.0"
    cnnCSV.Provider = "Microsoft.ACE.OLEDB.12.0"
    cnnCSV.DataSource = filepath
    ' HDR=YES makes the first sheet row the column names, so it is not part of the returned text.
    cnnCSV.Add("Extended Properties", "Excel 12.0 Xml;HDR=YES")

    Using connection As New OleDbConnection(cnnCSV.ConnectionString)
    connection.Open()
    ' Only the first table listed in the schema is read.
    Dim dt As DataTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
    Dim fsearchCommand = "SELECT * FROM [" + CStr(dt.Rows(0).Item("TABLE_NAME")) + "]"
    Using oleAdapt As New OleDbDataAdapter(fsearchCommand, connection)
      oleAdapt.Fill(dtExcel)
    End Using
    connection.Close()
    End Using

    Dim sw As New StringBuilder
    Dim miniLine As New List(Of String)
    Dim blobs As New List(Of Byte())
    Dim colTypes As New List(Of String)

    For Each dtRow As DataRow In dtExcel.Rows
      For Each dtCell As DataColumn In dtExcel.Columns

        If colTypes.Count <> dtExcel.Columns.Count Then colTypes.Add(dtCell.DataType.Name)

        ' DBNull becomes an empty string, and "?" is removed before trimming. A row holding "A",
        ' DBNull and " 3 " becomes "A||3".
        miniLine.Add(CStr(If(IsDBNull(dtRow.Item(dtCell.ColumnName)), String.Empty, dtRow.Item(dtCell.ColumnName))).Replace("?", String.Empty).Trim)

      Next
      sw.Append(String.Join("|", miniLine.ToArray) & vbCrLf)
      miniLine.Clear()
    Next

    ' ASCII encoding turns non-ASCII characters into "?" in the returned bytes.
    Return New MemoryStream(Encoding.ASCII.GetBytes(sw.ToString))

  End Function

  ''' <summary>
  ''' Returns True as soon as any installed product registered under the machine's installer
  ''' products key has a ProductName containing "Access database engine", and False otherwise,
  ''' including when the key is absent.
  ''' </summary>
  Public Shared Function CheckForOLEDB() As Boolean

    Dim uninstallPathes = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\Installer\Products")
    If Not uninstallPathes Is Nothing Then
      For Each subKey In uninstallPathes.GetSubKeyNames()
        Using componentKey = uninstallPathes.OpenSubKey(subKey)
          For Each keyname In componentKey.GetValueNames()
            ' The value name is matched without regard to case; registry lookups by name ignore
            ' case, so the upper-cased name finds the same value.
            If keyname.ToUpper = "PRODUCTNAME" Then
              ' The product-name test is case-sensitive.
              If DirectCast(componentKey.GetValue(keyname.ToUpper), String).Contains("Access database engine") Then Return True
            End If
          Next
        End Using
      Next
    End If

    ' No matching product was found, or the installer key could not be opened.
    Return False

  End Function

End Class
