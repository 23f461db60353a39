''' <summary>
''' One currency and its rate against the primary currency.
''' </summary>
Public Class CURrateBorse
    Public Property Rate As Decimal
    Public Property Currency As String
End Class
