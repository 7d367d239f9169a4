''' <summary>
''' Checks getFirstGrpCode, which fills its code, amount and adjustment-list arguments for one line.
''' It also checks the group-code, reason and amount lists that the call leaves on the parser until
''' ResetGroupList empties them.
''' </summary>
Public Class GroupCodeTests
    <Fact>
    Public Sub FirstGrpCodeJoinsTheLineAdjustments()
        Dim ediParser As Parser = Parse835(Payment1)
        Dim strCode As String = ""
        Dim decAmount As Decimal = 0
        Dim lineAdjustments As List(Of Adjustments) = Nothing
        ediParser.getFirstGrpCode(1, "CHK001", 1, strCode, decAmount, lineAdjustments)
        Assert.Equal("CO 45, PR 1", strCode)
        ' The line's CAS amounts are summed: 20 + 10 = 30.
        Assert.Equal(30D, decAmount)
        Assert.Equal(2, lineAdjustments.Count)
        Assert.Equal({"CO", "PR"}, ediParser.GetGroupCodes())
        Assert.Equal({"45", "1"}, ediParser.GetGroupReasonCodes())
        ' The amounts are kept as the raw element strings.
        Assert.Equal({"20", "10"}, ediParser.GetGroupAmount())
        ediParser.ResetGroupList()
        Assert.Empty(ediParser.GetGroupCodes())
        Assert.Empty(ediParser.GetGroupReasonCodes())
        Assert.Empty(ediParser.GetGroupAmount())
    End Sub

    <Fact>
    Public Sub LineWithoutAdjustmentGivesNoCode()
        Dim ediParser As Parser = Parse835(Payment1)
        Dim strCode As String = ""
        Dim decAmount As Decimal = 0
        Dim lineAdjustments As List(Of Adjustments) = Nothing
        ediParser.getFirstGrpCode(1, "CHK001", 2, strCode, decAmount, lineAdjustments)
        Assert.Equal("", strCode)
        Assert.Equal(0D, decAmount)
        Assert.Equal("", ediParser.GetstrGrpCode())
    End Sub
End Class
