''' <summary>
''' Checks MainForm's startup defaults on their own. The other two tests use one form and adapter
''' shared through ConnectedWindow to check the header lines, readFlag, the disabled Connect button
''' and polled live replies.
''' </summary>
Public Class MainFormTests
    <Fact>
    Public Sub StartListsPortsAndChooses38400()
        Dim form = Global.OBDXR.My.MyProject.Forms.MainForm
        form.Show()
        Assert.Equal(System.IO.Ports.SerialPort.GetPortNames(), form.portBox.Items.Cast(Of String)())
        Assert.Equal("38400", form.baudBox.Text)
    End Sub

    <Fact>
    Public Sub ConnectShowsAdapterAndDisablesConnect()
        Dim form = ConnectedWindow.Connect()
        Assert.Contains("ELM327 v1.5", form.headerBox.Text)
        Assert.Contains("ISO 15765-4", form.headerBox.Text)
        Assert.Contains("OBDII to RS232 Interpreter", form.headerBox.Text)
        Assert.True(form.readFlag)
        Assert.False(form.connectButton.Enabled)
    End Sub

    <Fact>
    Public Sub LiveDataShowsBitmapsThenCoolant()
        Dim form = ConnectedWindow.Connect()
        ConnectedWindow.Adapter.Coolant = 57
        Dim deadline = DateTime.Now.AddSeconds(10)
        While Not form.responseBox.Text.Contains("41 05 61") AndAlso DateTime.Now < deadline
            ' DoEvents runs the queued BeginInvoke appends on this thread; without it responseBox
            ' would never change while the loop waits.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        ' Supported PIDs 05 and 20 set bits 27 and 0 of the PID 00 bitmap, giving bytes 08 and 01.
        ' Coolant 57 + 40 = 97, which is 0x61.
        Assert.Contains("41 00 08 00 00 01", form.responseBox.Text)
        Assert.Contains("41 05 61", form.responseBox.Text)
    End Sub
End Class
