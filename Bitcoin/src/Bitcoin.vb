''' <summary>
''' Plug-in entry point that the host drives through IBasicInterface; the SelectAccounts dialog
''' takes the addresses and fills the host's tables.
''' </summary>
Public Class Bitcoin : Implements IBasicInterface

    Public ownDialog As Boolean = True

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled or leaves the FX table empty; otherwise it
    ''' returns the date range and currency flag taken from the tables the dialog was given.
    ''' </summary>
    Public Function LoadFile(ByVal args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile
        Dim FXtable As DataTable = args("table")
        Dim accountsTable As DataTable = args("accounts")
        Using dlg As New SelectAccounts With {.FXTable = FXtable, .accountsTable = accountsTable, .forex = args("FXDictionary"), .PriCurrency = CStr(args("currency"))}
            ' The row count is read after the dialog closes, so rows the dialog put into the
            ' shared FX table count here.
            If dlg.ShowDialog() = DialogResult.Cancel OrElse FXtable.Rows.Count = 0 Then Return Nothing
        End Using
        ' Sorting lets First and Last give the range; the table is known to be non-empty here.
        Dim dates As List(Of Date) = (From x As DataRow In FXtable.Rows Select q = CDate(x("Date")) Order By q).ToList
        ' Two distinct account currencies, such as BTC and USD, give True; an empty accounts table
        ' gives False.
        Return New Dictionary(Of String, Object) From {{"startDate", dates.First}, {"endDate", dates.Last}, {"acType", "SA"}, {"multiCurrency", ((From x As DataRow In accountsTable.Rows Select CStr(x("Currency"))).Distinct.Count > 1)}}
    End Function

    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton
        Return New ToolStripButton With {.Text = "Bitcoin", .DisplayStyle = ToolStripItemDisplayStyle.Text, .Tag = CStr(args("version")), .Size = New Drawing.Size(140, 35), .AutoSize = False, .AutoToolTip = False}
    End Function

End Class
