''' <summary>
''' Checks that remark and reason codes from MOA, CAS and LQ get their descriptions from the
''' group-code table that GetLineItemGroupCodes returns, and how unknown and repeated reason codes
''' are written into the claim and line fields.
''' </summary>
Public Class CodeDescriptionTests
    <Fact>
    Public Sub CodesGetTheirDescriptionsFromGroupCodes()
        Dim ediParser As Parser = Parse835("BPR*I*150*C*CHK", "TRN*1*CHK001", "CLP*ACCT001*1*200*150", "MOA***MA01*MA02",
                                           "SVC*HC:99213*200*150**1", "CAS*CO*45*20", "CAS*PR*1*10**2*20", "LQ*HE*M15")
        Dim claim As Claims = ediParser.GetEDIClaims()(0)
        Dim lineItem As LineItems = ediParser.GetEDILineItems()(0)
        Assert.Equal("MA01,MA02", claim.MOAInfo)
        Assert.Contains(",45 - Charge exceeds the fee schedule", claim.ClaimAdjustmentCodesDesc)
        ' The two PR reasons of one CAS segment follow each other in segment order, each written
        ' as ",code - description".
        Assert.Contains(",1 - Deductible amount,2 - Coinsurance amount", lineItem.LineItemAdjustmentCodesDesc)
        Assert.StartsWith("Separately billed services", lineItem.RejectionDesc)
        Dim codes As Dictionary(Of String, String) = ediParser.GetLineItemGroupCodes()
        Assert.StartsWith("If you do not agree", codes("MA01"))
        Assert.StartsWith("If you do not agree", codes("MA02"))
    End Sub

    <Fact>
    Public Sub UnknownCodeGetsNoDescriptionAndDuplicateCodeIsListedOnce()
        Dim ediParser As Parser = Parse835("BPR*I*150*C*CHK", "TRN*1*CHK001", "CLP*ACCT001*1*200*150",
                                           "SVC*HC:99213*100*70**1", "CAS*CO*45*20*1*ZZ9*10",
                                           "SVC*HC:99214*100*80**1", "CAS*CO*45*20")
        Dim strDesc As String = ediParser.GetEDILineItems()(0).LineItemAdjustmentCodesDesc
        Assert.StartsWith("45 - Charge exceeds", strDesc)
        ' An unknown code is still listed, with nothing after " - ".
        Assert.EndsWith(",ZZ9 - ", strDesc)
        ' Reason 45 appears on both lines but is listed only once in the claim's codes, each code
        ' preceded by a comma.
        Assert.Equal(",45,ZZ9", ediParser.GetEDIClaims()(0).ClaimAdjustmentCodes)
    End Sub
End Class
