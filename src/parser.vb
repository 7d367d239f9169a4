' Reads an X12 835 remittance file one segment at a time into in-memory lists of checks, claims,
' line items and adjustments, then renders one PDF report per check with iTextSharp. Parse calls
' StartParsing, which splits the stream on "~", takes the element separator from the ISA segment
' and hands each segment to a Read handler chosen by its segment ID. The handlers share
' CurrentCheck, CurrentClaim and CurrentLineItem, so segment order matters: BPR and TRN come
' before the CLPs that use that check, and a CLP comes before its SVC, CAS, AMT and LQ segments.
' Serial counters stamped on each record let the report writers join the lists again by check
' number, claim serial and line serial. Reason code descriptions come from groupcodes.csv and are
' collected per claim and for the whole file.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports melralin.solutions.globals.swglobals
Public Class Parser
    ''' <summary>
    ''' Segment terminator. StartParsing sets it to "~" before reading, and GetNextLine stops on it.
    ''' </summary>
    Private mstrSegTerminator As String
    ''' <summary>
    ''' Parsed records in file order. Each record is added to its list as soon as it is created and
    ''' is then filled through the matching Current field, so later segments update the object that
    ''' is already in the list.
    ''' </summary>
    Private ediChecks As New List(Of Checks)
    Private ediClaims As New List(Of Claims)
    Private ediLineItems As New List(Of LineItems)
    Private ediLineItemAdjustments As New List(Of Adjustments)
    Private ediLineItemRemarkCodes As New List(Of LQRemarkCodes)
    ''' <summary>
    ''' Count of BPR segments seen so far. It is the serial (CheckSno) of the current check and is
    ''' copied onto that check's claims and line items.
    ''' </summary>
    Private mintBPRCount As Integer
    ''' <summary>
    ''' Claim serial, counted across the whole file rather than per check, so ClaimSno is unique
    ''' within one parse even when two claims share a claim number.
    ''' </summary>
    Private mintClaimSno As Integer
    ''' <summary>
    ''' Line serial within the current claim. CLP resets it to 0 and each SVC adds 1, so a claim's
    ''' lines are numbered 1, 2, 3, and a value of 0 means the claim has no SVC yet.
    ''' </summary>
    Private mintLineItemSno As Integer
    ''' <summary>
    ''' Element separator: the character right after "ISA" in the ISA segment, for example "*" in
    ''' "ISA*00*...". It is "" until the first ISA is read.
    ''' </summary>
    Private mstrDelimiter As String
    ''' <summary>
    ''' File path stamped as FileName on every check, claim and line item.
    ''' </summary>
    Private mstrEDIFile As String
    ''' <summary>
    ''' The records that the handlers are filling now. BPR replaces CurrentCheck, CLP replaces
    ''' CurrentClaim (and gives a fresh, unlisted CurrentLineItem), and SVC replaces
    ''' CurrentLineItem.
    ''' </summary>
    Private CurrentCheck As Checks
    Private CurrentClaim As Claims
    Private CurrentLineItem As LineItems
    Private CurrentLineItemAdjustment As Adjustments
    Private mstrEDI835File As String
    Private mstrCurCheckNo As String
    ''' <summary>
    ''' Qualifier of the most recent N1 segment, such as PR or PE. The N3 and N4 segments that
    ''' follow are stored under that party.
    ''' </summary>
    Private mstrCurN1Type As String
    ''' <summary>
    ''' ISA interchange date, rewritten as "20YY-MM-DD" by ReadISAInfo.
    ''' </summary>
    Private mstrReceivedDate As String
    ''' <summary>
    ''' Number of segments read so far. It drives the progress log written every 5000 segments.
    ''' </summary>
    Private mlngLineCounterParsed As Long
    ''' <summary>
    ''' Reason code to description for each code seen anywhere in the file, from CAS, MOA and LQ
    ''' segments. Initvariables clears it, but nothing clears it per check, and each PDF's reason
    ''' code page lists all of it.
    ''' </summary>
    Private mcheckAdjustCodes As New Dictionary(Of String, String)
    ''' <summary>
    ''' Codes already added to the current claim's text lists. Each CLP replaces it, so a code is
    ''' appended to a given claim at most once.
    ''' </summary>
    Private mClaimAdjustCodes As New Dictionary(Of String, String)
    ''' <summary>
    ''' Contents of groupcodes.csv: first column to second column. getCASSetup reads descriptions
    ''' from it.
    ''' </summary>
    Private mgroupCodesCSV As New Dictionary(Of String, String)
    ''' <summary>
    ''' Bold font for headings, header cells and totals; fontcell below is the normal font for data
    ''' cells.
    ''' </summary>
    Dim fontH2 As Font = FontFactory.GetFont("Verdana", 9, Font.BOLD, BaseColor.BLACK)
    Dim fontcell As Font = FontFactory.GetFont("Verdana", 9, Font.NORMAL, BaseColor.BLACK)
    ''' <summary>
    ''' Three parallel lists filled by getFirstGrpCode, one entry per adjustment at the same index
    ''' in each list. They keep growing across calls until ResetGroupList clears them.
    ''' </summary>
    Private GroupCode As New List(Of String)
    Private GroupReasonCode As New List(Of String)
    Private GroupAmount As New List(Of String)
    ''' <summary>
    ''' ISA13 of the last ISA segment parsed.
    ''' </summary>
    Private InterchangeControlNumber As String = ""
    ''' <summary>
    ''' Group code text shared by WriteClaimLineItemDetails and getFirstGrpCode. GetstrGrpCode
    ''' returns it.
    ''' </summary>
    Private strgrpCode As String
    ''' <summary>
    ''' Folder where GeneratePDFReport writes its PDFs.
    ''' </summary>
    Private processed_Location As String

    ''' <summary>
    ''' Stores the file path and the output folder only. Nothing is read until Parse is called.
    ''' </summary>
    Public Sub New(path As String, processedLocation As String)
        processed_Location = processedLocation
        mstrEDI835File = path
    End Sub
    ''' <summary>
    ''' Returns "" until an ISA segment has been parsed, and afterwards the control number from the
    ''' last ISA read.
    ''' </summary>
    Public Function GetInterchangeControlNumber() As String
        Return InterchangeControlNumber
    End Function

    ''' <summary>
    ''' Returns the per-file state to empty so one Parser can parse again. It creates new lists
    ''' instead of clearing the old ones, so lists handed out earlier by GetEDIChecks and the other
    ''' getters keep the previous file's records. mgroupCodesCSV, mClaimAdjustCodes, the three group
    ''' lists and InterchangeControlNumber are left untouched here.
    ''' </summary>
    Private Sub Initvariables()
        mstrSegTerminator = ""
        ediChecks = New List(Of Checks)
        ediClaims = New List(Of Claims)
        ediLineItems = New List(Of LineItems)
        ediLineItemAdjustments = New List(Of Adjustments)
        ediLineItemRemarkCodes = New List(Of LQRemarkCodes)
        mcheckAdjustCodes = New Dictionary(Of String, String)
        mintBPRCount = 0
        mintClaimSno = 0
        mintLineItemSno = 0
        mstrDelimiter = ""
        ' Every record stamps FileName from this copy, not from mstrEDI835File directly.
        mstrEDIFile = mstrEDI835File
        CurrentCheck = Nothing
        CurrentClaim = Nothing
        CurrentLineItem = Nothing
        CurrentLineItemAdjustment = Nothing
        mlngLineCounterParsed = 0
        mstrCurCheckNo = ""
        mstrCurN1Type = ""
        mstrReceivedDate = ""
    End Sub

    ''' <summary>
    ''' Loads code and description pairs from groupcodes.csv. The path is the string
    ''' gApplicationExeDirectory joined directly to the file name with no separator added, so that
    ''' string must already end with one.
    ''' </summary>
    Private Sub ReadGroupCodesFromCSV()
        Dim strFile As String = gApplicationExeDirectory + "groupcodes.csv"
        ' create your CSV file parser object reference.
        Dim csvParser As TextFieldParser = New TextFieldParser(strFile)
        ' tell it that the file is Delimited.
        csvParser.TextFieldType = FieldType.Delimited
        ' tell the parser object what the delimiters are used.
        csvParser.Delimiters = New String() {","}
        ' tell the parser that fields may be or may not be enclosed with quotes.
        csvParser.HasFieldsEnclosedInQuotes = True
        Dim fields As String()
        ' loop through the file until we reach the end of data.
        ' each loop reads in the next line of data as string array.
        While Not csvParser.EndOfData
            Try
                fields = csvParser.ReadFields
                ' The first row for a code wins, and later duplicates are skipped. Because the
                ' dictionary is never cleared, rows loaded by an earlier parse also stay and take
                ' precedence.
                If Not mgroupCodesCSV.ContainsKey(fields(0)) Then
                    mgroupCodesCSV.Add(fields(0), fields(1))
                End If
            Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                ' A malformed line shows a message box, and the loop then continues with the next
                ' line, so one bad row does not stop the load.
                MsgBox("Malformed Text")
            End Try
        End While
        ' Closing the parser releases the CSV file once all rows are read.
        csvParser.Close()
    End Sub


    ''' <summary>
    ''' Drives a full parse. State is reset first, and the CSV is loaded before any segment because
    ''' the CAS, MOA and LQ handlers look up descriptions while parsing. After the loop,
    ''' UpdateTotals and WriteToDatabase run on the finished lists.
    ''' </summary>
    Private Sub StartParsing()
        Initvariables()
        ReadGroupCodesFromCSV()
        ' The terminator is fixed to "~" and is not taken from the ISA segment, so a file that
        ' ends segments with another character is read as one long segment.
        mstrSegTerminator = "~"
        Apputilities.WriteToLogFile(1, New String("*"c, 90), "")
        Apputilities.WriteToLogFile(1, "New File Arrived.....", mstrEDI835File)
        Apputilities.WriteToLogFile(1, New String("*"c, 90), "")
        Apputilities.WriteToLogFile(1, "Parsing Started for File ", mstrEDI835File)
        Using reader As New StreamReader(mstrEDI835File)
            While Not reader.EndOfStream
                Dim SegmentArray() As String
                ' GetNextLine returns one segment per call, so this counts segments, not physical
                ' lines of the file.
                mlngLineCounterParsed += 1
                If mlngLineCounterParsed Mod 5000 = 0 Then
                    Apputilities.WriteToLogFile(1, "Lines Parsed " & mlngLineCounterParsed, mstrEDI835File)
                End If
                Dim strLineContent As String = GetNextLine(reader)
                ' Carriage returns and line feeds inside a segment are removed. Trim in GetNextLine
                ' has already removed breaks at the ends.
                strLineContent = Replace(strLineContent, vbCr, "")
                strLineContent = Replace(strLineContent, vbLf, "")
                ' An empty segment, such as one left by a line break after the final "~", becomes
                ' "999". That value is three characters long, so Substring(0, 3) below works, and
                ' it matches no Case, so it is skipped.
                If strLineContent = "" Then
                    strLineContent = "999"
                End If
                ' The separator is taken only from an ISA segment. A segment before the first ISA
                ' is split on "", which leaves it whole in element 0, so it matches no Case.
                If strLineContent.Substring(0, 3) = "ISA" Then
                    mstrDelimiter = strLineContent.Substring(3, 1)
                End If
                SegmentArray = Split(strLineContent, mstrDelimiter)
                Debug.Print("strLineContent : " & strLineContent)
                ' Trim and UCase let segment IDs with stray spaces or lower case still match.
                ' Segment IDs not listed below are read and ignored.
                Select Case UCase(Trim(SegmentArray(0)))
                    Case "ISA"
                        ' ISA13, the interchange control number, is kept for
                        ' GetInterchangeControlNumber.
                        InterchangeControlNumber = SegmentArray(13)
                        ' A handler that returns False ends the sub at once and skips UpdateTotals
                        ' and WriteToDatabase. Each handler below returns True on every path.
                        If Not ReadISAInfo(strLineContent) Then Exit Sub
                    Case "BPR"
                        If Not ReadBPRInfo(strLineContent) Then Exit Sub
                    Case "TRN"
                        If Not ReadTRNInfo(strLineContent) Then Exit Sub
                    Case "N1", "N3", "N4"
                        If Not ReadNDetInfo(strLineContent) Then Exit Sub
                    Case "DTM"
                        If Not ReadDTMInfo(strLineContent) Then Exit Sub
                    Case "CLP"
                        If Not ReadCLPInfo(strLineContent) Then Exit Sub
                    Case "NM1"
                        If Not ReadNMDetInfo(strLineContent) Then Exit Sub
                    Case "MOA"
                        If Not ReadMOAInfo(strLineContent) Then Exit Sub
                    Case "SVC"
                        If Not ReadSVCInfo(strLineContent) Then Exit Sub
                    Case "CAS"
                        If Not ReadCASInfo(strLineContent) Then Exit Sub
                    Case "REF"
                        If Not ReadREFInfo(strLineContent) Then Exit Sub
                    Case "LQ"
                        If Not ReadLQInfo(strLineContent) Then Exit Sub
                    Case "AMT"
                        If Not ReadAMTInfo(strLineContent) Then Exit Sub
                End Select
            End While
        End Using
        ' Only reached when the whole stream has been read without a handler returning False.
        Apputilities.WriteToLogFile(1, "Parsing Completed for File.", mstrEDI835File)
        UpdateTotals()
        WriteToDatabase()
    End Sub

    ''' <summary>
    ''' Appends a code and its "code - description" text to the current claim, once per claim, using
    ''' mClaimAdjustCodes to drop repeats. Blank codes are ignored. For example, codes 45, 2 and 45
    ''' in one claim append ",45" and ",2" only. Each text is appended with a leading comma.
    ''' </summary>
    Private Sub addClaimAdjustmentCodesInClaim(ByVal pstrCode As String, ByVal pstrdesc As String)
        If Trim(pstrCode) = "" Then Exit Sub
        If Not mClaimAdjustCodes.ContainsKey(pstrCode) Then
            mClaimAdjustCodes.Add(pstrCode, pstrdesc)
            CurrentClaim.ClaimAdjustmentCodes = CurrentClaim.ClaimAdjustmentCodes & "," & pstrCode
            CurrentClaim.ClaimAdjustmentCodesDesc = CurrentClaim.ClaimAdjustmentCodesDesc & "," & pstrCode & " - " & pstrdesc
        End If
    End Sub

    ''' <summary>
    ''' Adds a code to the file-wide code list. A blank code is ignored, and for a repeated code the
    ''' first description is kept.
    ''' </summary>
    Private Sub addClaimAdjustmentCodesInCheck(ByVal pstrCode As String, ByVal pstrdesc As String)
        If Trim(pstrCode) = "" Then Exit Sub
        If Not mcheckAdjustCodes.ContainsKey(pstrCode) Then
            mcheckAdjustCodes.Add(pstrCode, pstrdesc)
        End If
    End Sub


    ''' <summary>
    ''' Returns the next segment. It reads one character at a time until the character just read
    ''' equals the terminator or the stream ends, then drops the last character and trims. For
    ''' "TRN*1*12345*1~" it returns "TRN*1*12345*1". chars starts as Chr(0), so the loop reads at
    ''' least once unless the stream is already at its end, in which case it returns "".
    ''' </summary>
    Private Function GetNextLine(ByVal reader As StreamReader) As String
        Dim chars(1) As Char
        Dim strbuilder As String = ""
        While Not String.Equals(chars(0), mstrSegTerminator)
            If reader.EndOfStream Then
                Exit While
            End If
            reader.Read(chars, 0, 1)
            strbuilder &= chars(0).ToString()
        End While
        ' Removes the terminator that ended the loop so that it does not become part of the last
        ' element.
        If strbuilder.Length > 1 Then
            strbuilder = strbuilder.Substring(0, strbuilder.Length - 1)
        End If
        Return strbuilder.Trim
    End Function

    ''' <summary>
    ''' ISA has fixed-width elements, so ISA09, the interchange date in YYMMDD form, always starts
    ''' at 1-based position 71. It is stored as "20" plus the year digits, then month and day, for
    ''' example "20YY-MM-DD".
    ''' </summary>
    Private Function ReadISAInfo(ByVal pstrLineContent As String) As Boolean
        Dim yymmdd As String = Mid(pstrLineContent, 71, 6)
        mstrReceivedDate = "20" & Mid(yymmdd, 1, 2) & "-" & Mid(yymmdd, 3, 2) & "-" & Mid(yymmdd, 5, 2)
        Return True
    End Function

    ''' <summary>
    ''' Stores the raw DTM02 value, as sent, on the current claim and, once the claim has an SVC, on
    ''' the current line. GetDateValue formats it only when printing. Qualifier 472 sets both the
    ''' from and to dates. 232 and 233 set the from or to date of the claim and line. 150 and 151
    ''' set only the line. Other qualifiers change nothing.
    ''' </summary>
    Private Function ReadDTMInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        Dim strhipDate As String
        Dim strallDate As String
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        ' DTM01 is the date qualifier and DTM02 the date. A DTM with fewer than three elements
        ' throws here, because the array is indexed directly rather than through GetValue.
        Select Case UCase(SegmentArray(1))
            Case "472" 'Date Of Service	
                If Len(SegmentArray(2)) = 8 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 4)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 5, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strallDate = String.Concat(arrDate)
                ElseIf Len(SegmentArray(2)) = 6 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 2)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 3, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strallDate = String.Concat(arrDate)
                End If
                ' The guard keeps a DTM that comes between CLP and the claim's first SVC from
                ' touching a line item. mintLineItemSno is 0 at that point, and CurrentLineItem
                ' is the claim's line that is in no list.
                If mintLineItemSno > 0 Then
                    CurrentLineItem.FromVisitDate = SegmentArray(2)
                    CurrentLineItem.ToVisitDate = SegmentArray(2)
                End If
                CurrentClaim.FromVisitDate = SegmentArray(2)
                CurrentClaim.ToVisitDate = SegmentArray(2)
            Case "232" 'Statement From Date	
                If Len(SegmentArray(2)) = 8 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 4)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 5, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strhipDate = String.Concat(arrDate)
                ElseIf Len(SegmentArray(2)) = 6 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 2)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 3, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strhipDate = String.Concat(arrDate)
                End If
                If mintLineItemSno > 0 Then
                    CurrentLineItem.FromVisitDate = SegmentArray(2)
                End If
                CurrentClaim.FromVisitDate = SegmentArray(2)
            Case "233" 'Statement to Date
                If Len(SegmentArray(2)) = 8 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 4)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 5, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strallDate = String.Concat(arrDate)
                ElseIf Len(SegmentArray(2)) = 6 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 2)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 3, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strallDate = String.Concat(arrDate)
                End If
                If mintLineItemSno > 0 Then
                    CurrentLineItem.ToVisitDate = SegmentArray(2)
                End If
                CurrentClaim.ToVisitDate = SegmentArray(2)
            Case "150" 'Statement Begin Date	
                If Len(SegmentArray(2)) = 8 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 4)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 5, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strhipDate = String.Concat(arrDate)
                ElseIf Len(SegmentArray(2)) = 6 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 2)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 3, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strhipDate = String.Concat(arrDate)
                End If
                If mintLineItemSno > 0 Then
                    CurrentLineItem.FromVisitDate = SegmentArray(2)
                End If
            Case "151" 'Statement Ending Date	
                If Len(SegmentArray(2)) = 8 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 4)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 5, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strallDate = String.Concat(arrDate)
                ElseIf Len(SegmentArray(2)) = 6 Then
                    Dim arrDate(4) As String
                    arrDate(0) = Left(SegmentArray(2), 2)
                    arrDate(1) = "/"
                    arrDate(2) = Mid(SegmentArray(2), 3, 2)
                    arrDate(3) = "/"
                    arrDate(4) = Right(SegmentArray(2), 2)
                    strallDate = String.Concat(arrDate)
                End If
                If mintLineItemSno > 0 Then
                    CurrentLineItem.ToVisitDate = SegmentArray(2)
                End If
        End Select

        ' A claim whose own from date is still empty takes the current line's from date. This way
        ' a claim that has only service-line DTMs still shows a From Vst in the claims list.
        If mintLineItemSno > 0 Then
            If CurrentClaim.FromVisitDate = "" And CurrentLineItem.FromVisitDate <> "" Then
                CurrentClaim.FromVisitDate = CurrentLineItem.FromVisitDate
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collects the remark codes from MOA element 3 onward into a comma list on the claim. For
    ''' "MOA***MA01*MA18" the split gives MOA, "", "", MA01, MA18, so MOAInfo becomes "MA01,MA18".
    ''' Each of these codes is also added, with its CSV description, to the file-wide code list.
    ''' </summary>
    Private Function ReadMOAInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        Dim strMOAReasoncodes As String = ""
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        Dim strDesc As String = ""
        Dim strMapType As String = ""
        Dim j As Integer
        ' Elements 1 and 2 are skipped. Element 3 starts the list as it stands. Every code from
        ' element 3 on is looked up and registered in the check's code list.
        For j = 0 To SegmentArray.Length - 1
            If j > 2 Then
                If strMOAReasoncodes = "" Then
                    strMOAReasoncodes = SegmentArray(j)
                Else
                    strMOAReasoncodes &= "," & GetValue((SegmentArray), j)
                End If
                Call getCASSetup(SegmentArray(j), strDesc, strMapType)
                Call addClaimAdjustmentCodesInCheck(SegmentArray(j), strDesc)
            End If
        Next j
        ' An MOA with no element past index 2 leaves any earlier MOAInfo on the claim as it was.
        If strMOAReasoncodes <> "" Then
            CurrentClaim.MOAInfo = strMOAReasoncodes
        End If
        Return True
    End Function

    ''' <summary>
    ''' Handles LQ segments with qualifier HE only. The remark code is appended to the line's
    ''' rejection codes and descriptions, saved as an LQRemarkCodes row, and added as an adjustment
    ''' with group "LQ" and amount 0, so the report's GRP columns list it beside the CAS
    ''' adjustments. Other qualifiers and a blank code are ignored. CurrentCheck, CurrentClaim and
    ''' CurrentLineItem must already be set.
    ''' </summary>
    Private Function ReadLQInfo(ByVal pstrLineContent As String) As Boolean
        Dim lqreasoncode As LQRemarkCodes
        Dim SegmentArray() As String
        Dim strErrorCode As String
        Dim strErrorDesc As String = ""
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        Dim strMapType As String = ""
        Select Case UCase(SegmentArray(1))
            Case "HE"
                strErrorCode = GetValue((SegmentArray), 2)
                If Trim(strErrorCode) <> "" Then
                    Call getCASSetup(strErrorCode, strErrorDesc, strMapType)
                    Call addClaimAdjustmentCodesInCheck(strErrorCode, strErrorDesc)
                    ' Comma joining: the first code stands alone and each later code is prefixed
                    ' with ",". The descriptions below use the same pattern, so codes and
                    ' descriptions stay position-aligned.
                    If Len(CurrentLineItem.RejectionCodes) > 0 Then
                        CurrentLineItem.RejectionCodes &= "," & strErrorCode
                    Else
                        CurrentLineItem.RejectionCodes = strErrorCode
                    End If
                    If Len(CurrentLineItem.RejectionDesc) > 0 Then
                        CurrentLineItem.RejectionDesc &= "," & strErrorDesc
                    Else
                        CurrentLineItem.RejectionDesc = strErrorDesc
                    End If

                    ' The row is added to its list before its fields are set. The list holds the
                    ' same object, so the values assigned afterwards are the ones it keeps.
                    lqreasoncode = New LQRemarkCodes
                    ediLineItemRemarkCodes.Add(lqreasoncode)
                    lqreasoncode.CheckNo = CurrentCheck.CheckNo
                    lqreasoncode.CheckSno = CurrentCheck.CheckSno
                    lqreasoncode.ClaimNo = CurrentClaim.ClaimNo
                    lqreasoncode.ClaimSno = CurrentClaim.ClaimSno
                    lqreasoncode.LineItemSno = CurrentLineItem.LineItemSno
                    lqreasoncode.ErrorCode = strErrorCode

                    CurrentLineItemAdjustment = New Adjustments()
                    ediLineItemAdjustments.Add(CurrentLineItemAdjustment)
                    CurrentLineItemAdjustment.CheckNo = CurrentCheck.CheckNo
                    CurrentLineItemAdjustment.CheckSno = CurrentCheck.CheckSno
                    CurrentLineItemAdjustment.ClaimNo = CurrentClaim.ClaimNo
                    CurrentLineItemAdjustment.ClaimSno = CurrentClaim.ClaimSno
                    CurrentLineItemAdjustment.LineItemSno = CurrentLineItem.LineItemSno
                    CurrentLineItemAdjustment.GroupCode = "LQ"
                    CurrentLineItemAdjustment.GroupReasonCode = strErrorCode
                    ' An amount of 0 means the LQ row appears in the GRP columns without changing
                    ' the GRP Amt totals.
                    CurrentLineItemAdjustment.Amount = 0
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' pstrDesc gets the description that groupcodes.csv gives for the code, or "" for a code the
    ''' file lacks. The file holds no map type, so pstrMapType is left as the caller passed it.
    ''' </summary>
    Private Sub getCASSetup(ByVal pstrCode As String, ByRef pstrDesc As String, ByRef pstrMapType As String)
        ' The lookup key is the code exactly as sent, with no trimming or case change, so " 45"
        ' and "45" are different keys.
        If mgroupCodesCSV.ContainsKey(pstrCode) Then
            pstrDesc = mgroupCodesCSV(pstrCode)
        Else
            pstrDesc = ""
        End If
    End Sub

    ''' <summary>
    ''' All line amounts go to CurrentLineItem. CLP gives each claim a new CurrentLineItem that is
    ''' in no list, so a CAS that comes before the claim's first SVC adds only to the claim.
    ''' </summary>
    Private Function ReadCASInfo(ByVal pstrLineContent As String) As Boolean
        ' After the group code in element 1, CAS elements come in triplets of reason, amount and
        ' quantity, so the loop starts at element 2 and steps by 3. For "CAS*CO*45*100**253*2" the
        ' elements are CAS, CO, 45, 100, "", 253, 2. The first pass takes 45 with 100, the second
        ' takes 253 with 2, and iPos then becomes 8, past the last index 6, which ends the loop.
        Dim iPos, intUnitAmt As Integer
        Dim SegmentArray() As String
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        ' Length / 3 is converted to Integer with rounding, so a 7-element segment gives 2 and
        ' allows three passes. The iPos test at the end of the loop body is what actually stops
        ' the loop.
        intUnitAmt = SegmentArray.Length / 3
        iPos = 2
        Dim strCode As String
        Dim strDesc As String = ""
        Dim strFType As String = ""
        For i As Integer = 0 To intUnitAmt
            ' The description is looked up before the branches below so that the line's
            ' description list and both code lists receive it.
            Call getCASSetup(SegmentArray(iPos), strDesc, strFType)
            strCode = GetValue((SegmentArray), iPos)
            ' Reason 85 replaces the claim's interest with this amount instead of adding to it.
            If strCode = "85" Then
                CurrentClaim.InterestAmt = CDec(GetValue((SegmentArray), iPos + 1))
            ElseIf strCode = "1" Then
                CurrentLineItem.DeductibleAmt = CDec(GetValue((SegmentArray), iPos + 1))
                CurrentClaim.DeductibleAmt += CurrentLineItem.DeductibleAmt
                CurrentLineItem.PatientAmt += CurrentLineItem.DeductibleAmt
                CurrentClaim.PatientAmt += CurrentLineItem.DeductibleAmt
            ElseIf strCode = "2" Then
                CurrentLineItem.CoinsAmt = CDec(GetValue((SegmentArray), iPos + 1))
                CurrentClaim.CoinsAmt += CurrentLineItem.CoinsAmt
                CurrentLineItem.PatientAmt += CurrentLineItem.CoinsAmt
                CurrentClaim.PatientAmt += CurrentLineItem.CoinsAmt
            ElseIf strCode = "3" Then
                CurrentLineItem.CopayAmt = CDec(GetValue((SegmentArray), iPos + 1))
                CurrentClaim.CopayAmt += CurrentLineItem.CopayAmt
                CurrentLineItem.PatientAmt += CurrentLineItem.CopayAmt
                CurrentClaim.PatientAmt += CurrentLineItem.CopayAmt
            End If
            ' Reason 45 adds its amount to the line's AdjustmentAmt.
            If UCase(strFType) = UCase("Adjustments") Or strCode = "45" Then
                CurrentLineItem.AdjustmentAmt += GetValue((SegmentArray), iPos + 1)
            ElseIf UCase(strFType) = UCase("WriteOff") Then
                CurrentLineItem.WriteOffAmt += GetValue((SegmentArray), iPos + 1)
            ElseIf UCase(strFType) = UCase("Rejection") Then
                CurrentLineItem.RejectionAmt += GetValue((SegmentArray), iPos + 1)
                If Len(CurrentLineItem.RejectionCodes) > 0 Then
                    CurrentLineItem.RejectionCodes &= "," & strCode
                Else
                    CurrentLineItem.RejectionCodes = strCode
                End If
                If Len(CurrentLineItem.RejectionDesc) > 0 Then
                    CurrentLineItem.RejectionDesc &= "," & strDesc
                Else
                    CurrentLineItem.RejectionDesc = strDesc
                End If
            End If
            ' Every triplet's code is appended to the line's code list, and its "code -
            ' description" text to the description list, whatever its group or reason.
            If Len(CurrentLineItem.LineItemAdjustmentCodes) > 0 Then
                CurrentLineItem.LineItemAdjustmentCodes &= "," & strCode
            Else
                CurrentLineItem.LineItemAdjustmentCodes = strCode
            End If
            If Len(CurrentLineItem.LineItemAdjustmentCodesDesc) > 0 Then
                CurrentLineItem.LineItemAdjustmentCodesDesc = CurrentLineItem.LineItemAdjustmentCodesDesc & "," & strCode & " - " & strDesc
            Else
                CurrentLineItem.LineItemAdjustmentCodesDesc = strCode & " - " & strDesc
            End If
            ' The check list keeps each code once for the whole file, and the claim list keeps it
            ' once per claim.
            Call addClaimAdjustmentCodesInCheck(SegmentArray(iPos), strDesc)
            Call addClaimAdjustmentCodesInClaim(SegmentArray(iPos), strDesc)

            ' One Adjustments row per triplet, keyed by check, claim and line serial. The group
            ' code comes from element 1, so every triplet in a segment shares it. These rows feed
            ' the GRP columns and getFirstGrpCode.
            CurrentLineItemAdjustment = New Adjustments()
            ediLineItemAdjustments.Add(CurrentLineItemAdjustment)
            CurrentLineItemAdjustment.CheckNo = CurrentCheck.CheckNo
            CurrentLineItemAdjustment.CheckSno = CurrentCheck.CheckSno
            CurrentLineItemAdjustment.ClaimNo = CurrentClaim.ClaimNo
            CurrentLineItemAdjustment.ClaimSno = CurrentClaim.ClaimSno
            CurrentLineItemAdjustment.LineItemSno = CurrentLineItem.LineItemSno
            CurrentLineItemAdjustment.GroupCode = GetValue((SegmentArray), 1)
            CurrentLineItemAdjustment.GroupReasonCode = GetValue((SegmentArray), iPos)
            CurrentLineItemAdjustment.Amount = CDec(GetValue((SegmentArray), iPos + 1))
            iPos += 3
            If iPos > SegmentArray.Length - 1 Then Exit For 'Means is no more Reason Adjustment Codes.
        Next
        Return True
    End Function

    ''' <summary>
    ''' Starts a new line item for the current claim. It bumps the line serial, adds the line to
    ''' ediLineItems and copies the check and claim keys so the report filters can find it. Amounts
    ''' are zeroed first so the CAS and AMT handlers that follow can add to them.
    ''' </summary>
    Private Function ReadSVCInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        Dim intElements As Integer
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        mintLineItemSno += 1
        CurrentLineItem = New LineItems()
        ediLineItems.Add(CurrentLineItem)
        CurrentLineItem.CoinsAmt = 0
        CurrentLineItem.AdjustmentAmt = 0
        CurrentLineItem.AllowedAmt = 0
        CurrentLineItem.CoinsAmt = 0
        CurrentLineItem.DeductibleAmt = 0
        CurrentLineItem.RejectionAmt = 0
        CurrentLineItem.WriteOffAmt = 0
        CurrentLineItem.FileName = mstrEDIFile
        ' mintBPRCount is the current check's serial, so this equals CurrentCheck.CheckSno.
        CurrentLineItem.CheckSno = mintBPRCount
        CurrentLineItem.CheckNo = CurrentCheck.CheckNo
        CurrentLineItem.ClaimNo = CurrentClaim.ClaimNo
        CurrentLineItem.ClaimSno = CurrentClaim.ClaimSno
        CurrentLineItem.LineItemSno = mintLineItemSno
        ' SVC01 is read by fixed positions: a two-character qualifier, a separator, then a
        ' five-character code. For "HC:99213:25:59" this gives CPT 99213, Modifier1 25 (length 14
        ' is over 10) and Modifier2 59 (length is over 13). Any single-character composite
        ' separator gives the same result.
        CurrentLineItem.CPTCode = Mid(GetValue((SegmentArray), 1), 4, 5)
        If Len(GetValue((SegmentArray), 1)) > 10 Then
            CurrentLineItem.Modifier1 = Mid(GetValue((SegmentArray), 1), 10, 2)
        End If
        If Len(GetValue((SegmentArray), 1)) > 13 Then
            CurrentLineItem.Modifier2 = Mid(GetValue((SegmentArray), 1), 13, 2)
        End If
        ' SVC02 is the line charge and SVC03 the paid amount.
        CurrentLineItem.ChargeAmt = CDec(GetValue((SegmentArray), 2))
        CurrentLineItem.PaidAmt = CDec(GetValue((SegmentArray), 3))
        intElements = SegmentArray.Length
        'Following Logc To determine units.
        'If there is no field then 1
        'If there is field then value
        If intElements > 5 Then
            If SegmentArray(5) <> "" And SegmentArray(5) <> "0" Then
                CurrentLineItem.Units = Convert.ToDecimal(SegmentArray(5))
            Else
                CurrentLineItem.Units = 1
            End If
        Else
            CurrentLineItem.Units = 1
        End If
        Return True
    End Function

    Private Function ReadAMTInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        Dim strAmtCode As String
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        strAmtCode = UCase(SegmentArray(1))
        'Add Deductibles
        Select Case strAmtCode
            Case "I" 'Interest
                CurrentClaim.InterestAmt = CDec(GetValue((SegmentArray), 2))
            Case "B6" 'Allowed
                CurrentLineItem.AllowedAmt = CDec(GetValue((SegmentArray), 2))
                CurrentClaim.AllowedAmt += GetValue((SegmentArray), 2)
                CurrentCheck.AllowedAmt += GetValue((SegmentArray), 2)
            Case "KH" 'Deductible Amount
                CurrentLineItem.DeductibleAmt = CDec(GetValue((SegmentArray), 2))
                CurrentClaim.DeductibleAmt += GetValue((SegmentArray), 2)
                CurrentCheck.DeductibleAmt += GetValue((SegmentArray), 2)
        End Select
        Return True
    End Function

    Private Function ReadREFInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        Dim strClaimID, strID, strSql As String
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        Select Case UCase(SegmentArray(1))
            Case "6R" 'Provider Control Number 
                strID = GetValue((SegmentArray), 2)
                strClaimID = "ClaimNo = " & CurrentClaim.ClaimNo & " and ID " & strID
                strSql = "Select * from claimdetails " & strClaimID
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Fills patient (QC), insured (IL) and provider (82) names and IDs on the current claim; other
    ''' entity codes are ignored. Names are trimmed and converted to proper case, so "ABC" becomes
    ''' "Abc". Elements 8 and 9 are the ID qualifier and the ID. A missing element comes back from
    ''' GetValue as Nothing.
    ''' </summary>
    Private Function ReadNMDetInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        Select Case UCase(SegmentArray(1))
            Case "QC" 'Patient  
                CurrentClaim.PatientLastName = StrConv(Trim(GetValue((SegmentArray), 3)), VbStrConv.ProperCase)
                CurrentClaim.PatientFirstName = StrConv(Trim(GetValue((SegmentArray), 4)), VbStrConv.ProperCase)
                CurrentClaim.PatientMiddleName = StrConv(Trim(GetValue((SegmentArray), 5)), VbStrConv.ProperCase)
                CurrentClaim.PatientIDQual = GetValue((SegmentArray), 8)
                CurrentClaim.PatientIDValue = GetValue((SegmentArray), 9)
            Case "IL" 'Insured  
                CurrentClaim.InsuredLastName = StrConv(Trim(GetValue((SegmentArray), 3)), VbStrConv.ProperCase)
                CurrentClaim.InsuredFirstName = StrConv(Trim(GetValue((SegmentArray), 4)), VbStrConv.ProperCase)
                CurrentClaim.InsuredMiddleName = StrConv(Trim(GetValue((SegmentArray), 5)), VbStrConv.ProperCase)
                CurrentClaim.InsuredIDQual = GetValue((SegmentArray), 8)
                CurrentClaim.InsuredIDValue = GetValue((SegmentArray), 9)
            Case "82" 'Provider 
                CurrentClaim.ProviderLastName = StrConv(Trim(GetValue((SegmentArray), 3)), VbStrConv.ProperCase)
                CurrentClaim.ProviderFirstName = StrConv(Trim(GetValue((SegmentArray), 4)), VbStrConv.ProperCase)
                CurrentClaim.ProviderMiddleName = StrConv(Trim(GetValue((SegmentArray), 5)), VbStrConv.ProperCase)
                CurrentClaim.ProviderIDQual = GetValue((SegmentArray), 8)
                CurrentClaim.ProviderIDValue = GetValue((SegmentArray), 9)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Starts a claim. It bumps the file-wide claim serial, resets the line serial and the
    ''' per-claim code set, and adds the claim to ediClaims before filling it. CLP01 is the claim
    ''' number, CLP02 the status code described by getPaidByDesc, CLP03 the charge, CLP04 the paid
    ''' amount and CLP07 the payer claim number. CurrentCheck must already be set by a BPR and TRN.
    ''' </summary>
    Private Function ReadCLPInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        mintClaimSno += 1
        mintLineItemSno = 0
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        mClaimAdjustCodes = New Dictionary(Of String, String)
        CurrentClaim = New Claims()
        ediClaims.Add(CurrentClaim)
        ' A claim-level CAS comes before the claim's first SVC. Its line amounts go to this line,
        ' which is in no list, and its adjustments get line serial 0.
        CurrentLineItem = New LineItems()
        CurrentClaim.InsOrder = 0
        CurrentClaim.AdjustmentAmt = 0
        CurrentClaim.AllowedAmt = 0
        CurrentClaim.CoinsAmt = 0
        CurrentClaim.DeductibleAmt = 0
        CurrentClaim.RejectionAmt = 0
        CurrentClaim.WriteOffAmt = 0
        CurrentClaim.CheckSno = mintBPRCount
        CurrentClaim.FileName = mstrEDIFile
        CurrentClaim.CheckSno = mintBPRCount
        CurrentClaim.CheckNo = CurrentCheck.CheckNo
        CurrentClaim.ClaimSno = mintClaimSno
        CurrentClaim.ClaimNo = GetValue((SegmentArray), 1)
        CurrentClaim.PaidByCode = GetValue((SegmentArray), 2)
        CurrentClaim.PaidByDesc = getPaidByDesc(CurrentClaim.PaidByCode)
        CurrentClaim.ChargeAmt = CDec(GetValue((SegmentArray), 3))
        CurrentClaim.PaidAmt = CDec(GetValue((SegmentArray), 4))
        CurrentClaim.PayerClaimNo = GetValue((SegmentArray), 7)
        Return True
    End Function

    ''' <summary>
    ''' Turns the CLP02 status code into text for the report. Any code not listed, including "",
    ''' gives "".
    ''' </summary>
    Private Function getPaidByDesc(ByVal paidByCode As String) As String
        Dim strPaidBy As String = ""
        Select Case paidByCode
            Case "1"
                strPaidBy = "Primary"
            Case "2"
                strPaidBy = "Secondary"
            Case "3"
                strPaidBy = "Tertiary"
            Case "4"
                strPaidBy = "Denied"
            Case "19"
                strPaidBy = "Processed as Primary, Forwarded."
            Case "20"
                strPaidBy = "Processed as Secondary, Forwarded."
            Case "21"
                strPaidBy = "Processed as Tertiary, Forwarded."
            Case "22"
                strPaidBy = "Reversal of Previous Payment."
            Case "23"
                strPaidBy = "Not Our Claim, Forwarded to Additional Payer(s)"
            Case "24"
                strPaidBy = "Predetermination Pricing Only - No Payment"
            Case "25"
                strPaidBy = "Predetermination Pricing Only - No Payment"

        End Select
        Return strPaidBy
    End Function

    ''' <summary>
    ''' Starts a check. It bumps mintBPRCount, which becomes the check serial used by the claims and
    ''' lines that follow, adds the check to ediChecks and copies BPR01 through BPR16 by position.
    ''' CheckNo is not set here; it comes from the TRN that follows. CheckAmount and CheckDate are
    ''' kept as the raw text.
    ''' </summary>
    Private Function ReadBPRInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        mintBPRCount += 1
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        CurrentCheck = New Checks()
        ediChecks.Add(CurrentCheck)
        CurrentCheck.AdjustmentAmt = 0
        CurrentCheck.AllowedAmt = 0
        CurrentCheck.CoinsAmt = 0
        CurrentCheck.DeductibleAmt = 0
        CurrentCheck.RejectionAmt = 0
        CurrentCheck.WriteOffAmt = 0
        CurrentCheck.CheckSno = mintBPRCount
        CurrentCheck.FileName = mstrEDIFile
        CurrentCheck.TransCode = GetValue((SegmentArray), 1)
        CurrentCheck.CheckAmount = GetValue((SegmentArray), 2)
        CurrentCheck.CRDB = GetValue((SegmentArray), 3)
        CurrentCheck.PaymentMethodCode = GetValue((SegmentArray), 4)
        CurrentCheck.PaymentFormatCode = GetValue((SegmentArray), 5)
        CurrentCheck.PayerIDNoQual = GetValue((SegmentArray), 6)
        CurrentCheck.PayerIDNoValue = GetValue((SegmentArray), 7)
        CurrentCheck.PayerAccountNoQual = GetValue((SegmentArray), 8)
        CurrentCheck.PayerAccountNoValue = GetValue((SegmentArray), 9)
        CurrentCheck.CompanyIdentifier = GetValue((SegmentArray), 10)
        CurrentCheck.SuppCode = GetValue((SegmentArray), 11)
        CurrentCheck.ProviderIDNoQual = GetValue((SegmentArray), 12)
        CurrentCheck.ProviderIDNoValue = GetValue((SegmentArray), 13)
        CurrentCheck.ProviderAccountNoQual = GetValue((SegmentArray), 14)
        CurrentCheck.ProviderAccountNoValue = GetValue((SegmentArray), 15)
        CurrentCheck.CheckDate = GetValue((SegmentArray), 16)
        Return True
    End Function

    ''' <summary>
    ''' TRN02 becomes the check number. It is set only on the current check, so claims and lines
    ''' pick it up only when TRN comes before their CLP. The PDF output joins claims and line items
    ''' to checks on this number.
    ''' </summary>
    Private Function ReadTRNInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        CurrentCheck.CheckNo = SegmentArray(2)
        CurrentCheck.TRNReferNo = SegmentArray(2)
        mstrCurCheckNo = SegmentArray(2)
        Return True
    End Function

    ''' <summary>
    ''' N1 records which party is current (PR for payer, PE for payee). The N3 address and N4 city,
    ''' state and zip that follow are stored under that party. After an N1 with any other qualifier,
    ''' its N3 and N4 are ignored.
    ''' </summary>
    Private Function ReadNDetInfo(ByVal pstrLineContent As String) As Boolean
        Dim SegmentArray() As String
        SegmentArray = Split(pstrLineContent, mstrDelimiter)
        If UCase(SegmentArray(0)) = "N1" Then
            mstrCurN1Type = UCase(SegmentArray(1))
        End If
        Select Case UCase(SegmentArray(0))
            Case "N1"
                If UCase(mstrCurN1Type) = "PR" Then
                    ' Commas are removed from the party names before storing them.
                    CurrentCheck.PayerName = Replace(GetValue((SegmentArray), 2), ",", "")
                End If
                If UCase(mstrCurN1Type) = "PE" Then
                    CurrentCheck.PayeeName = Replace(GetValue((SegmentArray), 2), ",", "")
                    ' N104 is stored as the payee NPI.
                    CurrentCheck.PayeeNPI = GetValue((SegmentArray), 4)
                End If
            Case "N3"
                If UCase(mstrCurN1Type) = "PR" Then
                    CurrentCheck.PayerAddress1 = GetValue((SegmentArray), 1)
                    CurrentCheck.PayerAddress2 = GetValue((SegmentArray), 2)
                End If
                If UCase(mstrCurN1Type) = "PE" Then
                    CurrentCheck.PayeeAddress1 = GetValue((SegmentArray), 1)
                    CurrentCheck.PayeeAddress2 = GetValue((SegmentArray), 2)
                End If
            Case "N4"
                If UCase(mstrCurN1Type) = "PR" Then
                    CurrentCheck.PayerCity = GetValue((SegmentArray), 1)
                    CurrentCheck.PayerState = GetValue((SegmentArray), 2)
                    CurrentCheck.PayerZip = GetValue((SegmentArray), 3)
                End If
                If UCase(mstrCurN1Type) = "PE" Then
                    CurrentCheck.PayeeCity = GetValue((SegmentArray), 1)
                    CurrentCheck.PayeeState = GetValue((SegmentArray), 2)
                    CurrentCheck.PayeeZip = GetValue((SegmentArray), 3)
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Returns element pintCount, or, when pintSubcount is given, part pintSubcount of that element
    ''' split on "^". On Error Resume Next turns a bad index into a return of Nothing instead of an
    ''' exception; for example, with elements CLP and A1, GetValue(arr, 7) returns Nothing. The
    ''' parentheses around the array at each call site pass it as a copy of the reference.
    ''' </summary>
    Private Function GetValue(ByVal pstrArray() As String, ByVal pintCount As Integer, Optional ByVal pintSubcount As Integer = -1) As String
        On Error Resume Next
        If pintSubcount = -1 Then
            GetValue = pstrArray(pintCount)
            Exit Function
        End If
        Dim strTemp() As String
        strTemp = Split(pstrArray(pintCount), "^")
        GetValue = strTemp(pintSubcount)
    End Function

    ''' <summary>
    ''' Runs after parsing. It sets each check's CoinsAmt from scratch as the sum of the CoinsAmt of
    ''' its claims' line items, matching by check serial and then claim serial. Only claims and line
    ''' items whose ClaimExists or LineItemExists is true are counted.
    ''' </summary>
    Private Sub UpdateTotals()
        For Each EOBCheck As Checks In ediChecks
            Dim checkClaims As List(Of Claims) = GetClaimsWhereChecksNo(ediClaims, EOBCheck.CheckSno)
            EOBCheck.CoinsAmt = 0
            For Each claim As Claims In checkClaims
                If claim.ClaimExists Then
                    Dim claimLineItems As List(Of LineItems) = GetLineItemsWhereCheckSnoClaimsNo(ediLineItems, EOBCheck.CheckSno, claim.ClaimSno)
                    For Each lineItem As LineItems In claimLineItems
                        If lineItem.LineItemExists Then
                            EOBCheck.CoinsAmt += lineItem.CoinsAmt
                            claim.CoinsAmt += lineItem.CoinsAmt
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    Public Sub WriteToDatabase()
        For Each EOBCheck As Checks In ediChecks
            Dim checkClaims As List(Of Claims) = GetClaimsWhereChecksNo(ediClaims, EOBCheck.CheckSno)
            For Each claim As Claims In checkClaims
                If claim.ClaimExists Then
                End If
                Dim claimLineItems As List(Of LineItems) = GetLineItemsWhereCheckSnoClaimsNo(ediLineItems, EOBCheck.CheckSno, claim.ClaimSno)
                For Each lineItem As LineItems In claimLineItems
                    If lineItem.LineItemExists Then
                    End If
                Next
            Next
        Next
    End Sub


    ''' <summary>
    ''' Writes one PDF per parsed check into processed_Location, so it must run after Parse. The
    ''' name is file_name, "_" and the check number, for example "run_12345.pdf"; an existing file
    ''' of that name is replaced (FileMode.Create). Pages in order: header and claims list, line
    ''' details, reason code table, payer summary. When openFile is True, each finished file is
    ''' started with Process.Start.
    ''' </summary>
    Public Sub GeneratePDFReport(Optional ByVal file_name As String = "", Optional openFile As Boolean = False)

        For Each EOBCheck As Checks In ediChecks
            ' ToFileNamePart turns any character Windows forbids in file names into "_", so a
            ' check number such as "12/34" still gives a valid path.
            Dim fileName As String = processed_Location & "\" & file_name & "_" + ToFileNamePart(EOBCheck.CheckNo) + ".pdf"

            ' step 1: creation of a document-object
            Dim eobDocument As Document = New Document(PageSize.LETTER, 10, 10, 42, 35)

            ' step 2:
            ' we create a writer that listens to the document
            ' and directs a PDF-stream to a file
            Dim writer As PdfWriter = PdfWriter.GetInstance(eobDocument, New FileStream(fileName, FileMode.Create))

            ' step 3: we open the document
            eobDocument.Open()
            ' iText applies SetMargins from the next page on. The first page keeps the margins
            ' given to the Document constructor, and the pages after each NewPage use 10 on every
            ' side.
            eobDocument.SetMargins(0, 0, 0, 0)

            ' step 4: we add a paragraph to the document
            WriteEOBHeader(EOBCheck, eobDocument, writer)
            ' Claims are selected by check number text, not by check serial, so two checks with
            ' the same TRN number each list the claims of both.
            Dim checkClaims As List(Of Claims) = GetClaimsWhereCheckNo(ediClaims, EOBCheck.CheckNo)
            WriteClaimsList(checkClaims, eobDocument, writer)
            eobDocument.SetMargins(10, 10, 10, 10)
            eobDocument.NewPage()
            WriteClaimsDetails(EOBCheck.CheckNo, checkClaims, eobDocument, writer)
            eobDocument.SetMargins(10, 10, 10, 10)
            eobDocument.NewPage()
            WriteEOBGroupCodes(eobDocument, writer)
            eobDocument.NewPage()
            WriteEOBSummary(EOBCheck, eobDocument, writer)
            ' Close finishes the PDF. The file is not complete, and so cannot be opened, before
            ' this call.
            eobDocument.Close()
            If openFile Then
                Process.Start(fileName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing. Otherwise it returns the same characters with each invalid file name
    ''' character replaced, for example "A:B" becomes "A_B".
    ''' </summary>
    Private Function ToFileNamePart(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
        Dim chars As Char() = value.ToCharArray()
        For i As Integer = 0 To chars.Length - 1
            If Array.IndexOf(invalidChars, chars(i)) >= 0 Then
                chars(i) = "_"c
            End If
        Next
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Builds the summary page: a borderless two-column label and value table nested in a
    ''' one-column outer table that draws the frame. Totals are computed here from the claims and
    ''' lines whose CheckNo matches this check. Check Amount is shown as the raw BPR02 text.
    ''' </summary>
    Public Sub WriteEOBSummary(ByVal mycheck As Checks, ByVal doc As Document, ByVal writer As PdfWriter)
        Dim checkTable As New PdfPTable(1)
        checkTable.WidthPercentage = 95
        Dim headerTable As New PdfPTable(2)
        headerTable.WidthPercentage = 95
        headerTable.DefaultCell.FixedHeight = 20
        headerTable.HorizontalAlignment = Element.ALIGN_LEFT
        headerTable.DefaultCell.Border = Rectangle.NO_BORDER
        Dim widths As Integer() = New Integer() {40, 40}
        headerTable.SetWidths(widths)
        Dim cell As PdfPCell
        doc.Add(New Paragraph(" "))
        doc.Add(New Paragraph("Payer Payment Summary "))
        doc.Add(New Paragraph(" "))
        cell = New PdfPCell(New Phrase("Payer Name", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(mycheck.PayerName, fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        cell = New PdfPCell(New Phrase("Payee Name", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(mycheck.PayeeName, fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        cell = New PdfPCell(New Phrase("Payee NPI", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(mycheck.PayeeNPI, fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        cell = New PdfPCell(New Phrase("Check Date", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        ' CheckDate is BPR16 in CCYYMMDD form, shown by GetDateValue as MM/DD/CCYY.
        cell = New PdfPCell(New Phrase(GetDateValue(mycheck.CheckDate), fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        cell = New PdfPCell(New Phrase("Check No", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(mycheck.CheckNo, fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        cell = New PdfPCell(New Phrase("Check Amount", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(mycheck.CheckAmount, fontH2))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        ' Claim count and billed total come from the claims with this check number; "###,##0.00"
        ' shows 1234.5 as "1,234.50".
        Dim checkClaims As List(Of Claims) = GetClaimsWhereCheckNo(ediClaims, mycheck.CheckNo)
        Dim decChargeamt As Decimal = 0
        Dim decPaidAmt As Decimal = 0
        Dim intTotalClaims As Integer = 0
        For Each claim As Claims In checkClaims
            decChargeamt += claim.ChargeAmt
            decPaidAmt += claim.PaidAmt
            intTotalClaims += 1
        Next
        cell = New PdfPCell(New Phrase("Total Claims", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(CStr(intTotalClaims), fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        cell = New PdfPCell(New Phrase("Total Billed Amount", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decChargeamt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        ' Allowed, coinsurance and deductible totals are summed from the line items with this
        ' check number, so claim-level amounts that never reached a listed line are not included.
        Dim checkLineItems As List(Of LineItems) = GetLineItemsWhereCheckNo(ediLineItems, mycheck.CheckNo)
        Dim decAllowedAmt As Decimal = 0
        Dim decCoinsAmt As Decimal = 0
        Dim decDeductibleAmt As Decimal = 0
        For Each lineItem As LineItems In checkLineItems
            decAllowedAmt += lineItem.AllowedAmt
            decCoinsAmt += lineItem.CoinsAmt
            decDeductibleAmt += lineItem.DeductibleAmt
        Next

        cell = New PdfPCell(New Phrase("Total Allowed Amount", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decAllowedAmt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Total CoIns Amount", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decCoinsAmt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        cell = New PdfPCell(New Phrase("Total Deductible Amount", fontcell))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decDeductibleAmt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.NO_BORDER
        headerTable.AddCell(cell)

        Dim cell1 As PdfPCell
        cell1 = New PdfPCell(headerTable)
        cell1.Padding = 0
        checkTable.AddCell(cell1)
        doc.Add(checkTable)
    End Sub
    Public Sub WriteEOBHeader(ByVal EOBCheck As Checks, ByVal doc As Document, ByVal writer As PdfWriter)
        'Header
        Dim headerTable As New PdfPTable(2)
        headerTable.WidthPercentage = 95
        headerTable.DefaultCell.FixedHeight = 20
        headerTable.HorizontalAlignment = Element.ALIGN_LEFT
        Dim widths As Integer() = New Integer() {25, 25}
        headerTable.SetWidths(widths)
        headerTable.AddCell(New Phrase("Payee Name : " & EOBCheck.PayeeName, fontH2))
        headerTable.AddCell(New Phrase("NPI # : " & EOBCheck.PayeeNPI, fontH2))
        doc.Add(headerTable)
        doc.Add(New Paragraph(" "))
        headerTable = New PdfPTable(2)
        headerTable.WidthPercentage = 95
        headerTable.DefaultCell.FixedHeight = 20
        headerTable.HorizontalAlignment = Element.ALIGN_LEFT
        widths = New Integer() {25, 25}
        headerTable.SetWidths(widths)
        headerTable.AddCell(EOBCheck.PayerName)
        headerTable.AddCell(New Phrase("Check # : " & EOBCheck.CheckNo, fontH2))
        headerTable.AddCell(New Phrase(EOBCheck.PayerAddress1, fontH2))
        headerTable.AddCell(New Phrase("Amount $ : " & EOBCheck.CheckAmount, fontH2))
        headerTable.AddCell(New Phrase(EOBCheck.PayerCity & ", " & EOBCheck.PayerState & " " & EOBCheck.PayerZip, fontH2))
        headerTable.AddCell(New Phrase("Check Date : " & EOBCheck.CheckDate, fontH2))
        doc.Add(headerTable)

    End Sub

    ''' <summary>
    ''' Lists every entry of mcheckAdjustCodes. That dictionary covers the whole file, not only this
    ''' check, so each check's PDF shows the same table. HeaderRows = 1 repeats the Code and
    ''' Description row at the top of each page the table spans.
    ''' </summary>
    Public Sub WriteEOBGroupCodes(ByVal doc As Document, ByVal writer As PdfWriter)
        Dim checkTable As New PdfPTable(1)
        checkTable.WidthPercentage = 95

        Dim innertable As New PdfPTable(2)
        innertable.WidthPercentage = 95
        innertable.DefaultCell.FixedHeight = 20
        innertable.HorizontalAlignment = Element.ALIGN_LEFT
        innertable.DefaultCell.Border = Rectangle.NO_BORDER
        Dim widths As Integer() = New Integer() {30, 70}
        innertable.SetWidths(widths)
        innertable.HeaderRows = 1
        Dim cell As PdfPCell
        doc.Add(New Paragraph(" "))
        doc.Add(New Paragraph("Claim Adjustment Reason Codes"))
        doc.Add(New Paragraph(" "))
        cell = New PdfPCell(New Phrase("Code", fontH2))
        Dim headercolor As BaseColor = New BaseColor(104, 208, 208)
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Description", fontH2))
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        ' A code missing from groupcodes.csv appears here with an empty description.
        For Each kvp As KeyValuePair(Of String, String) In mcheckAdjustCodes
            Dim code As String = kvp.Key
            Dim desc As String = kvp.Value
            innertable.AddCell(New Phrase(code, fontcell))
            innertable.AddCell(New Phrase(desc, fontcell))
        Next
        Dim cell1 As PdfPCell

        cell1 = New PdfPCell(innertable)
        cell1.Padding = 0
        checkTable.AddCell(cell1)
        doc.Add(checkTable)

    End Sub

    ''' <summary>
    ''' Seven columns: patient, claim number, payer claim number, billed, paid, and from and to
    ''' visit dates. The header row repeats on each page. Billed and paid are right aligned and
    ''' summed into the Total row.
    ''' </summary>
    Public Sub WriteClaimsList(ByVal claims As List(Of Claims), ByVal doc As Document, ByVal writer As PdfWriter)
        Dim claimsTable As New PdfPTable(7)
        claimsTable.WidthPercentage = 95
        claimsTable.DefaultCell.FixedHeight = 20
        claimsTable.HorizontalAlignment = Element.ALIGN_LEFT
        Dim widths As Integer() = New Integer() {20, 20, 20, 10, 10, 15, 15}
        claimsTable.SetWidths(widths)
        claimsTable.HeaderRows = 1
        Dim cell As PdfPCell
        doc.Add(New Paragraph(" "))
        doc.Add(New Paragraph("Claims List "))
        doc.Add(New Paragraph(" "))
        cell = New PdfPCell(New Phrase("Patient Name", fontH2))
        Dim headercolor As BaseColor = New BaseColor(104, 208, 208)
        cell.BackgroundColor = headercolor
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Claim No", fontH2))
        cell.BackgroundColor = headercolor
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Payer No", fontH2))
        cell.BackgroundColor = headercolor
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Billed", fontH2))
        cell.BackgroundColor = headercolor
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Paid", fontH2))
        cell.BackgroundColor = headercolor
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("From Vst", fontH2))
        cell.BackgroundColor = headercolor
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("To Vst", fontH2))
        cell.BackgroundColor = headercolor
        claimsTable.AddCell(cell)
        Dim decChargeamt As Decimal = 0
        Dim decPaidAmt As Decimal = 0
        For Each claim As Claims In claims
            claimsTable.AddCell(New Phrase(claim.PatientLastName & ", " & claim.PatientFirstName, fontcell))
            claimsTable.AddCell(New Phrase(claim.ClaimNo, fontcell))
            claimsTable.AddCell(New Phrase(claim.PayerClaimNo, fontcell))
            cell = New PdfPCell(New Phrase(Format(claim.ChargeAmt, "###,##0.00"), fontcell))
            cell.HorizontalAlignment = Element.ALIGN_RIGHT
            claimsTable.AddCell(cell)
            cell = New PdfPCell(New Phrase(Format(claim.PaidAmt, "###,##0.00"), fontcell))
            cell.HorizontalAlignment = Element.ALIGN_RIGHT
            claimsTable.AddCell(cell)
            ' Visit dates are the raw DTM values, formatted by GetDateValue. A claim with no DTM
            ' shows blanks.
            claimsTable.AddCell(New Phrase(GetDateValue(claim.FromVisitDate), fontcell))
            claimsTable.AddCell(New Phrase(GetDateValue(claim.ToVisitDate), fontcell))
            decChargeamt += claim.ChargeAmt
            decPaidAmt += claim.PaidAmt
        Next
        cell = New PdfPCell(New Phrase("Total", fontH2))
        headercolor = New BaseColor(104, 208, 208)
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(" ", fontH2))
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(" ", fontH2))
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decChargeamt, "###,##0.00"), fontH2))
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decPaidAmt, "###,##0.00"), fontH2))
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase(" ", fontH2))
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("", fontH2))
        claimsTable.AddCell(cell)
        cell = New PdfPCell(New Phrase("", fontH2))
        claimsTable.AddCell(cell)
        doc.Add(claimsTable)
    End Sub

    ''' <summary>
    ''' For each claim, writes its header block followed by its line table. Lines are selected by
    ''' check number and claim serial, which keeps apart two claims that share a claim number.
    ''' </summary>
    Public Sub WriteClaimsDetails(ByVal checkno As String, ByVal claims As List(Of Claims), ByVal doc As Document, ByVal writer As PdfWriter)
        doc.Add(New Paragraph(" "))
        doc.Add(New Paragraph("Claims Line Items"))
        doc.Add(New Paragraph(" "))
        For Each claimItem As Claims In claims
            WriteClaimsHeaderInfo(claimItem, doc, writer)
            Dim claimLineItems As List(Of LineItems) = GetLineItemsWhereCheckNoClaimsNo(ediLineItems, checkno, claimItem.ClaimSno)
            WriteClaimLineItemDetails(claimLineItems, doc, writer)
            doc.Add(New Paragraph(" "))
        Next
    End Sub


    ''' <summary>
    ''' Writes a four-column borderless grid: eight cells fill two rows, then the PaidBy cell spans
    ''' all four columns as a third row. HIC shows the patient ID from the QC NM1, ICN shows CLP07,
    ''' and MOA shows the comma list from ReadMOAInfo.
    ''' </summary>
    Public Sub WriteClaimsHeaderInfo(ByVal currentClaim As Claims, ByVal doc As Document, ByVal writer As PdfWriter)
        Dim claimsTable As New PdfPTable(1)
        claimsTable.WidthPercentage = 95
        claimsTable.HorizontalAlignment = Element.ALIGN_LEFT
        claimsTable.AddCell(New Phrase("Claim Information ", fontH2))
        Dim innertable As New PdfPTable(4)
        innertable.DefaultCell.Border = Rectangle.NO_BORDER
        innertable.AddCell(New Phrase("Name : " & currentClaim.PatientLastName & ", " & currentClaim.PatientFirstName, fontcell))
        innertable.AddCell(New Phrase("Acct No : " & currentClaim.ClaimNo, fontcell))
        innertable.AddCell(New Phrase("Paid Amt : " & Format(currentClaim.PaidAmt, "###,##0.00"), fontcell))
        innertable.AddCell(New Phrase("Interest Amt : " & Format(currentClaim.InterestAmt, "###,##0.00"), fontcell))
        innertable.AddCell(New Phrase("HIC : " & currentClaim.PatientIDValue, fontcell))
        innertable.AddCell(New Phrase("ICN : " & currentClaim.PayerClaimNo, fontcell))
        innertable.AddCell(New Phrase("Patient Amt : " & Format(currentClaim.PatientAmt, "###,##0.00"), fontcell))
        innertable.AddCell(New Phrase("MOA : " & currentClaim.MOAInfo, fontcell))
        Dim cell As PdfPCell
        cell = New PdfPCell(New Phrase("PaidBy : " & currentClaim.PaidByDesc, fontcell))
        cell.Colspan = 4
        cell.HorizontalAlignment = Element.ALIGN_LEFT
        cell.Border = Rectangle.NO_BORDER
        innertable.AddCell(cell)

        Dim cell1 As PdfPCell
        cell1 = New PdfPCell(innertable)
        cell1.Padding = 0
        claimsTable.AddCell(cell1)
        doc.Add(claimsTable)

    End Sub

    ''' <summary>
    ''' Returns the group code text last set by WriteClaimLineItemDetails or getFirstGrpCode, or ""
    ''' before either has run.
    ''' </summary>
    Public Function GetstrGrpCode() As String
        Return strgrpCode
    End Function
    ''' <summary>
    ''' The group columns of a line's own row show its first adjustment, such as "CO 45" and its
    ''' amount, and stay blank for a line without adjustments.
    ''' </summary>
    Public Sub WriteClaimLineItemDetails(ByVal pclaims As List(Of LineItems), ByVal doc As Document, ByVal writer As PdfWriter)
        ' decGrpAmt is assigned only together with a non-empty strgrpCode, so it is never read
        ' before being set.
        Dim decGrpAmt As Decimal
        strgrpCode = ""
        Dim claimsTable As New PdfPTable(1)
        claimsTable.WidthPercentage = 95
        claimsTable.HorizontalAlignment = Element.ALIGN_LEFT
        claimsTable.AddCell(New Phrase("Claim Information ", fontH2))
        ' Ten equal columns. Every row must add exactly ten cells: seven value cells, two GRP
        ' cells, and Paid. WriteLineItemGrpCodes adds its extra rows in the same shape, which
        ' keeps the grid aligned.
        Dim innertable As New PdfPTable(10)
        innertable.WidthPercentage = 95
        innertable.DefaultCell.FixedHeight = 20
        innertable.HorizontalAlignment = Element.ALIGN_LEFT
        Dim widths As Integer() = New Integer() {10, 10, 10, 10, 10, 10, 10, 10, 10, 10}
        innertable.SetWidths(widths)
        innertable.DefaultCell.Border = Rectangle.NO_BORDER
        Dim cell As PdfPCell
        cell = New PdfPCell(New Phrase("Code", fontH2))
        Dim headercolor As BaseColor = New BaseColor(104, 208, 208)
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Date", fontH2))
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Mod", fontH2))
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Billed", fontH2))
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Allowed", fontH2))
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Deduct", fontH2))
        cell.BackgroundColor = headercolor
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Coins", fontH2))
        cell.BackgroundColor = headercolor
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("GRP Code", fontH2))
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("GRP Amt", fontH2))
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase("Paid", fontH2))
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        cell.BackgroundColor = headercolor
        innertable.AddCell(cell)


        Dim declineamt As Decimal = 0
        Dim declineallowedamt As Decimal = 0
        Dim declineCoinsAmt As Decimal = 0
        Dim declineDeduct As Decimal = 0
        Dim decLineBalance As Decimal = 0
        Dim decTotalGrpAmt As Decimal = 0
        For Each claimlineitem As LineItems In pclaims
            innertable.AddCell(New Phrase(claimlineitem.CPTCode, fontcell))
            innertable.AddCell(New Phrase(GetDateValue(claimlineitem.FromVisitDate), fontcell))
            innertable.AddCell(New Phrase(" " & claimlineitem.Modifier1, fontcell))
            cell = New PdfPCell(New Phrase(Format(claimlineitem.ChargeAmt, "###,##0.00"), fontcell))
            cell.HorizontalAlignment = Element.ALIGN_RIGHT
            cell.Border = Rectangle.NO_BORDER
            innertable.AddCell(cell)
            cell = New PdfPCell(New Phrase(Format(claimlineitem.AllowedAmt, "###,##0.00"), fontcell))
            cell.HorizontalAlignment = Element.ALIGN_RIGHT
            cell.Border = Rectangle.NO_BORDER
            innertable.AddCell(cell)
            cell = New PdfPCell(New Phrase(Format(claimlineitem.DeductibleAmt, "###,##0.00"), fontcell))
            cell.HorizontalAlignment = Element.ALIGN_RIGHT
            cell.Border = Rectangle.NO_BORDER
            innertable.AddCell(cell)
            cell = New PdfPCell(New Phrase(Format(claimlineitem.CoinsAmt, "###,##0.00"), fontcell))
            cell.HorizontalAlignment = Element.ALIGN_RIGHT
            cell.Border = Rectangle.NO_BORDER
            innertable.AddCell(cell)
            strgrpCode = ""
            ' Adjustments are matched by claim serial, check number and line serial. Listed lines
            ' start at serial 1, so claim-level rows never show in these line rows.
            Dim lineAdjustments As List(Of Adjustments) = GetClaimsGetLineItemsWhereClaimSnoCheckNoLineItemSno(ediLineItemAdjustments, claimlineitem.ClaimSno, claimlineitem.CheckNo, claimlineitem.LineItemSno)
            If lineAdjustments.Count > 0 Then
                strgrpCode = lineAdjustments(0).GroupCode & " " & lineAdjustments(0).GroupReasonCode
                decGrpAmt = lineAdjustments(0).Amount
            End If
            ' For a line with no adjustments, the two GRP cells are blank and add nothing to the
            ' GRP Amt total.
            If Not strgrpCode = "" Then
                cell = New PdfPCell(New Phrase(strgrpCode, fontcell))
                cell.HorizontalAlignment = Element.ALIGN_CENTER
                cell.Border = Rectangle.NO_BORDER
                innertable.AddCell(cell)
                cell = New PdfPCell(New Phrase(Format(decGrpAmt, "###,##0.00"), fontcell))
                cell.HorizontalAlignment = Element.ALIGN_RIGHT
                cell.Border = Rectangle.NO_BORDER
                innertable.AddCell(cell)
                decTotalGrpAmt += decGrpAmt
            Else
                innertable.AddCell(New Phrase(" ", fontcell))
                innertable.AddCell(New Phrase(" ", fontcell))
            End If
            ' Paid is SVC03 as parsed. The Total row sums it as decLineBalance.
            cell = New PdfPCell(New Phrase(Format(claimlineitem.PaidAmt, "###,##0.00"), fontcell))
            cell.HorizontalAlignment = Element.ALIGN_RIGHT
            cell.Border = Rectangle.NO_BORDER
            innertable.AddCell(cell)
            ' decTotalGrpAmt is passed ByRef and collects the group amounts shown in the GRP Amt
            ' total.
            WriteLineItemGrpCodes(innertable, claimlineitem.ClaimSno, claimlineitem.CheckNo, claimlineitem.LineItemSno, decTotalGrpAmt)
            ' Running totals for the Total row. They cover only the lines passed in, which is one
            ' claim's lines.
            declineamt += claimlineitem.ChargeAmt
            decLineBalance += claimlineitem.PaidAmt
            declineallowedamt += claimlineitem.AllowedAmt
            declineCoinsAmt += claimlineitem.CoinsAmt
            declineDeduct += claimlineitem.DeductibleAmt
        Next
        cell = New PdfPCell(New Phrase("Total", fontH2))
        cell.Border = Rectangle.BOX
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(" ", fontH2))
        cell.Border = Rectangle.BOX
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(" ", fontH2))
        cell.Border = Rectangle.BOX
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(declineamt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.BOX
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        innertable.AddCell(cell)

        cell = New PdfPCell(New Phrase(Format(declineallowedamt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.BOX
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(declineDeduct, "###,##0.00"), fontH2))
        cell.Border = Rectangle.BOX
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(declineCoinsAmt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.BOX
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(" ", fontH2))
        cell.Border = Rectangle.BOX
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decTotalGrpAmt, "###,##0.00"), fontH2))
        cell.Border = Rectangle.BOX
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        innertable.AddCell(cell)
        cell = New PdfPCell(New Phrase(Format(decLineBalance, "###,##0.00"), fontH2))
        cell.HorizontalAlignment = Element.ALIGN_RIGHT
        cell.Border = Rectangle.BOX
        innertable.AddCell(cell)

        Dim cell1 As PdfPCell
        cell1 = New PdfPCell(innertable)
        cell1.Padding = 0
        claimsTable.AddCell(cell1)
        doc.Add(claimsTable)

    End Sub

    ''' <summary>
    ''' Builds a list such as "CO 45, PR 1" from the line's adjustments. Each adjustment's amount is
    ''' added to pdecgrpamt, so for CO 45 100 and PR 1 20 it grows by 120. The text is appended to
    ''' what the caller passes in; with no adjustments both are left as passed.
    ''' </summary>
    Public Sub getFirstGrpCode(ByVal pstrClaimSno As Integer, ByVal pstrcheckNo As String, ByVal pintLineItemSno As Integer, ByRef pstrgrpcode As String, ByRef pdecgrpamt As Decimal, ByRef LineGrpList As List(Of Adjustments))

        ' Uses the same three-key filter as the report, so the result for a line equals the rows
        ' shown in its GRP columns.
        Dim lineAdjustments As List(Of Adjustments) = GetClaimsGetLineItemsWhereClaimSnoCheckNoLineItemSno(ediLineItemAdjustments, pstrClaimSno, pstrcheckNo, pintLineItemSno)
        System.Console.WriteLine()
        LineGrpList = lineAdjustments
        If lineAdjustments.Count > 0 Then
            For Each LineAdjustment As Adjustments In lineAdjustments
                pstrgrpcode &= LineAdjustment.GroupCode & " " & LineAdjustment.GroupReasonCode & ", "
                pdecgrpamt += LineAdjustment.Amount
                ' These shared lists grow on every call and are never cleared here, so a caller
                ' that wants only one line's adjustments must call ResetGroupList first.
                GroupCode.Add(LineAdjustment.GroupCode)
                GroupReasonCode.Add(LineAdjustment.GroupReasonCode)
                GroupAmount.Add(CStr(LineAdjustment.Amount))
            Next
            ' A marker is appended so that the final ", " can be removed with one Replace.
            pstrgrpcode &= "!@#"
            pstrgrpcode = pstrgrpcode.Replace(", !@#", "")
        End If
        ' The built text is also kept in strgrpCode for GetstrGrpCode.
        strgrpCode = pstrgrpcode
    End Sub


    ''' <summary>
    ''' The getters return the live lists, so the caller sees later appends and any ResetGroupList.
    ''' </summary>
    Public Function GetGroupCodes() As List(Of String)
        Return GroupCode
    End Function
    Public Function GetGroupReasonCodes() As List(Of String)
        Return GroupReasonCode
    End Function
    Public Function GetGroupAmount() As List(Of String)
        Return GroupAmount
    End Function
    Public Sub ResetGroupList()
        GroupCode.Clear()
        GroupReasonCode.Clear()
        GroupAmount.Clear()
    End Sub

    ''' <summary>
    ''' Adds one table row for each adjustment after the first on a line, and adds each of those
    ''' amounts to pdecgrpamt.
    ''' </summary>
    Public Sub WriteLineItemGrpCodes(ByVal innertable As PdfPTable, ByVal pstrClaimSno As Integer, ByVal pstrcheckNo As String, ByVal pintLineItemSno As Integer, ByRef pdecgrpamt As Decimal)
        Dim cell As PdfPCell
        Dim strgrpcd As String
        Dim decGrpAmt As Decimal
        Dim intCnt As Integer
        Dim lineAdjustments As List(Of Adjustments) = GetClaimsGetLineItemsWhereClaimSnoCheckNoLineItemSno(ediLineItemAdjustments, pstrClaimSno, pstrcheckNo, pintLineItemSno)
        ' Runs only when a line has more than one adjustment. The first adjustment is shown on the
        ' line's own row. Each later one adds a full ten-cell row: seven blanks, the code such as
        ' "CO 45", its amount, and a blank paid cell.
        If lineAdjustments.Count > 1 Then
            For Each LineAdjustment As Adjustments In lineAdjustments
                If intCnt > 0 Then
                    innertable.AddCell(New Phrase("", fontcell))
                    innertable.AddCell(New Phrase("", fontcell))
                    innertable.AddCell(New Phrase("", fontcell))
                    innertable.AddCell(New Phrase("", fontcell))
                    innertable.AddCell(New Phrase("", fontcell))
                    innertable.AddCell(New Phrase("", fontcell))
                    innertable.AddCell(New Phrase("", fontcell))
                    strgrpcd = LineAdjustment.GroupCode & " " & LineAdjustment.GroupReasonCode
                    decGrpAmt = LineAdjustment.Amount
                    ' Only the second and later amounts are added here. The caller has already
                    ' added the first one while filling the line's own row.
                    pdecgrpamt += LineAdjustment.Amount
                    cell = New PdfPCell(New Phrase(strgrpcd, fontcell))
                    cell.HorizontalAlignment = Element.ALIGN_CENTER
                    cell.Border = Rectangle.NO_BORDER
                    innertable.AddCell(cell)
                    cell = New PdfPCell(New Phrase(Format(decGrpAmt, "###,##0.00"), fontcell))
                    cell.HorizontalAlignment = Element.ALIGN_RIGHT
                    cell.Border = Rectangle.NO_BORDER
                    innertable.AddCell(cell)
                    innertable.AddCell(New Phrase("", fontcell))
                End If
                intCnt += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Formats a CCYYMMDD value as MM/DD/CCYY. A blank value returns "", and so does Nothing,
    ''' because Trim returns "" for it.
    ''' </summary>
    Private Function GetDateValue(ByVal pstrvalue As String) As String
        If Trim(pstrvalue) = "" Then Return ""
        Return Mid(pstrvalue, 5, 2) & "/" & Mid(pstrvalue, 7, 2) & "/" & Mid(pstrvalue, 1, 4)
    End Function

    ''' <summary>
    ''' Filters by check serial. UpdateTotals and WriteToDatabase use this one, while the PDF
    ''' writers use the check-number filter below.
    ''' </summary>
    Public Function GetClaimsWhereChecksNo(ByRef Claims As List(Of Claims), ByVal Checksno As Integer) As List(Of Claims)
        Dim resultList As New List(Of Claims)
        For Each cclaim As Claims In Claims
            If cclaim.CheckSno = Checksno Then
                resultList.Add(cclaim)
            End If
        Next
        Return resultList
    End Function

    ''' <summary>
    ''' Filters by check number text. Every claim with that text is returned, whatever its check
    ''' serial.
    ''' </summary>
    Public Function GetClaimsWhereCheckNo(ByRef Claims As List(Of Claims), ByVal CheckNo As String) As List(Of Claims)
        Dim resultList As New List(Of Claims)
        For Each cclaim As Claims In Claims
            If cclaim.CheckNo = CheckNo Then
                resultList.Add(cclaim)
            End If
        Next
        Return resultList
    End Function

    ''' <summary>
    ''' Returns every line item with this check number, across all of the check's claims.
    ''' </summary>
    Public Function GetLineItemsWhereCheckNo(ByRef LineItems As List(Of LineItems), ByVal Checkno As String) As List(Of LineItems)
        Dim resultList As New List(Of LineItems)
        For Each clineItem As LineItems In LineItems
            If clineItem.CheckNo = Checkno Then
                resultList.Add(clineItem)
            End If
        Next
        Return resultList
    End Function

    ''' <summary>
    ''' Filters by check number and claim serial; WriteClaimsDetails uses it for one claim's lines.
    ''' </summary>
    Public Function GetLineItemsWhereCheckNoClaimsNo(ByRef LineItems As List(Of LineItems), ByVal Checkno As String, ByVal ClaimSNo As String) As List(Of LineItems)
        Dim resultList As New List(Of LineItems)
        For Each clineItem As LineItems In LineItems
            If clineItem.CheckNo = Checkno And clineItem.ClaimSno = ClaimSNo Then
                resultList.Add(clineItem)
            End If
        Next
        Return resultList
    End Function

    ''' <summary>
    ''' Filters by check serial and claim serial; UpdateTotals and WriteToDatabase use it.
    ''' </summary>
    Public Function GetLineItemsWhereCheckSnoClaimsNo(ByRef LineItems As List(Of LineItems), ByVal CheckSno As String, ByVal ClaimSNo As String) As List(Of LineItems)
        Dim resultList As New List(Of LineItems)
        For Each clineItem As LineItems In LineItems
            If clineItem.CheckSno = CheckSno And clineItem.ClaimSno = ClaimSNo Then
                resultList.Add(clineItem)
            End If
        Next
        Return resultList
    End Function

    ''' <summary>
    ''' Returns all adjustment rows of one line, in the order they were parsed. The first row is the
    ''' one shown on the line's own row in the report.
    ''' </summary>
    Public Function GetClaimsGetLineItemsWhereClaimSnoCheckNoLineItemSno(ByRef Adjustments As List(Of Adjustments), ByVal ClaimSno As String, ByVal CheckNo As String, ByVal LineItemSno As String) As List(Of Adjustments)
        Dim resultList As New List(Of Adjustments)
        For Each lAdjustment As Adjustments In Adjustments
            If lAdjustment.ClaimSno = ClaimSno And lAdjustment.CheckNo = CheckNo And lAdjustment.LineItemSno = LineItemSno Then
                resultList.Add(lAdjustment)
            End If
        Next
        Return resultList
    End Function
    ''' <summary>
    ''' Public entry point. Each call parses again, from the start, the file given to the
    ''' constructor.
    ''' </summary>
    Public Sub Parse()
        StartParsing()
    End Sub
    ''' <summary>
    ''' Returns the live file-wide code dictionary, the one the PDF's reason code page lists.
    ''' </summary>
    Public Function GetLineItemGroupCodes() As Dictionary(Of String, String)
        Return mcheckAdjustCodes
    End Function

    ''' <summary>
    ''' Returns the list itself, not a copy. A later Parse builds new lists, so this reference keeps
    ''' the current file's records.
    ''' </summary>
    Public Function GetEDIChecks() As List(Of Checks)
        Return ediChecks
    End Function

    Public Function GetEDIClaims() As List(Of Claims)
        Return ediClaims
    End Function

    Public Function GetEDILineItems() As List(Of LineItems)
        Return ediLineItems
    End Function

End Class
