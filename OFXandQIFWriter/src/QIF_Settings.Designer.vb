<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QIF_Settings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DateBox = New System.Windows.Forms.ComboBox()
        Me.HeadBox = New System.Windows.Forms.CheckBox()
        Me.NumBox = New System.Windows.Forms.CheckBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "QIF date style:"
        '
        'DateBox
        '
        Me.DateBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DateBox.Items.AddRange(New Object() {"Short date", "Short date and time", "Short date, two-digit year", "Short date, 'yy year", "Long date", "Long date, short time", "Long date and time", "M/d/yyyy"})
        Me.DateBox.Location = New System.Drawing.Point(110, 12)
        Me.DateBox.Name = "DateBox"
        Me.DateBox.Size = New System.Drawing.Size(200, 21)
        Me.DateBox.TabIndex = 0
        '
        'HeadBox
        '
        Me.HeadBox.AutoSize = True
        Me.HeadBox.Location = New System.Drawing.Point(15, 45)
        Me.HeadBox.Name = "HeadBox"
        Me.HeadBox.TabIndex = 1
        Me.HeadBox.Text = "Always write the !Account header"
        '
        'NumBox
        '
        Me.NumBox.AutoSize = True
        Me.NumBox.Location = New System.Drawing.Point(15, 70)
        Me.NumBox.Name = "NumBox"
        Me.NumBox.TabIndex = 2
        Me.NumBox.Text = "UK number format (1,234.50)"
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(154, 100)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 3
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(235, 100)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 4
        Me.Cancel_Button.Text = "Cancel"
        '
        'QIF_Settings
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(325, 136)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DateBox)
        Me.Controls.Add(Me.HeadBox)
        Me.Controls.Add(Me.NumBox)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Cancel_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "QIF_Settings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "QIF Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DateBox As System.Windows.Forms.ComboBox
    Friend WithEvents HeadBox As System.Windows.Forms.CheckBox
    Friend WithEvents NumBox As System.Windows.Forms.CheckBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
