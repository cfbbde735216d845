' Stands in for Spire.Doc, which no package registry here serves: a small working replacement that
' works on the loaded .docx's own elements through DocumentFormat.OpenXml, so that a template keeps
' its formatting. Only the members that pelrito calls are here.
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Spire.Doc.Documents
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Spire.Doc

    ''' <summary>
    ''' Only Docx and PDF are offered here, unlike Spire.Doc's FileFormat, which names many more
    ''' formats.
    ''' </summary>
    Public Enum FileFormat
        Docx
        PDF
    End Enum

    ''' <summary>A list read from the document afresh at each use, so it follows every change.</summary>
    Public Class LiveList(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _read As Func(Of List(Of T))
        Private ReadOnly _remove As Action(Of T)

        Friend Sub New(read As Func(Of List(Of T)), remove As Action(Of T))
            _read = read
            _remove = remove
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return _read()(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _read().Count
            End Get
        End Property

        Public Sub Remove(obj As T)
            _remove(obj)
        End Sub

        Public Sub RemoveAt(index As Integer)
            _remove(Item(index))
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _read().GetEnumerator()
        End Function

        Private Function GetUntypedEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Document
        Private _word As WordprocessingDocument

        Friend ReadOnly Property Main As MainDocumentPart
            Get
                Return _word.MainDocumentPart
            End Get
        End Property

        Private ReadOnly Property Body As W.Body
            Get
                Return Main.Document.Body
            End Get
        End Property

        Private ReadOnly Property BodyProperties As W.SectionProperties
            Get
                Return Body.Elements(Of W.SectionProperties)().Last()
            End Get
        End Property

        Public Sub LoadFromFile(fileName As String)
            Dim data As New MemoryStream()
            Dim bytes As Byte() = File.ReadAllBytes(fileName)
            data.Write(bytes, 0, bytes.Length)
            _word = WordprocessingDocument.Open(data, True)
            If Not Body.Elements(Of W.SectionProperties)().Any() Then Body.Append(New W.SectionProperties())
            ' A section ends at the paragraph holding its properties: where that paragraph has content,
            ' the properties move to an empty paragraph of their own after it.
            For Each p In Body.Elements(Of W.Paragraph)().Where(Function(x) Section.IsMarker(x) AndAlso x.ChildElements.Count > 1).ToList()
                Dim props As W.SectionProperties = p.ParagraphProperties.SectionProperties
                props.Remove()
                p.InsertAfterSelf(New W.Paragraph(New W.ParagraphProperties(props)))
            Next
        End Sub

        Public ReadOnly Property Sections As LiveList(Of Section)
            Get
                Return New LiveList(Of Section)(
                    Function() Body.Elements().Where(Function(e) Section.IsMarker(e) OrElse TypeOf e Is W.SectionProperties).Select(Function(e) New Section(Me, e)).ToList(),
                    AddressOf RemoveSection)
            End Get
        End Property

        Private Sub RemoveSection(sec As Section)
            For Each e In sec.Elements()
                e.Remove()
            Next
            If TypeOf sec.Marker Is W.Paragraph Then
                sec.Marker.Remove()
                Return
            End If
            ' The last section goes: the one before it becomes the last, keeping its own properties.
            Dim before As W.Paragraph = Body.Elements(Of W.Paragraph)().LastOrDefault(Function(p) Section.IsMarker(p))
            If before Is Nothing Then Return
            Dim props As W.SectionProperties = before.ParagraphProperties.SectionProperties
            props.Remove()
            before.Remove()
            Body.ReplaceChild(props, sec.Marker)
        End Sub

        Public Function AddSection() As Section
            Dim last As W.SectionProperties = BodyProperties
            last.InsertBeforeSelf(New W.Paragraph(New W.ParagraphProperties(last.CloneNode(True))))
            Return New Section(Me, last)
        End Function

        Public Sub ImportContent(doc As Document)
            Dim last As W.SectionProperties = BodyProperties
            For Each e In doc.Body.Elements().Where(Function(x) Not TypeOf x Is W.SectionProperties)
                Dim copy As OpenXmlElement = e.CloneNode(True)
                For Each el In copy.Descendants().Concat({copy}).ToList()
                    For Each a In el.GetAttributes().Where(Function(x) x.NamespaceUri = RelationshipsNamespace)
                        el.SetAttribute(New OpenXmlAttribute(a.Prefix, a.LocalName, a.NamespaceUri, CopyRelationship(doc.Main, a.Value)))
                    Next
                Next
                last.InsertBeforeSelf(copy)
            Next
            ' each picture keeps an id of its own in the joined document
            Dim number As UInteger = 0
            For Each picture In Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)()
                number += 1UI
                picture.Id = number
            Next
        End Sub

        Private Const RelationshipsNamespace As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

        ' pictures and links of another document: the same target under an id of this one
        Private Function CopyRelationship(source As MainDocumentPart, id As String) As String
            Dim link As HyperlinkRelationship = source.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id = id)
            If link IsNot Nothing Then Return Main.AddHyperlinkRelationship(link.Uri, link.IsExternal).Id
            Return Main.GetIdOfPart(Main.AddPart(source.GetPartById(id)))
        End Function

        Public Sub SaveToFile(fileName As String)
            SaveToFile(fileName, FileFormat.Docx)
        End Sub

        Public Sub SaveToFile(fileName As String, format As FileFormat)
            ' PDF output here is only the text that PdfText gathers from the first section's
            ' headers and footers and from the body. Headers and footers of later sections are not
            ' read, unlike Spire.Doc, which lays out and renders the pages.
            If format = FileFormat.PDF Then
                Dim lines As New List(Of String)
                For Each part In Sections(0).HeadersFooters
                    PdfText.AddLines(part.Root, lines)
                Next
                PdfText.AddLines(Body, lines)
                PdfText.Write(lines, fileName)
                Return
            End If
            ' Word wants a paragraph in every cell
            For Each cell In Body.Descendants(Of W.TableCell)().Where(Function(c) Not c.Elements(Of W.Paragraph)().Any()).ToList()
                cell.Append(New W.Paragraph())
            Next
            Using output As FileStream = File.Create(fileName)
                _word.Clone(output).Dispose()
            End Using
        End Sub
    End Class

    ''' <summary>The body's content after the section before, up to the empty paragraph that holds this
    ''' section's properties (for the last section, the body's own properties).</summary>
    Public Class Section
        Private ReadOnly _doc As Document
        Friend ReadOnly Marker As OpenXmlElement

        Friend Sub New(doc As Document, marker As OpenXmlElement)
            _doc = doc
            Me.Marker = marker
        End Sub

        Friend Shared Function IsMarker(e As OpenXmlElement) As Boolean
            Return TypeOf e Is W.Paragraph AndAlso CType(e, W.Paragraph).ParagraphProperties?.SectionProperties IsNot Nothing
        End Function

        Friend Function Elements() As List(Of OpenXmlElement)
            Dim list As New List(Of OpenXmlElement)
            Dim e As OpenXmlElement = Marker.PreviousSibling()
            While e IsNot Nothing AndAlso Not IsMarker(e)
                list.Insert(0, e)
                e = e.PreviousSibling()
            End While
            Return list
        End Function

        Public ReadOnly Property Paragraphs As LiveList(Of Paragraph)
            Get
                Return New LiveList(Of Paragraph)(Function() Elements().OfType(Of W.Paragraph)().Select(Function(p) New Paragraph(p)).ToList(), Sub(p) p.Element.Remove())
            End Get
        End Property

        Public ReadOnly Property Tables As LiveList(Of Table)
            Get
                Return New LiveList(Of Table)(Function() Elements().OfType(Of W.Table)().Select(Function(t) New Table(t)).ToList(), Sub(t) t.Element.Remove())
            End Get
        End Property

        Public ReadOnly Property Body As Body
            Get
                Return New Body(Me)
            End Get
        End Property

        Public ReadOnly Property HeadersFooters As List(Of HeaderFooter)
            Get
                Dim props As W.SectionProperties = If(TryCast(Marker, W.SectionProperties), CType(Marker, W.Paragraph).ParagraphProperties.SectionProperties)
                Return props.Elements(Of W.HeaderFooterReferenceType)().Select(Function(r) New HeaderFooter(_doc.Main.GetPartById(r.Id).RootElement)).ToList()
            End Get
        End Property

        Public Function AddParagraph() As Paragraph
            Dim p As New W.Paragraph()
            Marker.InsertBeforeSelf(p)
            Return New Paragraph(p)
        End Function
    End Class

    Public Class Body
        Private ReadOnly _section As Section

        Friend Sub New(section As Section)
            _section = section
        End Sub

        ''' <summary>The section's paragraphs and tables, in order.</summary>
        Public ReadOnly Property ChildObjects As LiveList(Of DocumentObject)
            Get
                Return New LiveList(Of DocumentObject)(Function() _section.Elements().Select(AddressOf DocumentObject.Wrap).Where(Function(o) o IsNot Nothing).ToList(), Sub(o) o.Element.Remove())
            End Get
        End Property
    End Class

    ''' <summary>A header or footer part of a section.</summary>
    Public Class HeaderFooter
        Friend ReadOnly Root As OpenXmlElement

        Friend Sub New(root As OpenXmlElement)
            Me.Root = root
        End Sub

        Public ReadOnly Property Tables As LiveList(Of Table)
            Get
                Return New LiveList(Of Table)(Function() Root.Elements(Of W.Table)().Select(Function(t) New Table(t)).ToList(), Sub(t) t.Element.Remove())
            End Get
        End Property
    End Class

    Public MustInherit Class DocumentObject
        Friend ReadOnly Element As OpenXmlElement

        Protected Sub New(element As OpenXmlElement)
            Me.Element = element
        End Sub

        Public MustOverride ReadOnly Property DocumentObjectType As DocumentObjectType

        ''' <summary>The next paragraph or table of the same section; Nothing after the last.</summary>
        Public ReadOnly Property NextSibling As DocumentObject
            Get
                Dim e As OpenXmlElement = Element.NextSibling()
                While e IsNot Nothing AndAlso Not Section.IsMarker(e)
                    Dim found As DocumentObject = Wrap(e)
                    If found IsNot Nothing Then Return found
                    e = e.NextSibling()
                End While
                Return Nothing
            End Get
        End Property

        Friend Shared Function Wrap(e As OpenXmlElement) As DocumentObject
            If TypeOf e Is W.Table Then Return New Table(CType(e, W.Table))
            If TypeOf e Is W.Paragraph AndAlso Not Section.IsMarker(e) Then Return New Paragraph(CType(e, W.Paragraph))
            Return Nothing
        End Function
    End Class

End Namespace
