''' <summary>
''' Exercises ObdClass directly against adapters linked at paths beside the test binary: a refused
''' setup command, a port that cannot open, the ignition check and the end of polling. xUnit builds
''' a new instance for each test, so every test gets a fresh ObdClass. The Elm327 constructor
''' deletes whatever is already at the port path before linking, so tests can reuse the same path.
''' Connect calls go through CloseDialogs so that any modal dialog they show is closed instead of
''' blocking.
''' </summary>
Public Class ObdClassTests
    Private ReadOnly port As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "refusing-port")
    Private ReadOnly obd As New Global.OBDXR.ObdClass
    Private adapter As Global.ELM327.Elm327

    ''' <summary>Connects to a new stand-in that answers "?" to AT CFC0, as clone adapters do.</summary>
    Private Function ConnectToRefusingAdapter() As Boolean
        ' The stub normalizes refused commands, so "AT CFC0" matches the request however it is
        ' spaced or cased.
        adapter = New Global.ELM327.Elm327(port, "AT CFC0")
        Return ConnectTo(port)
    End Function

    Private Function ConnectTo(ByVal portName As String) As Boolean
        Dim connected = True
        ConnectedWindow.CloseDialogs(Sub() connected = obd.connect(portName, "38400"))
        Return connected
    End Function

    ''' <summary>A private field of obd, for what no public member shows.</summary>
    Private Function Field(ByVal name As String) As Object
        ' GetField gives Nothing for an unknown name, so a renamed private field makes GetValue
        ' throw here.
        Return GetType(Global.OBDXR.ObdClass).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(obd)
    End Function

    <Fact>
    Public Sub RefusedSetupStepFailsConnectAndNamesTheStep()
        Assert.False(ConnectToRefusingAdapter())
        Assert.Equal("Error on FlowControlOff", obd.errorString())
        ' The failed connect closes the port, so Connect can be pressed again.
        Assert.False(ConnectTo(port))
        Assert.Equal("Error on FlowControlOff", obd.errorString())
    End Sub

    <Fact>
    Public Sub PortThatCannotOpenFailsConnect()
        Assert.False(ConnectTo(port & "-missing"))
    End Sub

    <Fact>
    Public Sub IgnitionCheckIsTrueOnlyForOff()
        ConnectToRefusingAdapter()
        ' The port is opened by hand because the refused connect leaves it closed, so
        ' CheckIgnitionStatus is tested on its own.
        DirectCast(Field("port"), IO.Ports.SerialPort).Open()
        adapter.Ignition = False
        Assert.True(obd.CheckIgnitionStatus())
        adapter.Ignition = True
        Assert.False(obd.CheckIgnitionStatus())
    End Sub

    <Fact>
    Public Sub PollingEndsWhenThePortCloses()
        Dim answeringPort = port & "-answering"
        adapter = New Global.ELM327.Elm327(answeringPort)
        Dim coolant As New Threading.ManualResetEventSlim
        AddHandler obd.obdResponse, Sub(reply) If reply.StartsWith("41 05") Then coolant.Set()
        Assert.True(ConnectTo(answeringPort))
        ' A coolant reply proves the polling thread is running before the port is closed.
        Assert.True(coolant.Wait(10000))
        obd.CloseComPort()
        Dim polling = DirectCast(Field("myThread"), Threading.Thread)
        Dim deadline = DateTime.Now.AddSeconds(10)
        ' Closes the error dialogs that the polling thread shows once the port is closed.
        While polling.IsAlive AndAlso DateTime.Now < deadline
            For Each shown In Application.OpenForms.Cast(Of Form)().ToList()
                If shown.Modal Then shown.BeginInvoke(New Action(AddressOf shown.Close))
            Next
            Threading.Thread.Sleep(200)
        End While
        Assert.False(polling.IsAlive)
    End Sub
End Class
