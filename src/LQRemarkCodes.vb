''' <summary>
''' One LQ*HE remark code for a service line.
''' </summary>
Public Class LQRemarkCodes
    Public Property CheckSno As Integer
    Public Property CheckNo As String
    Public Property ClaimSno As Integer
    Public Property ClaimNo As String
    Public Property LineItemSno As Integer
    Public Property ErrorCode As String
End Class
