''' <summary>
''' Takes one payment as a POS program does. Usage: Example PORT AMOUNT NETSPay|FlashPay
''' </summary>
Module Example

    ''' <summary>
    ''' WithEvents lets each Handles clause below bind one ECR event to a console writer, so the
    ''' whole exchange with the terminal is printed while MakePayment runs.
    ''' </summary>
    WithEvents ECR As New Terminal

    Sub Main(ByVal args As String())
        ' args(2) must name an ETransactionType member such as NETSPay or FlashPay, or Enum.Parse
        ' throws; with fewer than three arguments an IndexOutOfRangeException comes before any
        ' port is opened.
        Dim transactionType = [Enum].Parse(Of Terminal.ETransactionType)(args(2))
        ' The order differs from the command line: the amount (args(1)) comes first, then the
        ' type, then the port (args(0)).
        Dim paid As Boolean = ECR.MakePayment(args(1), transactionType, args(0))

        Console.WriteLine("MakePayment: " & paid)
        ' TransactionResponse is read only after MakePayment returned True.
        If paid Then
            With ECR.TransactionResponse
                Console.WriteLine("ResposeCode: " & .ResposeCode)
                Console.WriteLine("ApprovalCode: " & .ApprovalCode)
                Console.WriteLine("ResponseMessage: " & .ResponseMessage)
                Console.WriteLine("EFTTerminalID: " & .EFTTerminalID)
                Console.WriteLine("EFTCardNumber: " & .EFTCardNumber)
                Console.WriteLine("AquirerName: " & .AquirerName)
            End With
        End If
        ' This line runs whether or not the payment went through.
        Console.WriteLine("Version: " & ECR.GetVersion())
    End Sub

    Sub ECR_OnSendData(ByVal HexData As String) Handles ECR.OnSendData
        Console.WriteLine("OnSendData: " & HexData)
    End Sub

    Sub ECR_OnReceiveCOMData(ByVal HexData As String) Handles ECR.OnReceiveCOMData
        Console.WriteLine("OnReceiveCOMData: " & HexData)
    End Sub

    Sub ECR_OnReceiveData(ByVal HexData As String) Handles ECR.OnReceiveData
        Console.WriteLine("OnReceiveData: " & HexData)
    End Sub

    Sub ECR_OnReceiveResponse(ByVal Packet As ResponsePacket) Handles ECR.OnReceiveResponse
        ' Printed as received/calculated; when the two LRC values differ, the frame arrived
        ' damaged.
        Console.WriteLine("OnReceiveResponse: LEN " & Packet.LEN & ", LRC " & Packet.ReceivedLRC & "/" & Packet.CalculatedLRC)
    End Sub

    Sub ECR_OnReceiveACK() Handles ECR.OnReceiveACK
        Console.WriteLine("OnReceiveACK")
    End Sub

    Sub ECR_OnReceiveNACK() Handles ECR.OnReceiveNACK
        Console.WriteLine("OnReceiveNACK")
    End Sub

    Sub ECR_OnSendACK() Handles ECR.OnSendACK
        Console.WriteLine("OnSendACK")
    End Sub

    Sub ECR_OnSendNACK() Handles ECR.OnSendNACK
        Console.WriteLine("OnSendNACK")
    End Sub

    Sub ECR_OnTimeout() Handles ECR.OnTimeout
        Console.WriteLine("OnTimeout")
    End Sub

    Sub ECR_OnNoResponse() Handles ECR.OnNoResponse
        Console.WriteLine("OnNoResponse")
    End Sub

    Sub ECR_OnError(ByVal ErrorMessage As String) Handles ECR.OnError
        Console.WriteLine("OnError: " & ErrorMessage)
    End Sub

    Sub ECR_OnLogMessage(ByVal LogMessage As String) Handles ECR.OnLogMessage
        Console.WriteLine("OnLogMessage: " & LogMessage)
    End Sub

End Module
