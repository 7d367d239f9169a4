''' <summary>
''' Checks parsing rules one at a time: which segments are read and with which delimiter, where DTM,
''' CAS and AMT put dates and amounts, how SVC, CLP, N1 and NM1 fill fields, that each Parse builds
''' fresh lists, and that a missing groupcodes.csv stops parsing.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub SegmentsAreReadFromIsaOnWithItsDelimiter()
        ' A segment before ISA is ignored, an empty segment (a line break alone) is skipped, and
        ' "|" as the delimiter parses as "*" does.
        Dim strText As String = "BPR*I*999*C*CHK~" & Text835(Payment1).Replace("~" & vbLf & "CLP", "~" & vbLf & "~" & vbLf & "CLP")
        Dim ediParser As Parser = ParseText(strText)
        Assert.Equal("150.00", Assert.Single(ediParser.GetEDIChecks()).CheckAmount)
        Assert.Equal("ACCT001", Assert.Single(ediParser.GetEDIClaims()).ClaimNo)
        Dim piped As Parser = ParseText(strText.Replace("*", "|"))
        Assert.Equal("000000123", piped.GetInterchangeControlNumber())
        ' The replace also reaches the ISA, so the header and every segment use "|". Records are
        ' compared property by property, FileName aside, because each text goes to its own
        ' temporary file.
        AssertSameRecords(ediParser.GetEDIChecks(), piped.GetEDIChecks())
        AssertSameRecords(ediParser.GetEDIClaims(), piped.GetEDIClaims())
        AssertSameRecords(ediParser.GetEDILineItems(), piped.GetEDILineItems())
    End Sub

    <Fact>
    Public Sub DtmSetsClaimAndLineDates()
        ' A1 has only a line DTM*472, A2 has claim DTM*232/233 and line DTM*150/151, and A3 has
        ' only a line DTM*150, so the asserts show which line dates reach the claim.
        Dim ediParser As Parser = Parse835("BPR*I*0*C*CHK", "TRN*1*CHK001",
                                           "CLP*A1*1*10*0", "SVC*HC:99213*10*0", "DTM*472*20260110",
                                           "CLP*A2*1*10*0", "DTM*232*20260101", "DTM*233*20260102", "SVC*HC:99213*10*0", "DTM*150*20260105", "DTM*151*20260106",
                                           "CLP*A3*1*10*0", "SVC*HC:99213*10*0", "DTM*150*20260107")
        Dim claims As List(Of Claims) = ediParser.GetEDIClaims()
        Dim lineItems As List(Of LineItems) = ediParser.GetEDILineItems()
        Assert.Equal({"20260110", "20260110"}, {claims(0).FromVisitDate, claims(0).ToVisitDate})
        Assert.Equal({"20260110", "20260110"}, {lineItems(0).FromVisitDate, lineItems(0).ToVisitDate})
        Assert.Equal({"20260101", "20260102"}, {claims(1).FromVisitDate, claims(1).ToVisitDate})
        Assert.Equal({"20260105", "20260106"}, {lineItems(1).FromVisitDate, lineItems(1).ToVisitDate})
        ' With no claim DTM, the line's 150 date becomes the claim's start.
        Assert.Equal("20260107", claims(2).FromVisitDate)
    End Sub

    <Fact>
    Public Sub CasSplitsAmountsByReason()
        ' One CAS*PR carries three reason groups (1 for 10, 2 for 20, 3 for 5), each given as
        ' reason, amount and an empty quantity.
        Dim ediParser As Parser = Parse835("BPR*I*0*C*CHK", "TRN*1*CHK001", "CLP*A1*1*100*0", "SVC*HC:99213*100*0",
                                           "CAS*PR*1*10**2*20**3*5", "CAS*CO*45*30", "CAS*OA*85*2")
        Dim claim As Claims = ediParser.GetEDIClaims()(0)
        Dim lineItem As LineItems = ediParser.GetEDILineItems()(0)
        ' PR 1, 2 and 3 go to deductible, coinsurance and copay, and the patient amount is their
        ' sum: 10 + 20 + 5 = 35.
        Assert.Equal({10D, 20D, 5D, 35D}, {lineItem.DeductibleAmt, lineItem.CoinsAmt, lineItem.CopayAmt, lineItem.PatientAmt})
        Assert.Equal({10D, 20D, 5D, 35D}, {claim.DeductibleAmt, claim.CoinsAmt, claim.CopayAmt, claim.PatientAmt})
        Assert.Equal(30D, lineItem.AdjustmentAmt)
        ' The OA amount of 2 is expected as the claim's interest.
        Assert.Equal(2D, claim.InterestAmt)
        Dim lineAdjustments As List(Of Adjustments) = Nothing
        ediParser.getFirstGrpCode(1, "CHK001", 1, "", 0, lineAdjustments)
        ' One entry per reason group, in segment order, with the first CAS split into three.
        Assert.Equal({"PR 1", "PR 2", "PR 3", "CO 45", "OA 85"}, lineAdjustments.Select(Function(a) a.GroupCode & " " & a.GroupReasonCode))
    End Sub

    <Fact>
    Public Sub ClaimLevelCasAddsToTheClaimAndToNoLine()
        ' Each CAS sits after its CLP and before any SVC, so it counts for the claim only.
        Dim ediParser As Parser = Parse835("BPR*I*0*C*CHK", "TRN*1*CHK001", "CLP*A1*1*100*0", "CAS*PR*1*10",
                                           "SVC*HC:99213*100*0", "CLP*A2*1*50*0", "CAS*PR*1*7", "SVC*HC:99214*50*0")
        Assert.Equal({10D, 7D}, ediParser.GetEDIClaims().Select(Function(c) c.DeductibleAmt))
        Assert.Equal({0D, 0D}, ediParser.GetEDILineItems().Select(Function(l) l.DeductibleAmt))
    End Sub

    <Fact>
    Public Sub AmtSetsInterestAndAddsAllowedAmounts()
        Dim ediParser As Parser = Parse835("BPR*I*0*C*CHK", "TRN*1*CHK001", "CLP*A1*1*100*0", "AMT*I*4",
                                           "SVC*HC:99213*60*0", "AMT*B6*50", "SVC*HC:99214*40*0", "AMT*B6*30")
        Dim claim As Claims = ediParser.GetEDIClaims()(0)
        Assert.Equal(4D, claim.InterestAmt)
        Assert.Equal({50D, 30D}, ediParser.GetEDILineItems().Select(Function(l) l.AllowedAmt))
        ' Claim and check allowed amounts are the sum of their lines: 50 + 30 = 80.
        Assert.Equal(80D, claim.AllowedAmt)
        Assert.Equal(80D, ediParser.GetEDIChecks()(0).AllowedAmt)
    End Sub

    <Fact>
    Public Sub SvcReadsCodeModifiersAndUnits()
        Dim ediParser As Parser = Parse835("BPR*I*0*C*CHK", "TRN*1*CHK001", "CLP*A1*1*30*0",
                                           "SVC*HC:99213:25:59*10*0", "SVC*HC:99214*10*0**0", "SVC*HC:99215*10*0**3")
        Dim lineItems As List(Of LineItems) = ediParser.GetEDILineItems()
        Assert.Equal({"99213", "25", "59"}, {lineItems(0).CPTCode, lineItems(0).Modifier1, lineItems(0).Modifier2})
        ' A missing or zero units element is expected to read as 1.
        Assert.Equal({1D, 1D, 3D}, lineItems.Select(Function(l) l.Units))
    End Sub

    <Fact>
    Public Sub ClpStatusGivesPaidByDesc()
        Dim ediParser As Parser = Parse835("BPR*I*0*C*CHK", "TRN*1*CHK001", "CLP*A1*4*10*0", "CLP*A2*99*10*0")
        ' CLP status 4 gives "Denied", and an unmapped status such as 99 gives an empty
        ' description.
        Assert.Equal({"Denied", ""}, ediParser.GetEDIClaims().Select(Function(c) c.PaidByDesc))
    End Sub

    <Fact>
    Public Sub N1AndNm1FillPayerPayeeAndNames()
        Dim segments As New List(Of String)(Payment1)
        ' Index 8 is Payment1's CLP, so the N1*RR group lands between the payee and the claim; the
        ' asserts show it overwrites neither payer nor payee.
        segments.InsertRange(8, {"N1*RR*OTHER, CO", "N3*9 ELSEWHERE", "N4*NOWHERE*TX*75001"})
        segments.AddRange({"NM1*QC*1*DOE*JOHN*A***MI*W123", "NM1*IL*1*DOE*JANE*B***MI*W999", "NM1*82*1*SMITH*ANN****XX*1987"})
        Dim ediParser As Parser = Parse835(segments.ToArray())
        Dim EOBCheck As Checks = ediParser.GetEDIChecks()(0)
        Assert.Equal({"ACME HEALTH INC.", "100 MAIN STREET", "SPRINGFIELD", "IL", "62701"},
                     {EOBCheck.PayerName, EOBCheck.PayerAddress1, EOBCheck.PayerCity, EOBCheck.PayerState, EOBCheck.PayerZip})
        Assert.Equal({"RIVERSIDE CLINIC", "1234567893", "200 RIVER ROAD", "SPRINGFIELD", "IL", "62702"},
                     {EOBCheck.PayeeName, EOBCheck.PayeeNPI, EOBCheck.PayeeAddress1, EOBCheck.PayeeCity, EOBCheck.PayeeState, EOBCheck.PayeeZip})
        Dim claim As Claims = ediParser.GetEDIClaims()(0)
        ' Names come back in title case ("DOE" becomes "Doe"), with the middle name from the fifth
        ' element and the ID qualifier and value from the eighth and ninth.
        Assert.Equal({"Doe", "John", "A", "MI", "W123"},
                     {claim.PatientLastName, claim.PatientFirstName, claim.PatientMiddleName, claim.PatientIDQual, claim.PatientIDValue})
        Assert.Equal({"Doe", "Jane", "B", "MI", "W999"},
                     {claim.InsuredLastName, claim.InsuredFirstName, claim.InsuredMiddleName, claim.InsuredIDQual, claim.InsuredIDValue})
        Assert.Equal({"Smith", "Ann", "XX", "1987"}, {claim.ProviderLastName, claim.ProviderFirstName, claim.ProviderIDQual, claim.ProviderIDValue})
    End Sub

    <Fact>
    Public Sub SecondParseGivesNewLists()
        Dim path As String = WriteFile(Text835(Payment1))
        Dim ediParser As New Parser(path, IO.Path.GetTempPath())
        ediParser.Parse()
        Dim firstChecks As List(Of Checks) = ediParser.GetEDIChecks()
        Dim firstClaims As List(Of Claims) = ediParser.GetEDIClaims()
        IO.File.WriteAllText(path, Text835("BPR*I*5*C*CHK", "TRN*1*CHK002", "CLP*B1*1*5*5", "CLP*B2*1*5*5"))
        ediParser.Parse()
        ' Lists taken from the first parse keep their records, so Parse is expected to build new
        ' lists rather than refill the old ones.
        Assert.Equal("CHK001", Assert.Single(firstChecks).CheckNo)
        Assert.Equal("ACCT001", Assert.Single(firstClaims).ClaimNo)
        Assert.Equal("CHK002", Assert.Single(ediParser.GetEDIChecks()).CheckNo)
        Assert.Equal({"B1", "B2"}, ediParser.GetEDIClaims().Select(Function(c) c.ClaimNo))
    End Sub

    <Fact>
    Public Sub ParseWithoutGroupCodesFileThrows()
        Dim strDirectory As String = gApplicationExeDirectory
        ' Points the shared folder at a new empty directory so groupcodes.csv cannot be found.
        gApplicationExeDirectory = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(gApplicationExeDirectory)
        Try
            Dim ediParser As New Parser(WriteFile(Text835(Payment1)), IO.Path.GetTempPath())
            Assert.Throws(Of IO.FileNotFoundException)(Sub() ediParser.Parse())
            Assert.Empty(ediParser.GetEDIChecks())
        Finally
            ' Restores the shared folder so that later tests find groupcodes.csv and the log
            ' again.
            gApplicationExeDirectory = strDirectory
        End Try
    End Sub
End Class
