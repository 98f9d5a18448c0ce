''' <summary>
''' A response frame from the terminal as GetResposnePacket reads it: STX, length, data as hex,
''' ETX, the LRC received and the LRC calculated over the frame.
''' </summary>
Public Class ResponsePacket

    Friend _STX As Byte
    Friend _LEN As Integer
    Friend _DATA As String
    Friend _ETX As Byte
    Friend _ReceivedLRC As Byte
    Friend _CalculatedLRC As Byte

    Public ReadOnly Property STX() As Byte
        Get
            Return _STX
        End Get
    End Property

    Public ReadOnly Property LEN() As Integer
        Get
            Return _LEN
        End Get
    End Property

    Public ReadOnly Property DATA() As String
        Get
            Return _DATA
        End Get
    End Property

    Public ReadOnly Property ETX() As Byte
        Get
            Return _ETX
        End Get
    End Property

    Public ReadOnly Property ReceivedLRC() As Byte
        Get
            Return _ReceivedLRC
        End Get
    End Property

    Public ReadOnly Property CalculatedLRC() As Byte
        Get
            Return _CalculatedLRC
        End Get
    End Property

End Class
