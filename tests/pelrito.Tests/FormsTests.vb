' Forms from the records of a job file.
Public Class FormsTests
    Inherits JobTest

    ''' <summary>
    ''' Forms_ProjectTemplateComesFirst shows that project Demo replaces the whole form; the
    ''' expectations in the other tests here are for project Other.
    ''' </summary>
    Private ReadOnly Title As String = Rec("NAME", "Job", "PROJECT", "Other")
    ''' <summary>
    ''' Surface keeps only the code before the bar, Tick prints as a check mark, and the filled
    ''' Notes keeps the notes table in LW-1's form.
    ''' </summary>
    Private ReadOnly RD8K1 As String = Rec("_CLASS", "RD8K", "_FOID", "LW-1", "_GEOM", "POINT (412345.2 212345.8 1.5)", "Depth", "0.85", "Surface", "GR|Grass", "Checked", "Tick", "Notes", "Wet")
    Private ReadOnly RD8K2 As String = Rec("_CLASS", "RD8K", "_FOID", "LW-2", "_GEOM", "POINT (412355 212345 0)", "Depth", "0.55")

    <Fact>
    Public Sub Forms_FillEachRecordsTemplate()
        ' The NOFORM record must yield no document: only the two RD8K forms appear, each named
        ' from its _FOID.
        Dim sOut As String = Convert(Job(Title, RD8K1, RD8K2, Rec("_CLASS", "NOFORM", "_FOID", "NF-1")))

        Assert.Equal({"LW-1.docx", "LW-2.docx"}, Names(sOut))
        Dim sText As String = DocText(sOut & "/LW-1.docx")
        Assert.Contains("LW-1 at 412345.200 212345.800 1.500", sText)
        ' Postcode is blank because no postcode CSV has been written; Postcodes_Nearest writes one
        ' and expects the cell filled.
        Assert.Equal({"Depth|0.85", "Surface|GR", "Checked|√", "Postcode|"}, Rows(sOut & "/LW-1.docx", 0))
        ' <DeleteTableIfBlank> goes with its table only when the field left it alone in the cell
        Assert.Equal({"Notes|Wet"}, Rows(sOut & "/LW-1.docx", 1))
        Assert.DoesNotContain("Notes", DocText(sOut & "/LW-2.docx"))
    End Sub

    <Fact>
    Public Sub Forms_ProjectTemplateComesFirst()
        Dim sOut As String = Convert(Job(Rec("NAME", "Job", "PROJECT", "Demo"), RD8K1))

        Assert.Equal("Project form LW-1", DocText(sOut & "/LW-1.docx"))
    End Sub

    <Fact>
    Public Sub Names_SettingsAndFolders()
        Setting("K-CONFIG.TXT", "DOCXFILENAMEFIELD=Ref")
        ' Area fills {Area} in the folder path, and the name joins class, _FOID and the _EDITTED
        ' day with underscores.
        Setting("K-DOCX.TXT", "RD8K-FOLDER=" & Work & "/by\{Area}", "RD8K-DOCNAME=Feature+_FOID+Date")
        Dim sOut As String = Convert(Job(Title,
            Rec("_CLASS", "RD8K", "_FOID", "LW-1", "Area", "North", "_EDITTED", "2026-12-01 10:15:00"),
            Rec("_CLASS", "PHOTO", "_FOID", "P-1", "Ref", "Pole 9"),
            Rec("_CLASS", "PHOTO", "_FOID", "P-2", "Ref", "../escaped"),
            Rec("_CLASS", "RD8K", "_FOID", "LW-2", "Area", "../Depot")))

        Assert.Equal({"RD8K_LW-1_01-Dec-2026.docx"}, Names(Work & "/by/North"))
        ' and so is a folder that a field value would take out of the configured one
        Assert.False(Directory.Exists(Work & "/Depot"))
        ' a name that would leave the export folder is refused
        Assert.Equal({"Pole 9.docx"}, Names(sOut))
        ' P-2's Ref of ../escaped would put its form in Work itself, so nothing there may start
        ' with escaped.
        Assert.Empty(Names(Work, "escaped*"))
    End Sub

    <Fact>
    Public Sub Email_RequestWrittenToCache()
        Convert(Job(Title, Rec("_CLASS", "RD8K", "_FOID", "LW-1", "emailto", "crew@example.org")))

        ' emailto leaves exactly one .email file in the Cache folder, holding the address first
        ' and naming the form's file.
        Dim sEmail As String = Directory.GetFiles(Data & "\Cache", "*.email").Single
        Assert.StartsWith("crew@example.org", File.ReadAllText(sEmail))
        Assert.Contains("LW-1.docx", File.ReadAllText(sEmail))
    End Sub

    <Fact>
    Public Sub Photos_InFormAndExportFolder()
        File.Copy(Data & "\Desktop\ImageLibrary\lib.JPG", Work & "/beside.JPG")
        ' P-1 names a photo in the image library; P-2 names the copy beside the job, once by bare
        ' file name and once by full path.
        Dim sJFL As String = Job(Title, Rec("_CLASS", "PHOTO", "_FOID", "P-1", "Photo1", "lib.JPG"), Rec("_CLASS", "PHOTO", "_FOID", "P-2", "Photo1", "beside.JPG", "Photo2", Work & "/beside.JPG"))
        Dim sOut As String = Convert(sJFL)

        For Each sForm In {"P-1", "P-2"}
            Using myDoc = Open(sOut & "/" & sForm & ".docx")
                Dim myExtent = myDoc.MainDocumentPart.Document.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent).Single
                ' Extents are in EMUs, 12700 to the point, so each form's one drawing must be 200
                ' points high and 400 wide.
                Assert.Equal({200 * 12700L, 400 * 12700L}, {myExtent.Cy.Value, myExtent.Cx.Value})
            End Using
        Next
        Assert.Equal({"beside.JPG", "lib.JPG"}, Names(sOut, "*.JPG"))

        ' With EXPORTPHOTO=LIBRARY the rerun must leave no JPG in the export folder, not even the
        ' copies from the first run.
        Setting("K-CONFIG.TXT", "EXPORTPHOTO=LIBRARY")
        Convert(sJFL)
        Assert.Empty(Names(sOut, "*.JPG"))
    End Sub

    <Fact>
    Public Sub Maps_DrawnByTheCaller()
        DrawMap("", 0, GetTempFolder() & "\Print.JPG")
        ' The direct DrawMap call writes Print.JPG in the temp folder; clearing Maps afterwards
        ' keeps only the conversion's own requests.
        Maps.Clear()
        Dim sOut As String = Convert(Job(Title, Rec("_CLASS", "MAPS", "_FOID", "M-1", "_GEOM", "POINT (1 2)")))

        ' Each request is geometry, scale and full path joined by bars: M-1's own map at scale 5,
        ' then MAINTAIN at scale 2 beside Print.JPG.
        Assert.Equal({"POINT (1 2)|5|" & Path.GetFullPath(sOut & "\M-1-5-Map.JPG"), "MAINTAIN|2|" & Path.GetFullPath(GetTempFolder() & "\Print-2-Map.JPG")}, Maps)
        Using myDoc = Open(sOut & "/M-1.docx")
            Assert.Equal(3, myDoc.MainDocumentPart.ImageParts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Profile_ChartInForm()
        ' RD8K1 and RD8K2 supply depths at two distinct chainages, which ChartTests shows the
        ' chart needs.
        Dim sOut As String = Convert(Job(Title, RD8K1, RD8K2, Rec("_CLASS", "PROFILE", "_FOID", "PR-1")))

        Using myDoc = Open(sOut & "/PR-1.docx")
            Assert.Equal("image/png", myDoc.MainDocumentPart.ImageParts.Single.ContentType)
        End Using
    End Sub

    <Fact>
    Public Sub Postcodes_Nearest()
        Directory.CreateDirectory(Data & "\Desktop\Data\PostCodes")
        ' RD8K1 lies about 7.5 m from AB10 1AD's third and fourth fields and about 489 m from AB10
        ' 1AB's, so the nearer AB10 1AD is expected.
        File.WriteAllLines(Data & "\Desktop\Data\PostCodes\ab.csv", {"""AB10 1AB"",10,412000,212000,x", """AB10 1AD"",10,412350,212340,x"})
        Dim sOut As String = Convert(Job(Title, RD8K1))

        Assert.Contains("Postcode|AB10 1AD", Rows(sOut & "/LW-1.docx", 0))
    End Sub

    <Fact>
    Public Sub SingleDoc_FoldsEveryRecord()
        Setting("K-CONFIG.TXT", "USESINGLEDOC=SINGLE")
        Dim sOut As String = Convert(Job(Title, RD8K1, RD8K2, Rec("_CLASS", "PIPE", "_FOID", "LW-9")))

        Assert.Equal({"job.docx"}, Names(sOut, "*.docx"))
        ' The text is each record's value in job order: both depths, then the PIPE's _FOID.
        Assert.Equal("0.85 0.55 LW-9", DocText(sOut & "/job.docx"))
    End Sub

    <Fact>
    Public Sub Master_JoinsTheForms()
        ' JobTest deletes the master template from every fresh data folder; copying it back makes
        ' the forms join into Complete.docx.
        File.Copy(Repo & "/src/Daldarix/Forms/Templates/MasterTemplate.docx", Data & "\Forms\Templates\MasterTemplate.docx")
        Dim sOut As String = Convert(Job(Title, RD8K1, RD8K2))

        Assert.Equal({"Complete.docx"}, Names(sOut, "*.docx"))
        ' After the Survey Forms heading, LW-2's form must come before LW-1's, the reverse of
        ' their order in the job file.
        Assert.Matches("^Survey Forms\nLW-2 at[\s\S]*\nLW-1 at", DocText(sOut & "/Complete.docx"))
    End Sub
End Class
