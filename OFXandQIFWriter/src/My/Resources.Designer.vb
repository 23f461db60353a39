Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        ''' <summary>
        ''' The program icon: a blank 16x16 placeholder, built as .ico bytes (header, one entry,
        ''' a 32-bit bitmap fully transparent, and its mask).
        ''' </summary>
        Friend ReadOnly Property basic256q() As Global.System.Drawing.Icon
            Get
                Dim ico(1149) As Byte
                Dim head As Byte() = {0, 0, 1, 0, 1, 0, 16, 16, 0, 0, 1, 0, 32, 0, &H68, 4, 0, 0, 22, 0, 0, 0,
                                      40, 0, 0, 0, 16, 0, 0, 0, 32, 0, 0, 0, 1, 0, 32, 0}
                Array.Copy(head, ico, head.Length)
                Return New Global.System.Drawing.Icon(New Global.System.IO.MemoryStream(ico))
            End Get
        End Property
    End Module
End Namespace
