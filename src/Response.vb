''' <summary>
''' The transaction result that SetResponseTransactionFields fills from the terminal's response.
''' </summary>
Public Class Response

    Public Property ResposeCode As String
    Public Property ApprovalCode As String
    Public Property ResponseMessage As String
    Public Property EFTTerminalID As String
    Public Property EFTCardNumber As String
    Public Property AquirerName As String

End Class
