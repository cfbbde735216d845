' Stands in for Spire.Doc's tables (see Document.vb): rows and cells are the loaded .docx's own.
Imports DocumentFormat.OpenXml
Imports Spire.Doc.Documents
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Spire.Doc

    Public Class Table
        Inherits DocumentObject

        Friend Sub New(t As W.Table)
            MyBase.New(t)
        End Sub

        Public Overrides ReadOnly Property DocumentObjectType As DocumentObjectType
            Get
                Return Global.Spire.Doc.Documents.DocumentObjectType.Table
            End Get
        End Property

        Public ReadOnly Property Rows As LiveList(Of TableRow)
            Get
                Return New LiveList(Of TableRow)(Function() Element.Elements(Of W.TableRow)().Select(Function(r) New TableRow(r)).ToList(), Sub(r) r.Element.Remove())
            End Get
        End Property

        ''' <summary>A new last row in the last row's formatting, its cells empty (only the copying form is here).</summary>
        Public Function AddRow(isCopyFormat As Boolean) As TableRow
            ' The isCopyFormat argument is ignored here, so the last row's formatting is always
            ' copied, whereas Spire.Doc copies it only when the argument is true.
            Dim row As W.TableRow = CType(Element.Elements(Of W.TableRow)().Last().CloneNode(True), W.TableRow)
            For Each c In row.Elements(Of W.TableCell)().SelectMany(Function(cell) cell.ChildElements.Where(Function(x) Not TypeOf x Is W.TableCellProperties)).ToList()
                c.Remove()
            Next
            Element.Append(row)
            Return New TableRow(row)
        End Function

        ''' <summary>A new last row of that many empty cells.</summary>
        Public Function AddRow(columnsNum As Integer) As TableRow
            Dim row As New W.TableRow(Enumerable.Range(0, columnsNum).Select(Function(i) New W.TableCell()))
            Element.Append(row)
            Return New TableRow(row)
        End Function

        Public Sub ApplyVerticalMerge(columnIndex As Integer, startRowIndex As Integer, endRowIndex As Integer)
            For i As Integer = startRowIndex To endRowIndex
                Dim cell As W.TableCell = Rows(i).Cells(columnIndex).Element
                Dim props As W.TableCellProperties = cell.GetFirstChild(Of W.TableCellProperties)()
                If props Is Nothing Then props = cell.PrependChild(New W.TableCellProperties())
                props.VerticalMerge = New W.VerticalMerge() With {.Val = If(i = startRowIndex, W.MergedCellValues.Restart, W.MergedCellValues.Continue)}
            Next
        End Sub
    End Class

    Public Class TableRow
        Friend ReadOnly Element As W.TableRow

        Friend Sub New(row As W.TableRow)
            Element = row
        End Sub

        Public ReadOnly Property Cells As LiveList(Of TableCell)
            Get
                Return New LiveList(Of TableCell)(Function() Element.Elements(Of W.TableCell)().Select(Function(c) New TableCell(c)).ToList(), Sub(c) c.Element.Remove())
            End Get
        End Property
    End Class

    Public Class TableCell
        Friend ReadOnly Element As W.TableCell

        Friend Sub New(cell As W.TableCell)
            Element = cell
        End Sub

        Public ReadOnly Property Paragraphs As LiveList(Of Paragraph)
            Get
                Return New LiveList(Of Paragraph)(Function() Element.Elements(Of W.Paragraph)().Select(Function(p) New Paragraph(p)).ToList(), Sub(p) p.Element.Remove())
            End Get
        End Property

        Public Function AddParagraph() As Paragraph
            Dim p As New W.Paragraph()
            Element.Append(p)
            Return New Paragraph(p)
        End Function
    End Class

End Namespace
