' Talks to an adapter over a serial port by writing text commands that end in a carriage return,
' then reading the reply until a '>' character arrives. connect configures and opens the port and
' runs the setup commands in a fixed order. At the first command that fails it records a message
' in m_errorString and closes the port. Once all succeed it hands two replies to
' MainForm.setHeader and starts the polling thread, which sends requests through sendObdRequest
' and raises obdResponse with each raw reply. Every exchange shares the one port, buffer and count
' fields, so exchanges have to run one at a time to keep their replies apart.
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Public Class ObdClass
    ''' <summary>
    ''' Carries the raw reply text, including the '&gt;' and any line breaks. An empty string means
    ''' the request failed.
    ''' </summary>
    Public Event obdResponse(ByVal response As String)
    Public Event obdHeader(ByVal response As String)
    ''' <summary>
    ''' A Thread object can be started only once, so the polling loop runs at most once for each
    ''' ObdClass instance.
    ''' </summary>
    Private myThread As New Thread(AddressOf threadLoop)
    Dim port As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' The VB bound 1024 makes 1025 bytes. Each Read asks for at most 1024 of them, starting at
    ''' index 0.
    ''' </summary>
    Dim buffer(1024) As Byte
    ''' <summary>
    ''' Number of bytes returned by the most recent Read. It is shared by every exchange and used
    ''' only to know how much of buffer to decode.
    ''' </summary>
    Dim count As Integer
    ''' <summary>
    ''' Set only by connect when a setup step fails, and never cleared afterwards. It stays empty
    ''' until the first failure and keeps the last failure's text even after a later successful
    ''' connect.
    ''' </summary>
    Dim m_errorString As String = ""
    ''' <summary>
    ''' Cleared before every write and set True only when that write throws TimeoutException.
    ''' </summary>
    Dim writeTimeoutFlag As Boolean = False

    ''' <summary>
    ''' Runs on the polling thread, so event handlers run there too and must marshal to the UI
    ''' themselves. Asks once for the four supported-PID bitmaps (0100, 0120, 0140, 0160), then
    ''' polls coolant temperature (0105) with no pause. A failed request raises the event with an
    ''' empty string and ends the polling.
    ''' </summary>
    Public Sub threadLoop()       
        Dim resp As String
        resp = sendObdRequest("0100")
        RaiseEvent obdResponse(resp)
        resp = sendObdRequest("0120")
        RaiseEvent obdResponse(resp)
        resp = sendObdRequest("0140")
        RaiseEvent obdResponse(resp)
        resp = sendObdRequest("0160")
        RaiseEvent obdResponse(resp)
        ' The test first sees the "0160" reply, so an empty reply there skips polling entirely.
        ' Empty replies to the first three requests are still raised but do not stop the sequence.
        While (resp <> "")
            resp = sendObdRequest("0105")
            RaiseEvent obdResponse(resp)
        End While
    End Sub

    ''' <summary>
    ''' Returns the message from the last failed connect step, or the empty string if no step has
    ''' failed yet.
    ''' </summary>
    Public Function errorString() As String
        Return m_errorString
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object. The value is the empty string in every case, because
    ''' any exception from Close is swallowed.
    ''' </summary>
    Public Function CloseComPort()
        Try
            If port.IsOpen Then
                port.Close()
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' portBaudrate is converted with CInt outside any Try block, so non-numeric text throws
    ''' InvalidCastException to the caller instead of returning False. The port is fixed at 8 data
    ''' bits, no parity, one stop bit and no handshake.
    ''' </summary>
    Public Function connect(ByVal portname As String, ByVal portBaudrate As String) As Boolean
        Dim connected As Boolean = True
        port.PortName = portname
        port.BaudRate = CInt(portBaudrate)
        port.DataBits = 8
        port.Parity = Parity.None
        port.StopBits = StopBits.One
        port.Handshake = Handshake.None
        Try
            writeTimeoutFlag = False
            port.WriteTimeout = 1000
            port.Open()
        Catch ex As TimeoutException
            writeTimeoutFlag = True
            MessageBox.Show(ex.Message)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

        ' Waits 500 ms after opening and then throws away anything sent or queued in the meantime,
        ' so those bytes do not become the start of the reset reply.
        Thread.Sleep(500)
            port.DiscardInBuffer()
            port.DiscardOutBuffer()
            If port.BytesToRead > 0 Then
            End If

            ' Setup order is ATZ, ATL0, ATE0, ATH0, AT PP 0E OFF, then AT CFC0. Each failure
            ' records its message, closes the port and returns False, so the later commands never
            ' run.
            If Not Reset() Then
            connected = False                
                m_errorString = "Error on reset"           
                port.Close()
                Return False           
            End If

            If Not SetLineFeed(False) Then
            connected = False
                m_errorString = "Error on linefeed"
                port.Close()
                Return False
            End If

            If Not SetEcho(False) Then
            connected = False
                m_errorString = "Error on echo"
                port.Close()
                Return False
            End If

            If Not SetHeaders(False) Then
            connected = False
                m_errorString = "Error on headers"
            port.Close()
            Return False
        End If

            If Not SetPowerControlFunctionOption() Then
            connected = False
                m_errorString = "Error on SetPowerControlFunctionOption"
                port.Close()
                Return False
            End If

            If Not FlowControlOff() Then
            connected = False
                m_errorString = "Error on FlowControlOff"
                port.Close()
                Return False
            End If

            If Not connected Then
                port.Close()
            Else
            ' The replies to "AT DP" and "AT @1" go to MainForm.setHeader before polling starts.
            ' The buffers are then cleared so none of this text reaches the thread's first read.
            ' IsBackground lets the process exit while the loop is still running.
            MainForm.setHeader(sendObdRequest("AT DP"))
            MainForm.setHeader(sendObdRequest("AT @1"))
                port.DiscardInBuffer()
                port.DiscardOutBuffer()
            MainForm.readFlag = True
            myThread.IsBackground = True
            myThread.Start()
        End If

        Return connected
    End Function

    ''' <summary>
    ''' Writes "ATZ" and succeeds only if the accumulated reply contains "ELM" anywhere. On success
    ''' the whole reply is passed to MainForm.setHeader.
    ''' </summary>
    Public Function Reset() As Boolean
        Dim stillReading As Boolean
        port.DiscardOutBuffer()
        port.DiscardInBuffer()
        Try
            writeTimeoutFlag = False
            port.WriteTimeout = 1000
            port.Write("ATZ" & vbCr)                        
        Catch ex As TimeoutException
            writeTimeoutFlag = True
            MessageBox.Show(ex.Message)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Dim retval As String = ""
        stillReading = True
        ' The 5000 ms limit applies to each Read call separately. If no byte arrives in that time,
        ' Read throws TimeoutException, the general catch below handles it, and the method returns
        ' False.
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                ' Read returns as soon as any bytes are available, so one reply can come in
                ' several pieces. For example, a read of 1 byte "O" followed by a read of 4 bytes
                ' "K", CR, CR, ">" gives the text "OK", CR, CR, ">", which contains ">" and ends
                ' the loop.
                count = port.Read(buffer, 0, 1024)
                ' Encoding.Default is the system ANSI code page, not strict ASCII; bytes below 0x80
                ' decode the same either way.
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

        ' The test looks for the substring anywhere in the reply, including any echoed command
        ' text.
        If retval.Contains("ELM") Then
            MainForm.setHeader(retval)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes "AT CFC0". It succeeds only if the reply contains "OK", and in that case also passes
    ''' the reply to MainForm.setHeader.
    ''' </summary>
    Public Function FlowControlOff() As Boolean
        Dim stillReading As Boolean
        port.DiscardOutBuffer()
        port.DiscardInBuffer()
        Try
            writeTimeoutFlag = False
            port.WriteTimeout = 1000
            port.Write("AT CFC0" & vbCr)
        Catch ex As TimeoutException
            writeTimeoutFlag = True
            MessageBox.Show(ex.Message)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Dim retval As String = ""
        stillReading = True
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                count = port.Read(buffer, 0, 1024)
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

        If retval.Contains("OK") Then
            MainForm.setHeader(retval)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes "ATIGN" and returns True only when the reply contains "OFF". Any other reply, and any
    ''' write or read failure, returns False, so a False result alone does not tell "not off" apart
    ''' from an error.
    ''' </summary>
    Public Function CheckIgnitionStatus() As Boolean
        Dim stillReading As Boolean
        port.DiscardOutBuffer()
        port.DiscardInBuffer()
        Try
            writeTimeoutFlag = False
            port.WriteTimeout = 1000
            port.Write("ATIGN" & vbCr)
        Catch ex As TimeoutException
            writeTimeoutFlag = True
            MessageBox.Show(ex.Message)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Dim retval As String = ""
        stillReading = True
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                count = port.Read(buffer, 0, 1024)
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        
        If retval.Contains("OFF") Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Writes "AT PP 0E OFF". The raw reply is shown in a modal message box before the "OK" check,
    ''' so connect waits until the user closes that box.
    ''' </summary>
    Public Function SetPowerControlFunctionOption() As Boolean
        Dim stillReading As Boolean
        port.DiscardOutBuffer()
        port.DiscardInBuffer()
        Try
            writeTimeoutFlag = False
            port.WriteTimeout = 1000
            port.Write("AT PP 0E OFF" & vbCr)
        Catch ex As TimeoutException
            writeTimeoutFlag = True
            MessageBox.Show(ex.Message)
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Dim retval As String = ""
        stillReading = True
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                count = port.Read(buffer, 0, 1024)
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        MessageBox.Show(retval)
        If retval.Contains("OK") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' ison picks "ATL1" or "ATL0"; connect passes False. The read and the "OK" test are the same
    ''' as in the other AT helpers.
    ''' </summary>
    Public Function SetLineFeed(ByVal ison As Boolean) As Boolean
        Dim stillReading As Boolean
        port.DiscardOutBuffer()
        port.DiscardInBuffer()
        If ison Then
            Try
                writeTimeoutFlag = False
                port.WriteTimeout = 1000
                port.Write("ATL1" & vbCr)
            Catch ex As TimeoutException
                writeTimeoutFlag = True
                MessageBox.Show(ex.Message)
                Return False
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return False
            End Try
        Else
            Try
                writeTimeoutFlag = False
                port.WriteTimeout = 1000
                port.Write("ATL0" & vbCr)
            Catch ex As TimeoutException
                writeTimeoutFlag = True
                MessageBox.Show(ex.Message)
                Return False
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return False
            End Try
        End If
        Dim retval As String = ""
        stillReading = True
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                count = port.Read(buffer, 0, 1024)
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

        If retval.Contains("OK") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' ison picks "ATH1" or "ATH0"; connect passes False. Success requires "OK" somewhere in the
    ''' reply.
    ''' </summary>
    Public Function SetHeaders(ByVal ison As Boolean) As Boolean

        Dim stillReading As Boolean
        port.DiscardOutBuffer()
        port.DiscardInBuffer()
        If ison Then
            Try
                writeTimeoutFlag = False
                port.WriteTimeout = 1000
                port.Write("ATH1" & vbCr)
            Catch ex As TimeoutException
                writeTimeoutFlag = True
                MessageBox.Show(ex.Message)
                Return False
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return False
            End Try

        Else
            Try
                writeTimeoutFlag = False
                port.WriteTimeout = 1000
                port.Write("ATH0" & vbCr)
            Catch ex As TimeoutException
                writeTimeoutFlag = True
                MessageBox.Show(ex.Message)
                Return False
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return False
            End Try

        End If
        Dim retval As String = ""
        stillReading = True
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                count = port.Read(buffer, 0, 1024)
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

        If retval.Contains("OK") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' ison picks "ATE1" or "ATE0"; connect passes False. Success requires "OK" somewhere in the
    ''' reply.
    ''' </summary>
    Public Function SetEcho(ByVal ison As Boolean) As Boolean
        Dim stillReading As Boolean
        port.DiscardOutBuffer()
        port.DiscardInBuffer()
        If ison Then
            Try
                writeTimeoutFlag = False
                port.WriteTimeout = 1000
                port.Write("ATE1" & vbCr)
            Catch ex As TimeoutException
                writeTimeoutFlag = True
                MessageBox.Show(ex.Message)
                Return False
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return False
            End Try

        Else
            Try
                writeTimeoutFlag = False
                port.WriteTimeout = 1000
                port.Write("ATE0" & vbCr)
            Catch ex As TimeoutException
                writeTimeoutFlag = True
                MessageBox.Show(ex.Message)
                Return False
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return False
            End Try

        End If
        Dim retval As String = ""
        stillReading = True
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                count = port.Read(buffer, 0, 1024)
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try

        If retval.Contains("OK") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Unlike the AT helpers, this method does not discard the port buffers before writing, so any
    ''' bytes already waiting become the start of the returned text. The reply comes back unparsed,
    ''' and an empty string is the only failure signal, which threadLoop uses to stop.
    ''' </summary>
    Public Function sendObdRequest(ByVal req As String) As String
        Dim stillReading As Boolean
        Dim retval As String = ""
        Try
            writeTimeoutFlag = False
            port.WriteTimeout = 1000
            port.Write(req & vbCr)
        Catch ex As TimeoutException
            writeTimeoutFlag = True
            MessageBox.Show(ex.Message)
            Return retval
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return retval
        End Try
        stillReading = True
        port.ReadTimeout = 5000
        Try
            While (stillReading = True)
                count = port.Read(buffer, 0, 1024)
                retval = retval & Encoding.Default.GetString(buffer, 0, count)
                If retval.Contains(">") Then
                    stillReading = False
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            ' Drops any partial text already read, so that callers see only the empty-string
            ' failure value and never a truncated reply.
            retval = ""
            Return retval
        End Try
        Return (retval)
    End Function

End Class
