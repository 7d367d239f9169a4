''' <summary>
''' One service line (SVC) under a claim, with its dates, codes and amounts.
''' </summary>
Public Class LineItems
    Public Property CheckSno As Integer
    Public Property CheckNo As String
    Public Property ClaimSno As Integer
    Public Property ClaimNo As String
    ''' <summary>
    ''' Restarts at 1 in each claim, so a lookup needs it together with the claim and the check.
    ''' </summary>
    Public Property LineItemSno As Integer
    Public Property FileName As String
    ''' <summary>
    ''' The SVC procedure code after "HC:"; the next two components fill the modifiers.
    ''' </summary>
    Public Property CPTCode As String
    Public Property Modifier1 As String
    Public Property Modifier2 As String
    ''' <summary>
    ''' Read as 1 when the units element is missing or 0.
    ''' </summary>
    Public Property Units As Decimal
    Public Property FromVisitDate As String
    Public Property ToVisitDate As String
    Public Property LineItemAdjustmentCodes As String
    Public Property LineItemAdjustmentCodesDesc As String
    Public Property RejectionCodes As String
    ''' <summary>
    ''' The LQ*HE code's description, for example M15 starting with "Separately billed services".
    ''' </summary>
    Public Property RejectionDesc As String
    Public Property ChargeAmt As Decimal
    Public Property PaidAmt As Decimal
    Public Property PatientAmt As Decimal
    Public Property AdjustmentAmt As Decimal
    Public Property AllowedAmt As Decimal
    Public Property CoinsAmt As Decimal
    Public Property CopayAmt As Decimal
    Public Property DeductibleAmt As Decimal
    Public Property RejectionAmt As Decimal
    Public Property WriteOffAmt As Decimal
    Public Property LineItemExists As Boolean
End Class
