Public Class ObdClassTests
    Private ReadOnly port As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "refusing-port")
    Private ReadOnly obd As New Global.OBDXR.ObdClass
    Private adapter As Global.ELM327.Elm327

    ''' <summary>Connects to a new stand-in that answers "?" to AT CFC0, as clone adapters do.</summary>
    Private Function ConnectToRefusingAdapter() As Boolean
        adapter = New Global.ELM327.Elm327(port, "AT CFC0")
        Return ConnectTo(port)
    End Function

    Private Function ConnectTo(ByVal portName As String) As Boolean
        Dim connected = True
        ConnectedWindow.CloseDialogs(Sub() connected = obd.connect(portName, "38400"))
        Return connected
    End Function

    <Fact>
    Public Sub RefusedSetupStepFailsConnectAndNamesTheStep()
        Assert.False(ConnectToRefusingAdapter())
        Assert.Equal("Error on FlowControlOff", obd.errorString())
    End Sub

    <Fact>
    Public Sub PortThatCannotOpenFailsConnect()
        Assert.False(ConnectTo(port & "-missing"))
    End Sub

    <Fact>
    Public Sub IgnitionCheckIsTrueOnlyForOff()
        ConnectToRefusingAdapter()
        adapter.Ignition = False
        Assert.True(obd.CheckIgnitionStatus())
        adapter.Ignition = True
        Assert.False(obd.CheckIgnitionStatus())
    End Sub
End Class
