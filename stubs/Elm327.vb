' A stand-in for an ELM327 OBD-II adapter, not the device itself: it opens a pseudo-terminal,
' links it at a port path and answers the adapter's commands from its own state.
Public Class Elm327
    Public Ignition As Boolean = True
    Public Coolant As Integer = 90
    Private ReadOnly Supported As New HashSet(Of Integer) From {&H5, &H20, &H40, &H60}
    Private ReadOnly Refused As New HashSet(Of String)
    Private echo As Boolean = True
    Private linefeeds As Boolean = True
    Private ReadOnly master As Integer
    Private ReadOnly slave As Integer

    <DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function symlink(ByVal target As String, ByVal path As String) As Integer
    End Function
    <DllImport("libc")> Private Shared Function read(ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    End Function

    ''' <summary>Links a new pseudo-terminal at portPath and answers on it from a background thread.</summary>
    Public Sub New(ByVal portPath As String, ByVal ParamArray refuse As String())
        For Each refusedCommand In refuse
            Refused.Add(Normalize(refusedCommand))
        Next
        Const O_RDWR = 2, O_NOCTTY = &H100
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Throw New IO.IOException("No pseudo-terminal")
        End If
        Dim slavePath = Marshal.PtrToStringAnsi(ptsname(master))
        ' Held open so the master keeps working while the program's port is closed.
        slave = open(slavePath, O_RDWR Or O_NOCTTY)
        IO.File.Delete(portPath)
        If symlink(slavePath, portPath) <> 0 Then Throw New IO.IOException("Cannot link " & portPath)
        Dim reader As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub Serve()
        Dim buffer(255) As Byte
        Dim line As New Text.StringBuilder
        Do
            Dim count = read(master, buffer, New IntPtr(buffer.Length)).ToInt32()
            If count <= 0 Then Return
            For i = 0 To count - 1
                If buffer(i) = 13 Then
                    Dim reply = Answer(line.ToString())
                    Dim bytes = Text.Encoding.ASCII.GetBytes(reply)
                    write(master, bytes, New IntPtr(bytes.Length))
                    line.Clear()
                ElseIf buffer(i) <> 10 Then
                    line.Append(ChrW(buffer(i)))
                End If
            Next
        Loop
    End Sub

    Private Shared Function Normalize(ByVal command As String) As String
        Return command.Replace(" ", "").ToUpperInvariant()
    End Function

    ''' <summary>The whole reply to one command: echo, answer, a blank line and the prompt.</summary>
    Private Function Answer(ByVal command As String) As String
        Dim eol = If(linefeeds, vbCrLf, vbCr)
        Dim reply = If(echo, command & eol, "") & Respond(Normalize(command))
        Return reply & eol & eol & ">"
    End Function

    Private Function Respond(ByVal command As String) As String
        If Refused.Contains(command) Then Return "?"
        Select Case command
            ' A real ELM327 resets all of its settings on ATZ, but this stub resets only echo and
            ' linefeeds.
            Case "ATZ"
                echo = True
                linefeeds = True
                Return "ELM327 v1.5"
            Case "ATE0", "ATE1"
                echo = command.EndsWith("1")
                Return "OK"
            Case "ATL0", "ATL1"
                linefeeds = command.EndsWith("1")
                Return "OK"
            ' These commands return OK but change nothing here. After ATH1 a real ELM327 puts
            ' header bytes in front of each reply, which this stub never does.
            Case "ATH0", "ATH1", "ATPP0EOFF", "ATCFC0"
                Return "OK"
            Case "ATDP"
                Return "AUTO, ISO 15765-4 (CAN 11/500)"
            Case "AT@1"
                Return "OBDII to RS232 Interpreter"
            Case "ATIGN"
                Return If(Ignition, "ON", "OFF")
        End Select
        Dim pid As Integer
        ' Only a mode 01 request with exactly one two-digit PID is understood, and anything else
        ' gets "?". A real ELM327 forwards any hex request to the vehicle bus.
        If command.Length <> 4 OrElse Not command.StartsWith("01") OrElse
           Not Integer.TryParse(command.Substring(2), Globalization.NumberStyles.HexNumber, Nothing, pid) Then
            Return "?"
        End If
        ' A car's bus takes this long to answer.
        Threading.Thread.Sleep(50)
        If pid Mod &H20 = 0 AndAlso pid <= &H60 Then
            Dim bitmap As UInteger = 0
            For Each supportedPid In Supported
                If supportedPid > pid AndAlso supportedPid <= pid + &H20 Then
                    bitmap = bitmap Or (1UI << (pid + &H20 - supportedPid))
                End If
            Next
            Return String.Format("41 {0:X2} {1:X2} {2:X2} {3:X2} {4:X2}", pid,
                                 bitmap >> 24, (bitmap >> 16) And &HFFUI, (bitmap >> 8) And &HFFUI, bitmap And &HFFUI)
        End If
        If pid = 5 AndAlso Supported.Contains(pid) Then Return String.Format("41 05 {0:X2}", Coolant + 40)
        Return "NO DATA"
    End Function

    ''' <summary>ELM327 PORTPATH [--ignition on|off] [--coolant DEGREES] [--refuse "AT COMMAND"]...</summary>
    Public Shared Sub Main(ByVal args As String())
        Dim refuse As New List(Of String)
        For i = 1 To args.Length - 2 Step 2
            If args(i) = "--refuse" Then refuse.Add(args(i + 1))
        Next
        Dim adapter As New Elm327(args(0), refuse.ToArray())
        For i = 1 To args.Length - 2 Step 2
            If args(i) = "--ignition" Then adapter.Ignition = args(i + 1) = "on"
            If args(i) = "--coolant" Then adapter.Coolant = CInt(args(i + 1))
        Next
        Console.WriteLine("ELM327 stand-in answering on " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
