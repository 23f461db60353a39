Imports System.Data.OleDb
Imports System.IO
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Linq
Imports System.Windows.Forms


''' <summary>
''' Plug-in entry point that the host drives through IBasicInterface.
''' </summary>
Public Class PayPalDirectAPI : Implements IBasicInterface

    Public ownDialog As Boolean = True

    ''' <summary>
    ''' Every key read below must be present in args, because a missing key makes the dictionary
    ''' indexer throw. The method returns Nothing when the dialog is cancelled or no rows were
    ''' imported.
    ''' </summary>
    Public Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim FXtable As DataTable = args("table")
        Dim sfd As String = CStr(args("filePath"))
        Dim baseCurCode As String = CStr(args("currency"))
        Dim dateFormat As String = CStr(args("dateFormat"))
        Dim accountsTable As DataTable = args("accounts")
        Dim defAccount As String = args("defAccount")
        Dim sb As ToolStripStatusLabel = args("progress")
        Dim balances As Dictionary(Of String, Double) = args("balances")
        Dim payeeTable As DataTable = args("payeeTable")
        Dim priCur As DataGridViewComboBoxCell = CType(args("priCur"), DataGridViewComboBoxCell)
        Dim plist = From x As DataRow In payeeTable.Rows Select CStr(x("NAME"))
        Dim result As Dictionary(Of String, Object) = Nothing

        ' The defaults are set before the dialog fills the tables, so rows added without an
        ' account get defAccount.
        FXtable.Columns("Account").DefaultValue = defAccount
        accountsTable.Columns(0).DefaultValue = defAccount
        accountsTable.Columns(1).DefaultValue = defAccount

        Using newPayPal As New PayPalDirect With {.FXTable = FXtable, .accountsTable = accountsTable, .payeeTable = payeeTable}
        newPayPal.priCur = priCur
        ' When there are no rows, the error text is shown even if the user cancelled.
        If newPayPal.ShowDialog.Equals(DialogResult.Cancel) OrElse FXtable.Rows.Count = 0 Then
            If FXtable.Rows.Count = 0 Then
                sb.Text = "ERROR: File does not contain any transactions from Supported Account types."
            End If
            Return Nothing
        Else
            ' Only the view is sorted; FXtable.Rows keeps insertion order, so the dates are
            ' ordered separately below.
            FXtable.DefaultView.Sort = "Account, Date, FITID ASC"
            ' Column 1 of every row must hold a value CDate accepts.
            Dim sorted = From x As DataRow In FXtable.Rows Select q = CDate(x(1)) Order By q
            ' The list is never empty here because at least one row exists.
            Dim dates As List(Of Date) = sorted.ToList
            sb.Text = "Ready ..."

            ' multiCurrency is true when accountsTable holds two or more distinct Currency
            ' values, for example "USD" and "EUR".
            result = New Dictionary(Of String, Object) From {{"startDate", dates.First}, {"endDate", newPayPal.ledgerEnd}, {"acType", "CR"}, {"multiCurrency", ((From x As DataRow In accountsTable.Rows Select CStr(x("Currency"))).ToList.Distinct.Count > 1)}}
            result.Add("accountNumber", newPayPal.accountValue)
            result.Add("paypalflag", Nothing)
            ' ledgerEnd and accountValue are read before the form is closed.
            newPayPal.Close()
            Return result
        End If
        End Using
    End Function
    ''' <summary>
    ''' The host version is kept in Tag, and AutoSize is off so the 140x35 size holds.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton

        Dim result As ToolStripButton
        Dim version As String = CStr(args("version"))
        result = New ToolStripButton With {
            .Text = "PayPal Direct (API)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = version,
            .Size = New Drawing.Size(140, 35),
            .AutoSize = False,
            .ForeColor = Drawing.Color.Transparent,
            .AutoToolTip = False
        }
        Return result
    End Function

End Class
