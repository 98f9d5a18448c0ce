Imports System.IO.Ports
Imports System.Text
Imports System.Reflection
Imports System.Threading

<ComClass(Terminal.ClassId, Terminal.InterfaceId, Terminal.EventsId)>
Public Class Terminal

#Region "COM GUIDs"
    ''' <summary>
    ''' COM clients bind to these GUIDs, and changing them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "16c22c46-3741-4832-94ae-99ab25990476"
    Public Const InterfaceId As String = "a7dc7434-f4b9-48ff-883b-5361143dfd9a"
    Public Const EventsId As String = "c59215f9-0d9f-4721-a2a8-e2e28454af92"
#End Region

    'COM Visible Properties
    Public Enum ETransactionType
        NETSPay
        FlashPay
    End Enum

    Public Event OnTimeout()
    Public Event OnNoResponse()
    Public Event OnSendData(ByVal HexData As String)
    Public Event OnReceiveData(ByVal HexData As String)
    Public Event OnReceiveResponse(ByVal Packet As ResponsePacket)
    Public Event OnReceiveACK()
    Public Event OnReceiveNACK()
    Public Event OnSendACK()
    Public Event OnSendNACK()
    Public Event OnError(ByVal ErrorMessage As String)
    Public Event OnLogMessage(ByVal LogMessage As String)
    Public Event OnReceiveCOMData(ByVal HexData As String)


    Private m_TransactionResponse As Response
    Public ReadOnly Property TransactionResponse() As Response
        Get
            Return m_TransactionResponse
        End Get
    End Property

    Private m_WaitHandle As WaitHandle
    Private m_TransactionType As ETransactionType
    Private m_WaitingForACKNACK As Boolean
    Private m_ACKNACK As Byte
    Private m_IsSimulating As Boolean
    Private m_SimlationRetryCount As Short


    Private Device As SerialPort
    Private indata As String = String.Empty 'Fields received from COM port

    Private Sub InitDevice(ByVal COMPort As String)

        ' 9600 baud, 8 data bits, no parity, one stop bit, no flow control.
        Device = New SerialPort(COMPort, 9600, Parity.None, 8, StopBits.One)
        Device.Handshake = Handshake.None
        ' Latin1 reads each byte as the character of the same value, so BCD and LRC bytes of 0x80 or
        ' more are not turned into "?".
        Device.Encoding = Encoding.Latin1

    End Sub

    Public Sub Open()

        ' The handler is attached before Open so no incoming data is missed.
        AddHandler Device.DataReceived, AddressOf DataReceivedHandler

        Device.Open()

    End Sub

    'Device_Ondata read handler
    Private Sub DataReceivedHandler(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)

        Try
            Dim sp As SerialPort = CType(sender, SerialPort)

            ' DataReceived runs on a thread other than the caller's. m_ACKNACK and indata are
            ' written here while SendCommand and MakePayment poll them.
            If m_WaitingForACKNACK Then

                If Not m_IsSimulating Then
                    'ACK NACK Is sent by terminal with no LRC and other delimiters
                    m_ACKNACK = CByte(sp.ReadByte)

                Else

                    'to test a retry mechanism of send to terminal | 3 failed attempts
                    'for testing retry mechanism
                    If m_SimlationRetryCount = 1 Then
                        ' All three simulated attempts get a NAK, so the retry path runs to its
                        ' limit.
                        m_ACKNACK = 21 'NAK
                    ElseIf m_SimlationRetryCount = 2 Then
                        m_ACKNACK = 21 'NAK
                    ElseIf m_SimlationRetryCount = 3 Then
                        m_ACKNACK = 21 'NAK
                    End If

                End If

                ' After the first byte is taken as ACK or NAK, the flag drops so later data
                ' collects in indata as the response.
                m_WaitingForACKNACK = False

                'Reset indta to avoid consolidation of command response
                indata = String.Empty

                ' Reports the ACK/NAK byte as hex, for example 06 for ACK and 15 for NAK.
                RaiseEvent OnReceiveCOMData(BitConverter.ToString(New Byte() {m_ACKNACK}))
            Else
                'Read indata from COM Port
                ' line variable holds the data you get
                Dim line As String = sp.ReadExisting()

                indata += line

                RaiseEvent OnReceiveCOMData(ConverToHEX(line))

            End If

        Catch ex As Exception
            RaiseEvent OnError("Error reading COM Port")
        End Try
    End Sub

    Public Sub Close()
        ' Errors on close are ignored so callers can close on any path.
        Try
            Device.Close()
        Catch
        End Try
    End Sub

    Private Function ConvertAmountToRequest(ByVal Amount As String) As String

        Dim OptionalParam1, OptionalParam2, AmountToByte, TransactionCode, ExternalRefLen, ReserveBytes, DataToSend, BaseAmountToByte As String
        Dim TempAmount, AmountBuilder, BaseTempAmount As StringBuilder

        Dim OptParam1, CodeData1, CodeData2 As StringBuilder

        AmountToByte = "000000000000"

        TransactionCode = IIf(m_TransactionType = ETransactionType.NETSPay, "28", "24")
        ExternalRefLen = "00"
        OptionalParam2 = "0" 'No card number
        ' This is 17 characters: twelve zeros, the transaction code ("28" for NETSPay, "24" for
        ' FlashPay), "00" and "0".
        ReserveBytes = AmountToByte & TransactionCode & ExternalRefLen & OptionalParam2


        'Amount Data
        OptParam1 = New StringBuilder
        CodeData1 = New StringBuilder
        CodeData2 = New StringBuilder



        OptParam1.Append(ReserveBytes)


        'TransactionAmount
        'Append the amount data after optional parameter 1
        TempAmount = New StringBuilder("000000000000") 'Amount is alwats 12 digits
        'Amount precesed by character 40 and numeric 18 (Amount=18)

        OptionalParam1 = "40"


        'Remove the . from amount after padding it to two decimals: "12.5" becomes "1250" and "12"
        'becomes "1200"
        If Not Amount.Contains(".") Then Amount &= "."
        Amount = Amount.PadRight(Amount.IndexOf(".") + 3, "0"c).Replace(".", "")

        'Covert to strinbuilder for appending
        AmountBuilder = New StringBuilder(Amount)

        'index of the new array | Length of Amount array where amount is to be inserted
        'Insert at end of string
        Dim index As Integer = TempAmount.Length - Amount.Length



        ' The digits are right-aligned into 12 zeros: "12.50" becomes "000000001250". More than 12
        ' digits makes index negative and throws.
        For i As Integer = 0 To Amount.Length - 1
            TempAmount(index) = AmountBuilder(i)
            index += 1
        Next

        'Append amount to Optinal Param 1
        CodeData1.Append(OptionalParam1).Append(ChrW(&H0) & ChrW(18)).Append(TempAmount.ToString)


        'Base Aount
        BaseAmountToByte = "42" 'h(36)

        ' The base amount is always sent as twelve zeros. The two characters 0x00 0x12 before each
        ' amount are the BCD form of its 12-digit length.
        BaseTempAmount = New StringBuilder("000000000000") 'Amount is alwats 12 digits

        CodeData2.Append(BaseAmountToByte).Append(ChrW(&H0) & ChrW(18)).Append(BaseTempAmount.ToString)

        ' Each field ends with 0x1C, including the last, so the request is 17+1+16+1+16+1 = 52
        ' characters.
        Const Delimiter As Char = ChrW(&H1C)

        'Append the code data 1 and 2
        DataToSend = OptParam1.Append(Delimiter).Append(CodeData1).Append(Delimiter).Append(CodeData2).Append(Delimiter).ToString

        Return DataToSend
    End Function


    Function MakePayment(ByVal amount As String, ByVal TransactionType As ETransactionType, ByVal COMPort As String) As Boolean

        m_IsSimulating = False

        Dim PaymentMade As Boolean = False
        Dim HEXResponse As String = String.Empty
        Dim UnPackedHexResponse As String()
        Dim ParsedPack As ResponsePacket
        Dim ResponseSeparate As String()
        Dim _stopWatch As Stopwatch
        Dim ResponseTimeOut As Integer
        Dim ExpectedLength As Integer = 0

        m_TransactionType = TransactionType

        Try

            RaiseEvent OnLogMessage("Initializeing COM Port " & COMPort)

            'Initialize Port Settings
            InitDevice(COMPort)

            'Default to re-intialize port
            If Device.IsOpen Then
                Device.Close()
            End If

            'Open Comport
            Open()
        Catch ex As Exception
            RaiseEvent OnError(ex.StackTrace)
            Return False
        End Try

        'Make sure COM port is cleared of any residual data
        indata = String.Empty


        'Send command to Terminal
        If Not SendCommand(ConvertAmountToRequest(amount)) Then
            'If command was not successful close Comm and retun
            Close()
            Return False
        End If


        'Status/Response 

        'Wait for a response from Terminal
        ' FlashPay = 10,60 seconds 
        ' NETSPAy = 30,120 seconds
        ResponseTimeOut = IIf(m_TransactionType = ETransactionType.NETSPay, 120 * 1000, 10 * 6 * 1000)


        _stopWatch = New Stopwatch()

        'Retry attempt to read Terminal ressponse for 3 time
        For i As Integer = 0 To 2
            Try
                _stopWatch.Reset()

                _stopWatch.Start()

                ' Covers data already buffered before this attempt, including a partial frame left
                ' from the previous one.
                If indata <> String.Empty Then

                    ' Expected frame length is the BCD data length plus 5 framing bytes (STX, two
                    ' length bytes, ETX, LRC). A length of 00 52 gives 57.
                    ExpectedLength = ConvertBCDToInt(Encoding.Latin1.GetBytes(indata.ToCharArray, 1, 2)) + 5

                End If

                ' Waits until the whole frame is in or the timeout passes. ResponseTimeOut is
                ' 120000 ms for NETSPay and 60000 ms for FlashPay.
                While (indata = String.Empty Or indata.Length < ExpectedLength) And _stopWatch.ElapsedMilliseconds < ResponseTimeOut

                    RaiseEvent OnLogMessage("Waiting to receive transaction response...")

                    System.Threading.Thread.Sleep(500)

                    If ExpectedLength = 0 And indata <> String.Empty Then
                        ' Computed once, from the first data to arrive, while ExpectedLength is
                        ' still 0.
                        ExpectedLength = ConvertBCDToInt(Encoding.Latin1.GetBytes(indata.ToCharArray, 1, 2)) + 5
                    End If
                End While

                'Timer stop
                _stopWatch.Stop()

                'Timed out
                If indata = String.Empty Then
                    RaiseEvent OnLogMessage("Did not receie the transaction response")
                    RaiseEvent OnNoResponse()
                    Exit For
                Else

                    'Did not receive full packet
                    If indata.Length < ExpectedLength Then
                        RaiseEvent OnLogMessage("Invalid Response | Len: " & indata.Length & " | ExpecLen: " & ExpectedLength)
                        ' indata is kept, so the next attempt goes on waiting for the rest of the
                        ' same frame.
                        Continue For

                    End If

                End If

                'Read Terminal Response
                'Save the orignal response before converting
                HEXResponse = ConverToHEX(indata)
                RaiseEvent OnReceiveData(HEXResponse)


                'Parse COM Port response into a Response packet
                Try
                    ParsedPack = GetResposnePacket(HEXResponse)
                Catch ex As Exception
                    RaiseEvent OnLogMessage("Error parsing data " & ex.Message)
                    SendNAck()
                    Continue For

                End Try


                'Return the packet object
                RaiseEvent OnReceiveResponse(ParsedPack)


                'Make sure the returned response is not corrupt | else send NACK
                If Not (ParsedPack.ReceivedLRC = ParsedPack.CalculatedLRC) Then

                    RaiseEvent OnLogMessage("Received LRC (" & ParsedPack.ReceivedLRC & ") and Computed LRC (" & ParsedPack.CalculatedLRC & ") does not match")

                    ' SendNAck clears indata, so the next attempt waits for the terminal's resent
                    ' frame.
                    SendNAck()

                    Continue For
                End If

                'Response is good send the ack to terminal
                SendAck()

                'Extract all response fields into array of string blocks
                UnPackedHexResponse = SeparateAllResponseFields(HEXResponse)

                ResponseSeparate = ConvertToString(UnPackedHexResponse)


                'Create a response object | populate the response object properties
                SetResponseTransactionFields(ResponseSeparate)

                'Response is good 
                ' - No NACK is required from PF API  - Terminal is responsible to retry and do timeouts, etc
                PaymentMade = True

                ' Reached only when the LRC matched, the ACK was sent and the fields were parsed,
                ' so PaymentMade is True only here.
                Exit For

            Catch ex As Exception

                RaiseEvent OnError(ex.StackTrace)

            End Try
        Next

        ' The port is closed on every path after sending, success or not.
        Close()

        Return PaymentMade

    End Function

    Public Sub SendAck()
        Dim ack As Byte() = New Byte(0) {6} 'ACK

        RaiseEvent OnSendACK()

        ' Cleared before writing so the terminal's next frame starts in an empty buffer.
        indata = String.Empty
        Device.Write(ack, 0, ack.Length)
    End Sub

    Public Sub SendNAck()
        Dim nak As Byte() = New Byte(0) {21} 'NAK

        RaiseEvent OnSendNACK()

        indata = String.Empty
        Device.Write(nak, 0, nak.Length)
    End Sub

    Private Function ConvertBCDToInt(ByVal BCDArray As Byte()) As Integer
        Dim result As Integer = 0

        ' Each byte adds two decimal digits: {0x00, 0x52} gives 52 and {0x01, 0x23} gives 123.
        For Each readByte As Byte In BCDArray

            'accept input byte in BCD and decimal forms

            result *= 100

            'Thousands And hundreds digit
            result = result + (10 * (readByte >> 4))

            'Tens And ones digit
            result = result + (readByte And &HF)

        Next

        Return result

    End Function

    Private Function ConvertToBCD(ByVal input As Integer) As Byte()
        ' Two BCD bytes hold four digits, so only 0 to 9999 fit. 1234 becomes {0x12, 0x34} and 52
        ' becomes {0x00, 0x52}.
        If input > 9999 OrElse input < 0 Then
            Throw New ArgumentOutOfRangeException("input")
        End If

        Dim thousands As Integer = CInt(Math.Floor(input / 1000))
        input -= (thousands * 1000)

        Dim hundreds As Integer = CInt(Math.Floor(input / 100))
        input -= (hundreds * 100)

        Dim tens As Integer = CInt(Math.Floor(input / 10))

        Dim ones As Integer = input - (tens * 10)

        Return New Byte() {CByte(((thousands << 4) Or hundreds)), CByte(((tens << 4) Or ones))}
    End Function

    Public Function SendCommand(ByVal cmd As String) As Boolean

        SendCommand = False
        Dim AttemptCount As Integer

        Dim l As Integer = cmd.Length

        ' The array holds l+5 bytes: STX, two BCD length bytes, l data bytes, ETX and LRC. A
        ' 52-character request gives a 57-byte frame with length bytes 00 52.
        Dim arr(l + 4) As Byte 'We want one extra byte in this array for the LRC

        arr(0) = &H2 'STX
        Buffer.BlockCopy(ConvertToBCD(l), 0, arr, 1, 2) 'Length
        Encoding.ASCII.GetBytes(cmd, 0, l, arr, 3)

        arr(l + 3) = &H3 'ETX

        'LRC calculation
        Dim LRC As Byte = 0

        ' The LRC is the XOR of every byte after STX: length, data and ETX. The last slot is still
        ' 0 at this point, so including it leaves the result unchanged.
        For i As Integer = 1 To arr.Length - 1
            LRC = LRC Xor (arr(i))

        Next

        arr(arr.Length - 1) = LRC


        RaiseEvent OnSendData(BitConverter.ToString(arr))

        'Start waiting for the response
        Dim _stopWatch As New Stopwatch

        'sending the request to Terminal 200 Terminal response code as per FC
        Try
            indata = String.Empty
            m_ACKNACK = Nothing
            ' Reset and arm before writing so a fast reply from the terminal is neither lost nor
            ' overwritten.
            m_WaitingForACKNACK = True
            Device.Write(arr, 0, arr.Length)

        Catch ex As Exception
            RaiseEvent OnError(ex.StackTrace)
            ' A failed first write ends the command at once. Failed resends are only reported and
            ' the loop carries on.
            Return False
        End Try

        AttemptCount = 0
        m_SimlationRetryCount = 0

        ' Leaves only by Return True on ACK or after the third attempt. The worst case is three
        ' 2-second waits plus two 2-second pauses, about 10 seconds.
        Do While 1 = 1

            AttemptCount += 1
            m_SimlationRetryCount += 1

            Try
                _stopWatch.Reset()
                _stopWatch.Start()

                ' Zero means no reply yet, so a 0x00 byte from the terminal counts as no reply.
                ' Each attempt waits up to 2000 ms.
                Do Until _stopWatch.ElapsedMilliseconds >= 2000


                    'Check for ack or nack
                    If m_ACKNACK <> Nothing Then
                        'We've receive an ack or nak
                        Exit Do
                    End If

                    System.Threading.Thread.Sleep(100)
                    'Rest the sleep to a few ms or just remove the sleep all together. 
                    'lowering the value will increase your refresh rate
                    RaiseEvent OnLogMessage("Waiting for ACK / NACK")
                Loop
                _stopWatch.Stop()

                'For now just return and let the caller handle a re-request
                ' still need to handle  if terminal sends 3 NACKs NO RESPONSE to O/P
                If m_ACKNACK = 6 Then

                    'Terminal Received the request so it is executing it 
                    '- No Terminal resposne here pending so the caller need to call can call await for another 28 seconds for response
                    RaiseEvent OnReceiveACK()

                    'Command is successful
                    Return True

                ElseIf m_ACKNACK = Nothing Then

                    'We Timed out
                    RaiseEvent OnTimeout()

                ElseIf m_ACKNACK = 21 Then

                    RaiseEvent OnReceiveNACK()

                End If

                'we are in a retry loop
                'Maximum of 3 attempts
                If AttemptCount = 3 Then

                    RaiseEvent OnLogMessage("Maximum retries (3) over. Will not retry further")

                    Exit Do
                End If

                RaiseEvent OnLogMessage("Waiting 2 seconds before resending command")
                System.Threading.Thread.Sleep(2000)

                RaiseEvent OnLogMessage("Re sending command (" & AttemptCount.ToString & ")")
                Try
                    RaiseEvent OnSendData(BitConverter.ToString(arr))
                    indata = String.Empty
                    m_ACKNACK = Nothing
                    m_WaitingForACKNACK = True
                    Device.Write(arr, 0, arr.Length)
                Catch ex As Exception
                    RaiseEvent OnError(ex.StackTrace)
                End Try

            Catch
                SendCommand = False
            End Try

        Loop

        Return SendCommand

    End Function


    ''' <summary>
    ''' Expects hex pairs with no separators and an even length.
    ''' </summary>
    Private Function HexToByteArray(ByVal hex As String) As Byte()
        Dim arr As Byte() = New Byte(hex.Length / 2 - 1) {}
        For i As Integer = 0 To hex.Length - 1 Step 2
            arr(i / 2) = Convert.ToByte(hex.Substring(i, 2), 16)
        Next
        Return arr
    End Function

    Public Function GetResposnePacket(ByVal PaymentResponse As String) As ResponsePacket

        Dim Packet As New ResponsePacket

        ' parts holds the space-separated hex pairs, so parts(1) and parts(2) are the two length
        ' bytes.
        Dim parts = PaymentResponse.Split(New Char() {" "c})

        'Remove the spacing between the Response: NMT Response. 
        'Convert the Response to ByteArray.
        Dim ResponseBytesArray = HexToByteArray(String.Join("", PaymentResponse.Split(New Char() {" "c})))

        Dim calc As Byte = 0

        'Get & Set all response fields per LRC calculation
        Packet._STX = ResponseBytesArray(0)
        ' The length bytes are BCD, so their hex text is also decimal digits. "00" & "52" reads as
        ' 52.
        Packet._LEN = Convert.ToInt32(parts(1) + parts(2))
        Packet._DATA = BitConverter.ToString(ResponseBytesArray, 3, Packet._LEN)
        ' ETX and LRC are taken from the end of the buffer, so indata must hold exactly one frame
        ' with nothing after it.
        Packet._ETX = ResponseBytesArray(ResponseBytesArray.Length - 2)
        Packet._ReceivedLRC = ResponseBytesArray(ResponseBytesArray.Length - 1)

        ' Uses the same XOR range as the sender, from the first length byte through ETX, skipping
        ' STX and the received LRC.
        For i As Integer = 1 To ResponseBytesArray.Length - 2
            calc = calc Xor (ResponseBytesArray(i))
        Next

        Packet._CalculatedLRC = calc

        Return Packet

    End Function

    Public Function SeparateAllResponseFields(ByVal ResponseString As String) As String()

        'Separator Delimiter
        Dim ResponseSeparateDelimiter(0) As String
        ' Lowercase to match ConverToHEX output. Because hex pairs are separated by spaces, "1c"
        ' only matches a whole 0x1C byte, never digits from two neighbouring bytes.
        ResponseSeparateDelimiter(0) = "1c"

        'Split the HEX response into header fields
        Dim Response As String()
        Response = ResponseString.Split(ResponseSeparateDelimiter, StringSplitOptions.None)

        Return Response

    End Function

    Public Function GetVersion() As String
        Return Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    Public Sub SetResponseTransactionFields(ByVal ResponseString As String())

        'Parse the response and populate the returned response Object
        m_TransactionResponse = New Response
        Dim HexKey As String

        ' The response code is the two characters just before the last character of the first
        ' segment, which holds STX, the length and the header.
        Try

            'Get the response code from STX Field
            'All other field are appended with the data type and length as HEX. STX is direct response code that follows STX
            'e.g. 58X0470Response CodeApproval Code Len (3)
            m_TransactionResponse.ResposeCode = ResponseString(0).Substring(ResponseString(0).Length - 3, 2)

            '[Type (2 bytes)] [1c] [length (2 Bytes] [Data] [1C []
            ' Loop thrught all fields
            For Each item As String In ResponseString

                'Field Type - first 2 bytes (fewer in the ETX and LRC tail, which an LRC of 1c splits)
                HexKey = Left(item, 2)

                ' Each later segment starts with its two-character type and two length bytes, so
                ' data begins at index 4. Keys are compared as exact text, so "D0" does not match
                ' "d0".
                Select Case HexKey

                    Case "01"
                        'Approval Code (7 Bytes)
                        'First 4 chars: 30410730 (ASCII-01.0 + 1C) + Len 07
                        m_TransactionResponse.ApprovalCode = item.Substring(4)

                    Case "02"
                        'ASCII Text (Response Message) - Defined length
                        m_TransactionResponse.ResponseMessage = item.Substring(4)

                    Case "16" 'flash pay
                        'ETPTerminalID
                        m_TransactionResponse.EFTTerminalID = item.Substring(4)

                    Case "30" 'transaction status
                        'ETP card number  16 bytes
                        m_TransactionResponse.EFTCardNumber = item.Substring(4)

                    Case "D0" 'NOL
                        'Bank of Issuer
                        m_TransactionResponse.AquirerName = item.Substring(4)
                End Select

            Next

        Catch ex As Exception

            Throw

        End Try

    End Sub

    Public Function ConverToHEX(ByVal RawResponseString As String) As String
        'Message = char array RawResponseString
        Dim Hex As String = String.Empty
        Dim hexOutput As String
        For Each c As Char In RawResponseString
            hexOutput = Convert.ToString(Convert.ToInt32(c), 16)
            ' Each char becomes two lowercase hex digits plus a space, so "AB" gives "41 42 " with
            ' a trailing space.
            hexOutput = hexOutput.PadLeft(2, "0"c)
            Hex &= hexOutput & " "
        Next c
        Return Hex

    End Function

    Public Function ConvertToString(ByVal HEXValueArrays As String()) As String()
        Dim Result As List(Of String) = New List(Of String)
        Dim outputChar As Char
        For Each item As String In HEXValueArrays

            item.Trim()

            Dim delimiters() As String
            ReDim delimiters(0)
            delimiters(0) = " "

            Dim nextByte As String = String.Empty
            outputChar = Nothing
            ' RemoveEmptyEntries drops the blanks left by leading and trailing spaces after the
            ' split on 1c.
            Dim arrHex() As String = item.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
            For Each i As String In arrHex
                Dim n As Integer = Convert.ToInt32(i, 16)
                outputChar = ChrW(n)
                nextByte &= outputChar.ToString
            Next

            Result.Add(nextByte)

        Next

        Return Result.ToArray

    End Function

End Class
