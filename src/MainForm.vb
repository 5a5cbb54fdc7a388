''' <summary>
''' Lists the serial ports on load with 38400 baud preselected, hands the chosen port and baud to
''' ObdClass.connect and shows its errorString on failure. Each obdResponse line is appended to
''' responseBox, and the port is closed when the form closes.
''' </summary>
Public Class MainForm
    Public readFlag As Boolean
    Private WithEvents obd As New ObdClass

    Public Sub setHeader(ByVal header As String)
        headerBox.AppendText(header & Environment.NewLine)
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        portBox.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames())
        baudBox.SelectedItem = "38400"
    End Sub

    Private Sub connectButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles connectButton.Click
        If Not obd.connect(portBox.Text, baudBox.Text) Then
            statusLabel.Text = obd.errorString()
        End If
        connectButton.Enabled = Not readFlag
    End Sub

    Private Sub obd_obdResponse(ByVal response As String) Handles obd.obdResponse
        ' obdResponse is raised by a polling thread, so the append is queued onto the form's UI
        ' thread instead of touching responseBox directly.
        BeginInvoke(New Action(Sub() responseBox.AppendText(response & Environment.NewLine)))
    End Sub

    Private Sub MainForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        obd.CloseComPort()
    End Sub
End Class
