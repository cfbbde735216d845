Imports System.IO
Imports Spire.Doc
Imports Spire.Doc.Documents
Imports Spire.Doc.Fields

''' <summary>
''' Turns JFL job files, read as one JSON record per line, into Word documents with Spire.Doc. Each
''' record fills a template chosen by its class. Tokens such as {NAME} or {IMAGE:...} are replaced
''' from the record. The per-record documents can then be merged into Complete.docx, summarised into
''' CSV-driven tables, or built into a sectioned hazard report with a PDF copy. Several fields carry
''' state from one record, or one call, to the next, so an instance should process one job at a
''' time.
''' </summary>
Public Class clsJFLtoIceDOCX

    ''' <summary>
    ''' Raised while resolving LocationMapJPG and PrintFixedJPG image tokens. The file's existence
    ''' is checked right after the event returns, so the picture is placed only if a handler has
    ''' written a JPG at sJPG by then. sGEOM is the record's _GEOM, or MAINTAIN for fixed prints.
    ''' </summary>
    Public Event eRequestMap(sGEOM As String, iScale As Integer, sJPG As String)


    ''' <summary>
    ''' Shared by every record of a run. ReadJPGOptions is called with each record's export folder
    ''' before conversion, and ExpandPathToJPG is used when scanning a record for photo values.
    ''' </summary>
    Dim _myExportHelper As New pelrito.ExportHelper
    ''' <summary>
    ''' Stays Nothing unless the postcode folder exists when ConvertJFLtoDOCX starts. In that case
    ''' LookUpPostcode yields "" and {POSTCODE} tokens become empty.
    ''' </summary>
    Dim _myPostCoder As clsPostCodeFinder

    Dim _sSource As String = ""

    ''' <summary>
    ''' Set from a title line whose PROJECT is LineWalks, or from the DXFLINEWALKING setting, and
    ''' never cleared. While it is set, {FOID} tokens keep only the third '-'-separated part and the
    ''' final merge groups documents by class.
    ''' </summary>
    Dim _gLineWalking As Boolean = False

    ''' <summary>
    ''' Project name from the latest title line. FindDOCXTemplate looks in a subfolder of this name
    ''' before the shared Templates folder.
    ''' </summary>
    Dim _sProject As String = ""
    ''' <summary>
    ''' Export folder of the record being converted, set just before its template is filled.
    ''' LocationMapJPG images are written here and must resolve inside it.
    ''' </summary>
    Dim _sExportFolder As String = ""

    ''' <summary>
    ''' Job file of the current run. Image files not found in the library are looked for beside it,
    ''' and profile graphs are generated from it.
    ''' </summary>
    Dim _SourceJFL As String = ""

    ''' <summary>
    ''' Parses the WKT with WKTtoPT only when it is a POINT and returns the requested coordinate
    ''' with three decimals, so a Y of 5.4321 prints as 5.432. A non-point geometry, or a field
    ''' other than X, Y or Z, gives "".
    ''' </summary>
    Private Shared Function GetFromGeometry(sFieldName As String, sGEOM As String)
        Dim myPT As New pelritoMaths.dPT3d
        If sGEOM.StartsWith("POINT") Then
            myPT = pelritoMaths.WKTtoPT(sGEOM)
            If sFieldName = "X" Then Return myPT.X.ToString("0.000")
            If sFieldName = "Y" Then Return myPT.Y.ToString("0.000")
            If sFieldName = "Z" Then Return myPT.Z.ToString("0.000")
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Both paths are made absolute and the folder gets exactly one trailing separator before the
    ''' prefix test, ignoring case. So C:\Out\a.docx is inside C:\Out, while C:\Out2\a.docx and
    ''' C:\Out\..\a.docx are not.
    ''' </summary>
    Private Shared Function IsInsideFolder(sFolder As String, sPath As String) As Boolean
        Dim sBase As String = Path.GetFullPath(sFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Converts the WKT to a point and asks the postcode finder for that X,Y. With no finder loaded
    ''' it returns "" without parsing.
    ''' </summary>
    Private Function LookUpPostcode(sGEOM As String) As String
        If _myPostCoder Is Nothing Then Return ""
        Dim myPT As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sGEOM)
        Return _myPostCoder.FindPostCode(myPT.X, myPT.Y)
    End Function
    ''' <summary>
    ''' The file is read fully into memory first, so no handle on it stays open after the call. The
    ''' returned Bitmap is a detached copy that the caller must dispose.
    ''' </summary>
    Private Function LoadImageFromFileNoLocking(ByVal sPath As String) As System.Drawing.Image
        Dim bytes As Byte() = File.ReadAllBytes(sPath)
        Using stream As New IO.MemoryStream(bytes)
            Using img As System.Drawing.Image = System.Drawing.Image.FromStream(stream)
                ' the copy no longer needs the stream, which GDI+ reads for the image's whole life
                Return New Bitmap(img)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Rewrites one paragraph in place from the record sJSON. A paragraph holding {IMAGE is treated
    ''' as a single picture token: its whole text is replaced by the picture, or emptied if no image
    ''' file is found. Any other paragraph has each {TOKEN} swapped, left to right, for the record's
    ''' value. Callers use only the changed paragraph, not the returned value.
    ''' </summary>
    Private Function UpDateParagraphText(myPara As Paragraph, sJSON As String) As String
        Dim sText As String = myPara.Text

        Dim sReturn As String

        ' Paragraphs without an opening brace are left exactly as they are.
        If sText.Contains("{") = False Then Return sText


        ''''''''''''''''''''''''''''
        '' handle images first
        ''''''''''''''''''''''''''''
        If sText.Contains("{IMAGE") Then
            ' Default display size in points. It becomes the picture's height, and the width is
            ' derived from the image's aspect ratio further down.
            Dim iImgWidth As Integer = 200
            Dim sImgFile As String
            Dim sImgPath As String
            Dim dPhotoScale As Double = 1

            Dim sjpg As String
            ' Image tokens are split on ':' as IMAGE, source, size, scale. For {IMAGE:Photo1:5:}
            ' the source is Photo1 and the size 5; the trailing colon keeps the closing brace out
            ' of those two fields.
            sjpg = getCSVField(1, sText, ":").Trim
            ' The source normally names a record field whose value is the image file name. The
            ' special sources below replace the path entirely.
            sImgFile = ExtractJSONfield(sjpg, sJSON)

            'this is new so that KMaps can post photos to a new folder in the templates
            If sImgFile.Contains("/") Then
                ' Only the file name is kept, so a value with a subfolder still resolves against
                ' the image library folder.
                sImgFile = Path.GetFileName(sImgFile)   ''gets out subfolder as well
            End If

            'imgpath is now asset library
            sImgPath = GetMyDaldarixDesktopImageLibraryFolder() & "\" & sImgFile

            '' use the doc filename if not in library
            If Not File.Exists(sImgPath) And _SourceJFL <> "" Then sImgPath = Path.GetDirectoryName(_SourceJFL) & "\" & sImgFile


            ' MapJPG always points at Print.JPG in the temp folder, whatever the record's MapJPG
            ' value is.
            If sjpg = "MapJPG" Then
                sImgPath = GetTempFolder() & "\Print.JPG"
            End If

            'produce profile if required

            If sjpg = "ProfileJPG" Then
                ' The profile is drawn from the whole source job at 3000 by 800 into the temp
                ' folder. On failure a message is shown, and whether a file exists at that path
                ' decides below if a picture appears.
                Dim myGraph As New clsProfileGraph
                sImgPath = GetTempFolder() & "\Profile.JPG"
                If myGraph.GenProfile(_SourceJFL, sImgPath, 3000, 800) = False Then
                    MsgBox("Problem")
                End If
            End If
            ' A source such as LocationMapJPG#3 takes the scale after '#' and names the image
            ' FOID-scale-Map.JPG in the export folder, so record A-1 gives A-1-3-Map.JPG, then
            ' asks the host to draw it. A path that resolves outside the export folder is blanked,
            ' so no map is requested and the paragraph is emptied.
            If sjpg.StartsWith("LocationMapJPG") Then
                Dim iScale As Integer = getCSVFieldI(1, sjpg, "#")
                sImgPath = _sExportFolder & "\" & ExtractJSONfield("_FOID", sJSON) & "-" & iScale.ToString & "-Map.JPG"
                If _sExportFolder = "" OrElse IsInsideFolder(_sExportFolder, sImgPath) Then
                    RaiseEvent eRequestMap(ExtractJSONfield("_GEOM", sJSON), iScale, sImgPath)
                Else
                    sImgPath = ""
                End If
            End If

            ' Fixed prints go to the temp folder as Print-scale-Map.JPG, and MAINTAIN is passed
            ' instead of a geometry.
            If sjpg.StartsWith("PrintFixedJPG") Then
                Dim iScale As Integer = getCSVFieldI(1, sjpg, "#")
                sImgPath = GetTempFolder() & "\Print-" & iScale.ToString & "-Map.JPG"
                RaiseEvent eRequestMap("MAINTAIN", iScale, sImgPath)
            End If


            ' When no image exists, the paragraph is cleared rather than left showing the token.
            If File.Exists(sImgPath) Then
                ' The size is read only when a third ':' field exists, and the scale only when a
                ' fourth does. Sizes of 10 or less are multiplied by 50, so {IMAGE:Photo1:5:}
                ' displays 250 points high, while 300 stays 300.
                If getCharCount(sText, ":") > 2 Then iImgWidth = getCSVFieldI(2, sText, ":")
                If getCharCount(sText, ":") > 3 Then dPhotoScale = getCSVFieldN(3, sText, ":")
                If iImgWidth <= 10 Then iImgWidth = iImgWidth * 50  ''idiot proofing to convert tenths of a page into cms


                ' Clearing the text first leaves the picture as the paragraph's only content.
                myPara.Text = ""

                ' The original file bytes are what gets embedded; the bitmap is only used to
                ' measure the aspect ratio.
                Dim bytes As Byte() = File.ReadAllBytes(sImgPath)
                Dim bmpPhoto As Bitmap = LoadImageFromFileNoLocking(sImgPath)
                ' A scale other than 1 changes only the height used for the ratio, not the
                ' embedded image, so it stretches or squeezes the picture sideways. A 400 by 300
                ' photo at scale 0.5 is measured as 400 by 150, and at height 250 it is shown
                ' 666.7 points wide instead of 333.3.
                If dPhotoScale <> 1 Then
                    Dim resized As Bitmap = New Bitmap(bmpPhoto.Width, CInt(bmpPhoto.Height * dPhotoScale))
                    Dim g As Graphics = Graphics.FromImage(resized)
                    g.DrawImage(bmpPhoto, 0, 0, bmpPhoto.Width, bmpPhoto.Height) '' this renders resized bitmap.
                    g.Dispose()
                    bmpPhoto.Dispose()
                    bmpPhoto = resized
                End If

                Dim imgPic1 As DocPicture = myPara.AppendPicture(bytes)
                imgPic1.Height = iImgWidth
                ' Width keeps the measured ratio, so a 400 by 300 image at height 250 becomes 250
                ' * 400 / 300 = 333.3 points wide.
                imgPic1.Width = (iImgWidth * bmpPhoto.Width) / bmpPhoto.Height
                bmpPhoto.Dispose()
            Else
                myPara.Text = ""
            End If

            '' empty out the text after the image created
            sText = ""

            '' now look for other fields
        Else
            Dim bBold As Boolean = False
            While True
                ' The search restarts from the beginning of the rewritten text on each pass, so
                ' tokens are resolved left to right. The loop ends when no opening brace has a
                ' later closing brace; a lone brace stays in the text.
                Dim iPosOB As Integer = sText.IndexOf("{")
                Dim iPosCB As Integer = sText.IndexOf("}", iPosOB + 1)

                If iPosOB = -1 Or iPosCB = -1 Then Exit While
                Dim sToken As String = sText.Substring(iPosOB + 1, iPosCB - iPosOB - 1)
                Dim sField As String = ExtractJSONfield(sToken, sJSON)

                ' Values holding '|' keep only the part before the first one, so A|Alpha prints as
                ' A.
                If sField.Contains("|") Then
                    sField = getCSVField(0, sField, "|")
                End If

                ' X, Y and Z always come from the record's point geometry, overriding any field of
                ' the same name.
                If sToken = "X" Or sToken = "Y" Or sToken = "Z" Then
                    sField = GetFromGeometry(sToken, ExtractJSONfield("_GEOM", sJSON))
                End If

                ' FOID reads the record's _FOID. In line-walking runs only the third '-' part is
                ' kept, so P-L1-0042 prints as 0042.
                If sToken = "FOID" Then
                    sField = ExtractJSONfield("_FOID", sJSON)
                    If _gLineWalking Then
                        sField = getCSVField(2, sField, "-")
                    End If
                End If


                ' Applies to any token whose resolved value is exactly Tick.
                If sField = "Tick" Then sField = "√"
                ' POSTCODE is resolved from the record's geometry, not from a field of that name.
                If sToken = "POSTCODE" Then  '' this allows us to get the postcode associated with the point
                    sField = LookUpPostcode(ExtractJSONfield("_GEOM", sJSON))
                End If

                ' The token and its braces are replaced by the value; everything around it is
                ' kept.
                sText = sText.Substring(0, iPosOB) & sField & sText.Substring(iPosCB + 1)

            End While
            myPara.Text = sText
            If bBold Then
                myPara.ApplyStyle(Documents.BuiltinStyle.ListBullet2)
            End If

        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Scans every line of the job for _EDITTED dates, keeping the earliest and latest, and records
    ''' the first POINT geometry. If no line has a date, the starting values of 1 Jan 2099 and 1 Jan
    ''' 2000 are what get reported. If the file is missing, the ByRef outputs are left as passed in.
    ''' </summary>
    Private Sub ExtractJobSummary(sJFL As String, ByRef sFirstPoint As String, ByRef sLastPoint As String, ByRef sFirstGeom As String)
        If Not File.Exists(sJFL) Then Exit Sub
        Dim myReader As New StreamReader(sJFL)
        Dim sLine As String
        Dim sEDITTED As String
        Dim myMinDate As Date = DateSerial(2099, 1, 1)
        Dim myMaxDate As Date = DateSerial(2000, 1, 1)
        Dim myDate As Date

        Dim sGeom As String

        Do Until myReader.EndOfStream
            sLine = myReader.ReadLine

            'extract editted date
            sEDITTED = ExtractJSONfield("_EDITTED", sLine)
            If sEDITTED <> "" Then
                myDate = ToDate(sEDITTED)
                If myDate < myMinDate Then myMinDate = myDate
                If myDate > myMaxDate Then myMaxDate = myDate
            End If

            'extract first geom
            sGeom = ExtractJSONfield("_GEOM", sLine)
            ' Fills sFirstGeom only while it is still empty, so callers must pass "" to get the
            ' job's first point.
            If sGeom.StartsWith("POINT") And sFirstGeom = "" Then sFirstGeom = sGeom
        Loop
        myReader.Close()

        sFirstPoint = StandardDate(myMinDate, True)
        sLastPoint = StandardDate(myMaxDate, True)

    End Sub

    ''' <summary>
    ''' Loads the template, substitutes every token in the body paragraphs and in the paragraphs of
    ''' body tables, drops tables marked for deletion, and saves to sDOCX, creating its folder.
    ''' Paragraphs in headers and footers are not touched here.
    ''' </summary>
    Private Sub ConvertSingleLineJSONtoDOCX(sJSON As String, sTemplate As String, sDOCX As String, bProcessPhotos As Boolean)
        Dim myDocument As Document
        Dim mySection As Section
        Dim myText As String
        Dim myPara As Paragraph
        Dim myTable As Table
        Dim myRow As TableRow
        Dim myCell As TableCell
        Dim myCPara As Paragraph

        myDocument = New Document
        ' Any previous output is removed before the template is loaded.
        DeleteFile(sDOCX)
        myDocument.LoadFromFile(sTemplate)

        Dim remRow As New List(Of Integer)
        Dim i As Integer
        Dim bDelete As Boolean


        ''first replace all the fields
        For Each mySection In myDocument.Sections
            For Each myPara In mySection.Paragraphs
                myText = myPara.Text
                If myText.Contains("{") Then
                    UpDateParagraphText(myPara, sJSON)
                End If
            Next

            ''also look in tables

            remRow = New List(Of Integer)
            i = 0
            ' i is the table's position in the section, so the indices collected in remRow match
            ' Tables as it stood before any removal.
            For Each myTable In mySection.Tables
                bDelete = False
                For Each myRow In myTable.Rows
                    For Each myCell In myRow.Cells
                        For Each myCPara In myCell.Paragraphs
                            myText = myCPara.Text
                            If myText.Contains("{") Then
                                UpDateParagraphText(myCPara, sJSON)

                                myText = myCPara.Text
                                ' The marker is examined only in paragraphs that held a token. If
                                ' after substitution the paragraph is nothing but the marker, its
                                ' tokens resolved to empty and the whole table is scheduled for
                                ' removal; otherwise the marker text is stripped.
                                If myText.Contains("<DeleteTableIfBlank>") Then
                                    If myText = "<DeleteTableIfBlank>" Then
                                        bDelete = True
                                    Else
                                        myCPara.Text = myText.Replace("<DeleteTableIfBlank>", "")
                                    End If
                                End If

                            End If

                        Next
                    Next
                Next
                If bDelete Then remRow.Add(i)
                i = i + 1
            Next

            ''delete any tables marked as so
            For i = remRow.Count - 1 To 0 Step -1
                mySection.Tables.RemoveAt(remRow.Item(i))
            Next

        Next


        Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))
        myDocument.SaveToFile(sDOCX)


    End Sub

    ''' <summary>
    ''' Fills tokens only in tables inside the headers and footers of each section. Body content is
    ''' saved unchanged and no table is removed. sTemplate and sDOCX are expected to be different
    ''' files.
    ''' </summary>
    Private Sub ConvertSingleLineJSONtoHeader(sJSON As String, sTemplate As String, sDOCX As String)
        Dim myDocument As Document
        Dim mySection As Section
        Dim myHeaderFooter As HeaderFooter
        Dim myText As String
        Dim myTable As Table
        Dim myRow As TableRow
        Dim myCell As TableCell
        Dim myCPara As Paragraph

        myDocument = New Document

        myDocument.LoadFromFile(sTemplate)


        ''first replace all the fields
        For Each mySection In myDocument.Sections
            For Each myHeaderFooter In mySection.HeadersFooters
                ''also look in tables

                For Each myTable In myHeaderFooter.Tables
                    For Each myRow In myTable.Rows
                        For Each myCell In myRow.Cells
                            For Each myCPara In myCell.Paragraphs
                                myText = myCPara.Text
                                If myText.Contains("{") Then
                                    UpDateParagraphText(myCPara, sJSON)
                                End If
                            Next
                        Next
                    Next

                Next
            Next
        Next

        Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))
        myDocument.SaveToFile(sDOCX)

    End Sub

    ''' <summary>
    ''' Builds a one-record JSON of job facts (first geometry, job name, current time, first and
    ''' last edit dates) and renders the Print.docx resource with it. Returns False without writing
    ''' anything when that template is missing. _SourceJFL is set first so ProfileJPG and the image
    ''' fallback use this job.
    ''' </summary>
    Public Function ProduceTitleBlock(sDOCX As String, sLoadedJFL As String) As Boolean

        Dim sTemplate As String = GetMyDaldarixFolder() & "\Resources\Print.docx"
        Dim sFirstGeom As String
        Dim sFirstPoint As String
        Dim sLastPoint As String

        sFirstPoint = ""
        sLastPoint = ""
        sFirstGeom = ""
        _SourceJFL = sLoadedJFL

        ExtractJobSummary(sLoadedJFL, sFirstPoint, sLastPoint, sFirstGeom)

        If File.Exists(sTemplate) Then
            Dim sJSON As String = ""
            ' Pairs are joined with commas and the last one has none, giving the same flat form as
            ' a job line.
            sJSON &= ExportHelper.mkJSONpair("_GEOM", sFirstGeom) & ","
            ' Any {IMAGE:MapJPG...} token is redirected to the temp Print.JPG, so the value given
            ' here does not choose the file.
            sJSON &= ExportHelper.mkJSONpair("MapJPG", "Print.JPG") & ","
            sJSON &= ExportHelper.mkJSONpair("JOBLOADED", Path.GetFileNameWithoutExtension(sLoadedJFL)) & ","
            sJSON &= ExportHelper.mkJSONpair("TIMENOW", StandardDate(Now, True)) & ","
            sJSON &= ExportHelper.mkJSONpair("FIRSTPOINT", sFirstPoint) & ","
            sJSON &= ExportHelper.mkJSONpair("LASTPOINT", sLastPoint)
            ConvertSingleLineJSONtoDOCX(sJSON, sTemplate, sDOCX, True)
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' When the EXPORTPHOTO setting is LIBRARY, every JPG in the target folder is deleted and
    ''' nothing else happens. Otherwise each field value containing .JPG after its first character
    ''' is passed through ExpandPathToJPG.
    ''' </summary>
    Private Sub CopyAnyPhotos(sJSON As String, sTargetFolder As String)

        Dim sImgArrangement As String = GetConfigSetting("EXPORTPHOTO")

        'if using a single library, there are no local photos to be found
        If sImgArrangement = "LIBRARY" Then
            DeleteFiles(sTargetFolder, "*.JPG")
            Exit Sub
        End If

        Dim fields As List(Of String) = pelrito.ExtractJSONFieldNames(sJSON)
        Dim sFieldName As String
        Dim sImgPath As String
        For Each sFieldName In fields
            sImgPath = ExtractJSONfield(sFieldName, sJSON)
            If sImgPath.ToUpper.IndexOf(".JPG") > 0 Then
                sImgPath = _myExportHelper.ExpandPathToJPG(sImgPath)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Lists *CLASS*.docx in the project's template folder, then in the shared Templates folder
    ''' only if the project folder is missing or has no match, and returns the first file listed.
    ''' The match is a substring test, so class Pole also matches ReplacePole.docx, and
    ''' Directory.GetFiles promises no order. Returns "" when nothing matches, which the caller's
    ''' File.Exists rejects.
    ''' </summary>
    Private Function FindDOCXTemplate(sCLASS As String) As String

        'First try for local project templates
        Dim sFiles As String() = Nothing

        Dim iFileCount As Integer = 0

        If _sProject <> "" Then
            Dim sProjectTemplateFolder As String = pelrito.pelritoUtils.GetMyDaldarixFormsFolder() & "\Templates\" & _sProject
            If IO.Directory.Exists(sProjectTemplateFolder) Then
                sFiles = Directory.GetFiles(sProjectTemplateFolder, "*" & sCLASS & "*.docx")
                iFileCount = sFiles.Count
            End If
        End If

        If iFileCount = 0 Then
            Dim sTemplateFolder As String = pelrito.pelritoUtils.GetMyDaldarixFormsFolder() & "\Templates"
            If IO.Directory.Exists(sTemplateFolder) Then
                sFiles = Directory.GetFiles(sTemplateFolder, "*" & sCLASS & "*.docx")
                iFileCount = sFiles.Count
            End If
        End If

        If iFileCount > 0 Then Return sFiles(0)

        Return ""

    End Function

    ''' <summary>
    ''' Reads CLASS-FOLDER and CLASS-DOCNAME from K-DOCX.TXT in the desktop data folder. A blank or
    ''' absent setting leaves the caller's value as it was.
    ''' </summary>
    Private Sub OverrideSpecificSettings(sClass As String, ByRef sExportFolder As String, ByRef sNewDOCXFilenameField As String)
        Dim sConfigFile As String = GetMyDaldarixDesktopDataFolder() & "\K-DOCX.TXT"
        Dim sSpecificExportFolder As String = GetSetting(sClass & "-FOLDER", sConfigFile, -1)
        Dim sSpecificFilenameField As String = GetSetting(sClass & "-DOCNAME", sConfigFile, -1)

        If sSpecificExportFolder <> "" Then sExportFolder = sSpecificExportFolder
        If sSpecificFilenameField <> "" Then sNewDOCXFilenameField = sSpecificFilenameField
    End Sub

    Private Function sNiceEditedDate(sDate As String) As String
        Dim myDate As Date

        myDate = ToDate(sDate)
        Return ShortReadableDate(myDate)

    End Function
    ''' <summary>
    ''' A single field name returns that field's value. Names joined by '+' give their values joined
    ''' by '_' with outer underscores trimmed, so NAME+REF with NAME=North and REF empty gives
    ''' North.
    ''' </summary>
    Private Function GenSpecificFileName(sFilenameField As String, sJSN As String) As String
        If sFilenameField.Contains("+") = False Then
            Return ExtractJSONfield(sFilenameField, sJSN)
        Else
            Dim sBit() As String
            Dim sFile As String = ""
            sBit = sFilenameField.Split("+")
            Dim sPiece As String
            For Each sToken In sBit
                sPiece = ExtractJSONfield(sToken, sJSN)
                sFile &= sPiece & "_"
            Next
            Return sFile.Trim("_")
        End If

    End Function
    ''' <summary>
    ''' Closing braces become opening ones so the path splits on '{' into prefix, field name and
    ''' suffix. C:\Out\{SITE}\Docs becomes C:\Out\ plus the value of SITE plus \Docs. Only the first
    ''' token in the path is substituted.
    ''' </summary>
    Private Function ReplaceFieldToken(sSPECIFICExportFolder As String, sJSN As String) As String
        sSPECIFICExportFolder = sSPECIFICExportFolder.Replace("}", "{")
        Dim sFolder As String = getCSVField(1, sSPECIFICExportFolder, "{")
        Dim sPrefix As String = getCSVField(0, sSPECIFICExportFolder, "{")

        Dim sToken As String
        sToken = ExtractJSONfield(sFolder, sJSN)

        Return sPrefix & sToken & getCSVField(2, sSPECIFICExportFolder, "{")

    End Function

    ''' <summary>
    ''' When the record has an emailto value, writes a .email file into the Cache folder, named by
    ''' the current tick count. It holds the recipient, a subject line, a message and the document
    ''' path, one per line.
    ''' </summary>
    Private Sub ExtractAnyEmails(sJSN As String, sNewDOCX As String)
        Dim sEmail As String = ExtractJSONfield("emailto", sJSN)
        If sEmail = "" Then Exit Sub
        Dim sEmailFile As String = GetMyDaldarixFolder() & "\Cache\" & DateTime.Now.Ticks.ToString & ".email"

        WriteCompleteFile(sEmailFile, sEmail & Environment.NewLine & "K-Console Report" & Environment.NewLine & "You have been selected to recieve the following attached report by a K-Mobile user" & Environment.NewLine & sNewDOCX)
    End Sub
    ''' <summary>
    ''' Flattens a whole job into one record for the USESINGLEDOC mode. For each class from
    ''' ExtractClassList, every line of that class adds all its fields as Class!Field_NN, numbered
    ''' per class, so the second Pole line's Height becomes Pole!Height_02. The result file holds
    ''' the job's first line, then the combined record, and its path is returned.
    ''' </summary>
    Private Function CombineToSingleRecord(sJFL As String, sSingleFormToCreate As String) As String

        Dim sSingleLining As String = GetTempFolder() & "\SingleLine.JFL"
        Dim sTitleBlock As String
        Dim sLines() As String

        Dim sJSON As String = ""

        sLines = File.ReadAllLines(sJFL)

        Dim myExporter As New pelrito.ExportHelper
        Dim myList As List(Of ExportHelper.ClassSummaryType) = myExporter.ExtractClassList(sJFL)
        Dim [myClass] As ExportHelper.ClassSummaryType

        sTitleBlock = ""

        ' The combined record takes the configured form name as its class, which selects the
        ' template, and the job file name as its FOID.
        sJSON &= mkJSONpair("_CLASS", sSingleFormToCreate) & ","
        sJSON &= mkJSONpair("_FOID", Path.GetFileNameWithoutExtension(sJFL)) & ","

        For Each [myClass] In myList


            Dim iCount As Integer = 0
            For Each sLine In sLines
                ' The first line of the job is kept as the title line of the combined file.
                If sTitleBlock = "" Then sTitleBlock = sLine
                Dim sClass As String = ExtractJSONfield("_CLASS", sLine)

                If sClass = [myClass].sClass Then
                    iCount = iCount + 1

                    Dim fields As List(Of String) = pelrito.ExtractJSONFieldNames(sLine)
                    Dim sFieldName As String
                    For Each sFieldName In fields
                        sJSON &= mkJSONpair(sClass & "!" & sFieldName & "_" & iCount.ToString("00"), ExtractJSONfield(sFieldName, sLine)) & ","
                    Next
                End If
            Next
        Next


        ' Writing the title line first lets the main loop set the project and line-walking state
        ' before it reaches the combined record.
        WriteCompleteFile(sSingleLining, sTitleBlock & Environment.NewLine & "{" & sJSON & "}")

        Return sSingleLining

    End Function

    ''' <summary>
    ''' Reads the job one line at a time. Title lines set project state, and each classed record is
    ''' rendered through its template into its export folder, with email and photo handling.
    ''' Afterwards the documents in the default export folder are merged: by class for line-walking
    ''' jobs, or in reverse name order when a master template exists. Always returns True.
    ''' </summary>
    Public Function ConvertJFLtoDOCX(sJFL As String, sDOCX As String) As Boolean
        Dim sFOID As String
        Dim sClass As String
        Dim sExportFolder As String

        _SourceJFL = sJFL
        ' The default export folder sits beside sDOCX, so C:\R\Job.docx writes into
        ' C:\R\Job_Files.
        sExportFolder = Path.GetDirectoryName(sDOCX) & "\" & Path.GetFileNameWithoutExtension(sDOCX) & "_Files"


        Dim sNewDOCXFilenameField As String = GetConfigSetting("DOCXFILENAMEFIELD")

        Dim sPostcodeFolder As String = GetMyDaldarixDesktopDataFolder() & "\PostCodes"
        '' just for testing, no local file, force production of postcodes
        If Not Directory.Exists(sPostcodeFolder) Then sPostcodeFolder = "E:\OS\Downloaded PostCodes"
        If Directory.Exists(sPostcodeFolder) Then
            _myPostCoder = New clsPostCodeFinder(sPostcodeFolder)
        End If

        Dim myReader As StreamReader
        Dim sUseSingleDoc As String
        sUseSingleDoc = pelritoUtils.GetConfigSetting("USESINGLEDOC")
        ' With USESINGLEDOC set, the job is replaced by a two-line file holding its title line and
        ' one combined record. That file is what the rest of the method reads, including the
        ' summary reports.
        If sUseSingleDoc <> "" Then
            sJFL = CombineToSingleRecord(sJFL, sUseSingleDoc)
        End If
        myReader = New StreamReader(sJFL)

        Dim sLine As String
        Do Until myReader.EndOfStream

            '' first extract the class of the entry
            sLine = myReader.ReadLine
            sClass = ExtractJSONfield("_CLASS", sLine)
            sFOID = ExtractJSONfield("_FOID", sLine)

            ' Copies are taken per record so one class's overrides cannot carry over to the next
            ' record.
            Dim sSPECIFICExportFolder As String = sExportFolder
            Dim sSPECIFICFilenameField As String = sNewDOCXFilenameField

            Dim bFeaturePlusClassName As Boolean = False
            Dim bAddDateToName As Boolean = False
            OverrideSpecificSettings(sClass, sSPECIFICExportFolder, sSPECIFICFilenameField)

            ' Filename settings may be wrapped as Feature+FIELDS+Date. Feature+NAME+Date reads
            ' NAME, prefixes the template name and appends the edit date. Replace removes every
            ' occurrence, not only the outer one.
            If sSPECIFICFilenameField.StartsWith("Feature+") Then
                bFeaturePlusClassName = True
                sSPECIFICFilenameField = sSPECIFICFilenameField.Replace("Feature+", "")
            End If

            If sSPECIFICFilenameField.EndsWith("+Date") Then
                bAddDateToName = True
                sSPECIFICFilenameField = sSPECIFICFilenameField.Replace("+Date", "")
            End If

            ' The configured base is the folder of the text before the token, so C:\Out\{SITE}
            ' gives C:\Out. A record whose field value makes the result leave that folder is
            ' skipped entirely.
            If sSPECIFICExportFolder.Contains("{") Then
                ' a field value may not take the folder out of the configured one
                Dim sConfiguredFolder As String = Path.GetDirectoryName(getCSVField(0, sSPECIFICExportFolder, "{"))
                sSPECIFICExportFolder = ReplaceFieldToken(sSPECIFICExportFolder, sLine)
                If Not IsInsideFolder(sConfiguredFolder, sSPECIFICExportFolder) Then Continue Do
            End If

            ' Must be set before the template is filled, because LocationMapJPG images are written
            ' to and checked against this folder.
            _sExportFolder = sSPECIFICExportFolder
            _myExportHelper.ReadJPGOptions(sSPECIFICExportFolder)

            Directory.CreateDirectory(sSPECIFICExportFolder)


            ' A line with no _CLASS is a title line. Only one with a NAME changes the project and
            ' line-walking state, which then applies to all later records.
            If sClass = "" Then
                Dim sName As String = ExtractJSONfield("NAME", sLine)
                If sName <> "" Then
                    _sProject = ExtractJSONfield("PROJECT", sLine)
                    If pelritoUtils.GetConfigSetting("DXFLINEWALKING") = "1" Or _sProject = "LineWalks" Then _gLineWalking = True
                    sFOID = sName
                End If
            Else
                Dim sDocxTemplate As String
                Dim sSaveFilename As String = sFOID
                sDocxTemplate = FindDOCXTemplate(sClass)
                If File.Exists(sDocxTemplate) Then
                    If sSPECIFICFilenameField <> "" Then
                        ' The generated name is used only when it is not empty; otherwise the
                        ' record's FOID names the file.
                        If GenSpecificFileName(sSPECIFICFilenameField, sLine) <> "" Then sSaveFilename = GenSpecificFileName(sSPECIFICFilenameField, sLine)
                    End If
                    If bFeaturePlusClassName = True Then
                        sSaveFilename = Path.GetFileNameWithoutExtension(sDocxTemplate) & "_" & sSaveFilename
                    End If
                    If bAddDateToName Then
                        sSaveFilename = sSaveFilename & "_" & sNiceEditedDate(ExtractJSONfield("_EDITTED", sLine))
                    End If

                    ' The output keeps the extension of sDOCX. A name that climbs out of the
                    ' export folder, for example through ..\, skips the record.
                    Dim sTargetDOCX As String = sSPECIFICExportFolder & "\" & sSaveFilename & Path.GetExtension(sDOCX)
                    If Not IsInsideFolder(sSPECIFICExportFolder, sTargetDOCX) Then Continue Do

                    ' The document is written before the email file, so the path it names already
                    ' exists.
                    ConvertSingleLineJSONtoDOCX(sLine, sDocxTemplate, sTargetDOCX, True)
                    ExtractAnyEmails(sLine, sTargetDOCX)
                    CopyAnyPhotos(sLine, Path.GetDirectoryName(sTargetDOCX))
                End If
            End If
        Loop
        myReader.Close()

        Dim sMasterTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"


        ' Merging works on the default export folder only, so documents sent to overridden folders
        ' stay separate. Line-walking jobs get a class-grouped merge plus summary reports; other
        ' jobs are merged only when MasterTemplate.docx exists.
        If pelritoUtils.GetConfigSetting("DXFLINEWALKING") = "1" Or _sProject = "LineWalks" Then
            _gLineWalking = True
            CompileMasterLineWalkingDocument(sExportFolder)
            GenerateSummaryFiles(sJFL, sExportFolder)
        ElseIf File.Exists(sMasterTemplate) Then
            CompileMasterOrderedDocument(sExportFolder)
        End If

        Return True


    End Function
    ''' <summary>
    ''' Appends a two-cell row with the description on the left. On the right goes either an image
    ''' token with size 5, shown 250 points high, or a plain {FieldName} token.
    ''' </summary>
    Private Sub AddTableRow(t As Table, sFieldDesc As String, sFieldName As String, sFieldType As String)
        Dim myDescC As Paragraph
        Dim myFieldC As Paragraph

        Dim newRow As TableRow = t.AddRow(2)
        myDescC = newRow.Cells(0).AddParagraph
        myDescC.Text = sFieldDesc

        myFieldC = newRow.Cells(1).AddParagraph

        If sFieldType = "Photo" Then
            myFieldC.Text = "{IMAGE:" & sFieldName & ":5:}"
        Else
            myFieldC.Text = "{" & sFieldName & "}"
        End If

    End Sub
    ''' <summary>
    ''' Builds a new template for a form definition file. The Empty.docx resource supplies a title
    ''' paragraph and a table; one row is added per field line and a location map row comes last.
    ''' Declining to overwrite an existing template returns True and keeps it; declining to create
    ''' one returns False.
    ''' </summary>
    Public Function GenerateDOCX(sFORMPATH As String, sDOCX As String) As Boolean

        Dim sFormname As String
        Dim mySection As Section
        Dim myDOC As Document
        Dim myPara As Paragraph

        sFormname = Path.GetFileNameWithoutExtension(sFORMPATH)

        Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))


        If File.Exists(sDOCX) Then
            Dim iResult As Integer
            iResult = MessageBox.Show("Template '" & sFormname & "' exists, Overrite?", "K-Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If iResult <> DialogResult.Yes Then Return True
        Else
            Dim iResult As Integer
            iResult = MessageBox.Show("Create '" & sFormname & "' form template", "K-Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If iResult <> DialogResult.Yes Then Return False
        End If


        Dim sBlank As String = GetMyDaldarixFolder() & "\Resources\Empty.docx"
        If Not File.Exists(sBlank) Then MessageBox.Show("Blank Template Document Missing") : Return False

        myDOC = New Document

        myDOC.LoadFromFile(sBlank)

        ' The form name goes into the first paragraph of the last section, and that section's
        ' first table receives the rows.
        mySection = myDOC.Sections(myDOC.Sections.Count - 1)
        myPara = mySection.Paragraphs(0)
        myPara.Text = sFormname

        Dim myTable As Table
        myTable = myDOC.Sections(myDOC.Sections.Count - 1).Tables(0)

        Dim myReader As New StreamReader(sFORMPATH)
        Dim sLine As String
        Do Until myReader.EndOfStream
            sLine = myReader.ReadLine
            Dim sFieldName As String = ExtractJSONfield("FieldName", sLine)
            Dim sFieldDesc As String = ExtractJSONfield("FieldDesc", sLine)
            Dim sFieldType As String = ExtractJSONfield("FieldType", sLine)

            If sFieldDesc = "" Then sFieldDesc = sFieldName
            ' Lines without a FieldName are skipped; a missing description falls back to the field
            ' name.
            If sFieldName = "" Then Continue Do
            AddTableRow(myTable, sFieldDesc, sFieldName, sFieldType)
        Loop
        ' Every generated template ends with a location map at scale 3 in the export folder.
        AddTableRow(myTable, "Location", "LocationMapJPG#3", "Photo")

        ' The blank template's own first row is removed only after the field rows are added.
        myTable.Rows.RemoveAt(0)
        myReader.Close()
        myDOC.SaveToFile(sDOCX)
        Return True

    End Function
    ''' <summary>
    ''' Copies MasterTemplate.docx to Complete.docx and appends every other .docx in the folder in
    ''' descending name order, deleting each one once imported. The old Complete.docx is deleted
    ''' first so it is not picked up as an input.
    ''' </summary>
    Private Sub CompileMasterOrderedDocument(sfolder As String)
        Dim sMaster As String = sfolder & "\Complete.docx"

        DeleteFile(sMaster)

        Dim sFiles As String()
        Dim afiles As System.Collections.Generic.List(Of String)

        sFiles = Directory.GetFiles(sfolder, "*.docx")

        afiles = sFiles.ToList
        afiles.Sort()
        ' Sorting then reversing imports B.docx before A.docx.
        afiles.Reverse()

        Dim sTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"
        File.Copy(sTemplate, sMaster, True)
        Dim myDocument As Document
        myDocument = New Document
        myDocument.LoadFromFile(sMaster)



        For Each sFile In afiles
            Dim myAppend As New Document
            myAppend.LoadFromFile(sFile)
            myDocument.ImportContent(myAppend)
            DeleteFile(sFile)
        Next

        myDocument.SaveToFile(sMaster)

    End Sub

    ''' <summary>
    ''' Copies MasterTemplate.docx to Complete.docx and appends the folder's documents in ascending
    ''' name order. They are grouped by the text before the first '_' in each file name, which the
    ''' Feature+ naming produces. Files without '_' are neither imported nor deleted.
    ''' </summary>
    Private Sub CompileMasterLineWalkingDocument(sfolder As String)
        Dim sMaster As String = sfolder & "\Complete.docx"

        DeleteFile(sMaster)

        Dim sFiles As String()
        Dim afiles As System.Collections.Generic.List(Of String)

        sFiles = Directory.GetFiles(sfolder, "*.docx")

        afiles = sFiles.ToList
        afiles.Sort()


        Dim sTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"
        File.Copy(sTemplate, sMaster, True)
        Dim myDocument As Document
        myDocument = New Document
        myDocument.LoadFromFile(sMaster)


        '' create a section for every line class

        If myDocument.Sections.Count = 0 Then
            myDocument.AddSection()
        End If

        Dim sLastClass As String = ""
        Dim sClass As String = ""

        '' add sections and move sections through
        For Each sFile In afiles
            Dim sFilename As String = Path.GetFileName(sFile)
            If sFilename.Contains("_") Then
                sClass = getCSVField(0, sFilename, "_")
            Else
                sClass = ""
            End If

            If sClass <> "" Then
                ' A heading section is started on each change of class after the first. For
                ' Pole_1, Pole_2 and Stay_1, Appendix - Stay is added before Stay_1.
                If sLastClass <> sClass And sLastClass <> "" Then
                    'need to insert new section for a new class
                    myDocument.AddSection.AddParagraph.AppendText("Appendix - " & sClass)
                End If

                Dim myAppend As New Document
                myAppend.LoadFromFile(sFile)
                myDocument.ImportContent(myAppend)
                DeleteFile(sFile)
            End If

            sLastClass = sClass

        Next

        myDocument.SaveToFile(sMaster)

    End Sub

    ''' <summary>
    ''' Loads sTemplate, removes one table by section and table index, and saves the result as
    ''' sDOCX.
    ''' </summary>
    Private Sub RemoveTableFromDOCX(sTemplate As String, sDOCX As String, iSection As Integer, iTable As Integer)
        Dim myDoc As New Document
        myDoc.LoadFromFile(sTemplate)
        myDoc.Sections(iSection).Tables.RemoveAt(iTable)
        myDoc.SaveToFile(sDOCX)
    End Sub

    ''' <summary>
    ''' Prefixes a fixed web address to the photo value to form the link target.
    ''' </summary>
    Private Function mkLink(sValue As String) As String
        Dim sProtocol As String
        sProtocol = "http://photoserver.example/images/"
        Return sProtocol & sValue
    End Function
    ''' <summary>
    ''' Builds link text from '-'-separated parts 1 to 3 with Photo and .JPG removed, so
    ''' A-B-C-Photo1.JPG becomes B-C-1.
    ''' </summary>
    Private Function ShortenName(svalue As String) As String
        Dim sLocation As String = getCSVField(1, svalue, "-")
        Dim sNum As String = getCSVField(2, svalue, "-")
        Dim sType As String = getCSVField(3, svalue, "-")
        Return sLocation & "-" & sNum & "-" & sType.Replace("Photo", "").Replace(".JPG", "")
    End Function
    ''' <summary>
    ''' Works from a temp.docx copy of the final document and saves the merged result over it. iEnd
    ''' is kept only when it is 1; any other value is replaced by the last row index. So the call
    ''' with -1 merges column iCol from row iStart to the bottom.
    ''' </summary>
    Private Sub MergeTableCellstoDOCX(sFinalDOCX As String, iSection As Integer, iTable As Integer, iCol As Integer, iStart As Integer, iEnd As Integer)
        Dim sTempFile As String
        sTempFile = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        CopyFile(sFinalDOCX, sTempFile)
        Dim myDoc As Document
        myDoc = New Document
        myDoc.LoadFromFile(sTempFile)
        Dim myTable As Table = myDoc.Sections(iSection).Tables(iTable)
        If iEnd - 1 <> 0 Then iEnd = myTable.Rows.Count - 1
        myTable.ApplyVerticalMerge(iCol, iStart, iEnd)
        myDoc.SaveToFile(sFinalDOCX)
    End Sub

    ''' <summary>
    ''' A '+'-separated list of photos becomes one hyperlink paragraph per photo in the same cell.
    ''' </summary>
    Private Sub AddMultipleHyperLinks(c As TableCell, sValue As String)
        If Not sValue.Contains("+") Then
            c.AddParagraph.AppendHyperlink(mkLink(sValue), ShortenName(sValue), HyperlinkType.WebLink)
        Else
            Dim sBit As String()
            sBit = sValue.Split("+")
            For Each sPhoto In sBit
                c.AddParagraph.AppendHyperlink(mkLink(sPhoto), ShortenName(sPhoto), HyperlinkType.WebLink)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills one table of sTemplate from a CSV file and saves to sDOCX. Each CSV line appends a row
    ''' whose cells take the line's fields in order, and a value containing .JPG becomes hyperlinks.
    ''' Afterwards the row at the table's original last index is removed: with a header and a sample
    ''' row, the sample goes and the header stays. If the table is missing, the template is saved
    ''' unchanged.
    ''' </summary>
    Private Sub ConvertTabletoDOCX(sRPT As String, sTemplate As String, sDOCX As String, iSection As Integer, iTable As Integer)

        Dim myDoc As New Document
        myDoc.LoadFromFile(sTemplate)
        Dim aList As System.Collections.Generic.List(Of String)

        aList = ReadAllLines(sRPT)
        Dim myTable As Table
        Dim myRow As TableRow
        If myDoc.Sections(iSection).Tables.Count > iTable Then
            myTable = myDoc.Sections(iSection).Tables(iTable)
            Dim iNumRows As Integer = myTable.Rows.Count


            For Each sLine In aList
                ' True asks Spire.Doc to copy the format of the existing rows into the new one.
                myRow = myTable.AddRow(True)
                Dim iCol As Integer
                Dim sValue As String
                ' The number of cells in the new row decides how many CSV fields are used; extra
                ' fields are ignored.
                For iCol = 0 To myRow.Cells.Count - 1
                    sValue = getCSVField(iCol, sLine, ",")
                    If sValue.Contains(".JPG") Then
                        AddMultipleHyperLinks(myRow.Cells(iCol), sValue)
                    Else
                        myRow.Cells(iCol).AddParagraph.Text = getCSVField(iCol, sLine, ",")
                    End If
                Next
            Next

            myTable.Rows.RemoveAt(iNumRows - 1)
        End If

        myDoc.SaveToFile(sDOCX)

    End Sub

    ''' <summary>
    ''' Removes empty paragraphs from the document body, working from a temp.docx copy. Exceptions
    ''' drive the walk: a child that is not a paragraph, or one with no next sibling, lands in
    ''' Catch, which ends the first phase. Before that, any empty paragraph at the current index is
    ''' removed; after it, only empty paragraphs directly following another paragraph are.
    ''' </summary>
    Private Sub RemoveDoubleSpacing(sFinalDOCX As String)
        '' this is to remove paragraphs with no text
        Dim sTempFile As String
        sTempFile = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        CopyFile(sFinalDOCX, sTempFile)
        Dim myDoc As Document
        myDoc = New Document
        myDoc.LoadFromFile(sTempFile)
        Dim DocSec As Section
        Dim DocPara As Paragraph
        Dim bFirst As Boolean
        Dim iChild As Integer
        Dim myParagraph1 As Paragraph
        For Each DocSec In myDoc.Sections
            iChild = 0
            bFirst = True
            Do While iChild < DocSec.Body.ChildObjects.Count
                Try

                    DocPara = DocSec.Body.ChildObjects.Item(iChild)

                    If bFirst And DocPara.Text = "" Then
                        DocSec.Paragraphs.Remove(DocPara)

                        ' Continue Do skips the index increment, so the next child, now at the
                        ' same index, is tested.
                        Continue Do
                    End If
                    If DocPara.NextSibling.DocumentObjectType = Documents.DocumentObjectType.Paragraph AndAlso CType(DocPara.NextSibling, Paragraph).Text = "" Then
                        myParagraph1 = CType(DocPara.NextSibling, Paragraph)
                        DocSec.Paragraphs.Remove(myParagraph1)
                        ' Stepping back cancels the increment, so the same paragraph is tested
                        ' again and a whole run of empty paragraphs after it is removed one by
                        ' one.
                        iChild = iChild - 1
                    End If
                Catch

                    bFirst = False
                End Try
                iChild = iChild + 1
            Loop
        Next
        myDoc.SaveToFile(sFinalDOCX)
    End Sub
    ''' <summary>
    ''' Counts MarkerPost records into a 7-row by 4-column table by post type and condition and
    ''' writes it as CSV beside the job. The first table of the template is then filled from it into
    ''' the export folder. Returns the number of MarkerPost records, missing ones included.
    ''' </summary>
    Private Function GenerateMarkerPostSummary(sJFL As String, sTemplateDOCX As String, sExportFolder As String) As Integer
        Dim iCount As Integer = 0

        '' colmuns = CP,M4,AMP,Other (0 to 3)
        '' rows = Post Missing,Poor Post Condition,Poor Post Verticality,Poor Post Visibility,Poor Plate Condition,Total Requiring Action,Total Number of Posts (0 to 6)

        Dim iTable(6, 4) As Integer
        Dim iCol As Integer
        Dim iRow As Integer
        Dim sLine As String
        Dim sMyClass As String

        Dim sSummaryFile As String = Path.GetDirectoryName(sJFL) & "\MarkerPostSummary.sum"
        Dim myreader As New StreamReader(sJFL)
        Dim myexportWriter As StreamWriter
        Dim bActionNeeded As Boolean
        Dim bMissing As Boolean
        Do Until myreader.EndOfStream
            sLine = myreader.ReadLine
            sMyClass = ExtractJSONfield("_CLASS", sLine)
            If Not sMyClass.StartsWith("MarkerPost") Then Continue Do
            iCount += 1
            bMissing = False
            bActionNeeded = False

            ' Later tests win, so a class containing both CP and Other is counted in column 3.
            If sMyClass.Contains("CP") Then iCol = 0
            If sMyClass.Contains("M4") Then iCol = 1
            If sMyClass.Contains("AMP") Then iCol = 2
            If sMyClass.Contains("Other") Then iCol = 3

            ' A missing post counts only in the Post Missing row and is left out of the total. A
            ' present post can add to several Poor rows but to Total Requiring Action only once:
            ' one with poor condition and poor plate adds one to rows 1, 4, 5 and 6.
            If ExtractJSONfield("Present", sLine) = "No" Then
                iTable(0, iCol) += 1
                bMissing = True
            Else
                If ExtractJSONfield("PostCondition", sLine) = "Poor" Then iTable(1, iCol) += 1 : bActionNeeded = True
                If ExtractJSONfield("PostVerticality", sLine) = "Poor" Then iTable(2, iCol) += 1 : bActionNeeded = True
                If ExtractJSONfield("PostVisibility", sLine) = "Poor" Then iTable(3, iCol) += 1 : bActionNeeded = True
                If ExtractJSONfield("PlateCondition", sLine) = "Poor" Then iTable(4, iCol) += 1 : bActionNeeded = True
            End If

            If Not bMissing Then iTable(6, iCol) += 1
            If bActionNeeded Then iTable(5, iCol) += 1

        Loop
        myreader.Close()

        '' output the data
        myexportWriter = New StreamWriter(sSummaryFile)

        ' Each line is the row label followed by the four column counts, each with a trailing
        ' comma.
        For iRow = 0 To 6
            Dim sPart As String = ""

            If iRow = 0 Then sPart = "Post Missing,"
            If iRow = 1 Then sPart = "Poor Post Condition,"
            If iRow = 2 Then sPart = "Poor Post Verticality,"
            If iRow = 3 Then sPart = "Poor Post Visibility,"
            If iRow = 4 Then sPart = "Poor Plate Condition,"

            If iRow = 5 Then sPart = "Total Requiring Action,"
            If iRow = 6 Then sPart = "Total Number of Posts,"

            For iCol = 0 To 3
                sPart &= iTable(iRow, iCol) & ","
            Next iCol
            myexportWriter.WriteLine(sPart)

        Next iRow

        myexportWriter.Close()


        '' convert file to CSV formatted table
        Dim sFinalDOCX As String
        ' The output document takes the template's file name and is placed in the export folder.
        sFinalDOCX = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sSummaryFile, sTemplateDOCX, sFinalDOCX, 0, 0)  '' tbl id created by processing

        Return iCount

    End Function

    ''' <summary>
    ''' Lists RD8K records with Depth below 0.9 as Warning and below 0.6 as Alert. So 0.75 gives
    ''' Warning, 0.5 gives Alert, and 0.9 or an empty depth gives no row. Rows hold X and Y to one
    ''' decimal, level, depth, the third '-' part of the FOID and the strip map number. Returns the
    ''' number of rows written.
    ''' </summary>
    Private Function GenerateDepthOfCoverReport(sJFL As String, sTemplateDOCX As String, sExportFolder As String) As Integer

        Dim iCount As Integer = 0
        Dim sLine As String

        Dim sSummaryFile As String = Path.GetDirectoryName(sJFL) & "\DepthOfCoverExceptionReport.sum"
        Dim myReader As New StreamReader(sJFL)  ''basic reader
        Dim myExportWriter As New StreamWriter(sSummaryFile)
        Dim rd8kGeom As pelritoMaths.dPT3d

        Do Until myReader.EndOfStream()
            sLine = myReader.ReadLine

            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass <> "RD8K" Then Continue Do

            Dim sGeom As String = ExtractJSONfield("_GEOM", sLine)
            Dim sDepthThickness As String

            rd8kGeom = pelritoMaths.WKTtoPT(sGeom)
            sDepthThickness = ExtractJSONfield("Depth", sLine)

            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            Dim sStripMapNo As String = ExtractJSONfield("StripMapNo", sLine)

            sFOID = getCSVField(2, sFOID, "-")

            Dim sWarning As String = ""
            If sDepthThickness <> "" Then
                Dim dDepth As Double = ToDouble(sDepthThickness)
                If dDepth < 0.9 Then sWarning = "Warning"
                If dDepth < 0.6 Then sWarning = "Alert"
            End If

            If sWarning <> "" Then
                Dim sOutput As String
                sOutput = rd8kGeom.X.ToString("0.0") & "," & rd8kGeom.Y.ToString("0.0") & "," & sWarning & "," & sDepthThickness & "," & sFOID & "," & sStripMapNo
                myExportWriter.WriteLine(sOutput)
                iCount += 1
            End If

        Loop
        myReader.Close()
        myExportWriter.Close()

        ''convert file to CSV table
        Dim sFinalDOCX As String
        sFinalDOCX = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sSummaryFile, sTemplateDOCX, sFinalDOCX, 0, 0)  '' tbl id created by processing

        Return iCount

    End Function

    ''simple filer on markerpost - those unpresent
    Private Function GenerateMissingMarkerPostSummary(sJFL As String, sTemplateDOCX As String, sExportFolder As String) As Integer

        ' Lists MarkerPost records whose Present field is No, as X, Y, class, the third '-' part
        ' of the FOID and the strip map number. Writes them as CSV beside the job, fills the
        ' template's first table into the export folder, and returns the row count.
        Dim iCount As Integer = 0
        Dim sLine As String
        Dim sClass As String

        Dim sSummaryFile As String = Path.GetDirectoryName(sJFL) & "\MissingMarkerPostSummary.sum"
        Dim myReader As New StreamReader(sJFL)  ''basic reader
        Dim myExportWriter As New StreamWriter(sSummaryFile)
        Dim myGeom As pelritoMaths.dPT3d

        Do Until myReader.EndOfStream()
            sLine = myReader.ReadLine

            sClass = ExtractJSONfield("_CLASS", sLine)
            If Not sClass.StartsWith("MarkerPost") Then Continue Do
            If ExtractJSONfield("Present", sLine) <> "No" Then Continue Do

            Dim sGeom As String = ExtractJSONfield("_GEOM", sLine)
            myGeom = pelritoMaths.WKTtoPT(sGeom)

            Dim sStripMapNo As String

            sStripMapNo = ExtractJSONfield("StripMapNo", sLine)

            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            sFOID = getCSVField(2, sFOID, "-")

            Dim sOutput As String
            sOutput = myGeom.X.ToString("0.0") & "," & myGeom.Y.ToString("0.0") & "," & sClass & "," & sFOID & "," & sStripMapNo
            myExportWriter.WriteLine(sOutput)
            iCount += 1

        Loop
        myReader.Close()
        myExportWriter.Close()

        ''convert file to CSV table
        Dim sFinalDOCX As String
        sFinalDOCX = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sSummaryFile, sTemplateDOCX, sFinalDOCX, 0, 0)  '' tbl id created by processing

        Return iCount

    End Function

    ''' <summary>
    ''' Runs each of the three reports whose template exists in the Templates folder and returns
    ''' True when at least one wrote a row. With no templates or no rows the function keeps its
    ''' default False.
    ''' </summary>
    Private Function GenerateSummaryFiles(sJFL As String, sExportFolder As String) As Boolean

        'find depth of cover report template
        Dim sTemplateDOCX As String

        sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\DepthOfCoverExceptionReport.docx"
        If File.Exists(sTemplateDOCX) Then
            If GenerateDepthOfCoverReport(sJFL, sTemplateDOCX, sExportFolder) > 0 Then GenerateSummaryFiles = True
        End If

        sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\MarkerPostSummary.docx"
        If File.Exists(sTemplateDOCX) Then
            If GenerateMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder) > 0 Then GenerateSummaryFiles = True

        End If

        sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\MissingMarkerPostSummary.docx"
        If File.Exists(sTemplateDOCX) Then
            If GenerateMissingMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder) > 0 Then GenerateSummaryFiles = True

        End If

    End Function

    ''' <summary>
    ''' Searches the CSV under WebData for a line starting with MV Hazard whose fourth field equals
    ''' sName, and returns its third field. The texts returned for a missing file or no match are
    ''' filled into the report header in place of a value.
    ''' </summary>
    Private Function FindFunctionalLocation(sName As String) As String
        Dim sOCRFile As String = GetMyDaldarixFolder() & "\WebData\BRIRERA\OCR valtavia template.csv"
        If Not File.Exists(sOCRFile) Then Return "No FL File"
        Dim sOCRs() As String = File.ReadAllLines(sOCRFile)
        Dim sLine As String
        For Each sLine In sOCRs
            If sLine.StartsWith("MV Hazard") Then
                If getCSVField(3, sLine, ",") = sName Then
                    Return getCSVField(2, sLine, ",")
                End If
            End If
        Next
        Return "No FL Entry"

    End Function
    Private Sub ExtractBRIRERAJobHeaderAsTable(sJFL As String, sFinalDOCX As String, sReportContains As String)

        '' as a starting point, read the first line of the JFL
        '' expected the name to be FIV or BRIRERA Inv and locate the functional location with the name
        '' extract the patrol order number and use as a reference where available
        '' extract the patroller field from the Title block 
        '' run a template creation routine and populate JSON string data

        Dim sLines() As String
        sLines = File.ReadAllLines(sJFL)

        ' The first line of the job must be its title line; every header value comes from it.
        Dim sTitleBlock As String = sLines(0)

        Dim sName As String
        Dim sFL As String
        Dim sPatroller As String
        Dim sWorkOrderNum As String
        Dim sJobSpecs As String

        ' MV Hazard is removed from the name so it can match the CSV's fourth field.
        sName = ExtractJSONfield("NAME", sTitleBlock).Replace("MV Hazard", "").Trim
        sPatroller = ExtractJSONfield("USER", sTitleBlock)

        sJobSpecs = ExtractJSONfield("JobDefaults", sTitleBlock)

        sWorkOrderNum = ""
        ' JobDefaults is '+'-separated. The fourth part is split on '=' and its value kept, so
        ' a+b+c+WO=123 gives 123.
        If sJobSpecs <> "" Then
            Dim sPart As String = getCSVField(3, sJobSpecs, "+")
            sWorkOrderNum = getCSVField(1, sPart, "=")
        End If


        sFL = FindFunctionalLocation(sName)

        Dim sJSON As String
        sJSON = ExportHelper.mkJSONpair("PatrolOrderNum", sWorkOrderNum)
        sJSON &= "," & ExportHelper.mkJSONpair("MVFL", sFL)
        sJSON &= "," & ExportHelper.mkJSONpair("JobName", sName)
        sJSON &= "," & ExportHelper.mkJSONpair("Patroller", sPatroller)

        sJSON &= "," & ExportHelper.mkJSONpair("DATE", StandardDate(Now, False))
        sJSON &= "," & ExportHelper.mkJSONpair("APPVER", "1.06")

        sJSON &= "," & ExportHelper.mkJSONpair("REPORTSUM", sReportContains)

        Dim sTempFile As String
        sTempFile = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        ' The final document is copied to temp.docx and rendered from that copy back onto the
        ' final path, so the header is filled into the report built so far.
        CopyFile(sFinalDOCX, sTempFile)

        ConvertSingleLineJSONtoHeader(sJSON, sTempFile, sFinalDOCX)


    End Sub

    ''' <summary>
    ''' Returns the first line whose _FOID equals sFOID, or "" when none does.
    ''' </summary>
    Private Function FindFOID(sLines() As String, sFOID As String) As String
        Dim sLine As String
        Dim sThisFOID As String
        For Each sLine In sLines
            sThisFOID = ExtractJSONfield("_FOID", sLine)
            If sFOID = sThisFOID Then Return sLine
        Next
        Return ""
    End Function


    ''sJFL - the lines to be processed
    ''sFinalDOCX - the template document which contains the table to be updated
    ''iSection - which section in the table the table being found
    ''iTable - which table
    ''sHazad - what hazard is being processed
    ''sFieldlist - the fields to extract
    ''sFilter - an optional filter - will extract if a field matchs 'criteria
    '' bOKToProcess - false to disable the creaton (for now)
    Private Function ExtractESBhazardAsTable(sJFL As String, sFinalDOCX As String, iSection As Integer, iTable As Integer, sHazard As String, sFieldList As String, sFilter As String, Optional bOKToProcess As Boolean = True) As Integer


        ' sWARNING For this to work, all BRIRERA hazards have to be full class with HID linking and not just code

        ''create a record that contained linked BRIRERA hazard records

        Dim sClasses() As String
        ' Writes one CSV row into section.txt, beside the document, for each line whose class
        ' matches sHazard ignoring case and which contains sFilter. It then fills the given table
        ' from that file or removes the table. Columns come from sFieldList, and a P: prefix reads
        ' from the linked BRIRERA Hazard line instead of the element. Returns the row count; the
        ' table is removed when that is 0 or bOKToProcess is False.
        Dim iCount As Integer = 0

        Dim CodePhotoField As Boolean = False

        Dim sReportFields() As String
        Dim sReportLine As String

        Dim sSummaryFile As String = Path.GetDirectoryName(sFinalDOCX) & "\section.txt"
        sClasses = File.ReadAllLines(sJFL)

        Dim sESBline As String
        sESBline = ""

        iCount = 0
        Dim sTempDOCX As String

        Dim myExportWriter As New StreamWriter(sSummaryFile)


        Dim sClass, sColumn As String
        Dim sRow As String

        Dim sField As String = ""
        Dim p1, p2, p3 As String

        Dim myPT As pelritoMaths.dPT3d

        For Each sElement In sClasses
            ''get the class
            sClass = ExtractJSONfield("_CLASS", sElement)

            ' Parent hazard lines are remembered as they are passed, and do not become rows
            ' themselves.
            If sClass = "BRIRERA Hazard" Then
                sESBline = sElement
                Continue For
            End If

            If sClass.ToUpper <> sHazard.ToUpper Then Continue For

            ' The filter is a plain substring test on the raw JSON line, so the caller's
            ' Access":"No" text must match the record's spelling and spacing exactly.
            If sFilter <> "" Then
                If Not sElement.Contains(sFilter) Then Continue For
            End If

            'okay lets process
            Dim sHazID As String = ExtractJSONfield("HazardID", sElement)
            ' The remembered parent is used when its _FOID matches the HazardID; otherwise the
            ' whole job is searched. An element without a HazardID gets no parent, so its P:
            ' columns are blank.
            If sHazID = "" Then
                sESBline = ""
            Else
                If ExtractJSONfield("_FOID", sESBline) <> sHazID Then
                    sESBline = FindFOID(sClasses, sHazID)
                End If
            End If

            sReportFields = sFieldList.Split(",")

            sReportLine = ""

            For Each sColumn In sReportFields

                sField = sElement

                sRow = ""

                ' P:HazardCode reads HazardCode from the parent line; the prefix is stripped
                ' before the lookup.
                If sColumn.StartsWith("P:") Then
                    sField = sESBline
                    sColumn = sColumn.Substring(2)
                End If

                sRow = ExtractJSONfield(sColumn, sField)

                ' Any column whose name starts with Photo ignores its own name and joins Photo1 to
                ' Photo3 of the same source with '+', dropping NA and empty later photos. So
                ' a.JPG, NA, c.JPG gives a.JPG+c.JPG, which ConvertTabletoDOCX turns into two
                ' links.
                If sColumn.StartsWith("Photo") Then
                    p1 = ExtractJSONfield("Photo1", sField)
                    If p1 = "NA" Then p1 = ""
                    p2 = ExtractJSONfield("Photo2", sField)
                    If p2 = "NA" Then p2 = ""
                    p3 = ExtractJSONfield("Photo3", sField)
                    If p3 = "NA" Then p3 = ""
                    sRow = p1
                    If p2 <> "" Then sRow &= "+" & p2
                    If p3 <> "" Then sRow &= "+" & p3

                ElseIf sRow.Contains("|") Then
                    If sColumn.Contains("Code") Then
                        sRow = getCSVField(0, sRow, "|")
                    End If
                ElseIf sColumn.StartsWith("#") Then
                    sRow = sColumn.Substring(1)
                    If sColumn = "#12" And iCount > 0 Then
                        sRow = ""
                        CodePhotoField = True
                    End If
                ElseIf (sColumn = "X" Or sColumn = "Y") Then
                    sRow = ExtractJSONfield("_GEOM", sField)
                    myPT = New pelritoMaths.dPT3d(sRow)

                    If sColumn = "X" Then sRow = myPT.X.ToString("0")
                    If sColumn = "Y" Then sRow = myPT.Y.ToString("0")

                End If

                ' Commas are removed so a value cannot split into extra columns when the line is
                ' read back as CSV.
                sRow = sRow.Replace(",", "")

                sReportLine = sReportLine & sRow & ","

            Next
            iCount += 1

            myExportWriter.WriteLine(sReportLine)


        Next

        myExportWriter.Close()

        ''get a temp file to play with
        sTempDOCX = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        ' The final document is copied to temp.docx and this step's result is saved back over the
        ' final path, so each call builds on the previous one.
        CopyFile(sFinalDOCX, sTempDOCX)

        ' No matching rows, or bOKToProcess False, removes the table. Either way, later tables in
        ' the same section move down one index.
        If iCount > 0 And bOKToProcess = True Then
            ConvertTabletoDOCX(sSummaryFile, sTempDOCX, sFinalDOCX, iSection, iTable)  '' tbl id created by processing
            If CodePhotoField Then
                ' Merges column 0 from row 1 to the last row, joining the blanked #12 cells under
                ' the first row's value.
                MergeTableCellstoDOCX(sFinalDOCX, iSection, iTable, 0, 1, -1)
            End If
        Else
            RemoveTableFromDOCX(sTempDOCX, sFinalDOCX, iSection, iTable)
        End If

        Return iCount

    End Function

    ''' <summary>
    ''' Removes one section by index, working from a temp.docx copy and saving over sFinalDOCX.
    ''' </summary>
    Private Sub RemoveDOCXSection(sFinalDOCX As String, iSection As Integer)
        Dim sTempFile As String
        sTempFile = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        CopyFile(sFinalDOCX, sTempFile)
        Dim myDoc As Document
        myDoc = New Document
        myDoc.LoadFromFile(sTempFile)
        myDoc.Sections.RemoveAt(iSection)
        myDoc.SaveToFile(sFinalDOCX)

    End Sub

    ''' <summary>
    ''' Appends a paragraph holding sText to the end of the given section, through a temp.docx copy.
    ''' </summary>
    Private Sub AddTextToSection(sFinalDOCX As String, iSection As Integer, sText As String)
        Dim sTempFile As String
        sTempFile = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        CopyFile(sFinalDOCX, sTempFile)
        Dim myDoc As Document
        myDoc = New Document
        myDoc.LoadFromFile(sTempFile)
        myDoc.Sections(iSection).AddParagraph.AppendText(sText)
        myDoc.SaveToFile(sFinalDOCX)
    End Sub
    ''' <summary>
    ''' Saves the document as PDF through Spire.Doc. The result is always True, so a failure can
    ''' only surface as an exception.
    ''' </summary>
    Private Function ConvertToPdf(sDOCX As String, sPDF As String) As Boolean
        Dim myDOCX As New Document
        myDOCX.LoadFromFile(sDOCX)
        myDOCX.SaveToFile(sPDF, FileFormat.PDF)
        Return True
    End Function

    ''' <summary>
    ''' Builds a sectioned hazard report. The template is copied to sFinalDOCX and each hazard type
    ''' fills or removes its table. Empty sections are then dropped, header tables are filled with
    ''' job details, empty paragraphs are cleaned and a PDF is saved beside the document. Section 0
    ''' holds crew tables, 1 EO, 2 Timber and 3 Scantrepo.
    ''' </summary>
    Public Function ConvertJFLtoBRIRERACombined(sJFL As String, sTemplateDOCX As String, sFinalDOCX As String) As Boolean


        Dim bICE As Boolean = False

        CopyFile(sTemplateDOCX, sFinalDOCX)

        ' Templates whose path contains Inventory leave Replace Pole out of the crew section and
        ' skip section 3.
        If sTemplateDOCX.Contains("Inventory") Then bICE = True

        Dim iCrewFieldCount As Integer = 0

        '' Crew section 1
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 10, "BRIRERA High Exposure Pole", "#12,X,Y,Comments,Photo1+Photo2+Photo3,PoleNumber,Access,NoAccessReason", "Access"":""No""", bOKToProcess:=True)
        ' Replace Pole rows with ScantrepoPole No go to the crew section; those with Yes go to
        ' section 3 further down.
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 9, "Replace Pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ScantrepoPole,ReplacementPoleCode,XarmDesc,DiscOrPin,InsulatorQuantity", "ScantrepoPole"":""No""", bOKToProcess:=Not bICE)
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 8, "Others", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,OtherAction", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 7, "LV Run Through", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 6, "Damaged Conductor", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ConductorSolution,ConductorType,RepairConductor,MetresToRepair", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 5, "Bad ground clearance", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ClearanceSolution,Pole Code,Refer EO", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 4, "Very badly leaning pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,LeaningPoleSolution", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 3, "Badly shattered insulators", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,DiscOrPin,NumDamaged", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 2, "Broken Stay", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,StaySolution", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 1, "Broken Bind", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,Conductor Type", "")
        iCrewFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 0, "Broken Cross Arm", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,XarmDesc,DiscOrPin,InsulatorQuantity", "")

        '' EO Section 2
        Dim iEOFieldCount As Integer = 0
        iEOFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 2, "Unrecorded Pole", "HazardNum,P:HazardCode,PoleDuty,PoleCode,Conductor,Phase,Comments", "")
        iEOFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 1, "Unrecorded Networks", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,NetworkType,MPRN,RMNumber", "")
        iEOFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 0, "Building conflict", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,SpanCount,BuildingType,OtherBuildingType", "")


        ''Timber section 3
        Dim iTimberFieldCount As Integer = 0
        iTimberFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 2, 0, "Dangerous Timber", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,Timber Metres,Plantation,Owner,Name", "")


        'Scantrepo section 4 
        Dim iScantrepoFieldCount As Integer = 0
        If Not bICE Then
            iScantrepoFieldCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 3, 0, "Replace Pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ScantrepoPole,ReplacementPoleCode,XarmDesc,DiscOrPin,InsulatorQuantity", "ScantrepoPole"":""Yes""")
        End If


        ' Lists the sections that got rows, for the header's REPORTSUM, so crew and timber rows
        ' give Crew, Timber.
        Dim sReportContains As String = ""

        If iCrewFieldCount > 0 Then
            sReportContains &= "Crew,"
        End If

        If iEOFieldCount > 0 Then
            sReportContains &= " EO,"
        End If

        If iTimberFieldCount > 0 Then
            sReportContains &= " Timber,"
        End If

        If iScantrepoFieldCount > 0 Then
            sReportContains &= " Scantrepo,"
        End If

        sReportContains = sReportContains.Trim(",")


        ' Sections are removed from 3 down to 0 so lower indices stay valid. Section 0 is removed
        ' only when another section still has rows, so the document never loses every section.
        If iScantrepoFieldCount = 0 Then
            RemoveDOCXSection(sFinalDOCX, 3)
        End If

        If iTimberFieldCount = 0 Then
            RemoveDOCXSection(sFinalDOCX, 2)
        End If
        If iEOFieldCount = 0 Then
            RemoveDOCXSection(sFinalDOCX, 1)
        End If
        If iCrewFieldCount = 0 And iEOFieldCount + iTimberFieldCount + iScantrepoFieldCount > 0 Then
            RemoveDOCXSection(sFinalDOCX, 0)
        End If

        ' The header is filled after sections are removed, so it reflects only what remains.
        ExtractBRIRERAJobHeaderAsTable(sJFL, sFinalDOCX, sReportContains)

        RemoveDoubleSpacing(sFinalDOCX)

        ' With no rows at all, section 0 was kept, and the message goes there.
        If iCrewFieldCount + iEOFieldCount + iTimberFieldCount + iScantrepoFieldCount = 0 Then
            AddTextToSection(sFinalDOCX, 0, "No Hazards identified")
        End If

        ' The PDF takes the document's name with a .PDF extension.
        ConvertToPdf(sFinalDOCX, Path.ChangeExtension(sFinalDOCX, ".PDF"))

        Return True

    End Function


End Class
