''' <summary>
''' Example &lt;file.835&gt; &lt;outputFolder&gt;: parses the file, prints its checks and claims, and
''' writes one PDF statement per check into the output folder.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim ediParser As New Parser(args(0), args(1))
        ediParser.Parse()
        Console.WriteLine("Interchange control number: " & ediParser.GetInterchangeControlNumber())
        For Each EOBCheck As Checks In ediParser.GetEDIChecks()
            Console.WriteLine("Check " & EOBCheck.CheckNo & "  payer " & EOBCheck.PayerName & "  payee " & EOBCheck.PayeeName & "  amount " & EOBCheck.CheckAmount)
            For Each claim As Claims In ediParser.GetClaimsWhereCheckNo(ediParser.GetEDIClaims(), EOBCheck.CheckNo)
                Console.WriteLine("    Claim " & claim.ClaimNo & "  patient " & claim.PatientLastName & ", " & claim.PatientFirstName & "  billed " & Format(claim.ChargeAmt, "###,##0.00") & "  paid " & Format(claim.PaidAmt, "###,##0.00"))
            Next
        Next
        ediParser.GeneratePDFReport(IO.Path.GetFileNameWithoutExtension(args(0)))
    End Sub
End Module
