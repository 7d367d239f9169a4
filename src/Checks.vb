''' <summary>
''' One payment (BPR and TRN) with its payer and payee, as ReadBPRInfo, ReadTRNInfo and
''' ReadNDetInfo fill it.
''' </summary>
Public Class Checks
    ''' <summary>
    ''' Numbered from 1 in file order; GetClaimsWhereChecksNo and the line lookups take it as the
    ''' check's key.
    ''' </summary>
    Public Property CheckSno As Integer
    ''' <summary>
    ''' The TRN reference, for example CHK001 from TRN*1*CHK001; GeneratePDFReport puts it in each
    ''' report's name, as in remit_CHK001.pdf.
    ''' </summary>
    Public Property CheckNo As String
    Public Property TRNReferNo As String
    Public Property FileName As String
    Public Property TransCode As String
    ' The check amount is kept as the raw element string.
    Public Property CheckAmount As String
    Public Property CRDB As String
    Public Property PaymentMethodCode As String
    Public Property PaymentFormatCode As String
    Public Property PayerIDNoQual As String
    Public Property PayerIDNoValue As String
    Public Property PayerAccountNoQual As String
    Public Property PayerAccountNoValue As String
    Public Property CompanyIdentifier As String
    Public Property SuppCode As String
    Public Property ProviderIDNoQual As String
    Public Property ProviderIDNoValue As String
    Public Property ProviderAccountNoQual As String
    Public Property ProviderAccountNoValue As String
    Public Property CheckDate As String
    ''' <summary>
    ''' Taken from N1*PR with its comma dropped, so "ACME HEALTH, INC." reads as "ACME HEALTH INC.".
    ''' </summary>
    Public Property PayerName As String
    Public Property PayerAddress1 As String
    Public Property PayerAddress2 As String
    Public Property PayerCity As String
    Public Property PayerState As String
    Public Property PayerZip As String
    Public Property PayeeName As String
    ''' <summary>
    ''' The fourth element of N1*PE.
    ''' </summary>
    Public Property PayeeNPI As String
    Public Property PayeeAddress1 As String
    Public Property PayeeAddress2 As String
    Public Property PayeeCity As String
    Public Property PayeeState As String
    Public Property PayeeZip As String
    Public Property AdjustmentAmt As Decimal
    ''' <summary>
    ''' The sum of its lines' AMT*B6 amounts, 50 + 30 = 80 in the rule tests.
    ''' </summary>
    Public Property AllowedAmt As Decimal
    Public Property CoinsAmt As Decimal
    Public Property DeductibleAmt As Decimal
    Public Property RejectionAmt As Decimal
    Public Property WriteOffAmt As Decimal
End Class
