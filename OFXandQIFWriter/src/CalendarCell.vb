''' <summary>
''' A grid cell holding a Date, edited with a date picker.
''' </summary>
Public Class CalendarCell
    Inherits DataGridViewTextBoxCell

    ''' <summary>
    ''' Runs each time the grid opens this cell for editing. The grid has already made a picker of
    ''' the EditType type, so the cast below holds. A value that is not a date, such as Nothing or
    ''' DBNull, starts the picker at the current date and time.
    ''' </summary>
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        Dim ctl As CalendarEditingControl = CType(DataGridView.EditingControl, CalendarEditingControl)
        ctl.Value = If(IsDate(Value), CDate(Value), Date.Now)
    End Sub

    ''' <summary>
    ''' A cell with no date shows its style's NullValue (Mono shows nothing otherwise).
    ''' </summary>
    Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, ByVal valueTypeConverter As ComponentModel.TypeConverter, ByVal formattedValueTypeConverter As ComponentModel.TypeConverter, ByVal context As DataGridViewDataErrorContexts) As Object
        If IsNothing(value) OrElse IsDBNull(value) Then Return cellStyle.NullValue
        Return MyBase.GetFormattedValue(value, rowIndex, cellStyle, valueTypeConverter, formattedValueTypeConverter, context)
    End Function

    ''' <summary>
    ''' The grid creates its editing control from this type, which is what lets
    ''' InitializeEditingControl cast it to CalendarEditingControl.
    ''' </summary>
    Public Overrides ReadOnly Property EditType As Type
        Get
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    ''' <summary>
    ''' Declaring Date makes the grid convert the text returned by the editing control back to a
    ''' Date before storing it in the cell.
    ''' </summary>
    Public Overrides ReadOnly Property ValueType As Type
        Get
            Return GetType(Date)
        End Get
    End Property
End Class

Public Class CalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl

    Public Sub New()
        ' Short format shows only the date part, in the current culture's pattern.
        Format = DateTimePickerFormat.Short
    End Sub

    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' ToString uses the current culture, so the cell can parse this text back into the
            ' Date its ValueType asks for.
            Return Value.ToString
        End Get
        Set(value As Object)
            ' Text that is not a date is ignored, and the picker keeps its previous value.
            If IsDate(value) Then Me.Value = CDate(value)
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        Return Value.ToString
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Font = dataGridViewCellStyle.Font
    End Sub

    Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

    Public Function EditingControlWantsInputKey(ByVal key As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Masking with KeyCode drops modifier bits, so Shift+Left still matches Keys.Left. These
        ' navigation keys stay with the picker so it can move through its date fields. For any
        ' other key, the picker takes it only when the grid does not want it.
        Select Case key And Keys.KeyCode
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp
                Return True
            Case Else
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    ''' <summary>
    ''' Left empty because the picker has no text selection to prepare.
    ''' </summary>
    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' A date change does not resize the picker, so the grid never needs to move it.
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

    Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged

    Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property

    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
        ' Tells the grid the cell changed, so the new date is committed.
        EditingControlValueChanged = True
        ' Until the grid sets EditingControlDataGridView it is Nothing, and the dirty notice is
        ' skipped.
        EditingControlDataGridView?.NotifyCurrentCellDirty(True)
        MyBase.OnValueChanged(eventargs)
    End Sub
End Class
