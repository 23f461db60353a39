Partial Public Class PayPalDirect
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.calStartDate = New System.Windows.Forms.DateTimePicker()
        Me.calEndDate = New System.Windows.Forms.DateTimePicker()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.InfoProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components) With {.Interval = 250}
        Me.xwrk = New System.ComponentModel.BackgroundWorker()
        Me.tt = New System.Windows.Forms.ToolTip(Me.components)

        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.SplitterDistance = 60
        Me.SplitContainer1.Size = New System.Drawing.Size(440, 260)

        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.SetBounds(100, 12, 250, 21)
        Me.calStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.calStartDate.Name = "calStartDate"
        Me.calStartDate.SetBounds(100, 45, 120, 21)
        Me.calEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.calEndDate.Name = "calEndDate"
        Me.calEndDate.SetBounds(230, 45, 120, 21)
        Me.RadioButton1.Text = "Fees as own rows"
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.SetBounds(10, 80, 120, 20)
        Me.RadioButton2.Text = "Gross only"
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.SetBounds(135, 80, 100, 20)
        Me.RadioButton3.Text = "Net only"
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.SetBounds(240, 80, 100, 20)
        Me.Button1.Name = "Button1"
        Me.Button1.SetBounds(100, 115, 120, 35)
        Me.Button2.Name = "Button2"
        Me.Button2.SetBounds(230, 115, 120, 35)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.SetBounds(10, 160, 340, 15)
        Me.Label5.Name = "Label5"
        Me.Label5.SetBounds(10, 185, 340, 40)
        Me.Label9.Name = "Label9"
        Me.Label9.SetBounds(10, 230, 200, 15)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.SetBounds(330, 225, 20, 20)
        Me.PictureBox1.BackColor = System.Drawing.Color.SaddleBrown
        Me.SplitContainer1.Panel2.Controls.AddRange(New System.Windows.Forms.Control() {
            New System.Windows.Forms.Label With {.Text = "Account", .Bounds = New System.Drawing.Rectangle(10, 15, 85, 20)},
            New System.Windows.Forms.Label With {.Text = "From / To", .Bounds = New System.Drawing.Rectangle(10, 48, 85, 20)},
            Me.ComboBox1, Me.calStartDate, Me.calEndDate, Me.RadioButton1, Me.RadioButton2, Me.RadioButton3,
            Me.Button1, Me.Button2, Me.ProgressBar1, Me.Label5, Me.Label9, Me.PictureBox1})

        Me.ErrorProvider1.ContainerControl = Me
        Me.InfoProvider.ContainerControl = Me
        Me.InfoProvider.Icon = System.Drawing.SystemIcons.Information

        Me.Name = "PayPalDirect"
        Me.Text = "PayPal Direct (API)"
        Me.ClientSize = New System.Drawing.Size(440, 260)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Controls.Add(Me.SplitContainer1)
    End Sub

End Class
