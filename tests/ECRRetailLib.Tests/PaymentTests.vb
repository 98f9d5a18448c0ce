''' <summary>
''' Payments through Terminal over a socat cable of its own for each test: the library opens one
''' end, the test or the stand-in terminal the other.
''' </summary>
Public Class PaymentTests
    Implements IDisposable

    ''' <summary>
    ''' The Guid gives each link path its own name, and xUnit makes a new instance for each test, so
    ''' no two tests share a cable.
    ''' </summary>
    Private ReadOnly m_EcrEnd As String = Path.Combine(Path.GetTempPath(), "ttyECR-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_TerminalEnd As String = Path.Combine(Path.GetTempPath(), "ttyNETS-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_Cable As Process
    Private ReadOnly m_Ecr As New Terminal
    Private ReadOnly m_Events As New ConcurrentQueue(Of String)

    Public Sub New()
        ' socat must be on the PATH. The link= options put the two pseudo-terminal ends at the two
        ' temp paths, and raw,echo=0 passes bytes through unchanged.
        m_Cable = Process.Start("socat", "pty,raw,echo=0,link=" & m_EcrEnd & " pty,raw,echo=0,link=" & m_TerminalEnd)
        ' The loop waits until both links exist. If socat exits first, the loop stops instead of
        ' spinning, and the test then fails when it opens the port.
        Do Until (File.Exists(m_EcrEnd) AndAlso File.Exists(m_TerminalEnd)) OrElse m_Cable.HasExited
            Threading.Thread.Sleep(50)
        Loop

        ' Only OnSendData keeps its payload, so the first test can compare whole request frames.
        ' The other handlers record just the event name, which Count matches as the first
        ' space-separated word.
        AddHandler m_Ecr.OnSendData, Sub(HexData) m_Events.Enqueue("OnSendData " & HexData)
        AddHandler m_Ecr.OnReceiveCOMData, Sub(HexData) m_Events.Enqueue("OnReceiveCOMData")
        AddHandler m_Ecr.OnReceiveACK, Sub() m_Events.Enqueue("OnReceiveACK")
        AddHandler m_Ecr.OnReceiveNACK, Sub() m_Events.Enqueue("OnReceiveNACK")
        AddHandler m_Ecr.OnReceiveData, Sub(HexData) m_Events.Enqueue("OnReceiveData")
        AddHandler m_Ecr.OnReceiveResponse, Sub(Packet) m_Events.Enqueue("OnReceiveResponse")
        AddHandler m_Ecr.OnSendACK, Sub() m_Events.Enqueue("OnSendACK")
        AddHandler m_Ecr.OnSendNACK, Sub() m_Events.Enqueue("OnSendNACK")
        AddHandler m_Ecr.OnTimeout, Sub() m_Events.Enqueue("OnTimeout")
        AddHandler m_Ecr.OnNoResponse, Sub() m_Events.Enqueue("OnNoResponse")
        AddHandler m_Ecr.OnError, Sub(ErrorMessage) m_Events.Enqueue("OnError")
        AddHandler m_Ecr.OnLogMessage, Sub(LogMessage) m_Events.Enqueue("OnLogMessage")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill ends the cable and WaitForExit lets it finish before this instance is done with.
        m_Cable.Kill()
        m_Cable.WaitForExit()
    End Sub

    Private Function Count(ByVal name As String) As Integer
        ' Enumerating a ConcurrentQueue reads a snapshot, so handlers may still enqueue while this
        ' counts.
        Return m_Events.Where(Function(e) e.Split(" "c)(0) = name).Count()
    End Function

    Private Function PayAtStandIn(ByVal terminalEnd As IO.Ports.SerialPort, ByVal amount As String) As Boolean
        ' MakePayment blocks until the exchange ends, so the terminal side must answer on another
        ' thread. It is started first so that its ReadFrame is already waiting when the request
        ' arrives.
        Dim answering = Task.Run(Sub() StandIn.AnswerRequest(terminalEnd))
        PayAtStandIn = m_Ecr.MakePayment(amount, Terminal.ETransactionType.NETSPay, m_EcrEnd)
        ' This waits until AnswerRequest has read the library's reply to its response, so that one
        ' answerer at a time reads the port before the next payment starts.
        answering.Wait()
    End Function

    <Fact>
    Public Sub MakePaymentTakesThePaymentOnTheTerminal()
        Using terminalEnd = StandIn.OpenPort(m_TerminalEnd)
            Assert.True(PayAtStandIn(terminalEnd, "12.50"))
            ' One decimal digit or none asks for the same sum: 12.5 as 12.50 and 12 as 12.00.
            Assert.True(PayAtStandIn(terminalEnd, "12.5"))
            Assert.True(PayAtStandIn(terminalEnd, "12"))
        End Using

        ' This builds the expected OnSendData text: the hex of a frame with twelve zeros, "28",
        ' "000", field 40 with BCD length 00 12 and the amount in cents as 12 digits, and field 42
        ' with twelve zeros. For example, "12.50" becomes "000000001250".
        Dim request = Function(amount As String) "OnSendData " & BitConverter.ToString(StandIn.Frame("000000000000" & "28" & "000" & ChrW(&H1C) &
            "40" & ChrW(0) & ChrW(&H12) & amount & ChrW(&H1C) & "42" & ChrW(0) & ChrW(&H12) & "000000000000" & ChrW(&H1C)))
        ' Assert.Equal compares the sequences in order, so the three requests must appear exactly
        ' in payment order, with no extra OnSendData such as a resend.
        Assert.Equal({request("000000001250"), request("000000001250"), request("000000001200")}, m_Events.Where(Function(e) e.StartsWith("OnSendData")))
        With m_Ecr.TransactionResponse
            Assert.Equal("00", .ResposeCode)
            Assert.Matches("^[0-9]{6}$", .ApprovalCode)
            Assert.Equal("APPROVED", .ResponseMessage)
            Assert.Equal("11223344", .EFTTerminalID)
            Assert.Equal("4111110000001111", .EFTCardNumber)
            Assert.Equal("NETS", .AquirerName)
        End With
        ' Each listed event must fire at least once. NACK, timeout, no-response and error events
        ' are not required here.
        For Each name In {"OnReceiveCOMData", "OnReceiveACK", "OnReceiveData", "OnReceiveResponse", "OnSendACK", "OnLogMessage"}
            Assert.True(Count(name) > 0, name)
        Next
    End Sub

    <Fact>
    Public Sub SendCommandFramesACommandOnThePortOfTheLastPayment()
        Using terminalEnd = StandIn.OpenPort(m_TerminalEnd)
            PayAtStandIn(terminalEnd, "12.50")
            ' Because ReadByte returns an Integer, the two bytes after the command are appended as
            ' decimal numbers: ACK 0x06 gives "6" and NAK 0x15 gives "21", hence "PING621".
            Dim reading = Task.Run(Function()
                                       Dim command As String = StandIn.ReadFrame(terminalEnd)
                                       ' SendCommand is asserted to return True once this ACK
                                       ' comes back.
                                       terminalEnd.Write(New Byte() {StandIn.ACK}, 0, 1)
                                       Return command & terminalEnd.ReadByte() & terminalEnd.ReadByte()
                                   End Function)
            ' SendCommand, SendAck and SendNAck are called between Open and Close, on the port
            ' name left by the payment above.
            m_Ecr.Open()
            Assert.True(m_Ecr.SendCommand("PING"))
            m_Ecr.SendAck()
            m_Ecr.SendNAck()
            m_Ecr.Close()
            Assert.Equal("PING621", reading.Result)
        End Using
    End Sub

    <Fact>
    Public Sub APortThatCannotBeOpenedGivesOnError()
        ' No file exists at this path, so the open fails. The test requires exactly one OnError
        ' and a False result.
        Assert.False(m_Ecr.MakePayment("12.50", Terminal.ETransactionType.NETSPay, m_EcrEnd & "-missing"))
        Assert.Equal(1, Count("OnError"))
    End Sub

    <Fact>
    Public Sub NoTerminalGivesOnTimeoutOnEachOf3Tries()
        ' Nothing holds the terminal end open, so no ACK ever arrives. Three OnTimeout events mean
        ' three sends before giving up.
        Assert.False(m_Ecr.MakePayment("12.50", Terminal.ETransactionType.NETSPay, m_EcrEnd))
        Assert.Equal(3, Count("OnTimeout"))
    End Sub

    <Fact>
    Public Sub ATerminalThatNAKsGivesOnReceiveNACK3Times()
        Using terminalEnd = StandIn.OpenPort(m_TerminalEnd)
            ' The terminal side reads each of the three sends and refuses every one with NAK, and
            ' MakePayment then returns False.
            Dim answering = Task.Run(Sub()
                                         For sends As Integer = 1 To 3
                                             StandIn.ReadFrame(terminalEnd)
                                             terminalEnd.Write(New Byte() {StandIn.NAK}, 0, 1)
                                         Next
                                     End Sub)
            Assert.False(m_Ecr.MakePayment("12.50", Terminal.ETransactionType.NETSPay, m_EcrEnd))
            answering.Wait()
        End Using
        Assert.Equal(3, Count("OnReceiveNACK"))
    End Sub

    <Fact>
    Public Sub AResponseWithAWrongLRCIsNAKedAndTheFrameSentAgainTaken()
        Using terminalEnd = StandIn.OpenPort(m_TerminalEnd)
            Dim answering = Task.Run(Function()
                                         ' The good response is built from the library's real
                                         ' request. The copy flips only the low bit of the last
                                         ' byte, so only its LRC is wrong.
                                         Dim response As Byte() = StandIn.Frame(StandIn.BuildResponse(StandIn.ReadFrame(terminalEnd)))
                                         Dim corrupt As Byte() = CType(response.Clone(), Byte())
                                         corrupt(corrupt.Length - 1) = corrupt(corrupt.Length - 1) Xor CByte(1)
                                         terminalEnd.Write(New Byte() {StandIn.ACK}, 0, 1)
                                         Threading.Thread.Sleep(1000)
                                         terminalEnd.Write(corrupt, 0, corrupt.Length)
                                         ' This captures the library's reply to the corrupt frame;
                                         ' the good frame is then sent whatever that reply was.
                                         Dim answer As Integer = terminalEnd.ReadByte()
                                         terminalEnd.Write(response, 0, response.Length)
                                         Return answer
                                     End Function)
            Assert.True(m_Ecr.MakePayment("12.50", Terminal.ETransactionType.NETSPay, m_EcrEnd))
            Assert.Equal(StandIn.NAK, answering.Result)
        End Using
        ' Exactly one NACK is sent, and the fields come from the resent frame.
        Assert.Equal(1, Count("OnSendNACK"))
        Assert.Equal("APPROVED", m_Ecr.TransactionResponse.ResponseMessage)
    End Sub

    <Fact>
    Public Sub AResponseOf80To99BytesIsTaken()
        Using terminalEnd = StandIn.OpenPort(m_TerminalEnd)
            ' Without its amount field the response has a second length byte of 0x85. The ACK
            ' checked below shows that the library accepted that frame.
            Dim answering = Task.Run(Function()
                                         ' The stand-in's response less its amount field is 85 bytes long: length bytes 00 85.
                                         Dim response As Byte() = StandIn.Frame(StandIn.BuildResponse(StandIn.ReadFrame(terminalEnd)).Replace("40" & ChrW(0) & ChrW(&H12) & "000000001250" & ChrW(&H1C), ""))
                                         terminalEnd.Write(New Byte() {StandIn.ACK}, 0, 1)
                                         Threading.Thread.Sleep(1000)
                                         terminalEnd.Write(response, 0, response.Length)
                                         Return terminalEnd.ReadByte()
                                     End Function)
            Assert.True(m_Ecr.MakePayment("12.50", Terminal.ETransactionType.NETSPay, m_EcrEnd))
            Assert.Equal(StandIn.ACK, answering.Result)
        End Using
    End Sub

    <Fact>
    Public Sub ATerminalThatACKsAndStaysSilentGivesOnNoResponse()
        Using terminalEnd = StandIn.OpenPort(m_TerminalEnd)
            Dim answering = Task.Run(Sub()
                                         StandIn.ReadFrame(terminalEnd)
                                         terminalEnd.Write(New Byte() {StandIn.ACK}, 0, 1)
                                     End Sub)
            ' FlashPay is used here. The terminal side ACKs the request and then sends nothing,
            ' which must give one OnNoResponse and False.
            Assert.False(m_Ecr.MakePayment("12.50", Terminal.ETransactionType.FlashPay, m_EcrEnd))
            answering.Wait()
        End Using
        Assert.Equal(1, Count("OnNoResponse"))
    End Sub

End Class
