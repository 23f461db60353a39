Imports System.Drawing.Drawing2D

''' <summary>
''' Overlay label shown over the form while work runs; setting StrapLine repaints at once because
''' the callers keep the UI thread busy right afterwards.
''' </summary>
Public Class SplashLabel
    Inherits Label

    Public Property StrapLine As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
            Centre()
            Refresh()
        End Set
    End Property

    Public Sub New()
        MyBase.New
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        Font = New Font("Tahoma", 25)
        Padding = New Padding(20)
        ForeColor = Color.White
        AutoSize = True
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        Centre()
    End Sub

    ''' <summary>Places the label in the middle of its parent, a third of the way down.</summary>
    Private Sub Centre()
        If Not IsNothing(Parent) Then Location = New Point(CInt((Parent.ClientSize.Width - Width) / 2), CInt((Parent.ClientSize.Height - Height) / 3))
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        Using lgBrush As New LinearGradientBrush(New Rectangle(Point.Empty, Size), Color.Khaki, Color.SaddleBrown, LinearGradientMode.Vertical)
            pevent.Graphics.FillRectangle(lgBrush, New Rectangle(Point.Empty, Size))
        End Using
    End Sub
End Class
