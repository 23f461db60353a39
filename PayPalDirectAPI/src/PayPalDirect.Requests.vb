' Lets the user pick a saved account and a date range, downloads that account's transactions and
' balances over a SOAP API, and loads them into FXTable and accountsTable. Connect checks the
' dates, clears both tables and starts the background worker. The worker decrypts the account's
' credentials and posts a transaction search, one details request per found transaction and a
' balance request, then hands all answers back as one tuple. The completion handler, on the UI
' thread, turns each transaction into a row (plus an optional fee row) and each balance currency
' into an account row, then closes the form with OK. Timer1 drives a progress bar sized by how
' many ticks the last download took, and the other handlers save the fee mode and account choice
' and paint the buttons and side panel.
Partial Public Class PayPalDirect : Inherits System.Windows.Forms.Form
 ''' <summary>
 ''' Transaction rows, built in xwrk_RunWorkerCompleted and cleared on each Connect before the
 ''' download starts.
 ''' </summary>
 Public FXTable As DataTable
 Public accountsTable As DataTable
 ''' <summary>
 ''' Set by Button1_Click as UTC text in the "u" pattern, e.g. "2024-03-01 00:00:01Z"; DoWork swaps
 ''' the space for "T" before posting.
 ''' </summary>
 Public startDate As String
 Public endDate As String
 ''' <summary>
 ''' Timer1 ticks counted during the current download; reset to 0 after every completion and stored
 ''' as Over100 after a successful one.
 ''' </summary>
 Private _tickTime As Integer
 ''' <summary>
 ''' One hover flag shared by Button1 and Button2; the paint handler reads it for whichever button
 ''' is being repainted.
 ''' </summary>
 Private _HasFocus As Boolean, tt As ToolTip  ' fancy buttons

 Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
 Friend WithEvents Button2 As System.Windows.Forms.Button
 Friend WithEvents xwrk As System.ComponentModel.BackgroundWorker

 ''' <summary>
 ''' Builds the GetTransactionDetails envelope for one transaction ID, with the credentials inserted
 ''' untrimmed, unlike GetPayload; embedded expressions are XML-escaped by the literal.
 ''' </summary>
 Public Function GetDetailsPayload(tranID As String) As String
   Dim xml As XDocument = <?xml version="1.0" encoding="UTF-8"?>
                           <SOAP-ENV:Envelope xmlns:SOAP-ENV="http://schemas.xmlsoap.org/soap/envelope/" xmlns:ns1="urn:ebay:apis:eBLBaseComponents" xmlns:ns2="urn:ebay:api:PayPalAPI">
                             <SOAP-ENV:Header>
                               <ns2:RequesterCredentials>
                                 <ns1:Credentials>
                                   <ns1:Username><%= UserID %></ns1:Username>
                                   <ns1:Password><%= UserWord %></ns1:Password>
                                   <ns1:Signature><%= UserSig %></ns1:Signature>
                                 </ns1:Credentials>
                               </ns2:RequesterCredentials>
                             </SOAP-ENV:Header>
                             <SOAP-ENV:Body>
                               <ns2:GetTransactionDetailsReq>
                                 <ns2:GetTransactionDetailsRequest>
                                   <ns1:Version>65.1</ns1:Version>
                                   <ns2:TransactionID><%= tranID %></ns2:TransactionID>
                                 </ns2:GetTransactionDetailsRequest>
                               </ns2:GetTransactionDetailsReq>
                             </SOAP-ENV:Body>
                           </SOAP-ENV:Envelope>
   Return xml.ToString
 End Function

 ''' <summary>
 ''' Builds the TransactionSearch envelope with trimmed credentials; stDate and enDate must already
 ''' be xs:dateTime text, which xwrk_DoWork derives from startDate and endDate.
 ''' </summary>
 Public Function GetPayload(stDate As String, enDate As String) As String
   Dim xml As XElement = <soapenv:Envelope xmlns:soapenv="http://schemas.xmlsoap.org/soap/envelope/" xmlns:ns="urn:ebay:api:PayPalAPI" xmlns:ebl="urn:ebay:apis:eBLBaseComponents" xmlns:cc="urn:ebay:apis:CoreComponentTypes" xmlns:ed="urn:ebay:apis:EnhancedDataTypes">
                            <soapenv:Header>
                              <ns:RequesterCredentials>
                                <ebl:Credentials>
                                  <ebl:Username><%= UserID.Trim %></ebl:Username>
                                  <ebl:Password><%= UserWord.Trim %></ebl:Password>
                                  <ebl:Signature><%= UserSig.Trim %></ebl:Signature>
                                </ebl:Credentials>
                              </ns:RequesterCredentials>
                            </soapenv:Header>
                            <soapenv:Body>
                              <ns:TransactionSearchReq>
                                <ns:TransactionSearchRequest>
                                  <ns:StartDate><%= stDate %></ns:StartDate>
                                  <ns:EndDate><%= enDate %></ns:EndDate>
                                  <ebl:DetailLevel>ReturnAll</ebl:DetailLevel>
                                  <ebl:ErrorLanguage>en_US</ebl:ErrorLanguage>
                                  <ebl:Version>94.0</ebl:Version>
                                </ns:TransactionSearchRequest>
                              </ns:TransactionSearchReq>
                            </soapenv:Body>
                          </soapenv:Envelope>
   Return xml.ToString
 End Function

 Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
   ' Percent is ticks over expected ticks times 100, with 37 expected when no download has been
   ' timed yet; e.g. Over100 = 40 and the 10th tick give CInt(10 / 40 * 100) = 25.
   _tickTime += 1 : Dim pv As Integer = CInt(_tickTime / If(My.Settings.Over100 = 0, 37, My.Settings.Over100) * 100)
   ' The bar stays hidden until the percent rises above 0 and is capped at 99, so a download
   ' slower than the last one holds at 99 instead of exceeding the bar's range.
   ProgressBar1.Visible = 0 < pv : ProgressBar1.Value = If(99 < pv, 99, pv)
 End Sub

 Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
   ' ToOADate compares date and time together; an end before the start or after now marks
   ' calEndDate and stops before anything is cleared.
   If calEndDate.Value.ToOADate < calStartDate.Value.ToOADate OrElse calEndDate.Value.ToOADate > DateTime.Now.ToOADate Then
    ErrorProvider1.SetError(calEndDate, "End date should " & If(calEndDate.Value.ToOADate < calStartDate.Value.ToOADate, "be AFTER start date.", "NOT be in the future.")) : Exit Sub
   End If
   ' Each Panel2 error is cleared on its own, so one failing control does not stop the rest. A copy
   ' of the list is walked: on Mono each SetError adds the provider's icon control to Panel2.
   For Each p As Control In SplitContainer1.Panel2.Controls.Cast(Of Control).ToList : Try : ErrorProvider1.SetError(p, Nothing) : Catch ex As Exception : End Try : Next
  ' Old rows are removed before the download, so a failed download leaves both tables empty.
  FXTable.Rows.Clear() : accountsTable.Rows.Clear() : ErrorProvider1.SetError(Label5, Nothing) ' refresh on button click
  ' The dates are made UTC first so the "Z" written by the "u" pattern is true; accountValue is
  ' read here on the UI thread because DoWork runs on a worker thread.
  startDate = calStartDate.Value.ToUniversalTime().ToString("u") : endDate = calEndDate.Value.ToUniversalTime().ToString("u") : accountValue = CStr(ComboBox1.SelectedItem)
  ' Both buttons stay disabled until RunWorkerCompleted, which keeps a second RunWorkerAsync from
  ' being called while the worker is busy.
  Button1.Enabled = False : Button2.Enabled = False : xwrk.RunWorkerAsync()
 End Sub

 Private Sub xwrk_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles xwrk.DoWork
  ' Posts the three calls for the chosen account and dates; the rows are made on completion.
  Invoke(Sub() Timer1.Start())
  ' Each pdsettings entry is "^"-separated with the account name first; the first entry whose name
  ' matches accountValue is used, and its fields 1 to 3 hold the encrypted user ID, password and
  ' signature.
  Dim creds As String() = (From x As String In My.Settings.pdsettings Where x.Split("^"c).First.Trim = accountValue Select x.Split("^"c)).FirstOrDefault
  ' Exceptions thrown in DoWork reach RunWorkerCompleted as e.Error and are shown on Label5.
  If creds Is Nothing OrElse creds.Length < 4 Then Throw New ApplicationException("No API credentials are saved for " & accountValue & ".")
  Using safe As New StringSafe : UserID = safe.DecryptString(creds(1)) : UserWord = safe.DecryptString(creds(2)) : UserSig = safe.DecryptString(creds(3)) : End Using
  ' The "u" texts become xs:dateTime, e.g. "2024-03-01 00:00:01Z" gives "2024-03-01T00:00:01Z".
  Dim found = Post(GetPayload(startDate.Replace(" ", "T"), endDate.Replace(" ", "T"))).Descendants.Where(Function(w) w.Name.LocalName = "PaymentTransactions")
  ' Each found transaction is paired with its details answer, one Post each in search order, so N
  ' transactions cost N + 2 requests; the balance answer is the tuple's second item.
  e.Result = Tuple.Create(found.Select(Function(b) {b, Post(GetDetailsPayload(b.Descendants.First(Function(w) w.Name.LocalName = "TransactionID").Value))}).ToList, Post(GetBalancePayload()))
 End Sub

 Private Function Post(payload As String) As XElement
  ' The endpoint is the setting ApiUrl. An answer whose Ack is not Success stops the download with its messages.
  Using wc As New Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
   wc.Headers(Net.HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
   ' UploadString throws on transport or HTTP errors and XElement.Parse on a non-XML body; either
   ' ends the download through e.Error.
   Dim answer As XElement = XElement.Parse(wc.UploadString(My.Settings.ApiUrl, payload))
   Dim ack As String = answer.Descendants.Where(Function(w) w.Name.LocalName = "Ack").Select(Function(w) w.Value).FirstOrDefault
   ' StartsWith also lets "SuccessWithWarning" through, and an answer without any Ack element is
   ' returned unchecked; all LongMessage texts are joined with spaces into one message.
   If Not String.IsNullOrEmpty(ack) AndAlso Not ack.StartsWith("Success") Then Throw New ApplicationException(String.Join(" ", answer.Descendants.Where(Function(w) w.Name.LocalName = "LongMessage").Select(Function(w) w.Value)))
   Return answer
  End Using
 End Function

 Private Sub xwrk_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles xwrk.RunWorkerCompleted
  ' Controls are restored before the error check, so an error return still leaves the form usable.
  Timer1.Stop() : ProgressBar1.Visible = False : Button1.Enabled = True : Button2.Enabled = True
  If e.Error IsNot Nothing Then Label5.Text = e.Error.Message : ErrorProvider1.SetError(Label5, e.Error.Message) : _tickTime = 0 : Exit Sub
  ' The ticks this download took size the progress bar of the next one.
  My.Settings.Over100 = _tickTime : _tickTime = 0 : My.Settings.Save()
  Dim answers As Tuple(Of List(Of XElement()), XElement) = e.Result, inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
  ' Returns the first descendant with the given local name parsed in invariant culture, or 0 when
  ' there is none; a present but non-numeric value throws here.
  Dim amount As Func(Of XElement, String, Decimal) = Function(x, n) x.Descendants.Where(Function(w) w.Name.LocalName = n).Select(Function(w) Decimal.Parse(w.Value, inv)).FirstOrDefault
  ' These lists are rebuilt before the first AddRow call, so each download starts from fresh
  ' values.
  disTypes = New Concurrent.ConcurrentBag(Of String)({"authorization", "order"}) : disStats = New Concurrent.ConcurrentBag(Of String)({"Pending", "Denied", "Failed", "Canceled", "Reversed"})
  addRowsErrors = New List(Of String)
  For Each pair As XElement() In answers.Item1
   ' pair(0) is the search result element and pair(1) the whole details answer for it.
   Dim b As XElement = pair(0), gross As XElement = b.Descendants.First(Function(w) w.Name.LocalName = "GrossAmount")
   Dim r As DataRow = FXTable.NewRow
   r("Date") = Date.Parse(b.Descendants.First(Function(w) w.Name.LocalName = "Timestamp").Value) : r("FITID") = b.Descendants.First(Function(w) w.Name.LocalName = "TransactionID").Value
   ' PPDFees: 0 fees as rows of their own beside the gross, 1 gross only, 2 net only.
   r("Amount") = If(My.Settings.PPDFees = 2, amount(b, "NetAmount"), amount(b, "GrossAmount")) : r("Currency") = gross.Attribute("currencyID").Value
   ' Zero counts as DEBIT; in mode 2 the sign follows the net amount.
   r("TRNTYPE") = If(CDec(r("Amount")) > 0, "CREDIT", "DEBIT")
   GetMemo(b, pair(1), r)
   Dim mpr As Dictionary(Of String, String) = GenericMemPayRef(b, pair(1))
   If mpr.ContainsKey("payee") Then r("Payee") = mpr("payee")
   ' The generic reference is used only when GetMemo left Reference as DBNull.
   If IsDBNull(r("Reference")) AndAlso mpr.ContainsKey("reference") Then r("Reference") = mpr("reference")
   GetInvoicePayee(pair(1), b)
   AddRow(FXTable, r)
   ' A fee row is added only in mode 0 and only for a non-zero fee; it copies the parent row's
   ' date, memo, reference and currency.
   If My.Settings.PPDFees = 0 AndAlso amount(b, "FeeAmount") <> 0 Then
    Dim f As DataRow = FXTable.NewRow
    ' ItemArray is positional, so this order must match FXTable's column order; the FITID gets
    ' "_fee", e.g. "7AB" becomes "7AB_fee", keeping it apart from the parent row.
    f.ItemArray = {r("cb"), r("Date"), DBNull.Value, r("FITID") & "_fee", "PayPal fee: " & CStr(r("Memo")), "PayPal", r("Reference"), "FEE", amount(b, "FeeAmount"), r("Currency"), 1, accountValue, "N"}
    AddRow(FXTable, f)
   End If
  Next
  AddRow(FXTable, Nothing)
  ' One account row a currency held, e.g. GBP and USD give two rows of the same account.
  Dim bal As XElement = answers.Item2, holdings = bal.Descendants.Where(Function(w) w.Name.LocalName = "BalanceHoldings").ToList
  ' Plain Balance elements are used only when no BalanceHoldings exist; with neither, no account
  ' row is added.
  For Each h As XElement In If(holdings.Count > 0, holdings, bal.Descendants.Where(Function(w) w.Name.LocalName = "Balance").ToList)
   accountsTable.Rows.Add(accountValue, accountValue, "CR", h.Attribute("currencyID").Value, Decimal.Parse(h.Value, inv))
  Next
  ' The balance timestamp is used when present, otherwise the chosen end date.
  ledgerEnd = bal.Descendants.Where(Function(w) w.Name.LocalName = "BalanceTimeStamp").Select(Function(w) Date.Parse(w.Value)).DefaultIfEmpty(calEndDate.Value).First
  ' Setting DialogResult closes the form when it was shown with ShowDialog.
  DialogResult = DialogResult.OK
 End Sub

 Private Sub RadioButton_CheckedChanged(sender As Object, e As EventArgs) Handles _
   RadioButton1.CheckedChanged, RadioButton2.CheckedChanged, RadioButton3.CheckedChanged
  Dim rb As RadioButton = TryCast(sender, RadioButton)
  ' The mode comes from the caption prefix: "Fee" gives 0, "Gross" 1, anything else 2; it is saved
  ' at once so the next download uses it.
  If rb IsNot Nothing Then My.Settings.PPDFees = If(rb.Text.StartsWith("Fee"), 0, If(rb.Text.StartsWith("Gross"), 1, 2)) : My.Settings.Save()
 End Sub

 Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
  ' Connect is enabled only for a real account, not for empty text or the "Add New Account" entry.
  Button1.Enabled = Not String.IsNullOrEmpty(DirectCast(sender, ComboBox).Text) AndAlso
   Not DirectCast(sender, ComboBox).Text.Equals("Add New Account")
  ' Choosing "Add New Account" opens the settings dialog; any other choice is saved as pdaccount
  ' for the next session.
  If DirectCast(sender, ComboBox).Text.Equals("Add New Account") Then
   Using s As New AccountSettings : With s
     ' The form is disabled while the dialog is open and enabled again after it closes, whatever
     ' its result.
     .PayPalDirectCombo = Me.ComboBox1 : Me.Enabled = False
     If s.ShowDialog() = DialogResult.OK Then ' assume someone wants to add new account
      ' The list is rebuilt from pdsettings with each account name once, then "Sandbox" and "Add
      ' New Account" are appended at the end.
      ComboBox1.Items.Clear() : Dim sa As Specialized.StringEnumerator = My.Settings.pdsettings.GetEnumerator
      Do While sa.MoveNext
       With sa.Current : If Not String.IsNullOrEmpty(.ToString) AndAlso
           Not ComboBox1.Items.Contains(.ToString.Split("^"c).First.Trim) Then _
           ComboBox1.Items.Add(.ToString.Split("^"c).First.Trim)
       End With : Loop : ComboBox1.Items.Add("Sandbox") : ComboBox1.Items.Add("Add New Account")
      ' Inside With s, .ComboBox1 is the dialog's own combo; selecting its text raises this
      ' handler again, which saves the new account as pdaccount.
      ComboBox1.SelectedItem = .ComboBox1.Text
     Else ' default back to last account if any 
      ' Falls back to the last saved account; IndexOf gives -1, clearing the selection, when that
      ' account is no longer listed.
      If String.IsNullOrEmpty(My.Settings.pdaccount) Then
       ComboBox1.SelectedIndex = -1
      Else : ComboBox1.SelectedIndex = ComboBox1.Items.IndexOf(My.Settings.pdaccount) : End If
     End If : End With
   End Using
   Me.Enabled = True
  Else : My.Settings.pdaccount = ComboBox1.Text : End If
 End Sub

 Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
  ' Setting DialogResult closes a form shown with ShowDialog; any exception from it is discarded.
  Try : Me.DialogResult = DialogResult.Cancel : Catch : End Try
 End Sub

 Private Sub SplitContainer1_Paint(sender As Object, e As PaintEventArgs) Handles SplitContainer1.Paint
  SplitContainer1.Panel1.BackColor = Color.Transparent : SplitContainer1.Panel2.BackColor = Color.Transparent
  ' The brush rectangle swaps width and height and the brush is then rotated 90 degrees, so the
  ' blend runs vertically: Khaki over the first half, fading to SaddleBrown at the far end.
  Using g As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, SplitContainer1.Height, SplitContainer1.Width),
   Color.Khaki, Color.SaddleBrown, 0.0F, False)
  With g : .InterpolationColors = New Drawing2D.ColorBlend With {.Positions = {0.0F, 0.5F, 1.0F},
   .Colors = {Color.Khaki, Color.Khaki, Color.SaddleBrown}} : .GammaCorrection = True : .RotateTransform(90.0F) : End With
  e.Graphics.FillRectangle(g, New Rectangle(0, 0, DirectCast(sender, SplitContainer).Width, DirectCast(sender, SplitContainer).Height))
  e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.Default
  Using fP As New Font("Tahoma", 34, FontStyle.Italic Or FontStyle.Bold), fApi As New Font("Tahoma", 10, FontStyle.Bold)
  ' The white "P", drawn first and offset by a pixel, shows as a light edge behind the blue one.
  e.Graphics.DrawString("P", fP, Brushes.White, New Point(1, 51))
  e.Graphics.DrawString("P", fP, Brushes.Blue, New Point(0, 53))
  e.Graphics.DrawString("API", fApi, Brushes.Orange, New Point(7, 110))
  End Using
  End Using
 End Sub

 Private Sub Button1_MouseHover(sender As System.Object, e As System.EventArgs) Handles Button1.MouseHover, Button2.MouseHover
  _HasFocus = True : DirectCast(sender, Control).Refresh()
 End Sub

 Private Sub Button1_MouseLeave(sender As System.Object, e As System.EventArgs) Handles Button1.MouseLeave, Button2.MouseLeave
  _HasFocus = False : DirectCast(sender, Control).Refresh()
 End Sub

 Private Sub Button1_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles Button1.Paint, Button2.Paint
  Dim g As Graphics = e.Graphics, rect As New Rectangle(Point.Empty, DirectCast(sender, Control).Size), br1 As Color, br2 As Color
  br1 = If(_HasFocus, Color.DarkOrange, Color.Khaki) : br2 = If(_HasFocus, Color.LemonChiffon, Color.SaddleBrown)
  ' A disabled button gets a gray gradient whether or not it is hovered.
  If Not DirectCast(sender, Control).Enabled Then br1 = Color.LightGray : br2 = Color.Gray
  Using gBrush As Drawing.Brush = New Drawing2D.LinearGradientBrush(rect, br1, br2, Drawing2D.LinearGradientMode.Vertical)
   Using sFormat As Drawing.StringFormat = New Drawing.StringFormat() With {.Alignment = Drawing.StringAlignment.Center, .LineAlignment = Drawing.StringAlignment.Center}
   g.FillRectangle(gBrush, rect)
   ' The caption is chosen by control name, so renaming either button drops its text.
   Select Case DirectCast(sender, Control).Name
    Case "Button1"
     Using f As New Font("Tahoma", 11, If(DirectCast(sender, Control).Enabled, FontStyle.Bold, FontStyle.Italic)), b As New SolidBrush(If(DirectCast(sender, Control).Enabled, Color.DarkGreen, Color.Gray))
      e.Graphics.DrawString("Connect", f, b, DirectCast(sender, Control).ClientRectangle, sFormat)
     End Using
    Case "Button2"
     Using f As New Font("Tahoma", 10, If(DirectCast(sender, Control).Enabled, FontStyle.Bold, FontStyle.Italic))
      e.Graphics.DrawString("Exit / Close", f, Brushes.Black, DirectCast(sender, Control).ClientRectangle, sFormat)
     End Using
   End Select
   ' Only enabled buttons get the SaddleBrown border.
   If DirectCast(sender, Control).Enabled Then
    Using bp As New Pen(Color.SaddleBrown, 2)
     e.Graphics.DrawRectangle(bp, 1, 1, DirectCast(sender, Control).Width - 2, DirectCast(sender, Control).Height - 2)
    End Using
   End If
   End Using
  End Using
 End Sub

 Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
  ' Opens the help page in the default browser; a failure to start it is ignored.
  Try : Process.Start("https://www.softwarehouse.example/products/paypalapi/apihelp.php") : Catch : End Try
 End Sub

 Private Sub PictureBox1_MouseHover(sender As Object, e As EventArgs) Handles PictureBox1.MouseHover
  tt.Show("Click to open browser for help", PictureBox1)
 End Sub

 Private Sub PictureBox1_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox1.MouseLeave
  tt.Hide(PictureBox1)
 End Sub

End Class
