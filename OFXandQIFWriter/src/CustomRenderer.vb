''' <summary>
''' Renderer for the program's strips. Plug-in buttons come with ForeColor Transparent, so their
''' text is drawn here in white; the strips paint their own backgrounds.
''' </summary>
Public Class CustomRenderer
    Inherits ToolStripProfessionalRenderer

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        If e.Item.ForeColor = Color.Transparent Then
            TextRenderer.DrawText(e.Graphics, e.Text, e.TextFont, New Rectangle(Point.Empty, e.Item.Size), If(e.Item.Enabled, Color.White, Color.LightGray),
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
        Else
            MyBase.OnRenderItemText(e)
        End If
    End Sub
End Class
