' The depth-of-cover chart. At 3000 x 800 the chart spans x 170 to 2830, and depth d sits
' at y = 750 - d / 1.3 * 700.
Public Class ChartTests
    Inherits JobTest

    Private Shared Function IsLine(bmp As Bitmap, iX As Integer, iY As Integer) As Boolean
        For dx As Integer = -3 To 3
            For dy As Integer = -3 To 3
                Dim c As System.Drawing.Color = bmp.GetPixel(Math.Min(2999, iX + dx), Math.Max(0, iY + dy))
                If c.R > 120 And c.G < 80 And c.B < 80 Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub Chart_DepthAlongTheRoute()
        ' a U-shaped pipe: along it B comes after C, though B is nearer the first reading
        Dim sJFL As String = Job(Rec("NAME", "Job"),
            Rec("_CLASS", "PIPE", "_GEOM", "LINESTRING (0 0 0, 100 0 0, 100 100 0, 0 100 0)"),
            Rec("_CLASS", "RD8K", "_GEOM", "POINT (0 1 0)", "Depth", "2.0"),
            Rec("_CLASS", "rd8k", "_GEOM", "POINT (50 101 0)", "Depth", "0.65"),
            Rec("_CLASS", "RD8K", "_GEOM", "POINT (99 50 0)", "Depth", "0.2"),
            Rec("_CLASS", "RD8K", "_GEOM", "POINT (0 99 0)"))

        Assert.True(New clsProfileGraph().GenProfile(sJFL, Work & "/chart.png", 3000, 800))

        Using bmp As New Bitmap(New MemoryStream(File.ReadAllBytes(Work & "/chart.png")))
            Assert.Equal(New Size(3000, 800), bmp.Size)
            ' deeper than 1.3 m is drawn at 1.3 m; the reading with no depth is left off
            Assert.True(IsLine(bmp, 170, 50))
            Assert.True(IsLine(bmp, 170 + 2660 * 150 \ 250, 642))
            Assert.True(IsLine(bmp, 2830, 400))
        End Using
    End Sub

    <Fact>
    Public Sub Chart_NeedsDepthsAtTwoChainages()
        For Each sReadings In {"", "0.5", "0.5,0.7"}
            Dim sLines As New List(Of String) From {Rec("NAME", "Job")}
            For Each sDepth In sReadings.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                sLines.Add(Rec("_CLASS", "RD8K", "_GEOM", "POINT (5 5 0)", "Depth", sDepth))
            Next

            Assert.False(New clsProfileGraph().GenProfile(Job(sLines.ToArray), Work & "/chart.png", 3000, 800))
            Assert.False(File.Exists(Work & "/chart.png"))
        Next
    End Sub
End Class
