''' <summary>
''' Checks a full parse of the one-payment sample (control number, check, payer, payee, claim and
''' first-line fields) and that Parse appends a completion line to the shared log.
''' </summary>
Public Class ParseTests
    <Fact>
    Public Sub ParseReadsChecksClaimsAndLines()
        Dim ediParser As Parser = Parse835(Payment1)
        ' The control number is the ISA's thirteenth element.
        Assert.Equal("000000123", ediParser.GetInterchangeControlNumber())
        Dim EOBCheck As Checks = Assert.Single(ediParser.GetEDIChecks())
        Assert.Equal("CHK001", EOBCheck.CheckNo)
        ' The comma of "ACME HEALTH, INC." is dropped.
        Assert.Equal("ACME HEALTH INC.", EOBCheck.PayerName)
        Assert.Equal("RIVERSIDE CLINIC", EOBCheck.PayeeName)
        Assert.Equal("150.00", EOBCheck.CheckAmount)
        Dim claim As Claims = Assert.Single(ediParser.GetEDIClaims())
        Assert.Equal("Doe", claim.PatientLastName)
        Assert.Equal("John", claim.PatientFirstName)
        Assert.Equal(300D, claim.ChargeAmt)
        Assert.Equal(150D, claim.PaidAmt)
        Dim lineItem As LineItems = ediParser.GetEDILineItems()(0)
        Assert.Equal("99213", lineItem.CPTCode)
        Assert.Equal("25", lineItem.Modifier1)
        Assert.Equal(200D, lineItem.ChargeAmt)
        Assert.Equal(150D, lineItem.PaidAmt)
        ' The line's allowed amount comes from its AMT*B6.
        Assert.Equal(180D, lineItem.AllowedAmt)
    End Sub

    <Fact>
    Public Sub ParseWritesItsProgressToTheLog()
        Dim path As String = WriteFile(Text835(Payment1))
        Dim ediParser As New Parser(path, IO.Path.GetTempPath())
        ediParser.Parse()
        Dim strLog As String = IO.File.ReadAllText(gApplicationExeDirectory + "EDI835Parser.log")
        ' The log line carries the parsed file's path after the message.
        Assert.Contains("Parsing Completed for File. " & path, strLog)
    End Sub
End Class
