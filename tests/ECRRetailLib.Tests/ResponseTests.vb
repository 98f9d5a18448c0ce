''' <summary>
''' Checks how a response is decoded without a serial port: a frame built by StandIn.Frame is turned
''' into hex text by ConverToHEX, then read by GetResposnePacket and, in turn, by
''' SeparateAllResponseFields, ConvertToString and SetResponseTransactionFields. Further tests check
''' GetVersion and the COM GUIDs.
''' </summary>
Public Class ResponseTests

    Private Const FS As Char = ChrW(&H1C)

    <Fact>
    Public Sub DecodesATerminalResponseIntoTransactionResponse()
        Dim ecr As New Terminal
        ' The header is twelve zeros, "28", response code "51" and "0". Each field is a
        ' 2-character type, two BCD length bytes (16 gives 00 16), the data and 0x1C.
        Dim data As String = "000000000000" & "28" & "51" & "0" & FS &
            "02" & ChrW(0) & ChrW(8) & "APPROVED" & FS & "01" & ChrW(0) & ChrW(6) & "123456" & FS &
            "40" & ChrW(0) & ChrW(&H12) & "000000001250" & FS &
            "16" & ChrW(0) & ChrW(8) & "11223344" & FS & "30" & ChrW(0) & ChrW(&H16) & "4111110000001111" & FS &
            "D0" & ChrW(0) & ChrW(4) & "NETS" & FS
        Dim frame As Byte() = StandIn.Frame(data)

        Dim hex As String = ecr.ConverToHEX(Encoding.ASCII.GetString(frame))
        Dim packet As ResponsePacket = ecr.GetResposnePacket(hex)
        ' LEN is the decoded BCD length, here 102 data characters: 18 in the header plus 13, 11,
        ' 17, 13, 21 and 9 in the fields.
        Assert.Equal(data.Length, packet.LEN)
        ' DATA is BitConverter-style hex, with the byte pairs joined by "-".
        Assert.Equal(BitConverter.ToString(Encoding.ASCII.GetBytes(data)), packet.DATA)
        Assert.Equal(packet.CalculatedLRC, packet.ReceivedLRC)

        ecr.SetResponseTransactionFields(ecr.ConvertToString(ecr.SeparateAllResponseFields(hex)))
        With ecr.TransactionResponse
            Assert.Equal("51", .ResposeCode)
            Assert.Equal("APPROVED", .ResponseMessage)
            Assert.Equal("123456", .ApprovalCode)
            Assert.Equal("11223344", .EFTTerminalID)
            Assert.Equal("4111110000001111", .EFTCardNumber)
            Assert.Equal("NETS", .AquirerName)
        End With

        ' Index 20 lies in the data, which starts at index 3 after STX and two length bytes.
        ' Flipping a bit there changes the calculated LRC but not the received one.
        frame(20) = frame(20) Xor CByte(1)
        packet = ecr.GetResposnePacket(ecr.ConverToHEX(Encoding.ASCII.GetString(frame)))
        Assert.NotEqual(packet.CalculatedLRC, packet.ReceivedLRC)

        ' An approved response whose LRC is 0x1C, the field separator, decodes all the same.
        frame = StandIn.Frame(data.Replace("2851", "2800").Replace(ChrW(8) & "APPROVED", ChrW(&H20) & "TRANSACTION APPROVED").Replace("123456", "000003").Replace("NETS", "HSBC"))
        Assert.Equal(CByte(&H1C), frame.Last())
        ecr.SetResponseTransactionFields(ecr.ConvertToString(ecr.SeparateAllResponseFields(ecr.ConverToHEX(Encoding.ASCII.GetString(frame)))))
        Assert.Equal("000003", ecr.TransactionResponse.ApprovalCode)
        Assert.Equal("HSBC", ecr.TransactionResponse.AquirerName)
    End Sub

    <Fact>
    Public Sub GetVersionReturnsTheLibraryVersion()
        ' GetVersion must give the assembly version as text.
        Assert.Equal(GetType(Terminal).Assembly.GetName().Version.ToString(), New Terminal().GetVersion())
    End Sub

    <Fact>
    Public Sub ComClassGivesCOMClientsTheFixedGuids()
        ' ClassId must be the GUID of Terminal itself, InterfaceId that of one of its interfaces,
        ' and EventsId that of one of its nested types.
        Assert.Equal(Terminal.ClassId, GetType(Terminal).GUID.ToString())
        Assert.Contains(GetType(Terminal).GetInterfaces(), Function(i) i.GUID.ToString() = Terminal.InterfaceId)
        Assert.Contains(GetType(Terminal).GetNestedTypes(), Function(i) i.GUID.ToString() = Terminal.EventsId)
    End Sub

End Class
