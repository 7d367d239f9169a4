''' <summary>
''' One claim (CLP) under a check, with its patient, insured and provider names, dates, remark
''' codes and amounts.
''' </summary>
Public Class Claims
    Public Property CheckSno As Integer
    Public Property CheckNo As String
    ''' <summary>
    ''' Counted across the whole file, not per check, so the second check's first claim has ClaimSno
    ''' 3.
    ''' </summary>
    Public Property ClaimSno As Integer
    Public Property ClaimNo As String
    Public Property PayerClaimNo As String
    Public Property FileName As String
    Public Property InsOrder As Integer
    Public Property PaidByCode As String
    ''' <summary>
    ''' Set from the CLP status: 4 gives "Denied", and an unmapped status gives an empty string.
    ''' </summary>
    Public Property PaidByDesc As String
    Public Property FromVisitDate As String
    Public Property ToVisitDate As String
    ''' <summary>
    ''' The MOA remark codes joined by commas, for example "MA01,MA02".
    ''' </summary>
    Public Property MOAInfo As String
    ''' <summary>
    ''' Each reason code from the claim's lines appears once, each preceded by a comma, as in
    ''' ",45,ZZ9".
    ''' </summary>
    Public Property ClaimAdjustmentCodes As String
    Public Property ClaimAdjustmentCodesDesc As String
    ''' <summary>
    ''' Taken from NM1*QC in title case, so "DOE" gives "Doe".
    ''' </summary>
    Public Property PatientLastName As String
    Public Property PatientFirstName As String
    Public Property PatientMiddleName As String
    Public Property PatientIDQual As String
    Public Property PatientIDValue As String
    Public Property InsuredLastName As String
    Public Property InsuredFirstName As String
    Public Property InsuredMiddleName As String
    Public Property InsuredIDQual As String
    Public Property InsuredIDValue As String
    Public Property ProviderLastName As String
    Public Property ProviderFirstName As String
    Public Property ProviderMiddleName As String
    Public Property ProviderIDQual As String
    Public Property ProviderIDValue As String
    Public Property ChargeAmt As Decimal
    Public Property PaidAmt As Decimal
    ''' <summary>
    ''' The PR reason 1, 2 and 3 amounts summed, as in 10 + 20 + 5 = 35.
    ''' </summary>
    Public Property PatientAmt As Decimal
    ''' <summary>
    ''' Set by AMT*I, and by a CAS*OA amount in the rule tests.
    ''' </summary>
    Public Property InterestAmt As Decimal
    Public Property AdjustmentAmt As Decimal
    Public Property AllowedAmt As Decimal
    Public Property CoinsAmt As Decimal
    Public Property CopayAmt As Decimal
    Public Property DeductibleAmt As Decimal
    Public Property RejectionAmt As Decimal
    Public Property WriteOffAmt As Decimal
    Public Property ClaimExists As Boolean
End Class
