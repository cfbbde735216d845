' The hazard report and its PDF.
Imports System.Diagnostics

Public Class HazardTests
    Inherits JobTest

    ''' <summary>
    ''' The header expects patrol order 4471 from the PO= part of JobDefaults, and Job Kilbeg with
    ''' functional location FL-0042-KIL, the pair in the CSV that Report writes.
    ''' </summary>
    Private ReadOnly Title As String = Rec("NAME", "MV Hazard Kilbeg", "USER", "A Walker", "JobDefaults", "a+b+c+PO=4471")
    ''' <summary>
    ''' Child records point to their hazard through HazardID; Replace Pole records split by
    ''' ScantrepoPole into two tables, and only high exposure poles with Access No get rows.
    ''' </summary>
    Private ReadOnly Hazards As String() = {Title,
        Rec("_CLASS", "BRIRERA Hazard", "_FOID", "H-1", "HazardCode", "BXA|Broken cross arm", "UrgencyCode", "U1|Urgent"),
        Rec("_CLASS", "Broken Cross Arm", "_FOID", "C-1", "HazardID", "H-1", "_GEOM", "POINT (300100.4 200200.6)", "HazardNum", "1", "Photo1", "Kilbeg-1-Arm-Photo1.JPG", "Photo2", "NA"),
        Rec("_CLASS", "BRIRERA Hazard", "_FOID", "H-2", "HazardCode", "RP|Replace pole", "UrgencyCode", "U2|Soon"),
        Rec("_CLASS", "Replace Pole", "_FOID", "C-2", "HazardID", "H-2", "_GEOM", "POINT (2 2)", "HazardNum", "2", "ScantrepoPole", "Yes"),
        Rec("_CLASS", "Replace Pole", "_FOID", "C-3", "HazardID", "H-2", "_GEOM", "POINT (3 3)", "HazardNum", "3", "ScantrepoPole", "No"),
        Rec("_CLASS", "BRIRERA High Exposure Pole", "_FOID", "C-4", "_GEOM", "POINT (4 4)", "PoleNumber", "P40", "Access", "No", "NoAccessReason", "Bull in field"),
        Rec("_CLASS", "BRIRERA High Exposure Pole", "_FOID", "C-5", "_GEOM", "POINT (5 5)", "PoleNumber", "P41", "Access", "No"),
        Rec("_CLASS", "BRIRERA High Exposure Pole", "_FOID", "C-6", "_GEOM", "POINT (6 6)", "PoleNumber", "P42", "Access", "Yes")}

    ''' <summary>
    ''' The same resource is copied under the given name, so the name alone selects the Inventory
    ''' variant; the conversion also leaves report.PDF beside report.docx.
    ''' </summary>
    Private Function Report(sTemplate As String, ParamArray sLines() As String) As String
        File.Copy(Data & "\Resources\HazardReport.docx", Work & "/" & sTemplate)
        Directory.CreateDirectory(Data & "\WebData\BRIRERA")
        File.WriteAllLines(Data & "\WebData\BRIRERA\OCR valtavia template.csv", {"MV Hazard,x,FL-0042-KIL,Kilbeg"})
        Assert.True(Converter.ConvertJFLtoBRIRERACombined(Job(sLines), Work & "/" & sTemplate, Work & "/report.docx"))
        Return Work & "/report.docx"
    End Function

    Private Shared Function Header(sDOCX As String) As String
        Using myDoc = Open(sDOCX)
            ' Header paragraphs join with no separator, hence the run-together text expected in
            ' Hazards_TablesHeaderAndPdf.
            Return myDoc.MainDocumentPart.HeaderParts.Single.Header.InnerText
        End Using
    End Function

    Private Shared Function PdfText(sPDF As String) As String
        ' The - argument sends pdftotext's text to standard output, which can only be redirected
        ' with UseShellExecute off.
        Using pdftotext As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & sPDF & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return pdftotext.StandardOutput.ReadToEnd
        End Using
    End Function

    <Fact>
    Public Sub Hazards_TablesHeaderAndPdf()
        ' Editing the resource before Report copies it puts both paragraphs in the template; each
        ' PrependChild goes first, so Crew hazards ends up ahead of Photos are linked.
        Using myTemplate = WordprocessingDocument.Open(Data & "\Resources\HazardReport.docx", True)
            myTemplate.MainDocumentPart.Document.Body.PrependChild(New Paragraph(New Run(New Text("Photos are linked"))))
            myTemplate.MainDocumentPart.Document.Body.PrependChild(New Paragraph(New Run(New Text("Crew hazards"))))
        End Using
        Dim sDOCX As String = Report("HazardReport.docx", Hazards)

        ' the text ahead of the tables stays; empty paragraphs go
        Assert.StartsWith("Crew hazards" & vbLf & "Photos are linked" & vbLf, DocText(sDOCX))

        Using myDoc = Open(sDOCX)
            Dim myBody As Body = myDoc.MainDocumentPart.Document.Body
            ' EO and timber hold no hazard: crew and Scantrepo stay, two sections
            Assert.Equal(1, myBody.Elements(Of Paragraph).Count(Function(p) p.Descendants(Of SectionProperties).Any))
            ' Only Photo1 becomes a link; Photo2 holds NA, and a second relationship would fail
            ' Single.
            Assert.Equal("http://photoserver.example/images/Kilbeg-1-Arm-Photo1.JPG", myDoc.MainDocumentPart.HyperlinkRelationships.Single.Uri.ToString)
            Dim myMerge = myBody.Elements(Of Table).ElementAt(2).Descendants(Of VerticalMerge).ToList
            ' Two marks fit one merged run of two rows, since ApplyVerticalMerge marks every row
            ' from start to end.
            Assert.Equal(2, myMerge.Count)
        End Using
        ' Coordinates are rounded to whole numbers: 300100.4 gives 300100 and 200200.6 gives
        ' 200201.
        Assert.Equal("1|BXA|U1|300100|200201||||1-Arm-1|||", Rows(sDOCX, 0)(1))
        ' Fields 0 and 9 are HazardNum and the ScantrepoPole answer: C-3, answering No, lands in
        ' table 1, and C-2, answering Yes, in table 3.
        Assert.Equal({"3", "No"}, Rows(sDOCX, 1).Skip(1).Single.Split("|"c).Where(Function(s, i) i = 0 Or i = 9))
        ' C-6 has Access Yes and gets no row; C-5 has no NoAccessReason, so its last cell is
        ' empty.
        Assert.Equal({"12|4|4|||P40|No|Bull in field", "|5|5|||P41|No|"}, Rows(sDOCX, 2).Skip(1))
        Assert.Equal({"2", "Yes"}, Rows(sDOCX, 3).Skip(1).Single.Split("|"c).Where(Function(s, i) i = 0 Or i = 9))
        Assert.Equal("JobKilbegFunctional locationFL-0042-KILPatrol order4471PatrollerA WalkerDate" & Now.ToString("yyyy-MM-dd") & "Version1.06Report holdsCrew, Scantrepo", Header(sDOCX))
        Dim sPdf As String = PdfText(Work & "/report.PDF")
        ' The PDF joins cells with a spaced bar, so empty cells show as bare bars in the row
        ' checked below.
        Assert.Contains("Kilbeg | Functional location | FL-0042-KIL", sPdf)
        Assert.Contains("Crew hazards" & vbLf & "Photos are linked", sPdf)
        Assert.Contains("12 | 4 | 4 | | | P40 | No | Bull in field", sPdf)
    End Sub

    <Fact>
    Public Sub Hazards_NoneIdentified()
        Dim sDOCX As String = Report("HazardReport.docx", Title)

        ' With only the title record, the body shrinks to the single No Hazards identified
        ' paragraph.
        Assert.Equal("No Hazards identified", DocText(sDOCX))
        Assert.Contains("No Hazards identified", PdfText(Work & "/report.PDF"))
    End Sub

    <Fact>
    Public Sub Hazards_InventoryLeavesOutScantrepo()
        ' Only the template's file name differs from Hazards_TablesHeaderAndPdf, yet the Replace
        ' Pole records and the Scantrepo mention in the header must go.
        Dim sDOCX As String = Report("HazardReportInventory.docx", Hazards)

        Assert.DoesNotContain("Replace Pole", DocText(sDOCX))
        Assert.EndsWith("Report holdsCrew", Header(sDOCX))
    End Sub
End Class
