' Every Parser shares gApplicationExeDirectory and its log file, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes small 835 files for the tests and parses them.
''' </summary>
Module Sample835
    Public Const ISA As String = "ISA*00*          *00*          *ZZ*PAYERSENDER    *ZZ*PROVIDERRECV   *261201*1200*^*00501*000000123*0*P*:"

    ' One payment with one claim and two lines: the first with two adjustments, the second with none.
    Public ReadOnly Payment1 As String() = {
        "BPR*I*150.00*C*CHK************20261201", "TRN*1*CHK001*1512345678",
        "N1*PR*ACME HEALTH, INC.", "N3*100 MAIN STREET", "N4*SPRINGFIELD*IL*62701",
        "N1*PE*RIVERSIDE CLINIC*XX*1234567893", "N3*200 RIVER ROAD", "N4*SPRINGFIELD*IL*62702",
        "CLP*ACCT001*1*300*150**12*PCN0001", "NM1*QC*1*DOE*JOHN****MI*W123",
        "SVC*HC:99213:25*200*150**1", "DTM*472*20261110", "CAS*CO*45*20", "CAS*PR*1*10", "AMT*B6*180",
        "SVC*HC:85025*100*0**1", "AMT*B6*0"}

    Public Function WriteFile(ByVal text As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, text)
        Return path
    End Function

    Public Function Text835(ByVal ParamArray segments As String()) As String
        Return ISA & "~" & vbLf & String.Join("~" & vbLf, segments) & "~" & vbLf
    End Function

    Public Function ParseText(ByVal text As String) As Parser
        Dim ediParser As New Parser(WriteFile(text), IO.Path.GetTempPath())
        ediParser.Parse()
        Return ediParser
    End Function

    Public Function Parse835(ByVal ParamArray segments As String()) As Parser
        Return ParseText(Text835(segments))
    End Function

    ' Compares every property of the records but the file name.
    Public Sub AssertSameRecords(Of T)(ByVal expected As List(Of T), ByVal actual As List(Of T))
        Assert.Equal(expected.Count, actual.Count)
        For i As Integer = 0 To expected.Count - 1
            For Each prop As Reflection.PropertyInfo In GetType(T).GetProperties()
                If prop.Name <> "FileName" Then
                    Assert.Equal(prop.GetValue(expected(i)), prop.GetValue(actual(i)))
                End If
            Next
        Next
    End Sub
End Module
