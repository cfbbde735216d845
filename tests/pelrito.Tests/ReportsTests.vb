' Line walking, the title block, form templates, the hazard report and the chart.
Imports System.Windows.Forms

Public Class ReportsTests
    Inherits JobTest

    ''' <summary>
    ''' Builds an RD8K reading on the line y = 100 at the given x, with _FOID LW-7- plus the suffix
    ''' and strip map S1.
    ''' </summary>
    Private Shared Function Depth(sFOID As String, dX As Double, sDepth As String) As String
        Return Rec("_CLASS", "RD8K", "_FOID", "LW-7-" & sFOID, "_GEOM", "POINT (" & dX & " 100 0)", "Depth", sDepth, "StripMapNo", "S1")
    End Function

    <Fact>
    Public Sub LineWalks_AppendixAndSummaries()
        File.Copy(Repo & "/src/Daldarix/Forms/Templates/MasterTemplate.docx", Data & "\Forms\Templates\MasterTemplate.docx")
        Setting("K-DOCX.TXT", "RD8K-DOCNAME=Feature+_FOID", "MarkerPostCP-DOCNAME=Feature+_FOID")
        ' Depths 0.95 and 0.9 are not under 0.9 and are left out; 0.89 and 0.6 are warnings, 0.59
        ' an alert; points show only the part after LW-7-.
        Dim sOut As String = Convert(Job(Rec("NAME", "Line 7", "PROJECT", "LineWalks"),
            Depth("0011", 1, "0.95"), Depth("0012", 2, "0.9"), Depth("0013", 3, "0.89"), Depth("0014", 4, "0.6"), Depth("0015", 5, "0.59"),
            Rec("_CLASS", "MarkerPostCP", "_FOID", "LW-7-0020", "_GEOM", "POINT (6 100 0)", "Present", "No", "StripMapNo", "S2")))

        ' Besides Complete.docx the line-walk project adds three summary documents, and no
        ' separate form file remains.
        Assert.Equal({"Complete.docx", "DepthOfCoverExceptionReport.docx", "MarkerPostSummary.docx", "MissingMarkerPostSummary.docx"}, Names(sOut, "*.docx"))
        Assert.Matches("Post 0020[\s\S]*\nAppendix - RD8K\n0011 at", DocText(sOut & "/Complete.docx"))
        ' warnings under 0.9 m, alerts under 0.6 m
        Assert.Equal({"X|Y|Level|Depth|Point|Strip map", "3.0|100.0|Warning|0.89|0013|S1", "4.0|100.0|Warning|0.6|0014|S1", "5.0|100.0|Alert|0.59|0015|S1"},
                     Rows(sOut & "/DepthOfCoverExceptionReport.docx", 0))
        ' The one MarkerPostCP record with Present No counts as one missing post.
        Assert.Contains("Post Missing|1|0|0|0", Rows(sOut & "/MarkerPostSummary.docx", 0))
        ' The missing post's row gives X and Y to one decimal, its class, its _FOID's suffix and
        ' its strip map.
        Assert.Equal("6.0|100.0|MarkerPostCP|0020|S2", Rows(sOut & "/MissingMarkerPostSummary.docx", 0)(1))
    End Sub

    <Fact>
    Public Sub TitleBlock_FilledFromTheJob()
        ' DrawMap writes Print.JPG in the temp folder first; the title block is expected to carry
        ' a single image.
        DrawMap("", 0, GetTempFolder() & "\Print.JPG")
        Dim sJFL As String = Job(Rec("NAME", "Job"),
            Rec("_CLASS", "RD8K", "_GEOM", "POINT (412345.2 212345.8 0)", "_EDITTED", "2026-12-02 11:00:00"),
            Rec("_CLASS", "RD8K", "_GEOM", "POINT (1 2 0)", "_EDITTED", "2026-12-01 10:15:00"))

        Assert.True(Converter.ProduceTitleBlock(Work & "/title.docx", sJFL))
        ' Job comes from the file name job.jfl, not NAME; the edit rows are the earliest and
        ' latest _EDITTED whatever the order; the start point is the first record's; Printed is
        ' cut to 18 characters, the label plus yyyy-MM-dd.
        Assert.Equal({"Job|job", "Printed|" & Now.ToString("yyyy-MM-dd"), "First edit|2026-12-01 10:15:00", "Last edit|2026-12-02 11:00:00", "Start point X|412345.200", "Start point Y|212345.800"},
                     Rows(Work & "/title.docx", 0).Select(Function(s) If(s.StartsWith("Printed"), s.Substring(0, 18), s)))
        Using myDoc = Open(Work & "/title.docx")
            Assert.Single(myDoc.MainDocumentPart.ImageParts)
        End Using

        ' Without Resources\Print.docx the title block fails and no file is left behind.
        File.Delete(Data & "\Resources\Print.docx")
        Assert.False(Converter.ProduceTitleBlock(Work & "/title2.docx", sJFL))
        Assert.False(File.Exists(Work & "/title2.docx"))
    End Sub

    ' answers the dialog that GenerateDOCX is about to show by clicking its button
    Private Shared Sub Answer(sButton As String)
        ' A Windows Forms timer ticks on the UI thread, so it keeps firing while the modal dialog
        ' pumps messages; it must be started before GenerateDOCX blocks.
        Dim myTimer As New Timer With {.Interval = 300}
        AddHandler myTimer.Tick, Sub()
                                     ' ToList takes the matches before any click, since a click
                                     ' may close a form and change OpenForms; & is stripped
                                     ' because it marks the access key in button text.
                                     For Each myButton In Application.OpenForms.Cast(Of Form).SelectMany(Function(f) f.Controls.OfType(Of Button)).Where(Function(b) b.Text.Replace("&", "") = sButton).ToList
                                         myTimer.Stop()
                                         myButton.PerformClick()
                                     Next
                                 End Sub
        myTimer.Start()
    End Sub

    <Fact>
    Public Sub FormTemplate_AskedYesOrNo()
        File.WriteAllLines(Work & "/Pole.form", {Rec("FieldName", "Height", "FieldDesc", "Pole height", "FieldType", "Text"), Rec("FieldName", "Photo1", "FieldType", "Photo")})

        Answer("No")
        Assert.False(Converter.GenerateDOCX(Work & "/Pole.form", Work & "/Pole.docx"))
        Assert.False(File.Exists(Work & "/Pole.docx"))

        Answer("Yes")
        Assert.True(Converter.GenerateDOCX(Work & "/Pole.form", Work & "/Pole.docx"))
        Assert.StartsWith("Pole" & vbLf, DocText(Work & "/Pole.docx"))
        ' FieldDesc labels a row when given, else FieldName; the Text field becomes {name}, the
        ' Photo field an IMAGE tag, and a Location map row is added.
        Assert.Equal({"Pole height|{Height}", "Photo1|{IMAGE:Photo1:5:}", "Location|{IMAGE:LocationMapJPG#3:5:}"}, Rows(Work & "/Pole.docx", 0))
    End Sub
End Class
