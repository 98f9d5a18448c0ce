''' <summary>
''' Stand-in for the NETS payment terminal, not the real device: it opens its end of a virtual
''' serial cable and answers the library's sale requests as a terminal does.
''' Usage: NetsTerminal PORT
''' </summary>
Public Module StandIn

    Public Const STX As Byte = &H2
    Public Const ETX As Byte = &H3
    Public Const ACK As Byte = &H6
    Public Const NAK As Byte = &H15
    Const FieldEnd As Char = ChrW(&H1C)

    Private m_Approvals As Integer

    Sub Main(ByVal args As String())
        Dim port As SerialPort = OpenPort(args(0))
        Console.WriteLine("NETS terminal stand-in on " & args(0))
        Do
            Try
                AnswerRequest(port)
            Catch ex As TimeoutException
            End Try
        Loop
    End Sub

    ' 9600 baud, 8 data bits, no parity, one stop bit, as the library opens its end.
    Public Function OpenPort(ByVal COMPort As String) As SerialPort
        Dim port As New SerialPort(COMPort, 9600, Parity.None, 8, StopBits.One)
        port.ReadTimeout = 5000
        port.Open()
        Return port
    End Function

    ' Takes one request: NAK when the frame is bad; else ACK, a pause as for the card, and the
    ' response, sent again on NAK, 3 sends at most.
    Public Sub AnswerRequest(ByVal port As SerialPort)
        Dim request As String = ReadFrame(port)
        If request Is Nothing Then
            Send(port, New Byte() {NAK})
            Return
        End If
        Send(port, New Byte() {ACK})
        Thread.Sleep(1000)

        Dim response As Byte() = Frame(BuildResponse(request))
        For sends As Integer = 1 To 3
            Send(port, response)
            Dim answer As Integer = port.ReadByte()
            Console.WriteLine("Received: " & answer.ToString("X2"))
            If answer <> NAK Then Exit For
        Next
    End Sub

    ' Reads STX, the BCD length, the data, ETX and the LRC. Returns the data, or Nothing when
    ' ETX or the LRC is wrong.
    Public Function ReadFrame(ByVal port As SerialPort) As String
        Do Until port.ReadByte() = STX
        Loop
        Dim length As Byte() = ReadBytes(port, 2)
        Dim rest As Byte() = ReadBytes(port, FromBCD(length) + 2)
        Console.WriteLine("Received: 02-" & BitConverter.ToString(length) & "-" & BitConverter.ToString(rest))

        Dim lrc As Byte = length(0) Xor length(1)
        For i As Integer = 0 To rest.Length - 2
            lrc = lrc Xor rest(i)
        Next
        If rest(rest.Length - 2) <> ETX OrElse rest(rest.Length - 1) <> lrc Then Return Nothing
        Return Encoding.Latin1.GetString(rest, 0, rest.Length - 2)
    End Function

    ' STX, two BCD length bytes, the data, ETX and the LRC (XOR of every byte after STX).
    Public Function Frame(ByVal data As String) As Byte()
        Dim bytes As Byte() = Encoding.Latin1.GetBytes(ChrW(STX) & ToBCD(data.Length) & data & ChrW(ETX) & ChrW(0))
        For i As Integer = 1 To bytes.Length - 2
            bytes(bytes.Length - 1) = bytes(bytes.Length - 1) Xor bytes(i)
        Next
        Return bytes
    End Function

    ' Header: the request's reference and transaction code, response code "00" and "0"; then
    ' the fields, each a 2-character type, the BCD length and the data, ended by 0x1C.
    Public Function BuildResponse(ByVal request As String) As String
        Dim amount As String = request.Split(FieldEnd).First(Function(f) f.StartsWith("40")).Substring(4)
        m_Approvals += 1
        Return request.Substring(0, 14) & "000" & FieldEnd &
            Field("02", "APPROVED") & Field("01", m_Approvals.ToString("D6")) & Field("40", amount) &
            Field("16", "11223344") & Field("30", "4111110000001111") & Field("D0", "NETS")
    End Function

    Private Function Field(ByVal type As String, ByVal data As String) As String
        Return type & ToBCD(data.Length) & data & FieldEnd
    End Function

    ' Two BCD bytes as characters: 52 gives 0x00 0x52.
    Private Function ToBCD(ByVal value As Integer) As String
        Dim digits As String = value.ToString("D4")
        Return ChrW(Convert.ToByte(digits.Substring(0, 2), 16)) & ChrW(Convert.ToByte(digits.Substring(2), 16))
    End Function

    Private Function FromBCD(ByVal bcd As Byte()) As Integer
        Return Convert.ToInt32(BitConverter.ToString(bcd).Replace("-", ""))
    End Function

    Private Function ReadBytes(ByVal port As SerialPort, ByVal count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Dim read As Integer = 0
        Do While read < count
            read += port.Read(bytes, read, count - read)
        Loop
        Return bytes
    End Function

    Private Sub Send(ByVal port As SerialPort, ByVal bytes As Byte())
        Console.WriteLine("Sent: " & BitConverter.ToString(bytes))
        port.Write(bytes, 0, bytes.Length)
    End Sub

End Module
