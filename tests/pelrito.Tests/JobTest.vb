' Every test starts from a fresh data folder under the test HOME (src/Daldarix, without the master
' template, plus the tests' own class templates and photo) and an empty work folder. Its handler of
' eRequestMap plays the caller: it draws the map picture asked for and keeps the request.
Imports System.Drawing.Imaging

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class JobTest
    Protected Shared ReadOnly Repo As String = FindRepo()
    Protected ReadOnly Data As String = GetMyDaldarixFolder()
    Protected ReadOnly Work As String = Environment.GetEnvironmentVariable("HOME") & "/work"
    Protected ReadOnly Maps As New List(Of String)
    Protected ReadOnly Converter As New clsJFLtoIceDOCX

    Protected Sub New()
        For Each sFolder In {Data, Work}
            If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
        Next
        CopyTree(Repo & "/src/Daldarix", Data)
        CopyTree(Repo & "/tests/pelrito.Tests/Daldarix", Data)
        File.Delete(Data & "\Forms\Templates\MasterTemplate.docx")
        Directory.CreateDirectory(Work)
        AddHandler Converter.eRequestMap, AddressOf DrawMap
    End Sub

    Private Shared Function FindRepo() As String
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(sDir & "/src/Daldarix")
            sDir = Path.GetDirectoryName(sDir.TrimEnd("/"c))
        Loop
        Return sDir
    End Function

    Protected Shared Sub CopyTree(sFrom As String, sTo As String)
        For Each sFile In Directory.GetFiles(sFrom, "*", SearchOption.AllDirectories)
            Dim sTarget As String = sTo & sFile.Substring(sFrom.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget, True)
        Next
    End Sub

    Protected Sub DrawMap(sGEOM As String, iScale As Integer, sJPG As String)
        Maps.Add(sGEOM & "|" & iScale & "|" & Path.GetFullPath(sJPG))
        Using bmp As New Bitmap(40, 30), output As FileStream = File.Create(sJPG)
            bmp.Save(output, ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>A job file line from name, value pairs.</summary>
    Protected Shared Function Rec(ParamArray sPairs() As String) As String
        Dim sFields As New List(Of String)
        For i As Integer = 0 To sPairs.Length - 1 Step 2
            sFields.Add("""" & sPairs(i) & """:""" & sPairs(i + 1) & """")
        Next
        Return "{" & String.Join(",", sFields) & "}"
    End Function

    Protected Function Job(ParamArray sLines() As String) As String
        File.WriteAllLines(Work & "/job.jfl", sLines)
        Return Work & "/job.jfl"
    End Function

    Protected Sub Setting(sFile As String, ParamArray sLines() As String)
        Directory.CreateDirectory(GetMyDaldarixDesktopDataFolder())
        File.WriteAllLines(GetMyDaldarixDesktopDataFolder() & "\" & sFile, sLines)
    End Sub

    ''' <summary>Runs ConvertJFLtoDOCX into work/out.docx; returns its export folder.</summary>
    Protected Function Convert(sJFL As String) As String
        Assert.True(Converter.ConvertJFLtoDOCX(sJFL, Work & "/out.docx"))
        Return Work & "/out_Files"
    End Function

    Protected Shared Function Names(sFolder As String, Optional sPattern As String = "*") As String()
        Return Directory.GetFiles(sFolder, sPattern).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s).ToArray
    End Function

    Protected Shared Function Open(sDOCX As String) As WordprocessingDocument
        Return WordprocessingDocument.Open(sDOCX, False)
    End Function

    ''' <summary>The document's body text, a line a paragraph.</summary>
    Protected Shared Function DocText(sDOCX As String) As String
        Using myDoc = Open(sDOCX)
            Return String.Join(vbLf, myDoc.MainDocumentPart.Document.Body.Descendants(Of Paragraph).Select(Function(p) p.InnerText))
        End Using
    End Function

    ''' <summary>The rows of a body table, each row's cells joined by "|".</summary>
    Protected Shared Function Rows(sDOCX As String, iTable As Integer) As String()
        Using myDoc = Open(sDOCX)
            Dim myTable As Table = myDoc.MainDocumentPart.Document.Body.Elements(Of Table).ElementAt(iTable)
            Return myTable.Elements(Of TableRow).Select(Function(r) String.Join("|", r.Elements(Of TableCell).Select(Function(c) c.InnerText))).ToArray
        End Using
    End Function
End Class
