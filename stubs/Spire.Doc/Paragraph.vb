' Stands in for Spire.Doc's paragraphs (see Document.vb): text, pictures and links are written into
' the paragraph's own element of the loaded .docx.
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Spire.Doc.Fields
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Spire.Doc.Documents

    ''' <summary>
    ''' Only Paragraph and Table exist here; Spire.Doc's DocumentObjectType has many more kinds.
    ''' </summary>
    Public Enum DocumentObjectType
        Paragraph
        Table
    End Enum

    Public Enum HyperlinkType
        WebLink
    End Enum

    Public Enum BuiltinStyle
        ListBullet2
    End Enum

    Public Class Paragraph
        Inherits DocumentObject

        Friend Sub New(p As W.Paragraph)
            MyBase.New(p)
        End Sub

        Public Overrides ReadOnly Property DocumentObjectType As DocumentObjectType
            Get
                Return Global.Spire.Doc.Documents.DocumentObjectType.Paragraph
            End Get
        End Property

        Private ReadOnly Property Para As W.Paragraph
            Get
                Return CType(Element, W.Paragraph)
            End Get
        End Property

        ' the main document, header or footer part that holds the paragraph
        Private ReadOnly Property Part As OpenXmlPart
            Get
                Return Element.Ancestors(Of OpenXmlPartRootElement)().First().OpenXmlPart
            End Get
        End Property

        ''' <summary>The text of its runs; set, one run with that text in the first run's formatting.</summary>
        Public Property Text As String
            Get
                Return String.Concat(Element.Descendants(Of W.Text)().Select(Function(t) t.Text))
            End Get
            Set(value As String)
                Dim format As OpenXmlElement = Element.Descendants(Of W.Run)().FirstOrDefault()?.RunProperties?.CloneNode(True)
                For Each c In Element.ChildElements.Where(Function(x) Not TypeOf x Is W.ParagraphProperties).ToList()
                    c.Remove()
                Next
                Dim run As New W.Run()
                If format IsNot Nothing Then run.Append(format)
                run.Append(New W.Text(value) With {.Space = SpaceProcessingModeValues.Preserve})
                Element.Append(run)
            End Set
        End Property

        Public Sub AppendText(text As String)
            Element.Append(New W.Run(New W.Text(text) With {.Space = SpaceProcessingModeValues.Preserve}))
        End Sub

        ''' <summary>A picture in line, from JPEG or PNG bytes.</summary>
        Public Function AppendPicture(imageBytes As Byte()) As DocPicture
            Dim isPng As Boolean = imageBytes.Length > 1 AndAlso imageBytes(0) = &H89 AndAlso imageBytes(1) = &H50
            Dim image As ImagePart = Part.AddNewPart(Of ImagePart)(If(isPng, "image/png", "image/jpeg"), Nothing)
            Using data As New MemoryStream(imageBytes)
                image.FeedData(data)
            End Using
            Dim number As Integer = Part.RootElement.Descendants(Of W.Drawing)().Count() + 1
            ' Each new picture starts one inch square (914400 EMU each way) whatever the image's
            ' own size, unlike Spire.Doc, which takes the image's dimensions; set Height and Width
            ' to change it.
            Dim drawing As New W.Drawing(String.Format(PictureXml, Part.GetIdOfPart(image), number))
            Element.Append(New W.Run(drawing))
            Return New DocPicture(drawing)
        End Function

        Private Const PictureXml As String =
            "<w:drawing xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"">" &
            "<wp:inline xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"">" &
            "<wp:extent cx=""914400"" cy=""914400""/><wp:docPr id=""{1}"" name=""Picture {1}""/>" &
            "<a:graphic xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"">" &
            "<a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture"">" &
            "<pic:pic xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"">" &
            "<pic:nvPicPr><pic:cNvPr id=""0"" name=""Picture {1}""/><pic:cNvPicPr/></pic:nvPicPr>" &
            "<pic:blipFill><a:blip r:embed=""{0}"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""/>" &
            "<a:stretch><a:fillRect/></a:stretch></pic:blipFill>" &
            "<pic:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""914400"" cy=""914400""/></a:xfrm>" &
            "<a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></pic:spPr>" &
            "</pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing>"

        ''' <summary>
        ''' The type argument is ignored here and every link becomes an external link to the Uri,
        ''' whereas Spire.Doc also makes e-mail, file and bookmark links by type.
        ''' </summary>
        Public Sub AppendHyperlink(link As String, text As String, type As HyperlinkType)
            Dim target As HyperlinkRelationship = Part.AddHyperlinkRelationship(New Uri(link), True)
            Element.Append(New W.Hyperlink(New W.Run(New W.Text(text))) With {.Id = target.Id})
        End Sub

        Public Sub ApplyStyle(style As BuiltinStyle)
            If Para.ParagraphProperties Is Nothing Then Para.PrependChild(New W.ParagraphProperties())
            Para.ParagraphProperties.ParagraphStyleId = New W.ParagraphStyleId() With {.Val = style.ToString()}
        End Sub
    End Class

End Namespace

Namespace Spire.Doc.Fields

    ''' <summary>A picture in a paragraph; its size is set in points.</summary>
    Public Class DocPicture
        Private Const EmuPerPoint As Integer = 12700
        Private ReadOnly _drawing As W.Drawing

        Friend Sub New(drawing As W.Drawing)
            _drawing = drawing
        End Sub

        ''' <summary>
        ''' Height and Width are write-only here, unlike Spire.Doc's DocPicture, where they can also
        ''' be read.
        ''' </summary>
        Public WriteOnly Property Height As Single
            Set(value As Single)
                _drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().First().Cy = CLng(value * EmuPerPoint)
                _drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents)().First().Cy = CLng(value * EmuPerPoint)
            End Set
        End Property

        Public WriteOnly Property Width As Single
            Set(value As Single)
                _drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().First().Cx = CLng(value * EmuPerPoint)
                _drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents)().First().Cx = CLng(value * EmuPerPoint)
            End Set
        End Property
    End Class

End Namespace
