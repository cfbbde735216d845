' The library's example, which plays its caller, the desktop program. The map pictures that the
' desktop program draws (eRequestMap, and the map print Temp\Print.JPG) are stood in for here by a
' plain picture: white, with the geometry and the scale written on it.
Imports System.IO

Module Program

    Private Sub DrawMap(sGEOM As String, iScale As Integer, sJPG As String)
        Using bmp As New Bitmap(400, 300), g As Graphics = Graphics.FromImage(bmp), fnt As New Font(FontFamily.GenericSansSerif, 10)
            g.Clear(Color.White)
            g.DrawString(sGEOM & vbCrLf & "Scale " & iScale, fnt, Brushes.Black, New RectangleF(10, 10, 380, 280))
            Directory.CreateDirectory(Path.GetDirectoryName(sJPG))
            Using output As FileStream = File.Create(sJPG)
                bmp.Save(output, Imaging.ImageFormat.Jpeg)
            End Using
        End Using
        Console.WriteLine("map drawn: " & sJPG)
    End Sub

    <STAThread>
    Function Main(args As String()) As Integer
        Dim sCommand As String = If(args.Length > 0, args(0), "")
        ' full paths, as the desktop program's file dialogs give them: MONO_IOMAP maps the backslashes
        ' that the library joins only in full paths
        args = args.Select(Function(a, i) If(i = 0, a, Path.GetFullPath(a))).ToArray
        Dim myConverter As New clsJFLtoIceDOCX
        AddHandler myConverter.eRequestMap, AddressOf DrawMap
        Select Case sCommand & "/" & args.Length
            Case "convert/3"
                Console.WriteLine("ConvertJFLtoDOCX returned " & myConverter.ConvertJFLtoDOCX(args(1), args(2)))
            Case "titleblock/3"
                DrawMap("MAINTAIN", 0, GetTempFolder() & "\Print.JPG")
                Console.WriteLine("ProduceTitleBlock returned " & myConverter.ProduceTitleBlock(args(2), args(1)))
            Case "form/3"
                Console.WriteLine("GenerateDOCX returned " & myConverter.GenerateDOCX(args(1), args(2)))
            Case "hazards/4"
                Console.WriteLine("ConvertJFLtoBRIRERACombined returned " & myConverter.ConvertJFLtoBRIRERACombined(args(1), args(2), args(3)))
            Case "profile/3"
                Console.WriteLine("GenProfile returned " & New clsProfileGraph().GenProfile(args(1), args(2), 3000, 800))
            Case Else
                Console.WriteLine("usage: convert JFL DOCX | titleblock JFL DOCX | form FORMFILE DOCX | hazards JFL TEMPLATE DOCX | profile JFL IMAGE")
                Return 2
        End Select
        Return 0
    End Function

End Module
