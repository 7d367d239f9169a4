''' <summary>
''' One reason group of a CAS segment, or a zero-amount "LQ" entry, for a service line.
''' </summary>
Public Class Adjustments
    Public Property CheckSno As Integer
    Public Property CheckNo As String
    Public Property ClaimSno As Integer
    Public Property ClaimNo As String
    Public Property LineItemSno As Integer
    Public Property GroupCode As String
    Public Property GroupReasonCode As String
    Public Property Amount As Decimal
End Class
