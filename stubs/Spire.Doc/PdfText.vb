' Stands in for Spire.Doc's PDF output: its renderer is not rebuilt. This writes the document's text,
' a line a paragraph or table row, through PDFsharp in Debian's DejaVu Sans (fonts-dejavu-core).
Imports DocumentFormat.OpenXml
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Spire.Doc

    Friend Module PdfText
        Private Const FontFile As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"
        Private Const LineLength As Integer = 90

        Private Class DejaVuResolver
            Implements IFontResolver

            ''' <summary>
            ''' All families, bold and italic map to one regular face, so styled runs print plain,
            ''' unlike Spire.Doc's PDF output, which keeps run formatting.
            ''' </summary>
            Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
                Return New FontResolverInfo("DejaVuSans")
            End Function

            Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
                Return System.IO.File.ReadAllBytes(FontFile)
            End Function
        End Class

        Private Function CellText(cell As W.TableCell) As String
            Return String.Join(" ", cell.Elements(Of W.Paragraph)().Select(Function(p) New Documents.Paragraph(p).Text))
        End Function

        Friend Sub AddLines(root As OpenXmlElement, lines As List(Of String))
            For Each e In root.Elements()
                If TypeOf e Is W.Paragraph Then lines.Add(New Documents.Paragraph(CType(e, W.Paragraph)).Text)
                If TypeOf e Is W.Table Then
                    For Each row In e.Elements(Of W.TableRow)()
                        lines.Add(String.Join(" | ", row.Elements(Of W.TableCell)().Select(AddressOf CellText)))
                    Next
                End If
            Next
        End Sub

        Friend Sub Write(lines As List(Of String), fileName As String)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New DejaVuResolver()
            Dim pdf As New PdfDocument()
            Dim font As New XFont("DejaVu Sans", 10)
            Dim gfx As XGraphics = Nothing
            Dim y As Double = 0
            For Each line In lines
                Do
                    If gfx Is Nothing OrElse y > 800 Then
                        gfx?.Dispose()
                        gfx = XGraphics.FromPdfPage(pdf.AddPage())
                        y = 40
                    End If
                    ' Text is cut every 90 characters, even mid-word, where Spire.Doc wraps text
                    ' to the page width.
                    gfx.DrawString(Left(line, LineLength), font, XBrushes.Black, 40, y)
                    y += 14
                    line = Mid(line, LineLength + 1)
                Loop While line <> ""
            Next
            gfx?.Dispose()
            If pdf.PageCount = 0 Then pdf.AddPage()
            Using output As System.IO.FileStream = System.IO.File.Create(fileName)
                pdf.Save(output)
            End Using
        End Sub
    End Module

End Namespace
