Public Class MainFormTests
    <Fact>
    Public Sub StartListsPortsAndChooses38400()
        Dim form = Global.OBDXR.My.MyProject.Forms.MainForm
        form.Show()
        Assert.Equal(System.IO.Ports.SerialPort.GetPortNames(), form.portBox.Items.Cast(Of String)())
        Assert.Equal("38400", form.baudBox.Text)
    End Sub
End Class
