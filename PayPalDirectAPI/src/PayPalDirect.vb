' Sets up a form for choosing a saved account and a date range, and adds data rows to a DataTable.
' On load it scales for DPI, draws its own icon, carries settings forward, fills the fee choice,
' account list and currency, and enables Button1 only for a real account. AddRow is called once
' per row. It stamps accountValue on each row and renames clashing FITIDs with a _DUP suffix. A
' final call with Nothing shows the errors gathered in addRowsErrors.
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Management
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32
Imports PayPalDirectAPI.FXSpace

Partial Public Class PayPalDirect
    Inherits System.Windows.Forms.Form

    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents Button1 As Button
    Friend WithEvents calEndDate As DateTimePicker
    Friend WithEvents calStartDate As DateTimePicker
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents RadioButton3 As RadioButton
    Friend WithEvents RadioButton2 As RadioButton
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents ErrorProvider1 As ErrorProvider
    Friend WithEvents InfoProvider As ErrorProvider
    Friend WithEvents Label9 As Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents PictureBox1 As PictureBox

    ''' <summary>
    ''' Written into the Account column of every row that AddRow adds, including renamed duplicates.
    ''' </summary>
    Public accountValue As String
    Public priCur As DataGridViewComboBoxCell
    Public ledgerEnd As Date
    ''' <summary>
    ''' Holds "message : FITID" strings from rows that could not be added even after renaming. It
    ''' must be created before AddRow first fails.
    ''' </summary>
    Private addRowsErrors As List(Of String)

    ''' <summary>
    ''' Frees the native icon handle that Bitmap.GetHicon creates.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim CurrentDpi As New PointF()
            Using g As Graphics = Graphics.FromHwnd(Handle)
                'Create The Current Dpi Based On Point
                If g.DpiX = 120 Then
                    CurrentDpi = New PointF(120, 120)
                Else
                    CurrentDpi = New PointF(96, 96)
                End If

                Scale(New SizeF(g.DpiX / CurrentDpi.X, g.DpiY / CurrentDpi.Y))
            End Using
        Catch ex As Exception
        End Try

        ' Following code will set the icon of your form
        Try
            ' A 64 by 64 image holding a saddle-brown square with a khaki square inset by five
            ' pixels.
            Dim bm As Bitmap = New Bitmap(64, 64, PixelFormat.Format64bppPArgb)
            Try
                Using g3 As Graphics = Graphics.FromImage(bm)
                    g3.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    g3.FillRectangle(Brushes.SaddleBrown, 0, 0, 63, 63)
                    g3.FillRectangle(Brushes.Khaki, 5, 5, 53, 53)
                End Using
                ' Every pixel that matches the corner pixel's colour, here the brown frame,
                ' becomes transparent.
                bm.MakeTransparent(bm.GetPixel(0, 0))
                Dim hIcon As IntPtr = bm.GetHicon()
                Try
                    Using tmpIcon As Icon = Icon.FromHandle(hIcon)
                        ' The icon is cloned before the handle is destroyed, so the form keeps an
                        ' icon that does not depend on that handle.
                        Me.Icon = DirectCast(tmpIcon.Clone(), Icon)
                    End Using
                Finally
                    DestroyIcon(hIcon)
                End Try
            Finally
                bm.Dispose()
            End Try

        Catch ex As Exception
            ' If drawing fails, the form falls back to the executable's own associated icon.
            Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(System.Windows.Forms.Application.ExecutablePath)
        End Try

        Try
            ' Carries earlier user settings over once, as UpdateFlag stays empty only until the
            ' first save, and saves them before any of them are read below.
            If String.IsNullOrEmpty(My.Settings.UpdateFlag) Then
                My.Settings.Upgrade()
                My.Settings.UpdateFlag = "Done"
                My.Settings.Save()
            End If
        Catch ex As Exception
        End Try

        '*** INFORMATION ***
        Label9.Text = "Ver: " & Me.ProductVersion

        ProgressBar1.Visible = False
        Label5.Text = Nothing
        ErrorProvider1.SetError(Label5, Nothing)

        Dim today As Date = Date.Now
        calEndDate.Value = Date.Now
        ' The start is midnight one month back plus one second. Loading at 14:30 on the 15th gives
        ' 00:00:01 on the 15th of the previous month.
        calStartDate.Value = today.Date.AddMonths(-1) + New TimeSpan(0, 0, 1)

        ' *** FEES ***
        Select Case My.Settings.PPDFees
            ' Any stored value other than 0, 1 or 2 leaves these radio buttons as the designer set
            ' them.
            Case 0
                RadioButton1.Checked = True
            Case 1
                RadioButton2.Checked = True
            Case 2
                RadioButton3.Checked = True
        End Select
        '*** FEES END ***

        ' *** BankAccounts Setup ***
        '*** Regular ***
        ComboBox1.Items.Clear()
        ' Each settings line holds fields separated by "^", and the trimmed first field is the
        ' account name. Empty lines and names already listed are skipped.
        For Each line As String In My.Settings.pdsettings
            Try
                If String.IsNullOrEmpty(line) OrElse ComboBox1.Items.Contains(line.Split("^"c).First().Trim()) Then
                    Continue For
                End If

                ComboBox1.Items.Add(line.Split("^"c).First().Trim())
            Catch ex As Exception
            End Try
        Next

        '**ADD ACCOUNT OPTION
        ComboBox1.Items.Add("Add New Account")

        ''*** DEFAULT SELECTED ACCOUNT ***
        ComboBox1.Text = If(String.IsNullOrEmpty(My.Settings.pdaccount), Nothing, My.Settings.pdaccount)

        ' Kept off during setup, then re-evaluated once the account text is known.
        Button1.Enabled = False

        ' Runs only while the setting is empty. It stores the load time, encrypted with a key
        ' built from the assembly name and the motherboard ID.
        If String.IsNullOrEmpty(My.Settings.OtherScripts) Then
            Dim MyIPobj As New FXSpace.MyIP
            Dim MyOFXIPobj As New FXSpace.OFXIP(MyIPobj.PKFunction(My.Application.Info.AssemblyName, MyIPobj.GetMotherBoardID()).ToString())
            My.Settings.OtherScripts = MyOFXIPobj.EncryptData(Date.Now.ToOADate().ToString())
        End If
        My.Settings.Save()

        '*** Get Current Currency
        Dim ci As CultureInfo = CultureInfo.CurrentCulture
        Dim ri As New RegionInfo(ci.Name)
        If String.IsNullOrEmpty(My.Settings.Currency) Then
            My.Settings.Currency = ri.ISOCurrencySymbol.ToString()
        End If
        My.Settings.Save()

        ' The "Add New Account" entry counts as no account, so it leaves the button disabled.
        Button1.Enabled = String.IsNullOrEmpty(ComboBox1.Text) = False AndAlso ComboBox1.Text.Equals("Add New Account") = False
        [Select](True, False)

    End Sub

    ''' <summary>
    ''' A non-Nothing row returns True, even if it could not be added. Nothing shows any gathered
    ''' errors and returns False.
    ''' </summary>
    Private Function AddRow(table As DataTable, row As DataRow) As Boolean
        Dim ri As DataRow = row
        If Not IsNothing(ri) Then
            Try
                ' Runs of whitespace in Memo collapse to a single space, so "a  \n b" becomes "a
                ' b".
                If Not IsDBNull(ri("Memo")) Then ri("Memo") = Regex.Replace(CStr(ri("Memo")), "\s+", " ")
                ri("Account") = accountValue

                table.Rows.Add(ri)
            Catch ex As Exception
                Try
                    ' Collects the numeric suffixes of rows whose FITID starts with this FITID
                    ' plus "_DUP". Each suffix is read from the last three characters.
                    Dim dupes As List(Of Integer) = table.Rows.Cast(Of Object)().Where(Function(x) CStr(DirectCast(x, DataRow)("FITID")).StartsWith(CStr(ri("FITID")) & "_DUP")).Select(Function(x) CInt(CStr(DirectCast(x, DataRow)("FITID")).Substring(CStr(DirectCast(x, DataRow)("FITID")).Length - 3))).ToList()
                    ' If FITID "X1" already has "X1_DUP001" and "X1_DUP002", the suffixes are {1,
                    ' 2}, so the new ID is "X1_DUP003". With none, it is "X1_DUP001".
                    Dim fITID As String = If(IsNothing(dupes) OrElse dupes.Count = 0, CStr(ri("FITID")) & "_DUP001", CStr(ri("FITID")) & "_DUP" & (dupes.Max() + 1).ToString("D3"))

                    Dim r2 As DataRow = table.NewRow()
                    r2.ItemArray = ri.ItemArray
                    r2("FITID") = fITID
                    ' The renamed copy has cb set to True.
                    r2("cb") = True
                    r2("Account") = accountValue

                    If Not IsDBNull(r2("Memo")) Then r2("Memo") = Regex.Replace(CStr(r2("Memo")), "\s+", " ")
                    table.Rows.Add(r2)
                Catch ex2 As Exception
                    ' The same message and FITID pair is recorded only once.
                    If Not addRowsErrors.Contains(String.Join(" : ", New String() {ex2.Message, CStr(ri("FITID"))})) Then addRowsErrors.Add(String.Join(" : ", New String() {ex2.Message, CStr(ri("FITID"))}))
                End Try
            End Try

            Return True
        Else
            If addRowsErrors.Count > 0 Then
                MessageBox.Show(String.Join(vbCrLf, addRowsErrors.Distinct()), "Errors encountered adding rows.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End If

            Return False
        End If
    End Function

End Class
