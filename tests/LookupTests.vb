''' <summary>
''' Checks the filter methods that pick claims, line items and adjustments by check number or check
''' serial, claim serial and line serial. The file holds two checks with three claims between them.
''' </summary>
Public Class LookupTests
    <Fact>
    Public Sub LookupsFindEachChecksClaimsAndLines()
        Dim ediParser As Parser = Parse835("BPR*I*150*C*CHK", "TRN*1*CHK001", "CLP*A1*1*200*150", "SVC*HC:99213*100*75**1", "CAS*CO*45*25",
                                           "SVC*HC:99214*100*75**1", "CLP*A2*1*50*50", "SVC*HC:85025*50*50**1",
                                           "BPR*I*60*C*CHK", "TRN*1*CHK002", "CLP*B1*1*80*60", "SVC*HC:99213*80*60**1", "CAS*PR*3*20")
        Dim claims As List(Of Claims) = ediParser.GetEDIClaims()
        Dim lineItems As List(Of LineItems) = ediParser.GetEDILineItems()
        Assert.Equal({"A1", "A2"}, ediParser.GetClaimsWhereCheckNo(claims, "CHK001").Select(Function(c) c.ClaimNo))
        Assert.Equal({"B1"}, ediParser.GetClaimsWhereChecksNo(claims, 2).Select(Function(c) c.ClaimNo))
        ' Claim serials keep counting across checks, so B1, under the second check, gets 3.
        Assert.Equal({1, 2, 3}, claims.Select(Function(c) c.ClaimSno))
        Assert.Equal({"99213", "99214", "85025"}, ediParser.GetLineItemsWhereCheckNo(lineItems, "CHK001").Select(Function(l) l.CPTCode))
        Assert.Equal({1, 2}, ediParser.GetLineItemsWhereCheckNoClaimsNo(lineItems, "CHK001", 1).Select(Function(l) l.LineItemSno))
        ' Check serial 1 with claim serial 2 selects A2's only line.
        Assert.Equal({"85025"}, ediParser.GetLineItemsWhereCheckSnoClaimsNo(lineItems, 1, 2).Select(Function(l) l.CPTCode))
        Assert.Equal({1}, ediParser.GetLineItemsWhereCheckSnoClaimsNo(lineItems, 2, 3).Select(Function(l) l.LineItemSno))
        ' Gathers the adjustments of two lines, each the first of its claim, and picks one line's.
        Dim adjustments As New List(Of Adjustments)
        Dim lineAdjustments As List(Of Adjustments) = Nothing
        ' Literals go to the code and amount arguments, so only the adjustment list is kept from
        ' each call.
        ediParser.getFirstGrpCode(1, "CHK001", 1, "", 0, lineAdjustments)
        adjustments.AddRange(lineAdjustments)
        ediParser.getFirstGrpCode(3, "CHK002", 1, "", 0, lineAdjustments)
        adjustments.AddRange(lineAdjustments)
        Dim adjustment As Adjustments = Assert.Single(ediParser.GetClaimsGetLineItemsWhereClaimSnoCheckNoLineItemSno(adjustments, 3, "CHK002", 1))
        Assert.Equal("3", adjustment.GroupReasonCode)
    End Sub
End Class
