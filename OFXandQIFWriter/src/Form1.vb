' Builds the main window's hand-made controls in field initializers and wires the handlers behind
' two status dots. Each dot is a small label whose Text "T" or "F" sets its colour, and the colour
' is drawn as a filled circle. The colour then decides whether a click or double-click opens
' anything. A green debug dot opens a menu listing the text logs in the shared log folder, and a
' red unhandled-exception dot opens that log directly.
Imports System.Globalization
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' OwnerDraw makes the ToolTip raise its Draw event instead of rendering itself, so its look
    ''' comes from that handler.
    ''' </summary>
    Friend WithEvents XTooltip As New System.Windows.Forms.ToolTip With {
       .OwnerDraw = True,
       .AutoPopDelay = 5000,
       .InitialDelay = 500,
       .ReshowDelay = 10
   }

    Public WithEvents OFXCheck As New System.Windows.Forms.CheckBox With {
        .Padding = New System.Windows.Forms.Padding(3),
        .Text = "OFX Auto Start"
    }
    Public WithEvents QIFCheck As New System.Windows.Forms.CheckBox With {
        .Padding = New System.Windows.Forms.Padding(3),
        .Text = "QIF Auto Start"
    }

    Public WithEvents DBGMenu As New System.Windows.Forms.ContextMenu
    ''' <summary>
    ''' Starts as "F", so the dot is inactive until something sets the text to "T".
    ''' </summary>
    Public WithEvents DBGLabel As New System.Windows.Forms.Label With {
        .Name = "DBGLabel",
        .Text = "F",
        .ForeColor = Color.SaddleBrown,
        .MinimumSize = New Size(17, 17)
    }

    Public WithEvents UnExcLbl As New System.Windows.Forms.Label With {
        .Name = "UnExcLbl",
        .Text = "F",
        .ForeColor = Color.SaddleBrown,
        .MinimumSize = New Size(17, 17)
    }

    ''' <summary>
    ''' Must stay declared above OFX1, SGMB and OFX2, because their initializers assign it as Parent
    ''' and field initializers run in declaration order; moved below them, it would still be
    ''' Nothing.
    ''' </summary>
    ReadOnly OGroupBox As New GroupBox With {
        .FlatStyle = FlatStyle.Flat,
        .Text = "OFX Settings"
    }

    ''' <summary>
    ''' OFX1 and OFX2 are radio buttons in the same group box, so checking one clears the other.
    ''' SGMB is a checkbox and toggles on its own. Their X positions of 5, 63 and 130 put all three
    ''' on one row.
    ''' </summary>
    Public WithEvents OFX1 As New System.Windows.Forms.RadioButton With {
            .Text = "1.02",
            .AutoSize = True,
            .Location = New System.Drawing.Point(5, 15),
            .Checked = False,
            .Parent = OGroupBox,
            .Padding = New Padding(0)
        }
    Public WithEvents SGMB As New System.Windows.Forms.CheckBox With {
            .Text = "SGML",
            .AutoSize = True,
            .Location = New System.Drawing.Point(63, 15),
            .Checked = False,
            .Parent = OGroupBox,
            .Padding = New Padding(0)
        }
    Public WithEvents OFX2 As New System.Windows.Forms.RadioButton With {
            .Text = "2.02",
            .AutoSize = True,
            .Location = New System.Drawing.Point(130, 15),
            .Checked = False,
            .Parent = OGroupBox,
            .Padding = New Padding(0)
        }
    Public WithEvents HeaderCheckBox As New System.Windows.Forms.CheckBox With {
        .Size = New Size(15, 15)
    }

    Public WithEvents SPLabel As New SplashLabel

    ''' <summary>
    ''' Same folder that the click handlers below rebuild inline from CommonApplicationData.
    ''' </summary>
    ReadOnly DebugLogDir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "iCreateOFX Logs")
    ReadOnly HostTable As Data.DataTable = New Data.DataTable
    ReadOnly ActsTable As Data.DataTable = New Data.DataTable
    ''' <summary>
    ''' Nested lookup keyed first by a string and then by date, holding a Decimal per date.
    ''' </summary>
    ReadOnly serialFX As Dictionary(Of String, Dictionary(Of DateTime, Decimal)) = SerializedSettings.FXDictionary
    Public CurrencyList As List(Of String) = New List(Of String)
    ReadOnly DatePatternList As List(Of String) = New List(Of String)
    ReadOnly accountsStore As Dictionary(Of String, Dictionary(Of String, String)) = SerializedSettings.AccountsDictionary
    Public payeeTable As Data.DataTable = SerializedSettings.PayeeTable
    ''' <summary>
    ''' Deferred LINQ query over the NAME column of the payee table's rows; it is re-run each time
    ''' it is enumerated, not captured once here.
    ''' </summary>
    Public inTable As IEnumerable(Of String) = SerializedSettings.PayeeTable.Rows.Cast(Of Object)().[Select](Function(x) CStr(DirectCast(x, Data.DataRow)("NAME")))
    ReadOnly CurrentCulture As CultureInfo = CultureInfo.CurrentCulture
    ReadOnly _regionInfo As RegionInfo = New RegionInfo(CurrentCulture.Name)
    ''' <summary>
    ''' Standard OFX transaction type codes, in the form written to TRNTYPE.
    ''' </summary>
    Public tType As List(Of String) = New List(Of String) From {"DEBIT", "CREDIT", "CHECK", "INT", "FEE", "SRVCHG", "DEP", "ATM", "POS", "XFER", "PAYMENT", "CASH", "DIRECTDEP", "DIRECTDEBIT", "REPEATPMT"}
    Public _random As New Random
    Public autoloadQFXQIF As String = Nothing
    Private rebootBool As Boolean = False

    ReadOnly downDir As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "downloads")

    ''' <summary>
    ''' Defaults in force before any user choice of version or format.
    ''' </summary>
    Dim OFXVersion As String = "2.02"
    Dim OFXType As String = "XML"

    Dim xTooltip_Width As Integer = 0
    Dim xTooltip_Height As Integer = 0
    Dim xToolTipText As String = Nothing

    ''' <summary>
    ''' (-2, -2) lies outside every grid cell, since even header cells use index -1, so it marks "no
    ''' cell in error".
    ''' </summary>
    Dim cellInError As Point = New Point(-2, -2)

    ReadOnly acmp As AutoCompleteStringCollection = New AutoCompleteStringCollection
    ''' <summary>
    ''' WorkerReportsProgress must be True, or ReportProgress on this worker throws
    ''' InvalidOperationException.
    ''' </summary>
    Private WithEvents AcmpWorker As New System.ComponentModel.BackgroundWorker With {
        .WorkerReportsProgress = True
    }

    Public instScript As New List(Of String)
    Dim GenScr As String = Nothing

    Dim workRow As Windows.Forms.DataGridViewRow = Nothing

    Public sysLocale As Boolean = True
    Public addQIFHeaders As Boolean = False

    Private WithEvents Updatelabel As New ProgressLabel With {
        .Text = "Applying changes. Please wait ..."
    }

    ReadOnly frmToolTip As New ToolTip With {
        .BackColor = Color.Orange,
        .ToolTipIcon = ToolTipIcon.Info,
        .ToolTipTitle = "Computed value error."
    }

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ToolStripContainer2 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStrip3 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents OFX As System.Windows.Forms.ToolStripButton
    Friend WithEvents QifButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents CSV As System.Windows.Forms.ToolStripButton
    Friend WithEvents FXButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Public WithEvents DataGridView2 As System.Windows.Forms.DataGridView
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Public WithEvents DataGridView3 As System.Windows.Forms.DataGridView
    Public WithEvents StartWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents ToolStripComboBox1 As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ToolStripButton4 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton5 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton6 As System.Windows.Forms.ToolStripButton
    Public WithEvents V5Worker As System.ComponentModel.BackgroundWorker
    Friend WithEvents TrialLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents BuyButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PayeeCount As System.Windows.Forms.ToolStripLabel
    Friend WithEvents TransCountLbl As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Public WithEvents SaveOFX As System.Windows.Forms.SaveFileDialog
    Public WithEvents DataGridView1 As System.Windows.Forms.DataGridView

    Public Sub New()

        ' These three styles together give double-buffered, fully custom painting, which reduces
        ' flicker on the form.
        If True Then Me.SetStyle(ControlStyles.UserPaint Or
                                 ControlStyles.AllPaintingInWmPaint Or
                                 ControlStyles.OptimizedDoubleBuffer, True)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Try
            ' Sets TLS 1.2 for every later ServicePointManager-based web request in the process.
            ' If this line throws, the DPI call below is skipped, because both share one Try.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ' Marks the process DPI-unaware, so Windows bitmap-scales the window instead of the
            ' form laying itself out per DPI.
            NativeMethods.SetProcessDpiAwareness(Process_DPI_Awareness.Process_DPI_Unaware)
        Catch ex As Exception

        End Try
    End Sub

#Region "Global form handlers"
    'Global form handler for coloring the status dots
    Private Sub DBGLabel_TextChanged(sender As Object, e As EventArgs) Handles DBGLabel.TextChanged, UnExcLbl.TextChanged
        Dim thisLabel As Label = CType(sender, Label)
        ' "T" activates a dot: green for the debug label, red for any other label sharing this
        ' handler, which is UnExcLbl.
        If thisLabel.Text.Equals("T") Then
            If thisLabel.Name.Equals("DBGLabel") Then
                thisLabel.ForeColor = Color.Green
            Else
                thisLabel.ForeColor = Color.Red
            End If
        Else
            ' Any other text paints the dot in the parent's background colour, hiding it. The
            ' click handlers test for Green or Red, so a hidden dot ignores clicks.
            thisLabel.ForeColor = thisLabel.Parent.BackColor
        End If
    End Sub
    'Global form handler for painting color dots
    Private Sub DBGLabel_Paint(sender As Object, e As PaintEventArgs) Handles DBGLabel.Paint, UnExcLbl.Paint
        Dim thisLabel As Label = CType(sender, Label)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        ' The circle is inset by 1 pixel and sized from the height. At the 17-pixel minimum
        ' height, that gives a 14x14 circle spanning (1,1) to (15,15).
        Dim circSize As Rectangle = New Rectangle(New Point(1, 1), New Size(thisLabel.Height - 3, thisLabel.Height - 3))
        Using dotBrush As New SolidBrush(thisLabel.ForeColor)
            e.Graphics.FillEllipse(dotBrush, circSize)
        End Using
    End Sub
    'Global form handler for performing checking of logs and logs menu
    Private Sub DBGLabel_Click(sender As Object, e As EventArgs) Handles DBGLabel.Click
        ' Acts only when the dot is green, meaning its Text is "T".
        If CType(sender, Label).ForeColor = Color.Green Then
            Try
                ' Cleared on every click so that repeated clicks do not pile up duplicate entries.
                DBGMenu.MenuItems.Clear()
                Dim unhandledFile As String = Nothing
                ' If the folder does not exist, GetFiles throws, the Catch below swallows it, and
                ' no menu appears.
                Dim AllFiles As List(Of String) = Directory.GetFiles(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "iCreateOFX Logs"), "*.txt").ToList
                For Each logFile As String In AllFiles
                    If New FileInfo(logFile).Name.Contains("_Unhandled") Then
                        unhandledFile = logFile
                    Else
                        ' The menu shows only the file name, while Tag keeps the full path for
                        ' MenuItem_Click to open.
                        Dim item As New MenuItem(New FileInfo(logFile).Name) With {
                       .Tag = logFile
                   }
                        DBGMenu.MenuItems.Add(item)
                        AddHandler item.Click, AddressOf MenuItem_Click
                    End If
                Next
                ' The unhandled log is left out of the menu and taken out of the count, so the
                ' menu opens only when at least one other log exists.
                If Not IsNothing(unhandledFile) Then
                    AllFiles.Remove(unhandledFile)
                End If
                If AllFiles.Count > 0 Then
                    DBGMenu.Show(Me.DBGLabel, New Point(0, 0), LeftRightAlignment.Left)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub MenuItem_Click(sender As Object, e As EventArgs)
        Dim Item As MenuItem = DirectCast(sender, MenuItem)
        ' With a file path, Process.Start opens the file in the shell's associated application.
        Process.Start(CStr(Item.Tag))
    End Sub
    'Open the unhandled exceptions log
    Private Sub UnExcLbl_DoubleClick(sender As Object, e As EventArgs) Handles UnExcLbl.DoubleClick
        ' Acts only on a red dot, which TextChanged sets when UnExcLbl's text is "T".
        If CType(sender, Label).ForeColor = Color.Red Then
            Try
                Dim logFilepath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "iCreateOFX Logs")
                If Directory.Exists(logFilepath) Then
                    ' The log name is the assembly name followed by "_Unhandled.txt".
                    Dim unhandledfilepath As String = Path.Combine(logFilepath, $"{My.Application.Info.AssemblyName}_Unhandled.txt")
                    If File.Exists(unhandledfilepath) Then
                        Process.Start(unhandledfilepath)
                    End If
                End If
            Catch NullExc As ArgumentNullException
                ' ArgumentNullException must be caught before ArgumentException, because it
                ' derives from it. Setting the text to "F" fires TextChanged, which hides the dot
                ' and disables further double-clicks.
                DirectCast(sender, Label).Text = "F"
            Catch argexc As ArgumentException
                DirectCast(sender, Label).Text = "F"
            End Try
        End If
    End Sub

#End Region
End Class
