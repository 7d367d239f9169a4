Public Class WrappedFileTests
    <Fact>
    Public Sub FileWrappedAtFixedWidthParsesAsUnwrapped()
        ' A width of 40 breaks the ISA, the payee's N1, the patient's name and an SVC amount.
        Dim strFlat As String = Text835(Payment1).Replace(vbLf, "")
        Dim strWrapped As String = ""
        For i As Integer = 0 To strFlat.Length - 1 Step 40
            strWrapped &= strFlat.Substring(i, Math.Min(40, strFlat.Length - i)) & vbLf
        Next
        Dim unwrapped As Parser = Parse835(Payment1)
        Dim wrapped As Parser = ParseText(strWrapped)
        AssertSameRecords(unwrapped.GetEDIChecks(), wrapped.GetEDIChecks())
        AssertSameRecords(unwrapped.GetEDIClaims(), wrapped.GetEDIClaims())
        AssertSameRecords(unwrapped.GetEDILineItems(), wrapped.GetEDILineItems())
    End Sub
End Class
