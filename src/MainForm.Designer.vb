<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.portLabel = New System.Windows.Forms.Label()
        Me.portBox = New System.Windows.Forms.ComboBox()
        Me.baudLabel = New System.Windows.Forms.Label()
        Me.baudBox = New System.Windows.Forms.ComboBox()
        Me.connectButton = New System.Windows.Forms.Button()
        Me.headerBox = New System.Windows.Forms.TextBox()
        Me.responseBox = New System.Windows.Forms.TextBox()
        Me.statusLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'portLabel
        '
        Me.portLabel.AutoSize = True
        Me.portLabel.Location = New System.Drawing.Point(12, 15)
        Me.portLabel.Name = "portLabel"
        Me.portLabel.Text = "Port"
        '
        'portBox
        '
        Me.portBox.Location = New System.Drawing.Point(50, 12)
        Me.portBox.Name = "portBox"
        Me.portBox.Size = New System.Drawing.Size(160, 21)
        Me.portBox.TabIndex = 0
        '
        'baudLabel
        '
        Me.baudLabel.AutoSize = True
        Me.baudLabel.Location = New System.Drawing.Point(225, 15)
        Me.baudLabel.Name = "baudLabel"
        Me.baudLabel.Text = "Baud"
        '
        'baudBox
        '
        Me.baudBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.baudBox.Items.AddRange(New Object() {"9600", "38400", "115200"})
        Me.baudBox.Location = New System.Drawing.Point(265, 12)
        Me.baudBox.Name = "baudBox"
        Me.baudBox.Size = New System.Drawing.Size(90, 21)
        Me.baudBox.TabIndex = 1
        '
        'connectButton
        '
        Me.connectButton.Location = New System.Drawing.Point(370, 10)
        Me.connectButton.Name = "connectButton"
        Me.connectButton.Size = New System.Drawing.Size(90, 25)
        Me.connectButton.TabIndex = 2
        Me.connectButton.Text = "Connect"
        '
        'headerBox
        '
        Me.headerBox.Location = New System.Drawing.Point(12, 45)
        Me.headerBox.Multiline = True
        Me.headerBox.Name = "headerBox"
        Me.headerBox.ReadOnly = True
        Me.headerBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.headerBox.Size = New System.Drawing.Size(448, 110)
        Me.headerBox.TabIndex = 3
        '
        'responseBox
        '
        Me.responseBox.Location = New System.Drawing.Point(12, 165)
        Me.responseBox.Multiline = True
        Me.responseBox.Name = "responseBox"
        Me.responseBox.ReadOnly = True
        Me.responseBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.responseBox.Size = New System.Drawing.Size(448, 200)
        Me.responseBox.TabIndex = 4
        '
        'statusLabel
        '
        Me.statusLabel.AutoSize = True
        Me.statusLabel.Location = New System.Drawing.Point(12, 375)
        Me.statusLabel.Name = "statusLabel"
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(472, 400)
        Me.Controls.Add(Me.portLabel)
        Me.Controls.Add(Me.portBox)
        Me.Controls.Add(Me.baudLabel)
        Me.Controls.Add(Me.baudBox)
        Me.Controls.Add(Me.connectButton)
        Me.Controls.Add(Me.headerBox)
        Me.Controls.Add(Me.responseBox)
        Me.Controls.Add(Me.statusLabel)
        Me.Name = "MainForm"
        Me.Text = "OBDXR"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents portLabel As System.Windows.Forms.Label
    Friend WithEvents portBox As System.Windows.Forms.ComboBox
    Friend WithEvents baudLabel As System.Windows.Forms.Label
    Friend WithEvents baudBox As System.Windows.Forms.ComboBox
    Friend WithEvents connectButton As System.Windows.Forms.Button
    Friend WithEvents headerBox As System.Windows.Forms.TextBox
    Friend WithEvents responseBox As System.Windows.Forms.TextBox
    Friend WithEvents statusLabel As System.Windows.Forms.Label
End Class
