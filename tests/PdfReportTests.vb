''' <summary>
''' Checks the PDF statements that GeneratePDFReport writes, one file per check. It reads the text
''' drawn on page 2 and compares the line-items table cells, including its Total row, with expected
''' strings.
''' </summary>
Public Class PdfReportTests
    ''' <summary>
    ''' The second check pays nothing, and its only line has no CAS, so it yields a line with no
    ''' adjustment.
    ''' </summary>
    Private ReadOnly TwoChecks As String() = {
        "BPR*I*150*C*CHK", "TRN*1*CHK001", "CLP*ACCT001*1*200*150", "NM1*QC*1*DOE*JOHN",
        "SVC*HC:99213:25*200*150**1", "CAS*CO*45*20", "CAS*PR*1*10**2*20", "AMT*B6*180",
        "BPR*I*0*C*CHK", "TRN*1*CHK002", "CLP*ACCT002*1*100*0", "NM1*QC*1*ROE*MARY", "SVC*HC:85025*100*0**1"}

    ' Writes the PDFs into a new folder and returns it.
    Private Function WriteReports() As String
        ' A fresh random folder for each call keeps the two tests' files apart.
        Dim strFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(strFolder)
        Dim ediParser As New Parser(WriteFile(Text835(TwoChecks)), strFolder)
        ediParser.Parse()
        ediParser.GeneratePDFReport("remit")
        Return strFolder
    End Function

    ' The texts that the line-items page (page 2) shows, in the order they are drawn.
    Private Function LineItemsPageTexts(ByVal pdfFile As String) As List(Of String)
        Dim reader As New PdfReader(pdfFile)
        ' Text operators of the form (text)Tj are collected in drawing order, so cells with no
        ' text show up as empty strings.
        Dim strContent As String = Text.Encoding.ASCII.GetString(reader.GetPageContent(2))
        reader.Close()
        Dim texts As New List(Of String)
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(strContent, "\((.*?)\)Tj")
            texts.Add(m.Groups(1).Value)
        Next
        Return texts
    End Function

    <Fact>
    Public Sub ReportShowsTheFirstAdjustmentOnTheLineRow()
        Dim strFolder As String = WriteReports()
        Assert.True(IO.File.Exists(IO.Path.Combine(strFolder, "remit_CHK002.pdf")))
        Dim texts As List(Of String) = LineItemsPageTexts(IO.Path.Combine(strFolder, "remit_CHK001.pdf"))
        Dim i As Integer = texts.IndexOf("CO 45")
        ' The first adjustment shares the line row, between the code and the paid amount. The
        ' other two follow on rows of their own, with PR 2 coming from the second group of the
        ' same CAS.
        Assert.Equal({"CO 45", "20.00", "150.00", "PR 1", "10.00", "PR 2", "20.00"}, texts.GetRange(i, 7))
        i = texts.LastIndexOf("Total")
        Assert.Equal({"Total", "", "", "200.00", "180.00", "10.00", "20.00", "", "50.00", "150.00"}, texts.GetRange(i, 10))
    End Sub

    <Fact>
    Public Sub LineWithoutAdjustmentKeepsItsGroupCellsBlank()
        Dim texts As List(Of String) = LineItemsPageTexts(IO.Path.Combine(WriteReports(), "remit_CHK002.pdf"))
        Dim i As Integer = texts.IndexOf("85025")
        Assert.Equal({"85025", "", "100.00", "0.00", "0.00", "0.00", "", "", "0.00", "Total"}, texts.GetRange(i, 10))
    End Sub
End Class
